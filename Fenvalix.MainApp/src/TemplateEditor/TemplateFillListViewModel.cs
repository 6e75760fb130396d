/*
 * View model for the fill list. It loads the ungrouped template navigation items once, at
 * construction. It keeps the selected item and two include flags, and OKFill sends them as a
 * FillTemplateFieldsMessage through Messenger.Default. OKFill is enabled only while an item is
 * selected.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System.Collections.Generic;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class TemplateFillListViewModel: ViewModelBase
    {
        public DelegateCommand OKFill { get; set; }
        List<NavTreeModel> _ungroupedTemplateNavItems;
        public List<NavTreeModel> TemplatesList { get { return _ungroupedTemplateNavItems; } }
        IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        public TemplateFillListViewModel(IDataService dataService, IFenvalixDialogService dialogService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            // The cast requires the data service to return a List<NavTreeModel>.
            _ungroupedTemplateNavItems = (List<NavTreeModel>)_DataService.GetTemplateNavTreeItems(false);
            OKFill = new DelegateCommand(ExecuteOKFill, CanExecuteOKFill);
        }

        NavTreeModel _selectedItem;
        public object SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                // Any non-null value must be a NavTreeModel, or the cast throws. Null is accepted
                // and disables OKFill.
                _selectedItem = (NavTreeModel)value;
                RaisePropertyChanged("SelectedItem");
                // Without this, a button bound to OKFill would not re-check CanExecuteOKFill when
                // the selection changes.
                OKFill.RaiseCanExecuteChanged();
            }
        }
        bool _inclDocument;
        public bool IncludeDocument 
        { 
            get { return _inclDocument; }
            set
            {
                SetValue(ref _inclDocument, value, "IncludeDocument");
            }
        }
        bool _inclDetails;
        public bool IncludeDetails
        {
            get { return _inclDetails; }
            set
            {
                SetValue(ref _inclDetails, value, "IncludeDetails");
            }
        }
        private void ExecuteOKFill()
        {
            // _selectedItem is not checked here; the CanExecuteOKFill guard is what keeps it
            // non-null.
            FillTemplateFieldsMessage msg = new FillTemplateFieldsMessage() { SourceItemID = _selectedItem.ItemID, IncludeDocuments = _inclDocument, IncludeDetails=_inclDetails};
            Messenger.Default.Send<FillTemplateFieldsMessage>(msg);
        }
        private bool CanExecuteOKFill()
        {
            if (_selectedItem != null)
                return true;
            return false;
        }

    }
}
