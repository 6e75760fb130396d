namespace BRIRENEX.vFormats
{
    /// <summary>
    /// Recurrence unit, from seconds up to years.
    /// </summary>
    public enum vCalendarRecurrenceFrequency
    {
        Secondly,
        /// <summary>
        /// This is the essentially the same as minutes
        /// </summary>
        Minutely,
        Hourly,
        Daily,
        Weekly,
        Monthly,
        Yearly
    }
}
