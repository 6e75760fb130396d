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
        Report
    }
}
