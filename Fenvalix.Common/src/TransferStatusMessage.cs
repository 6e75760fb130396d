/*
 * Progress display state: action text, bar value, visibility, and the warning and error counts.
 */
namespace Fenvalix.Common
{
    public class TransferStatusMessage
    {
        public string? ActionText { get; set; }
        public double BarValue { get; set; }
        public bool IsVisible { get; set; }
        public int WarningCount { get; set; }
        public int ErrorCount { get; set; }
    }
}
