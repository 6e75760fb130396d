
/*
 * Asks for analysis of a screen and list control, optionally limited to the selected records.
 */
namespace Fenvalix.Common
{
    public class RequestAnalysisMessage
    {
        public EClzScreenTypes ScreenType { get; set; }
        public EListControlTypes ControlType { get; set; }
        public bool AnalyzeSelectedRecordsOnly { get; set; }
    }
}
