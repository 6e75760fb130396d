/*
 * Busy-indicator state with a header and progress values; ForMainWindow defaults to true unless a
 * sender clears it.
 */
namespace Fenvalix.Common
{
    public class BusyIndicatorStatusMessage
    {
        public bool IsBusy { get; set; }
        public string? Header { get; set; }
        public bool ShowProgress { get; set; }
        public bool UpdateProgress { get; set; }
        public double Progress { get; set; }
        public bool ForMainWindow { get; set; } = true; 
    }
}
