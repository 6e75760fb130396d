/*
 * Template levels, numbered 0 to 10 in order. Nine later aliases add no new values and reuse Task,
 * Objective or Project, so Journal and Reference both equal Project.
 */
namespace Fenvalix.Common
{
    public enum ETemplateLevelType
    {
        Document,
        Details,
        Source,
        Project,
        Objective,
        Task,
        Repository,
        Common,
        Location,
        None,
        InnerLevel2,
        // Names other parts give the members above.
        ResearchTask = Task,
        ResearchEvent = Task,
        ObjectReference = Objective,
        Reference = Project,
        Cases = Objective,
        CaseOfficers = Task,
        Journal = Project,
        Investigation = Objective,
        InvestigationReport = Task
    }
}
