/*
 * Names the record kinds and import formats a sync works with, numbered implicitly from None = 0
 * to ExportAllResearchObjectives = 28, followed by aliases of six of them.
 */
namespace Fenvalix.Common
{
    public enum ESyncType
    {
        /// <summary>
        /// None is 0. Only the members with labels are shown to users; the others are used inside
        /// the program only.
        /// </summary>
        None,
        [EnumLabel("Subjects")]
        Subject,
        [EnumLabel("Sources")]
        Source,
        [EnumLabel("Information Records")]
        InfoRecord,
        /// <summary>
        /// EventType sits between InfoRecord and Repository, so Repository is 5, not 4.
        /// </summary>
        EventType,
        [EnumLabel("Repositories")]
        Repository,
        Event,
        Media,
        FamilyType,
        Family,
        GroupType,
        Group,
        [EnumLabel("Projects")]
        Project,
        [EnumLabel("Research Objectives")]
        Objective,
        [EnumLabel("Research Tasks")]
        Task,
        Researcher,
        AncestralQuest,
        EntityType,
        FamilyHistorian,
        Gedcom,
        GedcomFile,
        Legacy,
        LookupTable,
        Manual,
        Name,
        Place,
        RecordType,
        RootsMagic,
        ExportAllResearchObjectives,
        // Names other parts give the members above.
        Person = Subject,
        SubjectType = Subject,
        SubjectsType = Subject,
        SyncSubject = Subject,
        SourceType = Source,
        SourcesType = Source,
        RepositoryType = Repository,
        RepositoriesType = Repository,
        Document = InfoRecord,
        DocumentType = InfoRecord,
        DocumentsType = InfoRecord,
        INSPECTOR = InfoRecord,
        ATCDoc = Project,
        ProjectType = Project,
        ObjectiveType = Objective,
        TaskType = Task
    }
}
