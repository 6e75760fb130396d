namespace Fenvalix.Common
{
    public enum ENumericSearchTypes
    {
       	/// <summary>
       	/// Equals has no label, so its name is shown.
       	/// </summary>
       	Equals,
        [EnumLabel("Less Than")]
        LessThan,
        [EnumLabel("Greater Than")]
        GreaterThan,
        [EnumLabel("Not Equals")]
        NotEquals,
        BETWEEN
    }
}
