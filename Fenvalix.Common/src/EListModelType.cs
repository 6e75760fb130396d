/*
 * Names the data model behind a list, with implicit numbers broken by two pinned values and ending
 * in aliases that reuse earlier numbers.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// none is 0, so an unset value means no model.
    /// </summary>
    public enum EListModelType
    {
        none,
        repos,
        source,
        document,
        subject,
        project,
        researchobj,
        task,
        srchresult,
        report,
        analysisSource,
        analysisEvent,
        analysisFamily,
        analysisSubject,
        analysisSubjDoc,
        CheckList,
        DOC_GRP,
        EventDocLink,
        /// <summary>
        /// Pinned to 20, so 18 and 19 have no name and the members after it run from 21 to 30.
        /// </summary>
        INT_ROOT = 20,
        Information,
        MT_CORPORATION,
        MT_EVENT,
        MT_MEDIA,
        MT_PERSON,
        People,
        ROOT_GRP,
        SourceTaskGridView,
        SubjTaskGridView,
        Subj_InfoRec,
        /// <summary>
        /// Pinned to 32, so 31 has no name.
        /// </summary>
        RECANALYSISEVENTSUBJECT = 32,
        // Names other parts give the members above.
        PlanProject = project,
        PlanTask = task,
        ProjectListList = project,
        ObjectiveList = researchobj,
        TaskList = task,
        CompGedcomExportView = repos,
        CompHeirChartExportView = source,
        CompFTMLExportView = document,
        Personfile = repos,
        Ancestor = source,
        Media = subject,
        Places = project,
        DocMediaLink = project,
        PersonMediaLink = researchobj,
        EventSubjectLink = task,
        ACTIVITY = srchresult,
        Event_IR = analysisEvent,
        Family_IR = analysisFamily,
        RECANALYSISBUILD = repos
    }
}
