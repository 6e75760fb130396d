/*
 * Screens of the application, valued 0 to 19. The eight top-level screens carry upper-case labels,
 * and the names after sctSources are aliases that reuse main screen values.
 */
namespace Fenvalix.Common
{
    public enum EClzScreenTypes : int
    {
        [EnumLabel("HOME")] Home = 0,
        [EnumLabel("PLANNING")] Planning,
        [EnumLabel("REPOSITORIES")] Repositories,
        [EnumLabel("SOURCES")] Sources,
        [EnumLabel("INFORMATION RECORDS")] Information_Records,
        [EnumLabel("SUBJECTS")] Subjects,
        [EnumLabel("REPORTS")] Reports,
        [EnumLabel("ANALYSES")] Analysis,
        LinkSubject,
        ExportDialog,
        TemplateEditor,
        /// <summary>
        /// The explicit 11 matches the implicit count after TemplateEditor at 10, so the following
        /// members stay at 12 onward, ending with sctSources at 19.
        /// </summary>
        DrillDown = 11,
        EventListEditor,
        SentDetailView,
        Undefined,
        sctFiles,
        sctNone,
        sctPositions,
        sctSections,
        sctSources,
        // Names other parts give the members above.
        MEDIALIST = Subjects,
        NoteBook = Subjects,
        ctCTRecord = Information_Records,
        DOCUMENTLIST = Information_Records,
        DocumentTree = Information_Records,
        EventInfoAsCover = Information_Records,
        ListData = Planning,
        RepositoryManagement = Repositories,
        SourceManagement = Sources,
        SubjectManagement = Subjects
    }
}
