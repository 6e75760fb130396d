/*
 * Names the child-list tab kinds as int values. Every member takes its number from its position
 * after None = 0, and the group comments do not change any value. Inserting or reordering a member
 * shifts every number after it, so an int stored earlier would then name a different tab.
 */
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
        InfoRecs,
        /// <summary>
        /// After InfoRecs (21), the members run alphabetically from ActiveDocumentsList (22) to
        /// WorkspaceSubjectsList (57).
        /// </summary>
        ActiveDocumentsList,
        AddressesList,
        Associates,
        Attachments,
        BAT_List,
        BIOGRAPHY,
        BlockingOrdersList,
        Checklist,
        ClearanceReportsList,
        CombinedDocumentList,
        ConReconDocs,
        CulturalList,
        Custom,
        DocumentTemplatesList,
        DocumentsList,
        Education,
        ExportItemList,
        Finances,
        Gender,
        ItemReposPlanningList,
        Itinerary,
        JournalList,
        LegalList,
        LinkableDocumentsList,
        NotePrecedentDocsList,
        NoteTemplateDocsList,
        NotesList,
        PersonalList,
        PrecedentDocsList,
        Residence,
        SourceList,
        TOPICS,
        TemplateDocsList,
        TemplateDocumentList,
        WorkspaceDocumentsList,
        WorkspaceSubjectsList,
        /// <summary>
        /// Person is 58, the highest value. A member added after it keeps all earlier numbers.
        /// </summary>
        Person
    }
}
