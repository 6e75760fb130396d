/*
 * Four to-do states, with NeedsAction at zero as the default.
 */
namespace BRIRENEX.vFormats
{
    public enum vTodoStatus
    {
        NeedsAction,
        Completed,
        InProcess,
        Cancelled
    }  
}
