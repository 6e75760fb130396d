using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Message to filter a report.
    /// </summary>
    public class FilterActivityMessage
    {
        /// <summary>
        /// Both group codes default to 0 and the filter starts inactive.
        /// </summary>
        public long ReportTemplateGroupCode { get; set; } = 0L;
        public long SpecialTemplateGroup { get; set; } = 0L;
        public bool FilterActive { get; set; } = false;
    }

    /// <summary>
    /// Message about a report template being updated.
    /// </summary>
    public class TemplateUpdatingMessage
    {
        /// <summary>
        /// Defaults to page 0 and not in update mode until the sender sets them.
        /// </summary>
        public int PageNo { get; set; } = 0;
        public bool InUpdateMode { get; set; } = false;
    }
}
