/*
 * Sort directions; Ascending is 0 and None comes last.
 */
namespace Fenvalix.Common
{
    public enum ESortDirection
    {
        Ascending,
        Descending,
        None
    }
}
