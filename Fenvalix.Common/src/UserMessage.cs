namespace Fenvalix.Common
{
    /// <summary>
    /// A short text for the main window's status bar.
    /// </summary>
    public class UserMessage
    {
        public string Message { get; set; }
        /// <summary>Lets the window process pending UI work so the text shows at once.</summary>
        public bool IncludeEventRefresh { get; set; }
    }
}
