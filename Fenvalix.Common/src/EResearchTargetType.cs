/*
 * Research target kinds; values run 0 to 9 in order and then jump to 13, and the later aliases
 * reuse the numbers of Person, Business, Building, Ship and Artifact.
 */
namespace Fenvalix.Common
{
    public enum EResearchTargetType
    {
        Unspecified,
        Person,
        Business,
        Building,
        Event,
        Family,
        Group,
        Ship,
        Artifact,
        All,
        /// <summary>
        /// Set to 13, so the numbers 10 to 12 have no name.
        /// </summary>
        Account = 13,
        Address,
        ConceptsIdeas,
        DocumentSubject,
        /// <summary>
        /// Set to 18, which leaves 17 unnamed; later members count on from 19.
        /// </summary>
        Household = 18,
        INITIATIVE,
        Objective,
        PLACE,
        PlaceNames,
        RepositorySubject,
        SourceRecords,
        SourceSubject,
        ThingNames,
        UNIT,
        Unused222,
        repository,
        etGeneral,
        etDocument,
        etTopicOrEvent,
        etEventAssertion,
        etFamilyAssertion,
        /// <summary>
        /// A person subject: the name some parts give Person.
        /// </summary>
        Subject = Person,
        // Names other parts give the members above.
        Organization = Business,
        Facility = Building,
        Location = Building,
        EventTrip = Building,
        OutcomeRole = Artifact,
        ServiceOutcome = Ship,
        House = Building
    }
}
