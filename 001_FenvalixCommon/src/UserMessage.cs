namespace Fenvalix.Common
{
    /// <summary>
    /// A short text for the main window's status bar.
    /// </summary>
    public class UserMessage
    {
        public string Message { get; set; }
    }
}
