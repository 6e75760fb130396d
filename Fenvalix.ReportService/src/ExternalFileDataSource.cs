using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// The lookup list works. Detail records always come out empty, because the builder returns
    /// null and null models are skipped.
    /// </summary>
    [DisplayName("External File Record Datasource")]
    [HighlightedClass]
    // A data component that exposes an External File Record ("root") collection 
    public class ExternalFileDataSource : BaseFenvalixDataSource
    {
        // allow defined data sources to include/exclude data source details, unless otherwise specified by TemplateGroupCode
        private bool showLinks;


        // Present the full list of selected record details using meaningful column and subject detail naming
        [DisplayName("External Files")]
        [HighlightedMember]
        public IEnumerable<RptRootExternalFile> GetDetailRecords(long[] selectedRecords)
        {
            if (selectedRecords != null)
                foreach (var recordID in selectedRecords)
                {
                    // Every null model is dropped, so this currently yields nothing.
                    var mediaItem = BuildExternalFileModel(recordID);
                    if (mediaItem != null)
                        yield return mediaItem;
                }
        }

        [DisplayName("External File Lookup Listt")]
        [HighlightedMember]
        public IEnumerable<ExtFileListItemModel> GetLookupList()
        {
            var retVal = new ObservableCollection<ExtFileListItemModel>();
            // The empty collection is returned when the data service is missing or the database is
            // not ready.
            if (_DataService != null && _DataService.FenvalixDBReady())
            {
                retVal = _DataService.GetReportExtFileListItems();
            }
            return retVal;
        }


        // default constructor is needed for using this data source
        public ExternalFileDataSource()
        {
            TemplateGroupCode = Constants.OTHER_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.ExternalFile;
        }


        //  constructor used in report, controlling dataset columns with Fields that have absolute values
        public ExternalFileDataSource(bool showLinks)
        {
            TemplateGroupCode = Constants.OTHER_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.ExternalFile;
            this.showLinks = showLinks;
        }


        /// <summary>
        /// This always returns null.
        /// </summary>
        public RptRootExternalFile BuildExternalFileModel(long extFileID)
        {
            return null;
        }
    }
}
