
namespace Fenvalix.Common
{
    /// <summary>
    /// Requests a report run; selection, filter and ForceAllRecords together decide which records
    /// are included.
    /// </summary>
    public class RunReportMessage
    {
        public bool EnableSelections { get; set; } = true; //When false, just uses the filter as if it was selected, else checks if any selections are selected - if none are, the filter is used.
        public long? ReportID { get; set; } //When this is not null, it is the report to run. If null, show a dialog box to pick a template.
        public bool ForceAllRecords { get; set; } = false; //When true - no selections or filter are used.
        public long[]? RecordSelections { get; set; }
        public long ReportTemplateGroup { get; set; }
        public long SpecialTemplateGroup { get; set; }
        public EReportTypes ReportType { get; set; }
        public bool ApplyFilter { get; set; }
        public EOutputFormat OutputFormat { get; set; }
        public bool UseCachedMode { get; set; }
    }
}
