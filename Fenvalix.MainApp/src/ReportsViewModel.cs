/*
 * Supplies the reports screen's behaviour on top of the generic NavigatedViewModel, which provides
 * the grid list, selections, the selected tree item and the base item commands. This class adds
 * report-specific data calls through the data service, plus import, export, reload and save
 * commands backed by the report service. It also builds context menus whose entries depend on the
 * config service's CanEditReports permission checks. Record editing and report runs are requested
 * by sending messages through the shared Messenger. A dictionary of per-group "filter active"
 * flags is updated from filter-activity messages and read when a report is run.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using Fenvalix.DataService;
using Fenvalix.Common;
using Fenvalix.ReportService;

namespace Fenvalix.MainApp
{
    public class ReportsViewModel : NavigatedViewModel<ReportsListItemModel>, INavigatedViewModel
    {
        #region Fields

        /// <summary>
        /// Keyed by list-report template group code, with a flag saying whether a filter is active.
        /// The constructor seeds every key with false, UpdateFilterActivity writes the flags and
        /// RunReportItem reads them.
        /// </summary>
        private Dictionary<long, bool> _filterActiveDict = new Dictionary<long, bool>();
        private bool _showNewButton;

        #endregion

        #region Properties

        public DelegateCommand ExportReportCommand { get; set; }
        public DelegateCommand ImportReportCommand { get; set; }
        public DelegateCommand ReloadReportCommand { get; set; }
        public DelegateCommand SaveReportsCommand { get; set; }
        public DelegateCommand UpdateReportsCommand { get; set; }

        public bool ShowNewButton
        {
            get { return _showNewButton; }
            set
            {
                _showNewButton = value;
                // Raises change notification so the bound New button visibility refreshes.
                this.RaisePropertiesChanged("ShowNewButton");
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The constructor sets the screen type, navigation class and title, hides the toolbar and
        /// creates the report commands. ShowNewButton is evaluated only once, here, from the
        /// permission check.
        /// </summary>
        public ReportsViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService) : base(dataService, dialogService, configService, mediaService, reportService)
        {
            _ThisViewDataType = EClzScreenTypes.Reports;
            this.NavClass = ENavigation_Class.ncReport;
            this.NavTreeTitle = "Reports";
            this.ShowToolBar = false;
            ImportReportCommand = new DelegateCommand(ExecuteImportReport, CanImportReport);
            ExportReportCommand = new DelegateCommand(ExecuteExportReport, CanExportReport);
            ReloadReportCommand = new DelegateCommand(ExecuteReloadReport, CanReloadReport);
            SaveReportsCommand = new DelegateCommand(ExecuteESaveReports, CanSaveReports);
            UpdateReportsCommand = new DelegateCommand(ExecuteUpdateReports, CanUpdateReports);

            // Dictionary.Add throws if two of these constants share a value, so every seeded group
            // code must be distinct.
            _filterActiveDict.Add(Constants.INFOREC_LIST_REPORTS_GROUP, false);
            _filterActiveDict.Add(Constants.REPOS_LIST_REPORTS_GROUP, false);
            _filterActiveDict.Add(Constants.SOURCE_LIST_REPORTS_GROUP, false);
            _filterActiveDict.Add(Constants.PEOPLE_GROUP, false);
            _filterActiveDict.Add(Constants.BUSINESSES_GROUP, false);
            _filterActiveDict.Add(Constants.BUILDINGS_GROUP, false);
            _filterActiveDict.Add(Constants.SHIPS_GROUP, false);
            _filterActiveDict.Add(Constants.ARTIFACTS_GROUP, false);
            _filterActiveDict.Add(Constants.PROJECT_LIST_REPORTS_GROUP, false);
            _filterActiveDict.Add(Constants.OBJECTIVE_LIST_REPORTS_GROUP, false);
            _filterActiveDict.Add(Constants.TASK_LIST_REPORTS_GROUP, false);

            this.ShowNewButton = _ConfigService.CanEditReports(false);
        }

        #endregion

        #region Command Logic

        /// <summary>
        /// Uses the selection collection that matches the current list type: grid rows or tree
        /// (composite) items. It needs at least one selected item and no editor open; any other
        /// list type disables export.
        /// </summary>
        private bool CanExportReport()
        {
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    return this.SelectedGridItems != null && this.SelectedGridItems.Count > 0 && _EditorInUse == false;                    
                case EListControlTypes.Tree:
                    return this.SelectedCompItems != null && this.SelectedCompItems.Count > 0 && _EditorInUse == false;                    
                default: return false;
            }
        }

        private void ExecuteExportReport()
        {
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    _ReportService.ExportReports(this.SelectedGridItems, "");
                    break;
                case EListControlTypes.Tree:
                    _ReportService.ExportReports(this.SelectedCompItems, "");
                    break;
                default:  break;
            }
        }


        private bool CanImportReport()
        {
            return true;
        }

        private void ExecuteImportReport()
        {
            _ReportService.ImportReport(-1);
            // Importing is followed by a full refresh so the imported report appears in the list.
            RefreshDisplay(true);
        }


        /// <summary>
        /// Enabled only with exactly one grid row selected, because ExecuteReloadReport reads that
        /// single row through SelectedGridItem.
        /// </summary>
        private bool CanReloadReport()
        {
            return (this.SelectedGridItems != null && this.SelectedGridItems.Count == 1);
        }

        private void ExecuteReloadReport()
        {
            // Passes the selected row's ID to ImportReport, then refreshes the list.
            _ReportService.ImportReport(SelectedGridItem.ID);
            RefreshDisplay(true);
        }

        private bool CanSaveReports()
        {
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    return this.SelectedGridItems != null && this.SelectedGridItems.Count > 0 && _EditorInUse == false;
                case EListControlTypes.Tree:
                    return this.SelectedCompItems != null && this.SelectedCompItems.Count > 0 && _EditorInUse == false;
                default: return false;
            }
        }

        private void ExecuteESaveReports()
        {
            // The target is a "Reports" folder under the program data path; it is created when
            // missing before the selected reports are exported into it.
            var appDir = System.IO.Path.Combine(SystemInfo.FenvalixProgDataPath(true), "Reports");
            if (!System.IO.Directory.Exists(appDir)) System.IO.Directory.CreateDirectory(appDir);

            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    _ReportService.ExportReports(this.SelectedGridItems, appDir);
                    break;
                case EListControlTypes.Tree:
                    _ReportService.ExportReports(this.SelectedCompItems, appDir);
                    break;
                default: break;
            }
        }

        /// <summary>
        /// Uses the same single-row rule as reload, even though ExecuteUpdateReports reads no
        /// selection.
        /// </summary>
        private bool CanUpdateReports()
        {
            return (this.SelectedGridItems != null && this.SelectedGridItems.Count == 1); 
        }

        private void ExecuteUpdateReports()
        {
            _ReportService.ImportReport(0);
            RefreshDisplay(true);
        }
        #endregion

        #region Public Methods/Funtions
        /// <summary>
        /// Adds the import and export commands to the base command re-query, so their enabled state
        /// follows selection and editor changes.
        /// </summary>
        public override void InvalidateCommands()
        {
            base.InvalidateCommands();
            this.ImportReportCommand.RaiseCanExecuteChanged();
            this.ExportReportCommand.RaiseCanExecuteChanged();
        }
        #endregion

        #region Abstract overrides
        protected override void MsgMonitor(string msg)
        {
            // The base class handles the message first. Only the refresh request triggers further
            // work here; the closing and DB-open messages return with nothing more to do.
            base.MsgMonitor(msg);
            if (msg == "REFRESH THE REPORTS LIST")
            {
                this.RefreshDisplay(false);
                return;
            }
            if (msg == "APPLICATION CLOSING")
            {
                return;
            }
            if (msg == "DB OPEN")
            {
                return;
            }
        }

        protected override void SetupSupportedViews()
        {
            // Registers the single grid view. ReportsView matches NavigateMessage against this
            // ViewType and the "ReportGridView" display name when it swaps its frame content.
            this.SupportedViews.Add(new ViewVM() { View = (System.Windows.Controls.UserControl)new MainGridView(), ViewDisplay = "ReportGridView", ViewType = typeof(MainGridView), ViewModelType = typeof(ReportsViewModel) });
        }

        protected override void SetContextMenuItems()
        {
            if (this.SupportedViews.Count > 0)
            {
                // The grid control's own right-click menu only gets the column items, while
                // ContextMenuItems is rebuilt from scratch on each call.
                var grid = (MainGridView)this.SupportedViews[0].View;
                grid.ContextMenu = this.GetCtrlContextMenuItems();
                this.ContextMenuItems = new List<ContextMenuItem>();

                // "Generate Report" is always offered. Editing, deleting, exporting, importing and
                // reloading are added only when CanEditReports(false) allows them.
                this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Generate Report", Command = RunReportCommand, Gesture = "Ctrl+R", GestureKey = System.Windows.Input.Key.R, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });

                // only Allow these options if the individual is allowed to edit these options
                if (_ConfigService.CanEditReports(false))
                {
                    this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Edit Report", Command = EditItemCommand, Gesture = "Ctrl+E", GestureKey = System.Windows.Input.Key.E, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                    this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Delete Report(s)", Command = DeleteItemCommand, Gesture = "Delete", GestureKey = System.Windows.Input.Key.Delete, GestureModifiers = System.Windows.Input.ModifierKeys.None, IsSeparator = false, IsCheckable = false });
                    this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export Report", Command = ExportReportCommand, Gesture = "Ctrl+X", GestureKey = System.Windows.Input.Key.X, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                    this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Import Report(s)", Command = ImportReportCommand, Gesture = "Ctrl+I", GestureKey = System.Windows.Input.Key.I, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                    this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Reload (Import) Report(s)", Command = ReloadReportCommand, Gesture = "Ctrl+J", GestureKey = System.Windows.Input.Key.J, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                    // The two bulk entries additionally require CanEditReports(true).
                    if (_ConfigService.CanEditReports(true))
                    {
                        this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export All Reports By Name", Command = this.SaveReportsCommand, Gesture = "F5", GestureKey = System.Windows.Input.Key.F5, GestureModifiers = System.Windows.Input.ModifierKeys.None, IsSeparator = false, IsCheckable = false });
                        this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Reload (ALL) Report(s) By Name", Command = this.UpdateReportsCommand, Gesture = "F6", GestureKey = System.Windows.Input.Key.F6, GestureModifiers = System.Windows.Input.ModifierKeys.None, IsSeparator = false, IsCheckable = false });
                    }
                }
                // The separator and the column options follow, whatever the permissions.
                this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable = false });
                this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Choose Columns to display", Command = ChooseColumnsCommand, Gesture = "Ctrl+L", GestureKey = System.Windows.Input.Key.L, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                this.ContextMenuItems.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All columns", Command = BestFitColumnsCommand, Gesture = "Ctrl+F", GestureKey = System.Windows.Input.Key.F, GestureModifiers = System.Windows.Input.ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
            }
            // Index 1 is cast to CompositeView only if a second view was registered;
            // SetupSupportedViews here registers one.
            if (this.SupportedViews.Count > 1)
            {
                ((CompositeView)this.SupportedViews[1].View).ContextMenu = this.GetCtrlContextMenuItems();
            }
        }

        /// <summary>
        /// Builds a new menu on each call, so each control that receives one gets its own instance.
        /// </summary>
        public ContextMenu GetCtrlContextMenuItems()
        {
            //Create the new context menu
            var menu = new ContextMenu()
            {
                Items =
                {
                    new MenuItem() {Header = "Choose Columns to display", Command = ChooseColumnsCommand},
                    new MenuItem() {Header = "Apply Best Fit - All columns", Command = BestFitColumnsCommand},
                }
            };
            return menu;
        }

        protected override ObservableCollection<ReportsListItemModel> GetGridList()
        {
            return _DataService.GetReportGridList();
        }

        protected override void RefreshDataList()
        {
            // Reloads for the current list type and the selected tree group, so _SelectedTreeItem
            // must be set. GridItemsSet is then re-announced so bound views rebind, and the busy
            // indicator is cleared.
            _DataService.RefreshReportsList(_CurrentListType, _SelectedTreeItem.ItemID);
            this.InvalidateCommands();
            this.RaisePropertyChanged("GridItemsSet");
            this.SetBusyIndicator(false, true, "Loading Data...");
        }




        protected override void AddNewItem()
        {
            var cz = EOverlayScreenType.Report;
            // A null RecordID together with IsNewItem marks a new record. The selected tree
            // group's ItemID is sent as RecordType.
            Messenger.Default.Send(new EditRecordRequestMessage
            {
                RecordClass = cz,
                RecordID = null,
                ProjectID = 0,
                SourceID = 0,
                ResearchObjectiveID = 0,
                RecordType = _SelectedTreeItem.ItemID,
                IsNewItem = true
            }); 
        }

        protected override void EditExistingItem()
        {
            var cz = EOverlayScreenType.Report;
            // Only the grid list type sends an edit request, and only when a row is selected. Any
            // other list type does nothing.
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (this.SelectedGridItem != null)
                    {  
                        Messenger.Default.Send(new EditRecordRequestMessage
                        {
                            RecordClass = cz,
                            RecordID = this.SelectedGridItem.ID,
                            ProjectID = 0,
                            SourceID = 0,
                            ResearchObjectiveID = 0,
                            RecordType = _SelectedTreeItem.ItemID,
                            IsNewItem = false
                        });
                    }
                    break;
                    
                default:
                    break;
            }

        }


        /// <summary>
        /// Grid and tree items are both cast to the report model; a null or non-report item is
        /// ignored.
        /// </summary>
        protected override void DeleteItem(object item, int totalCount)
        {
            if (item == null) return;
            ReportsListItemModel cm = null;
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    cm = item as ReportsListItemModel;
                    break;
                case EListControlTypes.Tree:
                    cm = item as ReportsListItemModel; 
                    break;
                default:
                    break;
            }

            if (cm == null) return;

            // The permission check receives the report's Standard flag. The deletion is recorded
            // as an activity before the report is deleted.
            if (this._ConfigService.CanEditReports(cm.Standard))
            {
                this._DataService.AddActivity(EActivityAction.Deleted, cm, 0);
                this._DataService.DeleteReport(cm.ID);
            }
        }

        protected override void RunReportItem()
        {
            bool filteractive = false;
            // Subject-list reports look up their flag by SpecialTemplateGroup, while all other
            // reports use their own template group code. A group with no key leaves the filter
            // off. For example, a subject-list report whose special group is PEOPLE_GROUP uses the
            // flag last set by a subject filter message for people. SelectedGridItem must not be
            // null here.
            if (this.SelectedGridItem.TEMPLATEGROUPCODE == Constants.SUBJECT_LIST_REPORTS_GROUP)
            {
                if (_filterActiveDict.ContainsKey(this.SelectedGridItem.SpecialTemplateGroup))
                {
                    filteractive = _filterActiveDict[this.SelectedGridItem.SpecialTemplateGroup];
                }
            }
            else if (_filterActiveDict.ContainsKey(this.SelectedGridItem.TEMPLATEGROUPCODE))
                filteractive = _filterActiveDict[this.SelectedGridItem.TEMPLATEGROUPCODE];

            


            // The run is requested through the messenger with all records forced, selections
            // enabled and no preselected records. Only the filter flag varies between runs.
            Messenger.Default.Send(new RunReportMessage
            {
                ForceAllRecords = true,
                ReportID = this.SelectedGridItem.ID,
                EnableSelections = true,
                ReportType = this.SelectedGridItem.ReportType,
                ReportTemplateGroup = this.SelectedGridItem.TEMPLATEGROUPCODE,
                SpecialTemplateGroup = this.SelectedGridItem.SpecialTemplateGroup,
                RecordSelections = null,
                ApplyFilter = filteractive
            });
            
        }

        /// <summary>
        /// Maps a filter message from a record screen's group to the matching list-report key;
        /// group codes not listed here change nothing.
        /// </summary>
        protected override void UpdateFilterActivity(FilterActivityMessage message)
        {
            switch (message.ReportTemplateGroupCode)
            {
                case Constants.PROJECT_REPORTS_GROUP:
                    // Project, objective and task filters are mutually exclusive. For example, an
                    // OBJECTIVE_REPORTS_GROUP message with FilterActive true leaves objective true
                    // and project and task false.
                    _filterActiveDict[Constants.OBJECTIVE_LIST_REPORTS_GROUP] = false;
                    _filterActiveDict[Constants.TASK_LIST_REPORTS_GROUP] = false;
                    _filterActiveDict[Constants.PROJECT_LIST_REPORTS_GROUP] = message.FilterActive;
                    break;
                case Constants.OBJECTIVE_REPORTS_GROUP:
                    _filterActiveDict[Constants.PROJECT_LIST_REPORTS_GROUP] = false;
                    _filterActiveDict[Constants.TASK_LIST_REPORTS_GROUP] = false;
                    _filterActiveDict[Constants.OBJECTIVE_LIST_REPORTS_GROUP] = message.FilterActive;
                    break;
                case Constants.TASK_REPORTS_GROUP:
                    _filterActiveDict[Constants.PROJECT_LIST_REPORTS_GROUP] = false;
                    _filterActiveDict[Constants.OBJECTIVE_LIST_REPORTS_GROUP] = false;
                    _filterActiveDict[Constants.TASK_LIST_REPORTS_GROUP] = message.FilterActive;
                    break;
                case Constants.INFOREC_REPORTS_GROUP:
                    _filterActiveDict[Constants.INFOREC_LIST_REPORTS_GROUP] = message.FilterActive;
                    break;
                case Constants.SOURCE_REPORTS_GROUP:
                    _filterActiveDict[Constants.SOURCE_LIST_REPORTS_GROUP] = message.FilterActive;
                    break;
                case Constants.REPOS_REPORTS_GROUP:
                    _filterActiveDict[Constants.REPOS_LIST_REPORTS_GROUP] = message.FilterActive;
                    break;
                case Constants.SUBJECT_REPORTS_GROUP:
                    // All five subject flags are cleared first, so at most one stays set. An
                    // unrecognised special group leaves all five false.
                    _filterActiveDict[Constants.PEOPLE_GROUP] = false;
                    _filterActiveDict[Constants.BUSINESSES_GROUP] = false;
                    _filterActiveDict[Constants.BUILDINGS_GROUP] = false;
                    _filterActiveDict[Constants.SHIPS_GROUP] = false;
                    _filterActiveDict[Constants.ARTIFACTS_GROUP] = false;
                    switch(message.SpecialTemplateGroup)
                    {
                        case Constants.PEOPLE_GROUP:
                            _filterActiveDict[Constants.PEOPLE_GROUP] = message.FilterActive;
                            break;
                        case Constants.BUSINESSES_GROUP:
                            _filterActiveDict[Constants.BUSINESSES_GROUP] = message.FilterActive;
                            break;
                        case Constants.BUILDINGS_GROUP:
                            _filterActiveDict[Constants.BUILDINGS_GROUP] = message.FilterActive;
                            break;
                        case Constants.SHIPS_GROUP:
                            _filterActiveDict[Constants.SHIPS_GROUP] = message.FilterActive;
                            break;
                        case Constants.ARTIFACTS_GROUP:
                            _filterActiveDict[Constants.ARTIFACTS_GROUP] = message.FilterActive;
                            break;
                        default:
                            break;
                    }
                    break;
                default:
                    break;
            }
        }

        #endregion

        #region Event Handling and ItemSelection
        protected override void OnActionRequest(object sender, EventParamArgs e)
        {
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    // Grid and tree behave the same. The alternate action opens the editor when
                    // editing is allowed and otherwise falls back to displaying the report; the
                    // plain action only displays.
                    if (e.AlternateAction)
                    {
                        if (CanExecuteEditItem()) ExecuteEditItem();
                        else if (CanExecuteDisplayReport()) ExecuteDisplayReport();
                    }
                    else
                    {
                        if (CanExecuteDisplayReport()) ExecuteDisplayReport();
                    }
                    break;
                case EListControlTypes.Tree:
                    if (e.AlternateAction)
                    {
                        if (CanExecuteEditItem()) ExecuteEditItem();
                        else if (CanExecuteDisplayReport()) ExecuteDisplayReport();
                    }
                    else
                    {
                        if (CanExecuteDisplayReport()) ExecuteDisplayReport();
                    }
                    break;
                default:
                    break;
            }
        }
        #endregion

        #region BaseViewModel Overrides

        protected override bool CanExecuteNewItem()
        {
            // Without report-edit permission nothing can be created, whatever the list type.
            if (!_ConfigService.CanEditReports(false)) return false;

            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (this._SelectedTreeItem != null && this._EditorInUse == false)
                    {
                        // In grid mode with a group selected and no editor open, creation is
                        // allowed only in a leaf group (no subgroups) other than
                        // ALL_REPORTS_GROUP. In every other case the base class decides.
                        return _SelectedTreeItem.ItemID != Constants.ALL_REPORTS_GROUP && (this._SelectedTreeItem.SubGroups == null || this._SelectedTreeItem.SubGroups.Count == 0) && _ConfigService.CanEditReports(false);
                    }
                    return base.CanExecuteNewItem();
                default:
                    return base.CanExecuteNewItem();
            }
        }

        protected override bool CanExecuteEditItem()
        {
            // Editing and deleting are both gated by the same permission before the base rules
            // apply.
            if (!_ConfigService.CanEditReports(false)) return false;
            
            return base.CanExecuteEditItem();
        }

        protected override bool CanDeleteItem()
        {
            if (!_ConfigService.CanEditReports(false)) return false;
            return base.CanDeleteItem();
        }



        protected override MainGridSettings GetDefaultCompositeColumnSettings()
        {
            var columnSettings = new List<MainGridColumnSettings>();
            var sortDesc = new List<GridSortSettings>();
            // Composite views start with no preset columns or sort order.
            return new MainGridSettings() { Columns = columnSettings, SortDescriptions = sortDesc };
        }
        private void ClearSubGroup(NavTreeModel ntm)
        {
            bool subgroup_is_other_than_container = false;
            // A child that has its own children sets the flag before the recursion prunes it. For
            // example, if A has a leaf B and a child C whose only child is the leaf D, C's list is
            // cleared but A keeps both B and C.
            foreach(NavTreeModel item in ntm.SubGroups)
            {
                if (item.SubGroups != null && item.SubGroups.Count > 0)
                {
                    subgroup_is_other_than_container = true;
                    ClearSubGroup(item);
                }
            }
            if (!subgroup_is_other_than_container)
            {
                // Cleared only when every child is a leaf. The clearing happens after the loop, so
                // the collection being enumerated is never modified.
                ntm.SubGroups.Clear();
            }
        }
        protected override bool ShowItem(NavTreeModel ntm)
        {
            // For users without edit permission, leaf-only subgroup lists are pruned before
            // visibility is returned. The Show value itself is returned unchanged in both
            // branches.
            if (!_ConfigService.CanEditReports(false))
            {
                // clear visible subgroup if all subgroups are nav folder types
                if (ntm.SubGroups != null) ClearSubGroup(ntm);
                return ntm.Show;
            }
            else
                return ntm.Show;
        }
        #endregion

        #region BaseModel Overrides
        protected override long GetIDNumber(object o)
        {
            if (o == null) return -1;
            // Returns the report's ReportCode rather than its ID; null yields -1.
            return (o as ReportsListItemModel).ReportCode;
        }

        public override int GetListIndex(object o)
        {
            // A linear scan by ID; the first match wins, and -1 means the item is not in
            // GridItemsSet.
            for (int i = 0; i < this.GridItemsSet.Count; i++)
            {
                if (this.GridItemsSet[i].ID == ((ReportsListItemModel)o).ID)
                    return i;
            }
            return -1;
        }
        #endregion
    }
}
