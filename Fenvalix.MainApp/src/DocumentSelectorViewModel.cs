/*
 * Lets the user pick documents from one record-type group and hand them to a document editor for
 * linking. Setting SubjTabType drives everything: it picks the navigation tree node, triggers view
 * navigation and resets the search controls, and RefreshDataList and GetGridList then map the same
 * tab type to a group ID for the data service. ExecuteLinkDocument broadcasts the selection over
 * the DevExpress messenger, and OnActionRequest also closes the hosting dialog. GetGridView must
 * be called to register the grid view before the members that index SupportedViews[0], and Cleanup
 * saves column details before the view is dropped.
 */
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using Messenger = DevExpress.Mvvm.Messenger;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Selector grid for document list items, keyed by DOCUMENTID, reusing the shared navigated
    /// list behaviour of its base class.
    /// </summary>
    public class DocumentSelectorViewModel : NavigatedViewModel<DocListItemModel>, INavigatedViewModel
    {
        #region Properties

        private Window _dialogOwnerWindow;
        /// <summary>
        /// Passes the owner to the dialog service as well, so its dialogs are parented to the
        /// window that hosts this selector.
        /// </summary>
        public Window DialogOwnerWindow
        {
            get { return _dialogOwnerWindow; }
            set 
            { 
                _dialogOwnerWindow = value;
                _DialogService.SetOwnerWindow(_dialogOwnerWindow);
            }
        }

        public DelegateCommand LinkDocumentCommand { get; set; }

        /// <summary>
        /// Set on the first action request so the hosting dialog's result is assigned only once.
        /// </summary>
        private bool _closed;

        /// <summary>
        /// Handed unchanged to receivers of the link message so they can tell which editor asked
        /// for the link.
        /// </summary>
        public EEditorContext EditorContext { get; set; }

        private EChildListTabType _SubjTabType;

        /// <summary>
        /// Tab types with no case here leave _SelectedTreeItem as it was. BAT_List and SourceList
        /// both map to the all-records node.
        /// </summary>
        public EChildListTabType SubjTabType
        {
            get { return _SubjTabType; }
            set 
            {
                _SubjTabType = value;
                switch (_SubjTabType)
                {
                    case EChildListTabType.DocumentsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.GENERIC_LINKS); 
                        break;
                    case EChildListTabType.LinkableDocumentsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.CENSUS_LINKS); 
                        break;
                    case EChildListTabType.WorkspaceDocumentsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.DIRECTORY_LINKS); 
                        break;
                    case EChildListTabType.ActiveDocumentsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.CIVIL_LINKS); 
                        break;
                    case EChildListTabType.TemplateDocumentList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.RELIGIOUS_LINKS);
                        break;
                    case EChildListTabType.CombinedDocumentList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.LAND_LINKS);
                        break;
                    case EChildListTabType.DocumentTemplatesList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.NEWS_LINKS);
                        break;
                    case EChildListTabType.TemplateDocsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.COMMS_LINKS);
                        break;
                    case EChildListTabType.PrecedentDocsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.BUSINESS_LINKS);
                        break;
                    case EChildListTabType.NotePrecedentDocsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.HIST_LINKS);
                        break;
                    case EChildListTabType.NoteTemplateDocsList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.IMAGE_LINKS);
                        break;
                    case EChildListTabType.BAT_List:
                    case EChildListTabType.SourceList:
                        _SelectedTreeItem = FindNavTreeModel(Constants.DOCUMENT_LINKS, Constants.ALLRECORD_LINKS); 
                        break;
                }
                // The tree item has to be resolved before ProcessViewNavigation runs, and the
                // current search text, option and condition are reapplied afterwards.
                _IsTreeItemSelected = _SelectedTreeItem != null;
                ProcessViewNavigation();

                ResetControlsList(_SearchText, _SelectedOptionID, _SelectedConditionID);
            }
        }

        #endregion

        #region Class Lifecycle

        public DocumentSelectorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService)
            : base(dataService, dialogService, configService, mediaService, reportService)
        {
            // Every view setting is assigned before GetNavData(true), which runs last in the
            // constructor.
            _ThisViewDataType = EClzScreenTypes.Information_Records;
            this.NavClass = ENavigation_Class.ncDocument;
            this.NavTreeTitle = "Information Record Types";
            _CurrentListType = EListControlTypes.DoubleClickOpensDocument;
            _TreeColSettings = null;
            _TreeSortSettings = null;
            LinkDocumentCommand = new DelegateCommand(ExecuteLinkDocument, CanExecuteLinkDocument);
            GetNavData(true);
        }

        #endregion

        /// <summary>
        /// The link command is enabled only while at least one grid row is selected.
        /// </summary>
        private bool CanExecuteLinkDocument()
        {
            return SelectedGridItems.Count > 0;
        }

        /// <summary>
        /// Sends the selected items and the editor context through the default messenger, so any
        /// receiver registered for AddLinkDocumentMessage gets the same collection the grid is
        /// using.
        /// </summary>
        private void ExecuteLinkDocument()
        {
            var args = new AddLinkDocumentMessage()
            {
                SelectedGridItems = SelectedGridItems,
                EditorContext = EditorContext
            };

            Messenger.Default.Send(args);
        }

        public override void InvalidateCommands()
        {
            base.InvalidateCommands();
        }

        /// <summary>
        /// The composite toggle command is disabled for this selector.
        /// </summary>
        public override bool CanDoToggleCompositeCommand()
        {
            return false;
        }

        #region Messenger Handlers
        /// <summary>
        /// Copies the filter flag and its tooltip into the properties bound to the filter status
        /// indicator.
        /// </summary>
        private void FilterStatusChange(FilterStatusMessage obj)
        {
            FilterStatusVisibility = obj.FilterSet;
            FilterStatusToolTip = obj.ToolTip;
        }

        #endregion
 
        #region Grid Support methods

        /// <summary>
        /// Loads the list for the current tab type between BeginInit and EndInit on the first view,
        /// then raises GridItemsSet and re-evaluates commands so the link command reflects the new
        /// list.
        /// </summary>
        protected override void RefreshDataList()
        {
            SetBusyIndicator(true, false);
  
            SupportedViews[0].View.BeginInit();
            long listID = 0;
            switch (SubjTabType)
            {
                case EChildListTabType.DocumentsList:
                    listID = Constants.GENERIC_GROUP;
                    break;
                case EChildListTabType.TemplateDocumentList:
                    listID = Constants.RELIGIOUS_RECS_GROUP;
                    break;
                case EChildListTabType.CombinedDocumentList:
                    listID = Constants.LAND_PROP_GROUP;
                    break;
                case EChildListTabType.LinkableDocumentsList:
                    listID = Constants.ALL_CENSUSES;
                    break;
                case EChildListTabType.ActiveDocumentsList:
                    listID = Constants.CIVIL_RECORDS_GROUP;
                    break;
                case EChildListTabType.WorkspaceDocumentsList:
                    listID = Constants.DIRECTORIES_GROUP;
                    break;
                case EChildListTabType.DocumentTemplatesList:
                    listID = Constants.NEWSPAPERS_GROUP;
                    break;
                case EChildListTabType.TemplateDocsList:
                    listID = Constants.CORRESPONDENCE_GROUP;
                    break;
                case EChildListTabType.PrecedentDocsList:
                    listID = Constants.BUSINESSES_GROUP;
                    break;
                case EChildListTabType.NoteTemplateDocsList:
                    listID = Constants.IMAGES_GROUP;
                    break;
                case EChildListTabType.NotePrecedentDocsList:
                    listID = Constants.HISTORICAL_RECS_GROUP;
                    break;
                case EChildListTabType.SourceList:
                    // SourceList and BAT_List share the same literal group ID.
                    listID = 50919782746319187L;
                    break;
                case EChildListTabType.BAT_List:
                    listID = 50919782746319187L;
                    break;
                case EChildListTabType.ClearanceReportsList:
                case EChildListTabType.NotesList:
                case EChildListTabType.Attachments:
                case EChildListTabType.JournalList:
                case EChildListTabType.BlockingOrdersList:
                case EChildListTabType.AddressesList:
                case EChildListTabType.WorkspaceSubjectsList:
                case EChildListTabType.ExportItemList:
                    // These tab types, and any other unlisted type, leave the method here without
                    // loading a list.
                    return;
                default:
                    return;
            }
            // A positive ID loads that single group. A value of zero or less falls back to the
            // consolidated list built from the tab type itself.
            if (listID > 0)
            {
                _listItems = _DataService.BuildDocumentsList(_CurrentListType, listID);
            }
            else
            {
                _listItems = _DataService.BuildConsolidatedDocsList(_CurrentListType, SubjTabType);
            }
            SupportedViews[0].View.EndInit();

            RaisePropertyChanged("GridItemsSet");
            InvalidateCommands();

            SetBusyIndicator(false, false);
        }

        /// <summary>
        /// Each call appends a new view entry, but the first entry is what gets returned.
        /// ClearGridView empties the list, so the next call creates and returns a fresh view.
        /// </summary>
        public MainGridView GetGridView()
        {
            SupportedViews.Add(new ViewVM()
            {
                View = new MainGridView(),
                ViewDisplay = "DocSelectorView",
                ViewType = typeof(MainGridView),
                ViewModelType = typeof(DocumentsViewModel)
            });
            return SupportedViews[0].View as MainGridView;
        }

        /// <summary>
        /// Drops the tree selection as well as the views, so a later SubjTabType assignment has to
        /// resolve the node again.
        /// </summary>
        public void ClearGridView()
        {
            _SelectedTreeItem = null;
            _IsTreeItemSelected = false;
            if (SupportedViews != null && SupportedViews.Count > 0)
            {
                SupportedViews[0] = null;
            }
            SupportedViews?.Clear();
        }

        protected override void SetContextMenuItems()
        {
            ((MainGridView)SupportedViews[0].View).MainGrid.View.RowCellMenuCustomizations.Clear();
            ContextMenuItems = new System.Collections.Generic.List<ContextMenuItem>();
            // The toolbar and group-by entries are checkable and bound by name to ShowToolBar and
            // ShowGroupBy. The column chooser and best-fit entries only run their commands.
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = _toolBarCaption,
                AltCaption = _toolBarAltCaption,
                Command = ShowToolbarCommand,
                IsSeparator = false,
                IsCheckable = true,
                CheckProperty = "ShowToolBar",
            });
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = _groupByCaption,
                AltCaption = _groupByAltCaption,
                Command = ShowGroupByCommand,
                IsSeparator = false,
                IsCheckable = true,
                CheckProperty = "ShowGroupBy",
            });
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = "Choose Columns to display",
                Command = ChooseColumnsCommand,
                IsSeparator = false,
                IsCheckable = false,
            });
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = "Apply Best Fit - All columns",
                Command = BestFitColumnsCommand,
                IsSeparator = false,
                IsCheckable = false,
            });
        }

        protected override void SetupGridColumns()
        {
            if (SupportedViews.Count > 0)
            {
                // When the node has neither custom nor default column settings, the method logs a
                // warning, shows an error dialog and sets up no columns.
                if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) && string.IsNullOrEmpty(_SelectedTreeItem.DefaultGridColumns))
                {
                    LogUtil.Log($"There are no column settings available for template or group type: {_SelectedTreeItem.Caption}.", ELogPriority.Warning);
                    _DialogService.ShowErrorMessage("There are no column settings available for this template or group type.", "Display Error", null);
                    return;
                }
                // Custom settings are rebuilt and stored back on the tree node when none exist or
                // when no column settings are loaded.
                if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) || _GridColSettings.Count == 0)
                {
                    _SelectedTreeItem.CustomGridColumns = UpdateGridColumnSettings();
                }
                MainGridView View = (MainGridView)SupportedViews[0].View;
                if (View != null)
                {
                    // The second argument is true when the data service returns a primary external
                    // ID.
                    View.SetupGridColumns(_GridColSettings, _DataService.GetPrimaryExternalID() !=null, true);
                    if (_GridSortSettings != null)
                    {
                        View.SetupGridSorting(_GridSortSettings);
                    }
                    View.MyScreenType = _ThisViewDataType;
                }
            }
        }

        /// <summary>
        /// Returns the same group lists as RefreshDataList but covers fewer tab types.
        /// DocumentsList, SourceList, BAT_List and every unlisted type return a new empty
        /// collection, and _listItems is left untouched in that case.
        /// </summary>
        protected override System.Collections.ObjectModel.ObservableCollection<DocListItemModel> GetGridList()
        {
            long listID = 0;
            switch (SubjTabType)
            {
                case EChildListTabType.LinkableDocumentsList:
                    listID = Constants.ALL_CENSUSES;
                    break;

                case EChildListTabType.WorkspaceDocumentsList:
                    listID = Constants.DIRECTORIES_GROUP;
                    break;

                case EChildListTabType.ActiveDocumentsList:
                    listID = Constants.CIVIL_RECORDS_GROUP;
                    break;

                case EChildListTabType.TemplateDocumentList:
                    listID = Constants.RELIGIOUS_RECS_GROUP;
                    break;

                case EChildListTabType.CombinedDocumentList:
                    listID = Constants.LAND_PROP_GROUP;
                    break;

                case EChildListTabType.DocumentTemplatesList:
                    listID = Constants.NEWSPAPERS_GROUP;
                    break;

                case EChildListTabType.PrecedentDocsList:
                    listID = Constants.BUSINESSES_GROUP;
                    break;

                case EChildListTabType.NotePrecedentDocsList:
                    listID = Constants.HISTORICAL_RECS_GROUP;
                    break;

                case EChildListTabType.NoteTemplateDocsList:
                    listID = Constants.IMAGES_GROUP;
                    break;

                default:
                    return new System.Collections.ObjectModel.ObservableCollection<DocListItemModel>();
            }
            if (listID > 0)
            {
                _listItems = _DataService.BuildDocumentsList(_CurrentListType, listID);
            }
            else
            {
                _listItems = _DataService.BuildConsolidatedDocsList(_CurrentListType, SubjTabType);
            }
            return _listItems;
        }


        /// <summary>
        /// Linear search by DOCUMENTID instead of reference equality, so a separately loaded copy
        /// of an item still matches. For example, with rows whose IDs are 7, 12 and 30, an item
        /// with ID 12 gives 1, and an unmatched ID gives -1.
        /// </summary>
        public override int GetListIndex(object o)
        {
            for (int i = 0; i < GridItemsSet.Count; i++)
            {
                if (GridItemsSet[i].DOCUMENTID == ((DocListItemModel)o).DOCUMENTID)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// A null item maps to -1. Otherwise the item's DOCUMENTID is returned.
        /// </summary>
        protected override long GetIDNumber(object o)
        {
            if (o == null)
            {
                return -1;
            }
            return ((DocListItemModel)o).DOCUMENTID;
        }

        /// <summary>
        /// Returns empty column and sort lists, so no composite columns or sorts are defined for
        /// this selector.
        /// </summary>
        protected override MainGridSettings GetDefaultCompositeColumnSettings()
        {

            System.Collections.Generic.List<MainGridColumnSettings> gridColumns = new System.Collections.Generic.List<MainGridColumnSettings>();
            System.Collections.Generic.List<GridSortSettings> gridSorts = new System.Collections.Generic.List<GridSortSettings>();

            return new MainGridSettings() {  Columns = gridColumns, SortDescriptions = gridSorts  };
        }

        #endregion

        /// <summary>
        /// Links the current selection and then closes the hosting window with a true dialog
        /// result. The _closed flag keeps a repeated request from assigning DialogResult again.
        /// </summary>
        protected override void OnActionRequest(object sender, EventParamArgs e)
        {
            ExecuteLinkDocument();
            // The window is found from the first registered view, so this depends on GetGridView
            // having been called.
            Window window = Window.GetWindow(SupportedViews[0].View);
            if (!this._closed)
            {
                this._closed = true;
                window.DialogResult = new bool?(true);
            }
        }

        /// <summary>
        /// Column details are saved first, while the grid view still exists, because ClearGridView
        /// later removes it. The list is then cleared and released.
        /// </summary>
        public override void Cleanup()
        {
            SaveColumnDetails();
            UnregisterEvents();
            base.Cleanup();
            ClearGridView();
            if (_listItems != null)
            {
                _listItems.Clear();
                _listItems = null;
            }
        }

    }
}
