namespace BRIRENEX.Cloud.GoogleCalendar
{
    /// <summary>
    /// An object of the Google calendar model that knows its parent, up to the GoogleCalendar.
    /// </summary>
    public interface IGoogleCalendarComponent
    {
        object Parent { get; set; }

        GoogleCalendar GoogleCalendar { get; }
    }

    /// <summary>
    /// An attendee's answer ("responseStatus").
    /// </summary>
    public enum ResponseStatus
    {
        NeedsAction,
        Declined,
        Tentative,
        Accepted
    }

    /// <summary>
    /// Event status ("status").
    /// </summary>
    public enum Status
    {
        Confirmed,
        Tentative,
        Cancelled
    }

    /// <summary>
    /// Event visibility ("visibility").
    /// </summary>
    public enum Visibility
    {
        Default,
        Public,
        Private,
        Confidential
    }
}
