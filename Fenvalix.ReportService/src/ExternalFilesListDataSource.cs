/*
 * Supplies the external file list report. Each enumeration of GetRecordsList asks the data service
 * for a fresh list of file items and sets every item's DisplayLevel from the ApplyFilter flag,
 * which the constructor copied from ReportService.Instance.ReportDataSpec.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.DataService;

namespace Fenvalix.ReportService
{
    [DisplayName("External File List Datasource")]
    [HighlightedClass]
    public class ExternalFilesListDataSource : BaseFenvalixDataSource
    {
        /// <summary>
        /// The data service's list replaces this on each enumeration, so the initial empty
        /// collection is only enumerated when _DataService is null; the report then gets no rows.
        /// </summary>
        ObservableCollection<ExtFileListItemModel> ExternalFileList = new ObservableCollection<ExtFileListItemModel>();
        bool _ApplyFiltering = false;
        bool _UseFullList = true;


        [DisplayName("External Files List")]
        [HighlightedMember]
        public IEnumerable<ExtFileListItemModel> GetRecordsList()
        {
            if (_DataService != null)
            {
                ExternalFileList = _DataService.GetReportExtFileListItems();
            }
            foreach (var planRec in ExternalFileList)
            {
                // With filtering on, every row gets DETAIL_1, and otherwise ALLCONTENT_2. The
                // items from the data service are changed in place before they are yielded.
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


        public ExternalFilesListDataSource() : base()
        {
            TemplateGroupCode = Constants.EXTFILES_LIST_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.ExternalFiles;

            if (ReportService.Instance.ReportDataSpec != null)
            {
                // The spec is read only here, so a spec set or changed after construction does not
                // affect this instance.
                _ApplyFiltering = ReportService.Instance.ReportDataSpec.ApplyFilter;
                _UseFullList = ReportService.Instance.ReportDataSpec.ForceAllRecords;
            }
            ExternalFileList = new ObservableCollection<ExtFileListItemModel>();
        }

    }
}
