/*
 * Lists the entities an editor can work on, numbered implicitly from Document = 0 upward; five
 * alias names at the end reuse the values of Document and Subject.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Names the entity the editor is working on.
    /// </summary>
    public enum EEditorContext
    {
        Document,
        Source,
        Repository,
        Subject,
        Project,
        Objective,
        Task,
        Report,
        Activity,
        Attach,
        Brief,
        Browsing,
        CodeHierarchyPanel,
        ECTX_NONE,
        Event,
        HierarchyPanel,
        Raw,
        ReadOnly,
        TypesAndTreatmentsUI,
        VerifyExtractedData,
        e_Bin,
        e_Calendar,
        e_Linkage,
        e_PWork,
        e_Research,
        e_Seetawhare,
        e_Smallworld,
        ProcessWizard,
        STANDALONE,
        Transfer,
        // Names other parts give the members above.
        DETAIL = Document,
        NewResearchPlan = Subject,
        ResearchTarget = Subject,
        DocumentEditor = Document,
        MainTrackingEditor = Document
    }
}
