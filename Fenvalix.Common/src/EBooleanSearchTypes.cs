namespace Fenvalix.Common
{
    /// <summary>
    /// Options used in the search definition for "BooleanLike" comparisons
    /// </summary>
    public enum EBooleanSearchTypes : int
    {
        /// <summary>
        /// True is 0 and is the default value, the reverse of the usual false = 0 convention.
        /// </summary>
        [EnumLabel("True / Yes")]   True = 0,
        [EnumLabel("False / No")]   False,
    }
}
