/*
 * Five rule frequencies including Quarterly; Daily is zero and the default.
 */
namespace BRIRENEX.vFormats
{
    public enum vCalendarRecurrenceRuleFrequency
    {
        Daily,
        Weekly,
        Monthly,
        Quarterly,
        Yearly
    }
}
