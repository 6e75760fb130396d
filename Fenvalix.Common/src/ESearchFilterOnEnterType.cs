/*
 * Two search-box behaviours, Search or Filter, each captioned with its own name.
 */
namespace Fenvalix.Common
{
    public enum ESearchFilterOnEnterType
    {
        [EnumLabel("Search")]
        Search,
        [EnumLabel("Filter")]
        Filter
    }
}
