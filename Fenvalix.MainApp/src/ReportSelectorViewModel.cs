/*
 * Holds the list of reports offered for selection and the selected report, and raises a change
 * notification when either one is replaced. Initialize empties the current list and selection,
 * then reloads the list from the data service for a report type and two template group IDs. The
 * services are passed in through the constructor and kept in read-only fields.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using System.Collections.ObjectModel;


namespace Fenvalix.MainApp
{
    public class ReportSelectorViewModel : FenvalixPanelViewModel
    {
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IReportService _ReportService;

        ReportsListItemModel _selectedItem = null;
        public ObservableCollection<ReportsListItemModel> ReportItemsSet
        {
            get { return _listItems; }
            set
            {
                _listItems = value;
                base.RaisePropertyChanged("ReportItemsSet");
            }
        }
        ObservableCollection<ReportsListItemModel> _listItems;
        public ReportsListItemModel SelectedReportItem
        {
            get { return _selectedItem; }
            set {  _selectedItem = value; base.RaisePropertyChanged("SelectedReportItem"); }
        }

        public ReportSelectorViewModel(IDataService dataService,
                                       IFenvalixDialogService dialogService,
                                       IConfigService configService,
                                       IReportService reportService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _ReportService = reportService;
        }


        /// <summary>
        /// The old collection is cleared before it is dropped, so any view still bound to it shows
        /// it empty.
        /// </summary>
        public void Initialize(long reportTemplateGroup, long specialTemplateGroup, EReportTypes reportType)
        {   if(_listItems != null)
            {   _listItems.Clear();
                ReportItemsSet = null;
            }
            SelectedReportItem = null;

            // ListAllReports takes the special template group before the report template group,
            // the reverse of this method's parameter order.
            ReportItemsSet = _DataService.ListAllReports(reportType, specialTemplateGroup, reportTemplateGroup);
        }
    }
}
