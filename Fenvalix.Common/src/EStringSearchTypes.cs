namespace Fenvalix.Common
{
    public enum EStringSearchTypes
    {
        /// <summary>
        /// The values are the positions of the search bar's condition list (Contains, EQUALS,
        /// Starts With), which a search parameter's SearchCondition holds; Contains is the default.
        /// </summary>
        [EnumLabel("Starts With")]
        StartsWith = 2,
        Contains = 0,
        [EnumLabel("Ends With")]
        EndsWith = 3,
        EQUALS = 1
    }
}
