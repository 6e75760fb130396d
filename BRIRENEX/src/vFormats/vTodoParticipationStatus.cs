/*
 * Nine to-do participation states, including Completed and InProcess; NeedsAction is the default.
 */
namespace BRIRENEX.vFormats
{
    public enum vTodoParticipationStatus
    {
        NeedsAction,
        Accepted,
        Declined,
        Tentiave,
        Delegated,
        Completed,
        InProcess,
        xName,
        ianaToken
    }
}
