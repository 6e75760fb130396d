using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Detail records are always empty for now, because BuildMediaModel returns null. The lookup
    /// list comes from the data service.
    /// </summary>
    [DisplayName("Media Record Datasource")]
    [HighlightedClass]
    // A data component that exposes a Media Record ("root") collection 
    public class MediaItemDataSource : BaseFenvalixDataSource
    {
        // allow defined data sources to include/exclude data source details, unless otherwise specified by TemplateGroupCode
        private bool showMediaLinks;
        private bool showSubjects;


        // Present the full list of selected record details using meaningful column and subject detail naming
        [DisplayName("Media Record")]
        [HighlightedMember]
        public IEnumerable<RptRootMedia> GetDetailRecords(long[] selectedRecords)
        {
            if (selectedRecords != null)
                foreach (var recordID in selectedRecords)
                {
                    // Null models are skipped, which with the current builder means every record.
                    var mediaItem = BuildMediaModel(recordID);
                    if (mediaItem != null)
                        yield return mediaItem;
                }
        }

        [DisplayName("Media Lookup Listt")]
        [HighlightedMember]
        public IEnumerable<MediaListItemModel> GetLookupList()
        {
            var retVal = new ObservableCollection<MediaListItemModel>();
            // An empty collection is returned if the data service is missing or the database is
            // not ready.
            if (_DataService != null && _DataService.FenvalixDBReady())
            {
                retVal = _DataService.GetReportMediaListItems();
            }
            return retVal;
        }


        // default constructor is needed for using this data source
        public MediaItemDataSource()
        {
            // This uses the same template group code as ExternalFileDataSource.
            TemplateGroupCode = Constants.OTHER_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.MediaItem;

            showMediaLinks = false;
            showSubjects = false;
        }


        //  constructor used in report, controlling dataset columns with Fields that have absolute values
        [HighlightedMember]
        public MediaItemDataSource(bool showMediaLinks, bool showSubjects)
        {
            TemplateGroupCode = Constants.OTHER_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.MediaItem;
            this.showMediaLinks = showMediaLinks;
            this.showSubjects = showSubjects;
        }


        /// <summary>
        /// This always returns null.
        /// </summary>
        public RptRootMedia BuildMediaModel(long mediaID)
        {
            return null;
        }
    }
}
