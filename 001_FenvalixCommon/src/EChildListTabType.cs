namespace Fenvalix.Common
{
    /// <summary>
    /// Values run on across the group comments: Censuses is 2, Events is 12 and Planning is 16.
    /// </summary>
    public enum EChildListTabType : int
    {
        None = 0,
        Generic,

        // Information Record Tabs
        Censuses,
        Civil,
        Religious,
        Directories,
        Land,
        News,
        Communications,
        Business,
        Historical,
        Images,

        // Subject Tabs
        Events,
        Family,
        Groups,
        Links,

        // Project Tabs
        Planning,
        Projects,
        Objectives,
        Tasks,
        Results,
        InfoRecs
    }
}
