namespace Fenvalix.MainApp
{
    /// <summary>
    /// The receiver reads UpdatePerformed to decide whether updates are still needed.
    /// </summary>
    class UpdateCheckMessage
    {
        // If True then no updates are needed 
        public bool UpdatePerformed { get; set; }
    }
}
