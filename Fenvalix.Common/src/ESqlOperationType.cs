/*
 * The four SQL statement kinds: select, update, insert and delete.
 */
namespace Fenvalix.Common
{
    public enum ESqlOperationType
    {
        Select,
        Update,
        Insert,
        Delete
    }
}
