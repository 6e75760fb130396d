/*
 * Defines four availability states and public or private visibility, both defaulting to zero.
 */
namespace BRIRENEX.Cloud.LiveCalendar
{
    public enum Availability
    {
        Free,
        Busy,
        Tentative,
        OutOfOffice
    }

    public enum Visibility
    {
        Public,
        Private
    }
}
