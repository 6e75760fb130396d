/*
 * Marks a document item's pending change, from UnModified at 0 to Delete at 3.
 */
namespace Fenvalix.Common
{
    public enum EDocItemStatus
    {
        UnModified,
        Modified,
        New,
        Delete
    }
}
