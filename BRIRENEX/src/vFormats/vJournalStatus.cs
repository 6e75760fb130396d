/*
 * Journal states Draft, Final and Cancelled; Draft is zero and the default.
 */
namespace BRIRENEX.vFormats
{
    public enum vJournalStatus
    {
        Draft,
        Final,
        Cancelled
    }
}
