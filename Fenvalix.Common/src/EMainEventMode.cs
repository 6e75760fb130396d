namespace Fenvalix.Common
{
    // Key to generating Primary reported events on the subject report
    public enum EMainEventMode
    {
        /// <summary>
        /// Off is 0 and turns off primary event reporting.
        /// </summary>
        Off,
        AllInEvent,
        AllAsPrimary,
        NormalPrimary,
        MultiplePrimary,
        ALLPRIMARIESAREEVENT,
        CreateMultipleMainEvents,
        CreateMultipleMainEventsForPrimaryPersonsOnly,
        CreateSingleMainEvent,
        CreateSingleMainEventForPrimaryPersonsOnly,
        OVERRIDESASSOCIATED,
        SkipMainEvents
    }
}
