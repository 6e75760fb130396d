namespace Fenvalix.Common
{
    /// <summary>
    /// Undefined is 0 here, so Events is 1 while EAssertionSubjType.Event is 0; casting between the
    /// two does not line up.
    /// </summary>
    public enum EAssertedTargetClass : int
    {
        Undefined = 0,
        Events,
        Families,
        Groups,
        DocSummary,
        Document,
        Person,
        Place,
        Placename,
        SOURCE,
        Subject,
        Thing,
        // Names other parts give the members above.
        EVENTTYPE = Events
    }
}
