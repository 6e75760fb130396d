/*
 * Names three parts of event content: actual name, location and date.
 */
namespace Fenvalix.Common
{
    public enum EEventContent
    {
        actualName,
        location,
        eventDate
    }
}
