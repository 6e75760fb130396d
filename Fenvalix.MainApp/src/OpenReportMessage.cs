/*
 * Hands one IReportService instance to receivers through the reportService property.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.ReportService;

    public class OpenReportMessage
    {
        public IReportService reportService { get; set; }
    }
}
