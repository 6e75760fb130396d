namespace Fenvalix.Common
{
    /// <summary>
    /// Names the screen shown as an overlay.
    /// </summary>
    public enum EOverlayScreenType
    {
        Repository,
        Source,
        Document,
        Subject,
        Project,
        Objective,
        Task,
        Links,
        Report,
        Analysis,
        eEventMgt,
        // Names other parts give the members above.
        Activity = Task
    }
}
