/*
 * Default search field for tasks: ID, alternate ID or title.
 */
namespace Fenvalix.Common
{
    public enum ETaskSearchDefault
    {
        TaskID,
        AlternateID,
        TaskTitle
    }
}
