/*
 * A single flag, CriticalActionInProgress, which is false unless the sender sets it.
 */
namespace Fenvalix.MainApp
{
    public class MediaActivityInProgressMessage
    {
        public bool CriticalActionInProgress { get; set; }
    }
}
