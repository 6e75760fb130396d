namespace Fenvalix.Common
{
    public enum EStringSearchTypes
    {
        /// <summary>
        /// StartsWith is 0, so it is the default.
        /// </summary>
        [EnumLabel("Starts With")]
        StartsWith,
        Contains,
        [EnumLabel("Ends With")]
        EndsWith,
        EQUALS
    }
}
