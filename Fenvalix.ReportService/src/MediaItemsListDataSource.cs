/*
 * Supplies the media list report. GetRecordsList reloads the media items from the data service on
 * every enumeration and sets each item's DisplayLevel from the ApplyFilter flag, which the
 * constructor copies from ReportService.Instance.ReportDataSpec when a spec is present.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.DataService;

namespace Fenvalix.ReportService
{
    [DisplayName("Media List Datasource")]
    [HighlightedClass]
    public class MediaItemsListDataSource : BaseFenvalixDataSource
    {
        /// <summary>
        /// The data service's list replaces this on each enumeration, so the initial empty
        /// collection only matters when _DataService is null.
        /// </summary>
        ObservableCollection<MediaListItemModel> MediaItemsList = new ObservableCollection<MediaListItemModel>();
        bool _ApplyFiltering = false;
        bool _UseFullList = true;


        [DisplayName("Media Items List")]
        [HighlightedMember]
        public IEnumerable<MediaListItemModel> GetRecordsList()
        {
            if (_DataService != null)
            {
                MediaItemsList = _DataService.GetReportMediaListItems();
            }
            foreach (var planRec in MediaItemsList)
            {
                // With filtering on, every row gets DETAIL_1, and otherwise ALLCONTENT_2. The item
                // objects are changed in place before they are yielded.
                if (_ApplyFiltering == true)
                {
                    planRec.DisplayLevel = (int)ReportDisplayLevels.DETAIL_1;
                    yield return planRec;
                }
                else
                {
                    planRec.DisplayLevel = (int)ReportDisplayLevels.ALLCONTENT_2;
                    yield return planRec;
                }
            }
        }


        public MediaItemsListDataSource() : base()
        {
            TemplateGroupCode = Constants.MEDIA_LIST_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.MediaList;

            // Without a spec, the field defaults stay in place: no filtering and the full list.
            // The spec is not read again after construction.
            if (ReportService.Instance.ReportDataSpec != null)
            {
                _ApplyFiltering = ReportService.Instance.ReportDataSpec.ApplyFilter;
                _UseFullList = ReportService.Instance.ReportDataSpec.ForceAllRecords;
            }
            MediaItemsList = new ObservableCollection<MediaListItemModel>();
        }

    }
}
