namespace Fenvalix.Common
{
    public enum ENumericSearchTypes
    {
       	/// <summary>
       	/// Equals has no label, so its name is shown. The values are the positions of the
       	/// search bar's condition list (Equals, Greater Than, Less Than, BETWEEN).
       	/// </summary>
       	Equals,
        [EnumLabel("Less Than")]
        LessThan = 2,
        [EnumLabel("Greater Than")]
        GreaterThan = 1,
        [EnumLabel("Not Equals")]
        NotEquals = 4,
        BETWEEN = 3
    }
}
