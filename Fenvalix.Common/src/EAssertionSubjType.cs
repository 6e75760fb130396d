namespace Fenvalix.Common
{
    /// <summary>
    /// Event is 0 and the default value, unlike EAssertedTargetClass where Events is 1.
    /// </summary>
    public enum EAssertionSubjType : int
    {
        Event = 0,
        Family,
        Group,
        Individual,
        // Names other parts give the members above.
        SUBJECT = Event,
        Cemetery = Family,
        PersonGroup = Family
    }
}
