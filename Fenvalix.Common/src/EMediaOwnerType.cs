/*
 * Media owner kinds, numbered in declared order from NONE at 0. The eInfoRecord alias shares
 * DOCUMENT's value 1, so turning 1 into text may give either name.
 */
namespace Fenvalix.Common
{
    public enum EMediaOwnerType
    {
        NONE,
        DOCUMENT,
        SOURCE,
        REPOSITORY,
        SUBJECT,
        SOURCEPANEL,
        MEDIAGALLERY,
        Group,
        ObjectMedia,
        medpACTIVITY,
        medpFILE,
        medpPOSITION,
        medpSECTION,
        Family,
        Individual,
        OWNER_MARRIAGE,
        OWNER_PERSON,
        ResearchTarget,
        cMediaIndividual,
        cMediaMarriage,
        Credentials,
        Asset,
        Medical,
        // Names other parts give the members above.
        eInfoRecord = DOCUMENT
    }
}
