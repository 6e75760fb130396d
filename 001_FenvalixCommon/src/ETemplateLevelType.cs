namespace Fenvalix.Common
{
    public enum ETemplateLevelType
    {
        /// <summary>
        /// Names the level a template applies to.
        /// </summary>
        Document,
        Details,
        Source,
        Project,
        Objective,
        Task,
        Repository,
        CaseOfficers,
        Cases,
        Common,
        Location,
        None,
        Reference,
        ResearchEvent,
        InnerLevel2,
        Investigation,
        InvestigationReport,
        Journal,
        ObjectReference,
        ResearchTask
    }
}
