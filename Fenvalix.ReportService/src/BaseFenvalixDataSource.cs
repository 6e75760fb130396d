/*
 * Holds what every report data source shares: the constructor takes the data, config, dialog,
 * media and source services from the ReportService singleton once, so ReportService.Instance and
 * its services must exist before any derived data source is created. Each derived constructor then
 * sets TemplateGroupCode and ReportDataSourceType. The Get/Set pairs read and write those same two
 * properties for callers that use IFenvalixDataSource.
 */
using System;
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.XtraReports.Parameters;

namespace Fenvalix.ReportService
{
    public class BaseFenvalixDataSource : IFenvalixDataSource
    {
        protected IDataService _DataService = null;
        protected IReportService _ReportService = null;
        protected IConfigService _ConfigService = null;
        protected IFenvalixDialogService _DialogService = null;
        protected IMediaService _MediaService = null;
        protected ISourceService _SourceService = null;
        protected bool disposedValue;

        public EReportDataSourceTypes ReportDataSourceType { get; set; }
        public long TemplateGroupCode { get; set; }


        public BaseFenvalixDataSource()
        {
            // This runs before any subclass constructor body, so the protected service fields are
            // already filled when a subclass reads _DataService or the others.
            _ReportService = ReportService.Instance;
            _DataService = _ReportService.GetDataService();
            _ConfigService = _ReportService.GetConfigService();
            _DialogService = _ReportService.GetDialogService();
            _MediaService = _ReportService.GetMediaService();
            _SourceService = _ReportService.GetSourceService();
        }

        public long GetReportGroupCode()
        {
            return TemplateGroupCode;
        }

        public void SetReportGroupCode(long templateGroupCode)
        {
            TemplateGroupCode = templateGroupCode;
        }

        public EReportDataSourceTypes GetDataSourceType()
        {
            return ReportDataSourceType;
        }

        public void SetDataSourceType(EReportDataSourceTypes dataSourceType)
        {
            ReportDataSourceType = dataSourceType;
        }

        /// <summary>
        /// The base returns an empty collection for both dataset kinds, and subclasses that don't
        /// override it inherit that result.
        /// </summary>
        public virtual LookUpValueCollection GetReportColumns(bool forDetailedDataset)
        {
            return new LookUpValueCollection();
        }

        /// <summary>
        /// This only sets disposedValue, so calls after the first do nothing and no service
        /// reference is released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

    }
}
