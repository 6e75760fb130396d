namespace BRIRENEX.Cloud.LiveCalendar
{
    /// <summary>
    /// Gives a component a settable untyped parent and a read-only LiveCalendar reference.
    /// </summary>
    public interface ILiveCalendarComponent
    {
        object Parent { get; set; }
        LiveCalendar LiveCalendar { get; }
    }
}
