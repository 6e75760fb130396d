using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Asks the home, info and tools screens to show View (sent by ViewVM.NavigateExecute when
    /// UseHomeMsgType is set); each shows it only when ViewType is one of its supported views.
    /// </summary>
    public class NavigateHomeMessage : NavigateMessage
    {
    }

    /// <summary>
    /// Tells the events panel that a new event row was added, so it can focus it.
    /// </summary>
    public class NewEventAddedMessage
    {
        public TreeGridRecordVM EventRecord { get; set; }
    }

    /// <summary>
    /// Asks the media viewer of OwnerType to unload FilePath (an empty path unloads any).
    /// </summary>
    public class UnloadViewerMessage
    {
        public EMediaOwnerType OwnerType { get; set; }
        public string FilePath { get; set; }
    }
}
