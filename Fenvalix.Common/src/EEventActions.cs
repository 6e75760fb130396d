/*
 * Three choices for an event: use the selected one, add one, or skip.
 */
namespace Fenvalix.Common
{
    public enum EEventActions
    {
        UseSelectedEvent,
        AddEvent,
        SkipEvent
    }
}
