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
        analysisSubjDoc
    }
}
