/*
 * Declares what a report data source must expose: a settable report group code, a settable data
 * source type, and a lookup collection of report columns.
 */
using Fenvalix.Common;
using DevExpress.XtraReports.Parameters;

namespace Fenvalix.ReportService
{
    public interface IFenvalixDataSource
    {
        long GetReportGroupCode();
        void SetReportGroupCode(long templateGroupCode);
        EReportDataSourceTypes GetDataSourceType();
        void SetDataSourceType(EReportDataSourceTypes dataSourceType);
        /// <summary>
        /// The flag picks between the detailed dataset's columns and the other column set.
        /// </summary>
        LookUpValueCollection GetReportColumns(bool forDetailedDataset);
    }
}
