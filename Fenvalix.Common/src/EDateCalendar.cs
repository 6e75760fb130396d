/*
 * Calendars a date can use, valued 0 to 4, with dcUnknown as zero.
 */
namespace Fenvalix.Common
{
    public enum EDateCalendar : int
    {
        dcUnknown = 0,
        dcGregorian,
        dcJulian,
        dcFrench,
        dcHebrew
    }
}
