/*
 * Drives a navigated list screen: a navigation tree of templates or groups decides what the grid
 * (view 0) and the optional composite or drill-down tree (view 1) show. Selecting an entry runs
 * ProcessViewNavigation and RefreshDisplay, which merge saved and default column layouts, push
 * them into the views and let derived classes load GridItemsSet. Search and filter turn the
 * toolbar or an advanced dialog into parameter lists, test each row through TestParamItem, flag
 * hits and record them in MatchedRows. Coordination with windows and other screens runs through
 * Messenger messages, mostly checked against _ThisViewDataType. Derived classes supply data and
 * item actions through virtual hooks.
 */
using Fenvalix.Common;
using CommonServiceLocator;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Utils;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// T is the row model held in GridItemsSet. Match flags, ClearMatches and BuildMatchedRows only
    /// touch rows when T is BaseListItemModel or one of its subclasses. For any other T those steps
    /// leave the rows alone, and MatchedRows is not filled.
    /// </summary>
    public abstract class NavigatedViewModel<T>: FenvalixPanelViewModel, INavigatedViewModel
    {
        /// <summary>
        /// The five services are stored once by the constructor and never replaced here.
        /// _DataService does most of the work: it supplies the navigation tree, child records for
        /// tree expansion, sort-date conversion and the current external file ID. The HasValue of
        /// that ID is passed to every layout capture.
        /// </summary>
        protected Fenvalix.DataService.IDataService _DataService;
        protected IFenvalixDialogService _DialogService;
        protected IConfigService _ConfigService;
        protected IMediaService _MediaService;
        protected ReportService.IReportService _ReportService;

        /// <summary>
        /// Derived classes supply the composite-view default layout. UpdateCompositeColumns merges
        /// it with the item's saved composite layout: defaults with Width above 0 are added or
        /// refreshed, and defaults with Width 0 remove that field from the saved set.
        /// </summary>
        protected abstract MainGridSettings GetDefaultCompositeColumnSettings();
        protected abstract long GetIDNumber(object o);
        /// <summary>
        /// Maps a row content object back to its position in GridItemsSet. GetCurrentRecordIndex
        /// uses it for tree views, so the same index can be handed to SelectRecord whichever view
        /// is active after a toggle.
        /// </summary>
        public abstract int GetListIndex(object o);

        /// <summary>
        /// Starts empty in the constructor. Index 0 is expected to hold the grid or pivot view, and
        /// index 1 the composite or drill-down view when the screen has one. RegisterEvents, the
        /// layout code and SetInitialPanel all index it that way.
        /// </summary>
        public List<ViewVM> SupportedViews { get; set; }
        /// <summary>
        /// Picks which top-level group of the full navigation tree this screen lists, because
        /// GetNavData uses it as an index into SubGroups. It also decides which item actions are
        /// offered: bulk edit, merge, clone and convert each accept only certain classes.
        /// </summary>
        public ENavigation_Class NavClass { get; set; }
        /// <summary>
        /// Set after OnScreenChange has prepared views, menus and search options for the first
        /// time. DbPathChange re-selects and reprocesses navigation only when it is true, and
        /// OnScreenChange skips the preparation once it is set.
        /// </summary>
        public bool IsContentPrepared { get; set; }

        #region Common Command Definitions
        /// <summary>
        /// Every command is created in the constructor together with its Can method.
        /// InvalidateCommands re-raises CanExecuteChanged for the list actions, search and filter
        /// commands after selection, list type or the editor lock changes, so the buttons follow
        /// the Can methods.
        /// </summary>
        public DelegateCommand NewItemCommand { get; set; }
        public DelegateCommand EditItemCommand { get; set; }
        public DelegateCommand DeleteItemCommand { get; set; }
        public DelegateCommand MergeItemsCommand { get; set; }
        public DelegateCommand CloneItemCommand { get; set; }
        public DelegateCommand BulkEditCommand { get; set; }
        public DelegateCommand ExportItemCommand { get; set; }
        public DelegateCommand ShowGroupByCommand { get; set; }
        public DelegateCommand ShowToolbarCommand { get; set; }
        public DelegateCommand ChooseColumnsCommand { get; set; }
        public DelegateCommand BestFitColumnsCommand { get; set; }
        public DelegateCommand RunReportCommand { get; set; }
        public DelegateCommand RunAllExcelCommand { get; set; }
        public DelegateCommand RunSelectedExcelCommand { get; set; }
        public DelegateCommand ExpandAllCommand { get; set; }
        public DelegateCommand CollapseAllCommand { get; set; }
        public DelegateCommand OpenMediaViewCommand { get; set; }
        public DelegateCommand SimpleSearchCommand { get; set; }
        public DelegateCommand AdvancedSearchCommand { get; set; }
        public DelegateCommand ClearSearchCommand { get; set; }
        public DelegateCommand SimpleFilterCommand { get; set; }
        public DelegateCommand AdvancedFilterCommand { get; set; }
        public DelegateCommand ClearFilterCommand { get; set; }
        public DelegateCommand ToggleCompositeCommand { get; set; }
        /// <summary>
        /// The parameter is the TreeListNode being expanded. CanExecuteTreeGridLoadCommand refuses
        /// nodes that repeat an ancestor or have no children, and ExecuteTreeGridLoadCommand fills
        /// the node with real child records on demand.
        /// </summary>
        public DelegateCommand<object> TreeGridLoadCommand { get; set; }
        public DelegateCommand ConvertItemCommand { get; set; }
        public DelegateCommand MediaUseViewerCommand { get; set; }
        public DelegateCommand OpenEarlyCensusWorksheetCommand { get; set; }
        /// <summary>
        /// Kept through GetValue/SetValue rather than a field. RegisterEvents passes it to the grid
        /// view's SetupFilter, and FilterRecords then decides the visibility of each row while a
        /// filter is active.
        /// </summary>
        public ICommand<RowFilterArgs> CustomRowFilterCommand
        {
            get { return GetValue<ICommand<RowFilterArgs>>(); }
            set { SetValue(value); }
        }
        /// <summary>
        /// Node counterpart of CustomRowFilterCommand. RegisterEvents hands it to the composite or
        /// drill-down view, and FilterNodes decides the visibility of each node while a filter is
        /// active.
        /// </summary>
        public ICommand<NodeFilterArgs> CustomNodeFilterCommand
        {
            get { return GetValue<ICommand<NodeFilterArgs>>(); }
            set { SetValue(value); }
        }
        /// <summary>
        /// RefreshDisplay sets this to true each time it refreshes the active screen, before the
        /// layouts and data are rebuilt.
        /// </summary>
        public bool MaintainScrollbarPosition { get { return _maintainScrollbarPosition; } set { _maintainScrollbarPosition = value; RaisePropertyChanged("MaintainScrollbarPosition"); } }
        /// <summary>
        /// Every assignment calls SendFilterActivityMessage and raises change, even when the value
        /// does not change. PerformFilterAction, DoClearSearchCommand, RebuildSearchOptionsList and
        /// the toggle command set it through this property, so each of their assignments is
        /// broadcast.
        /// </summary>
        public bool FilterActive { get { return _FilterActive; }
            set { 
                _FilterActive = value; 
                SendFilterActivityMessage(_FilterActive);
                RaisePropertyChanged("FilterActive");
            } }
        public List<ContextMenuItem> ContextMenuItems
        {
            get { return _gridRecordContextMenuItems; }
            set
            {
                _gridRecordContextMenuItems = value;
                RaisePropertyChanged("ContextMenuItems");
            }
        }
        /// <summary>
        /// Exposes _IsTreeItemSelected, which marks this screen as the one being shown.
        /// OnScreenChange writes the field directly, so that path raises no IsSelected
        /// notification.
        /// </summary>
        public bool IsSelected {get { return _IsTreeItemSelected; }
            set {_IsTreeItemSelected = value;
                RaisePropertyChanged("IsSelected");
            }
        }
        /// <summary>
        /// The rows shown by every view of this screen. Record indexes used by search, selection
        /// and the toggle command are positions in this collection. OnListDataUpdated replaces the
        /// whole collection through this setter.
        /// </summary>
        public ObservableCollection<T> GridItemsSet {get { return _listItems; }
            set {
                _listItems = value;
                RaisePropertyChanged("GridItemsSet");
            }
        }
        public ObservableCollection<object> SelectedGridItems {get
            {
                // The selection collections are created on first read, so bindings and Can-checks
                // never see null.
                if (_selectedGridItems == null)
                { 
                    _selectedGridItems = new ObservableCollection<object>(); 
                }
                return _selectedGridItems;
            }
            set { _selectedGridItems = value; RaisePropertyChanged("SelectedGridItems"); }
        }
        /// <summary>
        /// The focused grid row. Edit, export, media and report checks read it while the grid is
        /// current; the tree uses SelectedCompItem for the same checks.
        /// </summary>
        public T SelectedGridItem {
            get { return _selectedItem; }
            set { _selectedItem = value; RaisePropertyChanged("SelectedGridItem"); }
        }
        public T CurrentGridItem
        {
            get { return _currentItem; }
            set { _currentItem = value; RaisePropertyChanged("CurrentGridItem"); }
        }


        /// <summary>
        /// Tree-view selection, created on first read like SelectedGridItems.
        /// ResetSelectedItemsToMaxLevel depends on that when it assigns null: the next read returns
        /// a fresh empty collection instead of null.
        /// </summary>
        public ObservableCollection<object> SelectedCompItems {
           get
            {
                if (_selectedCompItems == null)
                { _selectedCompItems = new ObservableCollection<object>(); }
                return _selectedCompItems;
            }
            set { _selectedCompItems = value; RaisePropertyChanged("SelectedCompItems"); }
        }
        public BaseListItemModel SelectedCompItem { get { return _selectedCompItem; } set { _selectedCompItem = value; RaisePropertyChanged("SelectedCompItem"); } }

        public TreeListNode FocusedNode { get; set; }

        public bool IsLoading { get { return _IsLoading; } set { _IsLoading = value; RaisePropertiesChanged("IsLoading"); } }
        #endregion
        #region Column Setting Option definitions

        /// <summary>
        /// The column chooser dialog gets this view model as its DataContext. After the dialog is
        /// confirmed, ExecuteChooseColumns walks this property to copy each IsChecked into Visible,
        /// so only the layout of the active list type is affected.
        /// </summary>
        public virtual ObservableCollection<MainGridColumnSettings> ColumnSettings
        {
            get {
                // The shared column settings point to whichever list type is active; other list
                // types get null and assignments to them are dropped.
                if (_CurrentListType == EListControlTypes.Grid || _CurrentListType == EListControlTypes.PageGrid)
                { return _GridColSettings; }
                else if (_CurrentListType == EListControlTypes.Tree)
                { return _TreeColSettings;} 
                else { return null; } }
            set  { 
              if (_CurrentListType == EListControlTypes.Grid || _CurrentListType == EListControlTypes.PageGrid) { _GridColSettings = value; }
              else if (_CurrentListType == EListControlTypes.Tree) { _TreeColSettings = value; } RaisePropertyChanged("ColumnSettings"); }
        }

        /// <summary>
        /// Direct access to the grid layout, whatever list type is active. RefreshDisplay,
        /// UpdateGridColumnSettings and SetupGridColumns raise its change notice after they rebuild
        /// or push the layout.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> GridColumnSettings
        {
            get { return _GridColSettings; }
            set { _GridColSettings = value; RaisePropertyChanged("GridColumnSettings"); }
        }
        public ObservableCollection<MainGridColumnSettings> TreeColumnSettings
        {
            get { return _TreeColSettings; }
            set { _TreeColSettings = value; RaisePropertyChanged("TreeColumnSettings"); }
        }
 
        /// <summary>
        /// These six line options are copied from the options by UpdateVisualSettings, once at
        /// construction and again each time MsgMonitor receives the option-change message.
        /// </summary>
        public bool ShowMainGridHorzLines { get { return _showMainHorzLines; } set { _showMainHorzLines = value; RaisePropertyChanged("ShowMainGridHorzLines"); } }
        public bool ShowMainGridVertLines { get { return _showMainVertLines; } set { _showMainVertLines = value;RaisePropertyChanged("ShowMainGridVertLines"); } }
        public bool AltMainGridLines {  get { return _altMainLines; } set { _altMainLines = value; RaisePropertyChanged("AltMainGridLines"); } }
        public bool ShowCompViewHorzLines { get { return _showCompVwHorzLines; } set { _showCompVwHorzLines = value; RaisePropertyChanged("ShowCompViewHorzLines"); } }
        public bool ShowCompViewVertLines { get { return _showCompVwVertLines; } set { _showCompVwVertLines = value; RaisePropertyChanged("ShowCompViewVertLines"); } }
        public bool AltCompViewLines { get { return _altCompVwLines; } set { _altCompVwLines = value; RaisePropertyChanged("AltCompViewLines"); }}
        #endregion

        /// <summary>
        /// Labels shown in the toolbar option box. Entry n here corresponds to entry n of
        /// _OptionItemList, which holds the mapping name and condition type, so SelectedOptionID
        /// indexes both lists.
        /// </summary>
        public ObservableCollection<IndexedStringItem> SearchOptionsList
        {
            get { return _SearchOptionsList; }
            set { _SearchOptionsList = value;RaisePropertyChanged("SearchOptionsList"); }
        }
        public ObservableCollection<IndexedStringItem> ConditionsList
        {
            get { return _ConditionsList; }
            set { _ConditionsList = value;RaisePropertyChanged("ConditionsList");}
        }
        public int SelectedOptionID
        {
            get { return _SelectedOptionID; }
            set
            {
                // Any change to option, condition, text or parameter lists sets
                // _SearchParamsChanged; the flag is only cleared after the parameters have been
                // rebuilt.
                _SearchParamsChanged|= (_SelectedOptionID != value);
                _SelectedOptionID = value;
                // Option -1 means no column is selected. Only the condition field is reset; the
                // condition list keeps its last contents, and GetConditionType reports the string
                // type for -1.
                if (_SelectedOptionID == -1) 
                {                    
                    _SelectedConditionID = -1; 
                }
                else
                { 
                    EToolPanelConditionTypes optType = this.GetConditionType(_SelectedOptionID);
                    // The condition list is rebuilt only when the condition type changes, so
                    // switching between two string columns keeps the chosen condition.
                    if (optType != _CurrentConditionType )
                    {
                        _CurrentConditionType = optType;
                        BuildConditionsList(_CurrentConditionType, _SelectedOptionID);
                        RaisePropertyChanged("ConditionsList");
                        // A rebuilt list starts at its first condition; -1 means no condition.
                        if (_ConditionsList != null) { this.SelectedConditionID = 0; }
                        else { this.SelectedConditionID = -1; }
                    }
                }
                if (_OptionItemList != null && _OptionItemList.Count > 0 && _SelectedOptionID > -1)
                {
                    string optHdr = _OptionItemList[_SelectedOptionID].Header.ToString();
                    string optMapName = _OptionItemList[_SelectedOptionID].MappingName;
                }
                RaisePropertyChanged("SelectedOptionID");
            }
        }
        /// <summary>
        /// Only marks the parameters as changed. Unlike SelectedOptionID, it never touches the
        /// condition list, so the ID must be a valid position in the current list.
        /// </summary>
        public int SelectedConditionID
        {
            get { return _SelectedConditionID; }
            set { _SearchParamsChanged |= (_SelectedConditionID != value); _SelectedConditionID = value; RaisePropertyChanged("SelectedConditionID"); }
        }

        public string SearchText
        { // prevent nulls in the search control
            get { return _SearchText; }
            // Null is stored as an empty string, so the search code can call string methods on it
            // without a null check.
            set { _SearchParamsChanged |= (this._SearchText != value); _SearchText = (value != null) ? value : String.Empty; RaisePropertyChanged("SearchText"); }
        }

        /// <summary>
        /// UpdateVisualSettings sets 0.75 on the box that the Enter key acts on, search or filter,
        /// and leaves the other box at 0.
        /// </summary>
        public double SearchBorderThickness
        {
            get
            {
                return _SearchBorderThickness;
            }
            set
            {                
                this._SearchBorderThickness = value;
                RaisePropertyChanged("SearchBorderThickness");
            }
        }

        public double FilterBorderThickness
        {
            get
            {
                return _FilterBorderThickness;
            }
            set
            {               
                _FilterBorderThickness = value;
                RaisePropertyChanged("FilterBorderThickness");
            }
        }

        /// <summary>
        /// Passed on in LastLinkSearchSettings by SetSearchToolSettings, together with the current
        /// option, condition and text.
        /// </summary>
        public ESubjectType PrevSettingsSubjectType {get;set;}
        /// <summary>
        /// SetupDefaultOptionID sets this, to 0 in this class. After a rebuild,
        /// RebuildSearchOptionsList selects it together with DefaultConditionID.
        /// </summary>
        public int DefaultOptionID { get; set; }
        public int DefaultConditionID { get; set; }
        /// <summary>
        /// Computed on each read from CanDoSearchFilterCommand. The setter ignores the value it is
        /// given and only raises change; InvalidateCommands raises the same notice.
        /// </summary>
        public bool SearchEnabled {
            get
            {
                return CanDoSearchFilterCommand();  
            }
            set { RaisePropertyChanged("SearchEnabled"); }
        }
        /// <summary>
        /// Assigning a different list instance marks the parameters as changed. Adding, removing or
        /// editing items inside the current list does not set the flag.
        /// </summary>
        public  List<SearchParameterItem> SearchParametersList
        {
            get { return _SearchParametersList; }
            set { this._SearchParamsChanged |= (this._SearchParametersList != value); _SearchParametersList = value; RaisePropertyChanged("SearchParametersList"); }
        }
        /// <summary>
        /// True combines parameters with AND and false with OR in MatchTestSearch. Both search
        /// builders and the advanced search dialog setup reset it to true before use.
        /// </summary>
        public bool IsAllMatchS { get { return _IsAllMatchS; } set { this._SearchParamsChanged |= (this._IsAllMatchS != value); _IsAllMatchS = value; RaisePropertyChanged("IsAllMatchS"); } }
        /// <summary>
        /// Filter counterpart of SearchParametersList. It is built by ProcessFilterParameters or
        /// the advanced filter dialog and read by MatchTestFilter, and DoClearSearchCommand empties
        /// it together with the search list.
        /// </summary>
        public  List<SearchParameterItem> FilterParametersList
        {
            get { return _FilterParametersList; }
            set { this._SearchParamsChanged |= (this._FilterParametersList != value); _FilterParametersList = value; RaisePropertyChanged("FilterParametersList"); }
        }
        public bool IsAllMatchF { get { return _IsAllMatchF; } set { this._SearchParamsChanged |= (this._IsAllMatchF != value); _IsAllMatchF = value; RaisePropertyChanged("IsAllMatchF"); } }
        protected Dictionary<long, T> _SearchMatchList;
        /// <summary>
        /// Value is a row index into GridItemsSet, and the key comes from the active view's
        /// AddMatch. Because the dictionary is sorted by key, ElementAt(n) yields the nth match in
        /// key order, which Find Next and Find Previous walk.
        /// </summary>
        public SortedDictionary<int, int> MatchedRows { get; set; } = new SortedDictionary<int, int>();

        /// <summary>
        /// SetInitialPanel and the toggle command keep ShowGrid and ShowComposite opposite each
        /// other. ShowComposite is true while the grid is the current list, and ShowGrid is true
        /// while the tree is current.
        /// </summary>
        public bool ShowComposite
        {
            get { return _ShowComposite; }
            set
            { 
                _ShowComposite = value;
                RaisePropertyChanged("ShowComposite");
            }
        }
        public bool ShowGrid
        {
            get { return _ShowGrid; }
            set
            { _ShowGrid = value;
                RaisePropertyChanged("ShowGrid");
            }
        }
        /// <summary>
        /// Starts from the ToolBarStartup option; ExecuteShowToolbar flips it.
        /// </summary>
        public bool ShowToolBar
        {
            get { return _ShowToolBar; }
            set
            {
                _ShowToolBar = value;
                RaisePropertyChanged("ShowToolBar");
            }
        }
        /// <summary>
        /// Starts from the GroupPanelStartup option. ExecuteShowGroupBy flips it and also copies
        /// the new value to the grid's TableView.
        /// </summary>
        public bool ShowGroupBy
        {
            get { return _ShowGroupBy; }
            set
            {
                _ShowGroupBy = value;
                RaisePropertyChanged("ShowGroupBy");
            }
        }
        /// <summary>
        /// ResetFilterStatusIcon keeps this equal to _FilterActive. Through SetValue, change is
        /// raised only when the value actually differs.
        /// </summary>
        public bool FilterStatusVisibility
        {
            get { return _filterStatusVisibility; }
            set { SetValue<bool>(ref _filterStatusVisibility, value, "FilterStatusVisibility"); }
        }
        public string FilterStatusToolTip
        {
            get { return _filterStatusToolTip; }
            set { SetValue<string>(ref _filterStatusToolTip, value, "FilterStatusToolTip"); }
        }
        public bool DefaultOnEnter { get { return _DefaultOnEnter; } set { SetValue<bool>(ref _DefaultOnEnter, value, "DefaultOnEnter"); } }
        #region common properties
        public bool ShowCustomToolTip {
            get { return _ShowCustomToolTip; }
            set { _ShowCustomToolTip = value;   RaisePropertyChanged("ShowCustomToolTip"); }
        }
        /// <summary>
        /// Each change is broadcast as a SetShowHiddenMessage with child list type None, before the
        /// property change itself is raised.
        /// </summary>
        public bool ShowHidden
        {
            get { return _showHidden; }
            set { 
                _showHidden = value;
                Messenger.Default.Send<SetShowHiddenMessage>(new SetShowHiddenMessage() { ChildListType = EChildListTabType.None, ShowHidden = _showHidden });
                RaisePropertyChanged("ShowHidden");
            }
        }
        public bool IsHiddenChkBoxVisible
        {
            get { return _isHiddenChkBoxVisible; }
            set { _isHiddenChkBoxVisible = value; RaisePropertiesChanged("IsHiddenChkBoxVisible"); }
        }



        public String NavTreeTitle
        {
            get { return _NavTreeTitle; }
            set
            {
                SetValue<String>(ref _NavTreeTitle, value, "NavTreeTitle");
            }
        }

        /// <summary>
        /// The screen's visible navigation entries. GetNavData rebuilds the backing field and
        /// raises change itself without going through this setter.
        /// </summary>
        public ObservableCollection<NavTreeModel> ViewNavigation
        {
            get { return _ViewNavigation; }
            set
            {
                SetValue<ObservableCollection<NavTreeModel>>(ref _ViewNavigation, value, "ViewNavigation");
            }
        }
        public NavTreeModel SelectedTreeItem
        {
            get
            {
                return _SelectedTreeItem;
            }
            set
            {
                // nullpaste is true on the first assignment, when there is no previous item whose
                // columns could be saved.
                bool nullpaste = (_SelectedTreeItem == null);
                if (value != _SelectedTreeItem && value != null)
                {
                    // The outgoing item's column layout is saved before switching. The incoming
                    // item's flags are cleared so RefreshDisplay merges its saved layout with the
                    // current defaults.
                    if (!nullpaste) { this.SaveColumnDetails(); value.UpdatedCompColumns =false; value.UpdatedGridColumns = false; }
                    _SelectedTreeItem = value;
                    RaisePropertyChanged("SelectedTreeItem");
                    this.ProcessViewNavigation();
                    this.InvalidateCommands();
                }
                else if(value == null)
                {
                    // A null assignment falls back to the first navigation entry, so the view
                    // never stays without a selection while entries exist.
                    if (!nullpaste) { this.SaveColumnDetails(); }
                    // With no entries the field keeps its previous value. That value is null only
                    // when no item has been selected yet.
                    if (this.ViewNavigation.Count > 0)
                        _SelectedTreeItem = ViewNavigation[0];
                    RaisePropertyChanged("SelectedTreeItem");
                    if (_SelectedTreeItem != null)
                        this.ProcessViewNavigation();
                    this.InvalidateCommands();
                }
                
                // The first selection also tells the main window that initial display is done and
                // hides its busy indicator; this runs only once.
                if (_InitialDisplay)
                {
                    _InitialDisplay = false;
                    Messenger.Default.Send<InitialDisplayMessage>(new InitialDisplayMessage() { ScreenType = _ThisViewDataType });
                    Messenger.Default.Send<Fenvalix.Common.BusyIndicatorStatusMessage>(new Fenvalix.Common.BusyIndicatorStatusMessage() { IsBusy = false, ForMainWindow = true});
                }

                 // Picking a leaf entry closes the navigation popup; group entries keep it open.
                 if (_SelectedTreeItem != null && !_SelectedTreeItem.IsGroupItem)
                {
                    Messenger.Default.Send<string>("CLOSE NAV TREE POPUP");
                }
            }
        }

        public virtual void ResetNavTreeSelection()
        {
            // trigger a refresh if tree selection changed while inactive and set the listview selection index to 0 so that we can disable the new button.
            
            
            LogUtil.Log($"NavViewModel {_ThisViewDataType.ToString()},  ResetNavTreeSelection   TreeItemSelected: {_IsTreeItemSelected.ToString()}" , ELogPriority.Information);
            if (this.SelectedTreeItem == null && this.ViewNavigation != null && ViewNavigation.Count > 0)
            {
                // A screen with no selection asks the tree to pick its first entry; dirty data is
                // reloaded when it is shown again.
                SelectNavTreeItemMessage msg = new SelectNavTreeItemMessage() { ScreenType = _ThisViewDataType, SelectItem = ViewNavigation[0] };
                Messenger.Default.Send<SelectNavTreeItemMessage>(msg);
            }

            if (_HasDirtyData) { RefreshDisplay(true); }
        }

        // Allow base class to decide whether to include in the navigation tree.
        // Derived classes can override this to apply their own criteria.
        protected virtual bool ShowItem(NavTreeModel ntm)
        { return ntm.Show; }

        /// <summary>
        /// The full tree is fetched from the data service only while _FullNavTree is null, and then
        /// reused. So includeNoShows affects only the call that performs the fetch.
        /// </summary>
        public virtual void GetNavData(bool includeNoShows)
        {
            if (_FullNavTree == null)
            {
                _FullNavTree = _DataService.GetNavTreeModel(includeNoShows);
            }
            // NavClass is used as an index into the top-level groups; a tree with fewer groups
            // leaves the navigation unchanged and only logs it.
            if(_FullNavTree != null && _FullNavTree.SubGroups.Count > (int)NavClass)
            {
                _ViewNavigation = new ObservableCollection<NavTreeModel>();
                // Each second-level entry under the NavClass group passes through ShowItem.
                // Entries it rejects stay out of ViewNavigation but remain in _FullNavTree, where
                // FindNavTreeModel can still reach them.
                foreach (var ntm in _FullNavTree.SubGroups[(int)NavClass].SubGroups)
                {
                    if (ShowItem(ntm))
                    { _ViewNavigation.Add(ntm); }
                }           
            }
            else
            {
                LogUtil.Log("NavigatedViewModel: GetNavData - NavClass out of SubGroup range.", ELogPriority.Information);
            }
            this.RaisePropertyChanged("ViewNavigation");
        }

        /// <summary>
        /// Clearing all four layout caches makes RefreshDisplay rebuild both grid and tree columns
        /// from the newly selected item's serialized layout, instead of keeping the previous item's
        /// columns in memory.
        /// </summary>
        protected virtual void ProcessViewNavigation()
        {
            LogUtil.Log($"NavViewModel {_ThisViewDataType.ToString()},  ProcessViewNavigation  ", ELogPriority.Information);
            _GridColSettings = null;
            _TreeColSettings = null;
            _GridSortSettings = null;
            _TreeSortSettings = null;

            this.SetContextMenuItems();
            RefreshDisplay();

        }

        /// <summary>
        /// Searches only the top two levels of the full tree: Level1ID must match a top-level
        /// group's ItemID and Level2ID an entry directly inside that group.
        /// </summary>
        protected NavTreeModel FindNavTreeModel(Int64 Level1ID, Int64 Level2ID)
        {
            // Returns null when either level is missing.
            NavTreeModel mdlLevelOne = _FullNavTree.SubGroups.Where(i => i.ItemID == Level1ID).FirstOrDefault();
            NavTreeModel mdlLevelTwo = null;
            if (mdlLevelOne != null)
            {
                mdlLevelTwo = mdlLevelOne.SubGroups.Where(i2 => i2.ItemID == Level2ID).FirstOrDefault();
            }
            return mdlLevelTwo;
        }

        /// <summary>
        /// On the active screen the order matters. Layouts are rebuilt first, SetupGridColumns
        /// pushes them into the views, RefreshDataList loads the rows, and only then are the search
        /// options and any active filter re-applied to the new rows. Failures are logged and shown,
        /// not rethrown.
        /// </summary>
        protected virtual void RefreshDisplay(bool resetToTop = true)
        {
            try
            {
                LogUtil.Log($"NavViewModel {_ThisViewDataType.ToString()},  RefreshDisplay   TreeItemSelected: {_IsTreeItemSelected.ToString()}", ELogPriority.Information);
                // While this screen is not shown, a refresh is only recorded as dirty data.
                // ResetNavTreeSelection or OnScreenChange repeats it when the screen becomes
                // active.
                if (_IsTreeItemSelected)
                {
                    // The wait cursor is cleared on each normal exit and on the no-layout error
                    // exit. The SetBusyIndicator call at the end clears it as well.
                    Mouse.OverrideCursor = Cursors.Wait;
                    MaintainScrollbarPosition = true;

                    if (_SelectedTreeItem == null)
                    {
                        LogUtil.Log("No Selected Tree Item.   RefreshDisplay ", ELogPriority.Information);
                        return;
                    }
                    else  if (_SelectedTreeItem.IsGroupItem && _SelectedTreeItem.ItemID == Constants.DOCUMENT_OVERVIEW_GROUP)
                    {
                        // Selecting the document overview group shows the overview through
                        // DisplayOverviewGroup instead of building grid columns; the base version
                        // of that method does nothing.
                        DisplayOverviewGroup();
                    }
                    else
                    {
                        // Grid settings are rebuilt only when cleared, which ProcessViewNavigation
                        // and the user-field update messages do. Otherwise the in-memory layout is
                        // kept.
                        if (_GridColSettings == null || _GridColSettings.Count == 0)
                        {
                            // Without a custom or a default layout nothing can be shown, so the
                            // refresh stops with an error instead of building an empty grid.
                            if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) && string.IsNullOrEmpty(_SelectedTreeItem.DefaultGridColumns))
                            {
                                LogUtil.Log($"There are no column settings available for template or group type: {this.SelectedTreeItem.Caption}.", ELogPriority.Warning);
                                _DialogService.ShowErrorMessage("There are no column settings available for this template or group type.", "Display Error");
                                Mouse.OverrideCursor = null;
                                return;
                            }
                            // An empty custom layout is always built from the defaults. A saved
                            // one is merged with the defaults again unless this item was already
                            // reconciled since it was selected, as recorded in UpdatedGridColumns.
                            if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) || !_SelectedTreeItem.UpdatedGridColumns)
                            {
                                _SelectedTreeItem.CustomGridColumns = UpdateGridColumnSettings();
                            }
                            // A layout that cannot be deserialized falls back to empty column and
                            // sort lists rather than nulls.
                            MainGridSettings msgb = Serializer.Deserialize<MainGridSettings>(_SelectedTreeItem.CustomGridColumns) as MainGridSettings;
                            if (msgb == null)
                            { 
                                _GridColSettings = new ObservableCollection<MainGridColumnSettings>();
                                _GridSortSettings = new List<GridSortSettings>();
                            }
                            else
                            { 
                                _GridColSettings = new ObservableCollection<MainGridColumnSettings>(msgb.Columns);
                                _GridSortSettings = msgb.SortDescriptions;
                                if (_GridSortSettings == null) { _GridSortSettings = new List<GridSortSettings>(); }
                            }
                        }

                        // The composite layout follows the same rule: rebuild only when the cache
                        // is empty, merge unless already reconciled. Its defaults come from
                        // GetDefaultCompositeColumnSettings in the derived class, not from the
                        // tree item.
                        if (_TreeColSettings == null || _TreeColSettings.Count == 0)
                        {
                            _TreeColSettings = new ObservableCollection<MainGridColumnSettings>();
                            if (string.IsNullOrEmpty(_SelectedTreeItem.CustomCompositeColumns) || !_SelectedTreeItem.UpdatedCompColumns)
                            {
                                _SelectedTreeItem.CustomCompositeColumns = UpdateCompositeColumns(_SelectedTreeItem);
                            }
                            MainGridSettings ccmsgb = Serializer.Deserialize<MainGridSettings>(_SelectedTreeItem.CustomCompositeColumns) as MainGridSettings;
                            _TreeColSettings = new ObservableCollection<MainGridColumnSettings>(ccmsgb.Columns);
                            _TreeSortSettings = ccmsgb.SortDescriptions;
                            if (_TreeSortSettings == null) { _TreeSortSettings = new List<GridSortSettings>(); }
                        }
                        // Change is raised for all layout properties even when the caches were
                        // kept, so anything bound to them reads them again after a refresh.
                        RaisePropertyChanged("TreeColumnSettings");
                        RaisePropertyChanged("TreeSortSettings");
                        RaisePropertyChanged("GridColumnSettings");
                        RaisePropertyChanged("GridSortSettings");
                        RaisePropertyChanged("ColumnSettings");
                        this.SetupGridColumns();
                        this.RefreshDataList();
                        // The search text survives a refresh only while a filter is active,
                        // because the filter is re-applied from it just below.
                        if (!_FilterActive) { _SearchText = ""; }
                        RaisePropertyChanged("SearchText");
                        // The search options are kept when the filter is active, so the selected
                        // option index still points at the same column for DoFilter.
                        RebuildSearchOptionsList(!_FilterActive);  
                        if (_FilterActive) { this.DoFilter(false); }
                    }
                    Mouse.OverrideCursor = null;
                    // Clears the dirty flag only after a refresh that actually ran on the active
                    // screen.
                    _HasDirtyData = false;
                }
                else
                {
                    _HasDirtyData = true;
                }
                // The busy indicator is cleared both when the refresh ran and when it was only
                // recorded as dirty, because OnScreenChange raises it before calling in.
                SetBusyIndicator(false, true, "Loading Data...");
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error refreshing display.", "Contact Fenvalix Support", ex, true);
            }
        }
        #endregion
        /// <summary>
        /// True until the first SelectedTreeItem assignment, which then sends the initial-display
        /// and busy-off messages once.
        /// </summary>
        bool _InitialDisplay = true;
        String _filterStatusToolTip ="";
        protected bool _DefaultOnEnter = true;
        protected string _toolBarCaption = "Show Search Toolbar";
        protected string _toolBarAltCaption = "Hide Search Toolbar";
        protected string _groupByCaption = "Show Group By Panel";
        protected string _groupByAltCaption = "Hide Group By Panel";

        #region protected data members
        protected String _NavTreeTitle;
        protected NavTreeModel _FullNavTree;
        protected NavTreeModel _SelectedTreeItem;
        protected List<ContextMenuItem> _gridRecordContextMenuItems;
        private Guid _guid;

        protected ObservableCollection<NavTreeModel> _ViewNavigation;

        /// <summary>
        /// The active view: Grid, Tree or PageGrid. Most Can methods and layout captures branch on
        /// it, and the toggle and data-update code cast it to int to index SupportedViews.
        /// </summary>
        protected EListControlTypes _CurrentListType;
        /// <summary>
        /// True while this screen is the one being shown. OnScreenChange sets it on entry and
        /// clears it on exit, and RefreshDisplay does real work only while it is true.
        /// </summary>
        protected bool _IsTreeItemSelected;
        /// <summary>
        /// Set when a refresh is requested while the screen is hidden. It is cleared only after a
        /// refresh that ran on the active screen.
        /// </summary>
        protected bool _HasDirtyData;
        protected bool _maintainScrollbarPosition;
        protected ObservableCollection<T> _listItems;
        /// <summary>
        /// Messages carry this screen type, and incoming handlers compare against it to decide
        /// whether a message concerns this screen.
        /// </summary>
        protected Fenvalix.Common.EClzScreenTypes _ThisViewDataType;
        protected EDataRecordTypes _CurrentsDataRecordType;
        /// <summary>
        /// The record ID and record type handed to the media gallery viewer by OpenMediaViewer. The
        /// viewer uses these fields, not the current selection.
        /// </summary>
        protected Int64 _currentRecord;
        private bool _filterStatusVisibility;
        private double _SearchBorderThickness;
        private double _FilterBorderThickness;
        private bool _exportInProgress;

        #endregion
        #region protected items related to selection
        protected ObservableCollection<object> _selectedGridItems;
        protected ObservableCollection<object> _selectedCompItems;
        protected T _selectedItem;
        protected T _currentItem;
        protected BaseListItemModel _selectedCompItem;
        /// <summary>
        /// Single-editor lock. ExecuteNewItem, ExecuteEditItem and EditorOpening set it, and
        /// MsgMonitor clears it on the matching close messages. New and Edit stay disabled while it
        /// is set.
        /// </summary>
        protected bool _EditorInUse;
        /// <summary>
        /// Starts from the ConfirmMainListDeletions option. It is turned off for the rest of the
        /// session once the delete dialog's checkbox is ticked.
        /// </summary>
        private bool _sessionDeleteItemConfirmation;
        private bool _actionInProgress;
        #endregion

        #region protected items related to user view preferences
        bool _showCompVwVertLines;
        bool _showCompVwHorzLines;
        bool _altCompVwLines;
        bool _showMainVertLines;
        bool _showMainHorzLines;
        bool _altMainLines;
        #endregion

        #region protected data members/view model props related to search/filter feature
  
        protected bool _isHiddenChkBoxVisible;
        protected bool _showHidden;
        protected EAnalysisFieldType _currentDrillDownFieldType;
        protected ETemplateGroupClass _currentDataSourceType;
        /// <summary>
        /// Parallel to _SearchOptionsList. _SelectedOptionID indexes this list directly in the
        /// search, filter and condition code, so both lists must keep the same length and order.
        /// </summary>
        protected ObservableCollection<OptionListItem> _OptionItemList;
        protected ObservableCollection<IndexedStringItem> _SearchOptionsList;
        protected ObservableCollection<IndexedStringItem> _ConditionsList = new ObservableCollection<IndexedStringItem>();
        /// <summary>
        /// SearchOptionListValid treats the option list as reusable only while this equals
        /// _SubjectType.
        /// </summary>
        protected ESubjectType _SearchOptionsSubjType;
        protected int _SelectedOptionID;
        protected int _SelectedConditionID;
        protected String _SearchText;
        protected ESubjectType _SubjectType;
        protected EToolPanelConditionTypes _CurrentConditionType;
        /// <summary>
        /// Built from the toolbar by ProcessSearchParameters or filled by the advanced search
        /// dialog. MatchTestSearch reads it through SearchParametersList.
        /// </summary>
        protected List<SearchParameterItem> _SearchParametersList = new List<SearchParameterItem>();
        protected bool _IsAllMatchS;
        protected List<SearchParameterItem> _FilterParametersList = new List<SearchParameterItem>();
        protected bool _IsAllMatchF;

        /// <summary>
        /// Starts true, so the first search or filter always builds its parameters.
        /// </summary>
        protected bool _SearchParamsChanged = true;

        protected bool _ShowComposite;
        protected bool _ShowGrid;
        protected bool _FindApplied;
        protected bool _FilterApplied;
        /// <summary>
        /// Position within MatchedRows of the current match. It is -1 before the first Find, and
        /// BuildMatchedRows, the clear command and empty-criteria searches reset it to -1.
        /// </summary>
        protected int _CurrentMatchPsn;
        protected bool _AllowCaseSensitiveSearch;
        /// <summary>
        /// True after a search found at least one match. Filter parameters are rebuilt while it is
        /// true, and DoFilter passes it to BuildMatchedRows so the search flags are recomputed
        /// along with the filter.
        /// </summary>
        protected bool _SearchActive;
        protected bool _FilterActive;

        /// <summary>
        /// True after an advanced dialog was confirmed. It keeps the dialog's parameter list from
        /// being rebuilt by the Build methods, and it makes BuildMatchedRows put a placeholder into
        /// SearchText.
        /// </summary>
        protected bool _AdvancedAction;

        protected bool _IsLoading;
        /// <summary>
        /// Exists only while ExecuteDeleteItem runs; it is set back to null after the confirmation
        /// handling.
        /// </summary>
        protected MsgBoxExCheckBoxData msgCheckBoxData;

        /// <summary>
        /// Working copies of the grid and tree layouts. Null or empty means RefreshDisplay must
        /// rebuild them from the selected item's serialized layout. The extract methods refresh
        /// them from the views before each save.
        /// </summary>
        protected ObservableCollection<MainGridColumnSettings> _GridColSettings;
        protected ObservableCollection<MainGridColumnSettings> _TreeColSettings;
        protected List<GridSortSettings> _GridSortSettings;
        protected List<GridSortSettings> _TreeSortSettings;

        bool _ShowToolBar;
        bool _ShowGroupBy;
        bool _ShowCustomToolTip;

        #endregion
  

        /// <summary>
        /// Commands are created before any Messenger registration or data-service subscription, so
        /// a handler that calls InvalidateCommands finds every command in place.
        /// </summary>
        public NavigatedViewModel(DataService.IDataService dataService,
            IFenvalixDialogService dialogService, IConfigService configService, 
            IMediaService mediaService, ReportService.IReportService reportService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
            _ReportService = reportService;

            // The confirmation option is read only once, here. Later option changes do not reset
            // the session flag.
            this._sessionDeleteItemConfirmation = _ConfigService.GetOptions().ConfirmMainListDeletions;

            NewItemCommand = new DelegateCommand(ExecuteNewItem, CanExecuteNewItem);
            EditItemCommand = new DelegateCommand(ExecuteEditItem, CanExecuteEditItem);
            DeleteItemCommand = new DelegateCommand(ExecuteDeleteItem, CanDeleteItem);
            MergeItemsCommand = new DelegateCommand(ExecuteMergeItems, CanMergeItems);
            CloneItemCommand = new DelegateCommand(ExecuteCloneItems, CanCloneItems);
            BulkEditCommand = new DelegateCommand(ExecuteBulkEdit, CanBulkEdit);
            ExportItemCommand = new DelegateCommand(ExecuteExportItem, CanExportItem);
            ShowToolbarCommand = new DelegateCommand(ExecuteShowToolbar, CanShowToolbar);
            ShowGroupByCommand = new DelegateCommand(ExecuteShowGroupBy, CanShowGroupBy);
            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumns, CanChooseColumns);
            BestFitColumnsCommand = new DelegateCommand(ExecuteBestFitColumns, CanBestFitColumns);
            OpenMediaViewCommand = new DelegateCommand(ExecuteMediaViewCommand, CanExecuteMediaViewCommand);
            OpenEarlyCensusWorksheetCommand = new DelegateCommand(ExecuteEarlyCensusWksht, CanExecuteEarlyCensusWksht);
            
            SimpleSearchCommand = new DelegateCommand(ExecuteSearchCommand, CanExecuteSearchCommand);
            AdvancedSearchCommand = new DelegateCommand(ExecuteAdvSearchCommand, CanExecuteSearchCommand);
            ClearSearchCommand = new DelegateCommand(ExecuteClearSearchCommand, CanExecuteClearSearchCommand);
            
            SimpleFilterCommand = new DelegateCommand(ExecuteFilterCommand, CanExecuteFilterCommand);
            AdvancedFilterCommand = new DelegateCommand(ExecuteAdvFilterCommand, CanExecuteFilterCommand);
            ClearFilterCommand = new DelegateCommand(ExecuteClearSearchCommand, CanExecuteClearSearchCommand);
            
            ToggleCompositeCommand = new DelegateCommand(ExecuteToggleCompositeCommand, CanExecuteToggleCompositeCommand);
            TreeGridLoadCommand = new DelegateCommand<object>(ExecuteTreeGridLoadCommand, CanExecuteTreeGridLoadCommand);

            RunAllExcelCommand = new DelegateCommand(ExecuteRunAllExcelCommand, CanExecuteRunAllExcelCommand);
            RunSelectedExcelCommand = new DelegateCommand(ExecuteRunSelectedExcelCommand, CanExecuteRunSelectedExcelCommand);
            
            ExpandAllCommand = new DelegateCommand(ExecuteExpandAllCommand, CanExecuteExpandAllCommand);
            CollapseAllCommand = new DelegateCommand(ExecuteCollapseAllCommand, CanExecuteCollapseAllCommand);
            ConvertItemCommand = new DelegateCommand(ExecuteConvertDocument, CanConvertDocument);
            MediaUseViewerCommand = new DelegateCommand(ExecuteOpenMediaUseView, CanOpenMediaUseView);
            CustomNodeFilterCommand = new DelegateCommand<NodeFilterArgs>(FilterNodes, CanFilterNodes);
            CustomRowFilterCommand = new DelegateCommand<RowFilterArgs>(FilterRecords, CanFilterRecords);
            RunReportCommand = new DelegateCommand(ExecuteDisplayReport, CanExecuteDisplayReport);

            // OnScreenChange is the entry point for activation: it prepares views on first
            // display, refreshes dirty data and saves layouts when the user leaves.
            Messenger.Default.Register<ScreenChangeMessage>(this, OnScreenChange);
            Messenger.Default.Register<DbPathChangeMessage>(this, DbPathChange);

            Messenger.Default.Register<EditorDataLoadedMessage>(this, EditorOpening);

            // Plain string messages carry editor-close notices, option changes and user-field
            // updates. MsgMonitor matches them by their exact text.
            Messenger.Default.Register<string>(this, (action) => MsgMonitor(action));

            // Answering the shutdown confirmation saves the layout before the application closes.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);

            Messenger.Default.Register<PrimaryExternalLinkChangeMessage>(this, PrimaryExternalLinkChange);
            Messenger.Default.Register<FilterActivityMessage>(this, this.UpdateFilterActivity);

            _HasDirtyData = false;
            IsContentPrepared = false;
            SupportedViews = new List<ViewVM>();



            _FindApplied = false;
            _FilterApplied = false;

            // The GUID only tells instances apart in the screen-change log.
            this._guid = System.Guid.NewGuid();
            // Startup visibility of the group panel and toolbar comes from the options. These
            // setters only raise change; they do not touch the grid control.
            this.ShowGroupBy = _ConfigService.GetOptions().GroupPanelStartup;
            this.ShowToolBar = _ConfigService.GetOptions().ToolBarStartup;

            // Data service updates for this screen's data type replace the list and re-show the
            // matching view.
            _DataService.ListDataUpdated += OnListDataUpdated;

            // Sets the border thicknesses and line options from the current options. MsgMonitor
            // repeats this when the options change.
            UpdateVisualSettings();

        }

        #region Common Command Handlers
        /// <summary>
        /// The media viewer needs a focused row in the grid or tree. PageGrid and any other list
        /// type disable it.
        /// </summary>
        private bool CanExecuteMediaViewCommand() {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    { return (SelectedGridItem != null); }
                case EListControlTypes.Tree:
                    { return (SelectedCompItem != null); }
                default:
                    return false;
            }
        }
        private void ExecuteMediaViewCommand() {

            OpenMediaViewer();
        }
        protected virtual void OpenMediaViewer()
        {
            // The viewer is built from _currentRecord and _CurrentsDataRecordType, not from the
            // current selection.
            MediaGalleryViewer mediaWin = new MediaGalleryViewer(_currentRecord, _CurrentsDataRecordType);
            // The viewer opens only when the record has media; the window is always released
            // afterwards.
            if (mediaWin.HasRecords)
            {
                mediaWin.Owner =Application.Current.MainWindow;
                mediaWin.ShowDialog();
            }
            mediaWin.DataContext = null;
            mediaWin = null;
        }

        /// <summary>
        /// Enabled only on five screen types, whatever the selection or list type.
        /// </summary>
        private bool CanOpenMediaUseView()
        {
            return _ThisViewDataType == EClzScreenTypes.Information_Records || _ThisViewDataType == EClzScreenTypes.Repositories 
                || _ThisViewDataType == EClzScreenTypes.Sources || _ThisViewDataType == EClzScreenTypes.Planning || _ThisViewDataType == EClzScreenTypes.MEDIALIST;
        }

        private void ExecuteOpenMediaUseView()
        {
            DisplayMediaUseViewMessage msg = new DisplayMediaUseViewMessage() { RequestingDataType = _ThisViewDataType, ForceRefreshOnly = false };
            Messenger.Default.Send<DisplayMediaUseViewMessage>(msg);
        }
        // EarlyCensus worksheet

        protected virtual bool CanExecuteEarlyCensusWksht()
        {
            // Any non-empty selection in the grid or tree enables the worksheet. PageGrid and
            // other list types do not.
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                            return (SelectedGridItems != null && SelectedGridItems.Count > 0);
                    }
                case EListControlTypes.Tree:
                    {
                        if (SelectedCompItems != null && SelectedCompItems.Count > 0)
                        {
                            return true;
                        }
                        else { return false; }
                    }
                default:
                    return false;
            }
        }
        /// <summary>
        /// The busy indicator and wait cursor are shown around the synchronous setup in
        /// DisplayEarlyCensusWksht and cleared after it returns.
        /// </summary>
        private void ExecuteEarlyCensusWksht()
        {
            Messenger.Default.Send<Fenvalix.Common.BusyIndicatorStatusMessage>(new Fenvalix.Common.BusyIndicatorStatusMessage() { IsBusy = true, Header = "Setting up census worksheet...", ForMainWindow = true });
            Mouse.OverrideCursor = Cursors.Wait;

            this.DisplayEarlyCensusWksht();

            Messenger.Default.Send<Fenvalix.Common.BusyIndicatorStatusMessage>(new Fenvalix.Common.BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = true });
            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// The base version builds a worksheet with a null argument, makes the main window its
        /// owner, and shows it modelessly only when it reports data.
        /// </summary>
        protected virtual void DisplayEarlyCensusWksht()
        {
            EarlyCensusWorksheet wksht = new EarlyCensusWorksheet(null);
            wksht.Owner = Application.Current.MainWindow;
            if (wksht != null && wksht.HasData)
            { wksht.Show(); }
            else { wksht = null; }
        }

        protected virtual void UpdateFilterActivity(FilterActivityMessage message)
        {
        }

        /// <summary>
        /// Grid and PageGrid look at the grid selection, Tree at the tree selection. The lazy
        /// getters make sure Count is never read on null.
        /// </summary>
        private bool CanExecuteRunSelectedExcelCommand()
        {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        return (this.SelectedGridItems.Count > 0);
                    }
                case EListControlTypes.Tree:
                    {
                        return (this.SelectedCompItems.Count > 0);
                    }
                case EListControlTypes.PageGrid:
                    {
                        return (this.SelectedGridItems.Count > 0);
                    }
                default: return false;
            }
        }

        /// <summary>
        /// The workbook is written by whatever receives ExcelExportMessage. Send runs the receivers
        /// synchronously, so errors raised by them can be caught here.
        /// </summary>
        private void ExecuteRunSelectedExcelCommand()
        {
            try
            {
                ExcelExportMessage msg = new ExcelExportMessage() { ControlType = _CurrentListType, ScreenType = _ThisViewDataType, ExportSelectedRecordsOnly = true };
                Messenger.Default.Send<ExcelExportMessage>(msg);
            }
            catch (IOException ioe)
            {
                LogUtil.LogException(ioe);
                 _DialogService.ShowNonCriticalExceptionMessage("An error occurred with the Excel file you selected.", "Check your selection and try again.", ioe.Message, false);
            }
            catch (Exception ex)
            {
                LogUtil.Log($"Error while exporting an Excel file", ELogPriority.Information);
                LogUtil.LogException(ex);
                // The inner-exception check compares the exact type. An IOException subclass such
                // as FileNotFoundException as inner exception therefore takes the full error
                // dialog, not the non-critical one.
                if (ex.InnerException != null)
                {
                    if (ex.InnerException.GetType()== typeof(IOException))
                    {
                        _DialogService.ShowNonCriticalExceptionMessage("An error occurred with the Excel file you selected.", "Check your selection and try again.", ex.InnerException.Message, false);
                    }
                    else
                    {
                        _DialogService.ShowExceptionMessage("An error occurred while saving the Excel file.", "Contact Fenvalix support if you need assistance.", ex.InnerException, true);
                    }
                }
                else
                {
                    _DialogService.ShowExceptionMessage("An error occurred while saving the Excel file.", "Contact Fenvalix support if you need assistance.", ex, true);
                }
            }
        }
        /// <summary>
        /// Needs a supported list type and at least one row. It does not look at the selection,
        /// because all rows are exported.
        /// </summary>
        private bool CanExecuteRunAllExcelCommand()
        {
            return ((_CurrentListType == EListControlTypes.Grid || _CurrentListType == EListControlTypes.Tree ||
                _CurrentListType == EListControlTypes.PageGrid) && (this.GridItemsSet.Count() > 0));
        }

        /// <summary>
        /// Same message as the selected export, with ExportSelectedRecordsOnly false, and the same
        /// error handling.
        /// </summary>
        protected virtual void ExecuteRunAllExcelCommand()
        {
            try
            {
                ExcelExportMessage msg = new ExcelExportMessage() { ControlType = _CurrentListType, ScreenType = _ThisViewDataType, ExportSelectedRecordsOnly = false };
                Messenger.Default.Send<ExcelExportMessage>(msg);
            }
            catch (IOException ioe)
            {
                LogUtil.LogException(ioe);
                _DialogService.ShowNonCriticalExceptionMessage("An error occurred with the Excel file you selected.", "Check your selection and try again.", ioe.Message, false);
            }
            catch (Exception ex)
            {
                LogUtil.Log($"Error while exporting an Excel file", ELogPriority.Information);
                LogUtil.LogException(ex);
                if (ex.InnerException != null)
                {
                    if (ex.InnerException.GetType() == typeof(IOException))
                    {
                        _DialogService.ShowNonCriticalExceptionMessage("An error occurred with the Excel file you selected.", "Check your selection and try again.", ex.InnerException.Message, false);
                    }
                    else
                    {
                        _DialogService.ShowExceptionMessage("An error occurred while saving the Excel file.", "Contact Fenvalix support if you need assistance.", ex.InnerException, true);
                    }
                }
                else
                {
                    _DialogService.ShowExceptionMessage("An error occurred while saving the Excel file.", "Contact Fenvalix support if you need assistance.", ex, true);
                }
            }
        }

        /// <summary>
        /// Turning busy on sets the wait cursor and sends the given header. Turning it off sends an
        /// empty header and clears the cursor. forMainWin is passed through unchanged in the
        /// message.
        /// </summary>
        public void SetBusyIndicator(bool isBusy, bool forMainWin, string header = "Loading Data...")
        {
            if (isBusy)
            { 
                Mouse.OverrideCursor = Cursors.Wait;
                Messenger.Default.Send<Fenvalix.Common.BusyIndicatorStatusMessage>(new Fenvalix.Common.BusyIndicatorStatusMessage() { IsBusy = true, Header = header, ForMainWindow = forMainWin});
            }
            else
            { 
                Messenger.Default.Send<Fenvalix.Common.BusyIndicatorStatusMessage>(new Fenvalix.Common.BusyIndicatorStatusMessage() { IsBusy = false,Header ="" , ForMainWindow = forMainWin });
                Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// Repositories, sources and information records only refresh. The media list captures the
        /// current layout, sets the visibility of the four external-ID columns for the new link
        /// state, and then refreshes. Because the caches are not cleared, the new visibility is
        /// kept. Other screens ignore the message.
        /// </summary>
        private void PrimaryExternalLinkChange(PrimaryExternalLinkChangeMessage obj)
        {
            if ( _ThisViewDataType == EClzScreenTypes.Repositories || _ThisViewDataType == EClzScreenTypes.Sources || _ThisViewDataType == EClzScreenTypes.Information_Records)
            {
                this.RefreshDisplay(false);
                return;
            }
            else if (_ThisViewDataType == EClzScreenTypes.MEDIALIST)
            {
                if (this.SupportedViews == null || SupportedViews.Count == 0) { return; }
                
                // currHad only tests that an ID is present, while nowHas also needs it above 0.
                // For example, PrevExtFileID 0 counts as previously linked, but NewExtFileID 0
                // counts as not linked now.
                bool currHad = obj.PrevExtFileID != null;
                bool nowHas = obj.NewExtFileID != null && obj.NewExtFileID > 0;
                // Only an ID greater than 0 counts as a linked primary file. The previous state is
                // passed on so layout extraction knows these columns were shown before.
                if (_CurrentListType == EListControlTypes.Grid || _CurrentListType == EListControlTypes.PageGrid)
                {
                    ExtractGridColumnDetails(currHad);
                    foreach (MainGridColumnSettings ent in _GridColSettings)
                    {
                        // The external-ID columns are shown only when the user checked them and a
                        // primary external file is linked.
                        if (ent.FieldName == "RIN") { ent.Visible = (ent.IsChecked && nowHas); }
                        else if (ent.FieldName == "USERID") { ent.Visible = (ent.IsChecked && nowHas); }
                        else if (ent.FieldName == "AFN") { ent.Visible = (ent.IsChecked && nowHas); }
                        else if (ent.FieldName == "FSFT") { ent.Visible = (ent.IsChecked && nowHas); }
                    }
                   
                }
                else
                {
                    ExtractCompositeColumnDetails(currHad);
                    foreach (MainGridColumnSettings ent in _TreeColSettings)
                    {
                        if (ent.FieldName == "RIN") { ent.Visible = (ent.IsChecked && nowHas); }
                        else if (ent.FieldName == "USERID") { ent.Visible = (ent.IsChecked && nowHas); }
                        else if (ent.FieldName == "AFN") { ent.Visible = (ent.IsChecked && nowHas); }
                        else if (ent.FieldName == "FSFT") { ent.Visible = (ent.IsChecked && nowHas); }
                    }
                }
                RefreshDisplay(false);
            }
        }

        public Fenvalix.Common.FenvalixOptions GetFenvalixOptions()
        { return _ConfigService.GetOptions(); }

        public string GetUserFieldText(int fieldNo)
        {
            // Field numbers 1-2 are the alternate fields and 3-4 the user fields; any other number
            // gives an empty header.
            switch (fieldNo)
                {
                case 1:
                        return _ConfigService.GetOptions().UserField1Header;
                case 2:
                        return _ConfigService.GetOptions().UserField2Header;
                case 3:
                        return _ConfigService.GetOptions().IRUserField1Header;
                case 4:
                        return _ConfigService.GetOptions().IRUserField2Header;
                default: return string.Empty;
            }
        }

        /// <summary>
        /// Every instance receives this message. An editor opened from another screen therefore
        /// locks this screen too when its context is one of this screen's record kinds. Screen
        /// types not listed ignore the message.
        /// </summary>
        private void EditorOpening(EditorDataLoadedMessage obj)
        {
            switch (_ThisViewDataType )
            {
                case EClzScreenTypes.Planning:
                    {
                        // Opening a matching editor from anywhere locks New and Edit on this
                        // screen until MsgMonitor sees the matching close message.
                        if (obj.EditorContext == EEditorContext.Project || obj.EditorContext == EEditorContext.Activity || obj.EditorContext == EEditorContext.Objective)
                        {
                            _EditorInUse = true;
                            this.InvalidateCommands();
                        }

                        break;
                    }
                case EClzScreenTypes.Information_Records:
                    {
                        if (obj.EditorContext == EEditorContext.Document)
                        {
                            _EditorInUse = true;
                            this.InvalidateCommands();
                        }

                        break;
                    }
                case EClzScreenTypes.Sources:
                    {
                        if (obj.EditorContext == EEditorContext.Source)
                        {
                            _EditorInUse = true;
                            this.InvalidateCommands();
                        }

                        break;
                    }
                case EClzScreenTypes.Repositories:
                    {
                        if (obj.EditorContext == EEditorContext.Repository)
                        {
                            _EditorInUse = true;
                            this.InvalidateCommands();
                        }

                        break;
                    }
                case EClzScreenTypes.MEDIALIST:
                    {
                        if (obj.EditorContext == EEditorContext.Subject)
                        {
                            _EditorInUse = true;
                            this.InvalidateCommands();
                        }

                        break;
                    }
            }
        }

        private bool CanBulkEdit()
        {
            // _actionInProgress blocks other list actions while a bulk edit, merge, clone, convert
            // or tree load is running; it is cleared when the action returns.
            if (_actionInProgress) { return false; }
            // only works with certain data types
            if (NavClass == ENavigation_Class.ncSubject || NavClass == ENavigation_Class.ncDocument || NavClass == ENavigation_Class.ncSource)
            {
                // PageGrid and any other list type fall through to false.
                switch (_CurrentListType)
                {
                    case EListControlTypes.Grid:
                        {
                            if (SelectedGridItems == null) { return false; }
                            return SelectedGridItems.Count >0;
                        }
                    case EListControlTypes.Tree:
                        {
                            if (SelectedCompItems == null) { return false; }
                            return (SelectedCompItems.Count >0);
                        }
                }
            }
            return false;
        }

        private void ExecuteBulkEdit()
        {
            if (_actionInProgress) { return; }
            _actionInProgress = true;
            // Exceptions from the derived BulkEditItem are logged and shown, and the lock is
            // released after the catch.
            try
            {
                switch (_CurrentListType)
                {
                    case EListControlTypes.Grid:
                        {
                            BulkEditItem(_selectedGridItems);
                            // Marking the parameters changed makes the next search or filter
                            // rebuild its criteria against the edited rows.
                            _SearchParamsChanged = true;
                            break;
                        }
                    case EListControlTypes.Tree:
                        {
                            BulkEditItem(_selectedCompItems);
                            _SearchParamsChanged = true;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while performing the bulk edit operation.", "Contact Fenvalix support", ex, true);
            }
            _actionInProgress = false;
        }

        /// <summary>
        /// Grid merges need exactly two selected rows. Repositories may merge, though bulk edit and
        /// clone do not accept them.
        /// </summary>
        protected virtual bool CanMergeItems()
        {
            if (_actionInProgress) { return false; }
            // only certain data classes allow item merging.
            if (NavClass == ENavigation_Class.ncRepository || NavClass == ENavigation_Class.ncSource || NavClass == ENavigation_Class.ncDocument || NavClass == ENavigation_Class.ncSubject)
            {
                switch (_CurrentListType)
                {
                    case EListControlTypes.Grid:
                        {
                            if (SelectedGridItems == null) { return false; }
                            return (SelectedGridItems.Count == 2);
                        }
                    case EListControlTypes.Tree:
                        {
                            // Merging needs exactly two selected rows, and in the tree both must
                            // be of the same model type.
                            if (SelectedCompItems == null || SelectedCompItems.Count != 2) { return false; }
                            if (SelectedCompItems[0].GetType() != SelectedCompItems[1].GetType()) { return false; }
                            return true;
                        }
                }
            }
            return false;
        }

        /// <summary>
        /// Before the derived merge runs, the current layouts of both views are stored on the
        /// selected tree item. The argument tells the views whether a primary external file is
        /// linked.
        /// </summary>
        protected virtual void ExecuteMergeItems()
        {
            if(_actionInProgress) { return; }
            _actionInProgress = true;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        if(SupportedViews.Count > 0)
                            ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                        if (SupportedViews.Count > 1)
                            ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                        MergeItems(_selectedGridItems);
                        _SearchParamsChanged = true;
                        break;
                    }
                case EListControlTypes.Tree:
                    {
                        if (SupportedViews.Count > 0)
                            ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                        if (SupportedViews.Count > 1)
                            ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                        // The tree selection goes to MergeItems2 and the grid selection to
                        // MergeItems, so derived screens override the method for each view they
                        // support.
                        MergeItems2(_selectedCompItems);
                        _SearchParamsChanged = true;
                        break;
                    }
            }
            _actionInProgress = false;
        }

        /// <summary>
        /// Only documents convert, and only with exactly one selected row. In the tree, that row
        /// must be a DocListItemModel.
        /// </summary>
        private bool CanConvertDocument()
        {
            if (_actionInProgress) { return false; }
            if (NavClass == ENavigation_Class.ncDocument)
            {
                switch (_CurrentListType)
                {
                    case EListControlTypes.Grid:
                        {
                            if (SelectedGridItems == null) { return false; }
                            return (SelectedGridItems.Count == 1);
                        }
                    case EListControlTypes.Tree:
                        {
                            if (SelectedCompItems == null || SelectedCompItems.Count != 1) { return false; }
                            if (NavClass == ENavigation_Class.ncDocument) 
                                { if (SelectedCompItems[0].GetType() != typeof(DocListItemModel)) { return false; } }
                            else { return false; }
                            return true;
                        }
                }
   
            }
            return false;
        }

        /// <summary>
        /// The action lock is held around the derived ConvertItems, so the other Can checks return
        /// false until it returns.
        /// </summary>
        private void ExecuteConvertDocument()
        {
            _actionInProgress = true;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        ConvertItems(_selectedGridItems);
                        break;
                    }
                case EListControlTypes.Tree:
                    {
                        ConvertItems(_selectedCompItems);
                        break;
                    }
            }
            _actionInProgress = false;
        }

        /// <summary>
        /// Only subjects and documents can be cloned, with exactly one row selected. In the tree,
        /// the row's model class must also match the navigation class.
        /// </summary>
        private bool CanCloneItems()
        {
            if (_actionInProgress) { return false; }
            if (NavClass == ENavigation_Class.ncSubject || NavClass == ENavigation_Class.ncDocument)             
            {
                switch (_CurrentListType)
                {
                    case EListControlTypes.Grid:
                        {
                            if (SelectedGridItems == null) { return false; }
                            return (SelectedGridItems.Count == 1);
                        }
                    case EListControlTypes.Tree:
                        {
                            if (SelectedCompItems == null || SelectedCompItems.Count != 1) { return false; }
                            switch (this.NavClass)
                            {
                                case ENavigation_Class.ncDocument:
                                    {
                                        if (SelectedCompItems[0].GetType() != typeof(DocListItemModel)) { return false; }
                                        break;
                                    }
                                case ENavigation_Class.ncSubject:
                                    {
                                        if (SelectedCompItems[0].GetType() != typeof(SubjListItemModel)) { return false; }
                                        break;
                                    }
                                case ENavigation_Class.ncSource:
                                    {
                                        if (SelectedCompItems[0].GetType() != typeof(SourceListItemModel)) { return false; }
                                        break;
                                    }
                                case ENavigation_Class.ncRepository:
                                    {
                                        if (SelectedCompItems[0].GetType() != typeof(ReposListItemModel)) { return false; }
                                        break;
                                    }
                                default:
                                    { return false; }
                            }
                            return true;
                        }
                }
            }
            return false;
        }
        /// <summary>
        /// After the derived CloneItems, RefreshDisplay reloads the rows through RefreshDataList
        /// while keeping the cached layouts.
        /// </summary>
        private void ExecuteCloneItems()
        {
            _actionInProgress = true;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        CloneItems(_selectedGridItems);
                        _SearchParamsChanged = true;
                        this.RefreshDisplay();
                        break;
                    }
                case EListControlTypes.Tree:
                    {
                        CloneItems(_selectedCompItems);
                        _SearchParamsChanged = true;
                        this.RefreshDisplay();
                        break;
                    }
            }
            _actionInProgress = false;
        }

        /// <summary>
        /// Besides answering, the check trims repeating nodes in place by clearing their children
        /// and count. A node with a child count of 0 also cannot load.
        /// </summary>
        protected virtual bool CanExecuteTreeGridLoadCommand(object parameter)
        {
            if (_actionInProgress) { return false; }
            TreeListNode node = (parameter as TreeListNode);
            BaseListItemModel hgm = node.Content as BaseListItemModel;
            // A node repeating one of its ancestors has its children cleared and cannot expand,
            // which stops endless recursion through circular links.
            if (IsRepeatingItem(hgm))
            {
                hgm.CHILDNODES.Clear();
                hgm.CHILDCOUNT = 0;
                return false;
            }
            return (hgm.CHILDCOUNT > 0);
        }

        /// <summary>
        /// Child records come from GetChildRecords, based on the parent's model type. The node's
        /// current children, including a placeholder, are removed before the real ones are added,
        /// and a null child list leaves the node empty.
        /// </summary>
        protected virtual void ExecuteTreeGridLoadCommand(object parameter)
        {
            _actionInProgress = true;
            try
            {
                TreeListNode nd = parameter as TreeListNode;
                Mouse.OverrideCursor = Cursors.Wait;
                BaseListItemModel hgm = nd.Content as BaseListItemModel;
                ObservableCollection<BaseListItemModel> childList = GetChildRecords(hgm);
                nd.Nodes.Clear();
                if (childList != null)
                {
                    hgm.CHILDNODES = childList;
                    foreach (var hgmc in hgm.CHILDNODES)
                    {
                        TreeListNodeCollection tnc = nd.Nodes;
                        // Children are loaded lazily. A child with its own children gets an expand
                        // button and a placeholder entry, and the placeholder is replaced by real
                        // records when that node loads.
                        tnc.Add(new TreeListNode()
                        {
                            Content = hgmc,
                            IsExpandButtonVisible = (hgmc.CHILDCOUNT > 0) ? DefaultBoolean.True : DefaultBoolean.False
                            
                        });
                        if (hgmc.CHILDCOUNT > 0) { hgmc.CHILDNODES.Add(new BaseListItemModel()); }
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error adding items to Composite View.", "Contact Fenvalix Support", ex, true);
            }
            // The cursor and the lock are reset after the catch, so a failed load still releases
            // both.
            Mouse.OverrideCursor = null;
            _actionInProgress = false;
        }

        /// <summary>
        /// Grid reports need a focused row and a non-empty selection. PageGrid never enables
        /// reports.
        /// </summary>
        protected bool CanExecuteDisplayReport()
        {
            if (_actionInProgress) { return false; }
            bool enable = false;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        if (SelectedGridItem != null && _selectedGridItems.Count > 0)
                        {
                            enable = true;
                        }
                        break;
                    }
                case EListControlTypes.Tree:
                    {
                        if (SelectedCompItem != null && SelectedCompItems.Count > 0)
                        {
                            // A report runs only when all selected tree rows share one model type.
                            long selType = ((BaseListItemModel)SelectedCompItems[0]).ModelType;
                            enable = true;
                            foreach (var itm in this.SelectedCompItems)
                            {
                                if (((BaseListItemModel)itm).ModelType != selType) { enable = false; }
                            }

                        }
                        break;
                    }
                   
            }
            
            return enable;
        }

        /// <summary>
        /// Layouts are stored on the tree item before RunReportItem, so it holds the current column
        /// order and widths. Any list type other than Grid and PageGrid stores the composite
        /// layout.
        /// </summary>
        protected void ExecuteDisplayReport()
        {           
            if (_actionInProgress) { return; }
            _actionInProgress = true;

            if (_CurrentListType == EListControlTypes.Grid)
            {
                ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else if (_CurrentListType != EListControlTypes.PageGrid)
            {
                ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            
            RunReportItem();
           
            _actionInProgress = false;
        }

        protected virtual void RunReportItem()
        {
            // do nothing in base class
        }

        /// <summary>
        /// Icon visibility mirrors _FilterActive, and the tooltip names an advanced filter when
        /// _AdvancedAction is set. FilterSet in the broadcast is read from the field that SetValue
        /// just updated.
        /// </summary>
        private void ResetFilterStatusIcon()
        {
            string tip = "A data filter is currently active. Press Clear to restore all data.";
            if (this._AdvancedAction) { tip = "An advanced filter is currently active. Press Clear to restore all data.";  }
            this.FilterStatusVisibility = this._FilterActive;
            this.FilterStatusToolTip = tip;
            Messenger.Default.Send<FilterStatusMessage>(new FilterStatusMessage() { FilterSet = _filterStatusVisibility, ToolTip = tip });
        }
        #endregion
        #region Change Events
        protected virtual void DbPathChange(DbPathChangeMessage msg)
        {
            LogUtil.Log($"NavViewModel {_ThisViewDataType.ToString()},  DbPathChange to '{msg.DbPath}'  TreeItemSelected: {_IsTreeItemSelected.ToString()}", ELogPriority.Information);

            if (string.IsNullOrEmpty(msg.DbPath))
            {
                // An empty database path only empties the list.
                if (this.GridItemsSet != null) { GridItemsSet.Clear(); }
            }
            else
            {
                // The layout is saved under the old database before the tree is rebuilt, because
                // the file type may change which columns exist.
                if (_IsTreeItemSelected) { SaveColumnDetails(); }   // must do in case db type has changed.
                GetNavData(false);  // must do from scratch in case the file type has changed.
                // Navigation is re-selected and reprocessed only for screens already prepared by a
                // first display and with at least one entry.
                if (this.IsContentPrepared && ViewNavigation.Count > 0)
                {
                    SelectNavTreeItemMessage msgnav = new SelectNavTreeItemMessage() { ScreenType = _ThisViewDataType, SelectItem = ViewNavigation[0] };
                    Messenger.Default.Send<SelectNavTreeItemMessage>(msgnav);
                    this.ProcessViewNavigation();
                }
            }
            _SearchParamsChanged = true; // force search on next refresh since we didn't check the superclass returns for these changes.
        }

        private void OnScreenChange(ScreenChangeMessage msg)
        {
            // Entering this screen prepares views, menus and search options only once, and later
            // reloads only dirty data.
            LogUtil.Log($"NavViewModel {_ThisViewDataType.ToString()},  OnScreenChange to  '{msg.NewValue.ToString()}'  TreeItemSelcted was: {_IsTreeItemSelected.ToString()}  IsContentPrepared: {IsContentPrepared.ToString()}   Dirty: {_HasDirtyData.ToString()}  {_guid}", ELogPriority.Information);
            if (msg.NewValue == _ThisViewDataType)
            {
                _IsTreeItemSelected = true;
                if (!IsContentPrepared)
                {
                    SetBusyIndicator(true, true, "Loading Data...");
                    SetupSupportedViews();
                    SetContextMenuItems();
                    // SetInitialPanel registers the view events and shows the list type that the
                    // previous screen used.
                    SetInitialPanel(msg.OldListType);
                    RebuildSearchOptionsList();
                    IsContentPrepared = true;
                }
                else if (_HasDirtyData)
                {
                    SetBusyIndicator(true, true, "Loading Data...");
                    RefreshDisplay();
                }
                // The search controls are re-applied so the condition list matches the selected
                // option after the screen switch.
                ResetControlsList(this.SearchText, this.SelectedOptionID, this.SelectedConditionID);
                
                // The list type follows the one used on the previous screen when this screen
                // supports both views.
                if (msg.OldListType != this._CurrentListType && this.SupportedViews.Count > 1)
                { this.ExecuteToggleCompositeCommand(); }
                this.ResetFilterStatusIcon();
            }
            else
            {
                // Leaving the screen saves the column layout while the views still reflect the
                // user's changes.
                if (_IsTreeItemSelected) { SaveColumnDetails(); }
                _IsTreeItemSelected = false;
            }
            // Parameters are marked changed so the next search or filter rebuilds them instead of
            // reusing old ones.
            _SearchParamsChanged = true; // force search on next refresh since we didn't check the superclass returns for these changes.
        }
        /// <summary>
        /// Sets the views' DataContext and hooks their action events and filters. Each call adds
        /// the handlers again. SetInitialPanel is the caller here, and UnregisterEvents removes the
        /// action handlers.
        /// </summary>
        public void RegisterEvents()
        {
            if (SupportedViews.Count > 0)
            {
                // Analysis screens use a pivot grid as their first view. It gets only a
                // DataContext, with no action handler and no row filter.
                if (_ThisViewDataType == EClzScreenTypes.Analysis)
                {
                    PivotGridView gridView = (PivotGridView)SupportedViews[0].View;
                    gridView.DataContext = this;

                }
                else
                {
                    // The first view is always a grid or a pivot grid; only the grid raises row
                    // actions.
                    MainGridView gridView = (MainGridView)SupportedViews[0].View;
                    gridView.DataContext = this;
                    gridView.GridActionRequested += OnActionRequest;
                    gridView.SetupFilter(CustomRowFilterCommand);
                }
            }
            if (SupportedViews.Count > 1)
            {
                // The second view is hooked according to its type. A second view of any other type
                // is left without handlers.
                if (SupportedViews[1].ViewType == typeof(CompositeView))
                {
                    CompositeView cmpsview = (CompositeView)SupportedViews[1].View;
                    cmpsview.DataContext = this;
                    cmpsview.ItemActionRequested += OnActionRequest;
                    cmpsview.SetupFilter(CustomNodeFilterCommand);
                }
                else if (SupportedViews[1].ViewType == typeof(DrillDownView))
                {
                    DrillDownView cmpsview = (DrillDownView)SupportedViews[1].View;
                    cmpsview.DataContext = this;
                    cmpsview.ItemActionRequested += OnActionRequest;
                    cmpsview.SetupFilter(CustomNodeFilterCommand);
                }
            }
        }

        /// <summary>
        /// Grid shows view 0, and Tree shows view 1 when it exists. Any other request, such as
        /// PageGrid or Tree without a second view, leaves _CurrentListType unchanged and navigates
        /// no view.
        /// </summary>
        public virtual void SetInitialPanel(EListControlTypes useListType)
        {
            this.RegisterEvents();
            if (useListType == EListControlTypes.Grid)
            {
                SupportedViews[0].NavigateExecute();
                _CurrentListType = EListControlTypes.Grid;
                this.ShowGrid = false;
                this.ShowComposite = true;
            }
            else if (SupportedViews.Count > 1 && useListType == EListControlTypes.Tree)
            {
                SupportedViews[1].NavigateExecute();
                _CurrentListType = EListControlTypes.Tree;
                this.ShowComposite = false;
                this.ShowGrid = true;
            }

            _SearchParamsChanged = true; // force search on next refresh since we didn't check the superclass returns for these changes.

        }

        public void ResetControlsList(string stext, Int32 opt, Int32 cond)
        {
            // Both IDs are reset to -1 first, so setting the real values afterwards registers as a
            // change and rebuilds the condition list for the option's type.
            this.SelectedOptionID = -1;
            this.SelectedConditionID = -1;
            _CurrentConditionType = this.GetConditionType(opt);
            // The condition list is built for the target option before its ID is assigned, so
            // SelectedConditionID can point into it.
            this.BuildConditionsList(_CurrentConditionType,0);
            this.SearchText = stext;
            // _CurrentConditionType already matches opt's type, so this setter does not rebuild
            // the list, and the condition just built stays in place for the next assignment.
            this.SelectedOptionID = opt;
            this.SelectedConditionID = cond;
            this.InvalidateCommands();
        }

        /// <summary>
        /// Export works on the focused row, not the multi-selection. PageGrid is excluded.
        /// </summary>
        private bool CanExportItem()
        {
            if (_exportInProgress)
            {
                return false;
            }
                switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        return (SelectedGridItem != null);
                    }
                case EListControlTypes.Tree:
                    {
                        return (SelectedCompItem != null);
                    }
                default: return false;
            }
        }

        private void ExecuteExportItem()
        {
            // The guard stops a second export while one is running; CanExportItem checks the same
            // flag.
            if (!_exportInProgress)
            {
                _exportInProgress = true;
                if (_CurrentListType == EListControlTypes.Grid)
                {
                    ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                }
                else if (_CurrentListType != EListControlTypes.PageGrid)
                {
                    ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                }
                // ExportItem runs synchronously here, so clearing the flag afterwards re-enables
                // the command once the export has returned.
                ExportItem();
                _SearchParamsChanged = true;
                _exportInProgress = false;
            }
        }

        /// <summary>
        /// On the grid, entries of the external-file navigation class cannot create items. In both
        /// views, a group entry or an open editor blocks New.
        /// </summary>
        protected virtual bool CanExecuteNewItem()
        {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        if (_SelectedTreeItem != null && _SelectedTreeItem.NavClass == ENavigation_Class.ncExtFile) { return false; }
                        return (_SelectedTreeItem != null && !_SelectedTreeItem.IsGroupItem && !_EditorInUse);
                    }
                case EListControlTypes.Tree:
                    {
                        return (_SelectedTreeItem != null && !_SelectedTreeItem.IsGroupItem && !_EditorInUse);
                    }
                default:
                    return false;
            }
        }

        private void ExecuteNewItem()
        {
            if (_EditorInUse) { return; }

            // The lock is set before the editor opens, so a second click cannot open another
            // editor.
            _EditorInUse = true;
            this.InvalidateCommands();
            // The layout of the active view is stored on the tree item before the editor opens.
            // PageGrid skips this step.
            if (_CurrentListType == EListControlTypes.Grid)
            {
                ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else if(_CurrentListType != EListControlTypes.PageGrid)
            {
                ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            AddNewItem();
            _SearchParamsChanged = true;
        }

        /// <summary>
        /// PageGrid checks the tree-side SelectedCompItem, as Tree does.
        /// </summary>
        protected virtual bool CanExecuteEditItem()
        {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        return (SelectedGridItem != null && !_EditorInUse);
                    }
                case EListControlTypes.Tree:
                    {
                        return (SelectedCompItem != null && !_EditorInUse);
                    }
                case EListControlTypes.PageGrid:
                    {
                        return (SelectedCompItem != null && !_EditorInUse);
                    }
                default: return false;
            }
        }

        protected void ExecuteEditItem()
        {
            if (_EditorInUse) { return; }

            _EditorInUse = true;
            // Tree and PageGrid both store the composite layout before editing, while Grid stores
            // the grid layout.
            if (_CurrentListType == EListControlTypes.Grid)
            {
                ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else if (_CurrentListType == EListControlTypes.PageGrid)
            {
                ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else
            {
                ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            EditExistingItem();
            this._SearchParamsChanged = true;
        }

        /// <summary>
        /// Grid allows any non-empty selection.
        /// </summary>
        protected virtual bool CanDeleteItem()
        {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        if (SelectedGridItems == null) { return false; }
                        return SelectedGridItems.Count > 0;
                    }
                case EListControlTypes.Tree:
                case EListControlTypes.PageGrid:
                    {
                        if (SelectedCompItems == null) { return false; }
                        foreach(var itm in _selectedCompItems)
                        {
                            // In tree views only top-level rows can be deleted; any selected child
                            // disables the command.
                            if (((BaseListItemModel)itm).Level > 1) { return false; }
                        }
                        return SelectedCompItems.Count > 0;
                    }
                default:
                    return false;
            }
        }

        /// <summary>
        /// The layout is stored first, then confirmation is asked unless it was switched off, then
        /// the copied selection is deleted. The warning uses the count; for example, three selected
        /// rows give "delete the selected 3 items".
        /// </summary>
        private void ExecuteDeleteItem()
        {
            ObservableCollection<object> itms = new ObservableCollection<object>();
            if (_CurrentListType == EListControlTypes.Grid)
            {
                ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else
            {
                ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            msgCheckBoxData = new MsgBoxExCheckBoxData() { CheckBoxText = "Do not show again (this session)", CheckBoxIsChecked = false };
            string warnTxt = "Do you really want to delete the selected item?";
            if (_CurrentListType == EListControlTypes.Grid)
            {
                if (_selectedGridItems.Count > 1)
                { warnTxt = $"Do you really want to delete the selected {_selectedGridItems.Count.ToString()} items?"; }
            }
            else
            {
                if (_selectedCompItems.Count > 1)
                { warnTxt = $"Do you really want to delete the selected {_selectedCompItems.Count.ToString()} items?"; }
            }
            bool confirmDelete = true;
            // The confirmation can be switched off for the rest of the session with the checkbox;
            // the starting value comes from the options.
            if (_sessionDeleteItemConfirmation)
            { confirmDelete = _DialogService.ShowYesNoChkBoxMessage(warnTxt, "Confirmation", msgCheckBoxData); }
            // The checkbox is read even when no dialog was shown. It then still holds false from
            // its creation, so the session flag is unchanged.
            if (msgCheckBoxData.CheckBoxIsChecked) { _sessionDeleteItemConfirmation = false; }
            if (confirmDelete)
            {
                switch (_CurrentListType)
                {
                    case EListControlTypes.Grid:
                        {
                            foreach (var itm in _selectedGridItems)
                            {
                                itms.Add(itm);
                            }
                            // The selection is copied first because deleting may change the
                            // selected collection. Items are removed from last to first, and each
                            // call gets the total count of the batch.
                            for (int i = itms.Count - 1; i >= 0; i--)
                            {
                                object itmObj = itms[i];
                                DeleteItem(itmObj, itms.Count);
                            }
                            _SearchParamsChanged = true;
                            break;
                        }
                    case EListControlTypes.Tree:
                    case EListControlTypes.PageGrid:
                        {
                            foreach (var itm in _selectedCompItems)
                            {
                                itms.Add(itm);
                            }
                            for (int i = itms.Count - 1; i >= 0; i--)
                            {
                                object itmObj = itms[i];
                                DeleteItem(itmObj, itms.Count);
                            }
                            _SearchParamsChanged = true;
                            break;
                        }
                }
            }
            msgCheckBoxData = null;
        }
        protected virtual void ExecuteShowGroupBy()
        {
            this.ShowGroupBy =! this._ShowGroupBy;
            if (SupportedViews.Count > 0)
            {
                MainGridView gridView = (MainGridView)SupportedViews[0].View;
                if (gridView.MainGrid != null)
                {
                    // The grid's group panel is switched directly, because the TableView property
                    // is not bound to ShowGroupBy.
                    TableView tableView = (TableView)gridView.MainGrid.View;
                    tableView.ShowGroupPanel = _ShowGroupBy;
                }
            }
        }

        /// <summary>
        /// The group-panel toggle is offered only while the flat grid is showing.
        /// </summary>
        protected virtual bool CanShowGroupBy()
        {
            return this._CurrentListType == EListControlTypes.Grid;
        }

        protected virtual void ExecuteShowToolbar()
        {
            this.ShowToolBar = !this._ShowToolBar;
        }
        protected virtual bool CanShowToolbar()
        {
            return true;

        }
        private bool CanChooseColumns()
        {
            return true;
        }
        protected virtual void ExecuteChooseColumns()
        {
            ColumnChooserView ccv = new ColumnChooserView();
            // Owning the dialog by the main window keeps it centred over the main window.
            ccv.Owner = App.Current.MainWindow;
            ccv.DataContext = this;

            // PageGrid stores the grid layout, like Grid. Any other type stores the composite
            // layout.
            if (_CurrentListType == EListControlTypes.Grid)
            {
                ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else if (_CurrentListType == EListControlTypes.PageGrid)
            {
                ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }
            else
            {
                ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
            }

            // The columns are extracted before the dialog opens so it shows the current widths and
            // order. On OK, visibility follows the check boxes, and the search is cleared because
            // the searchable columns may have changed.
            if (ccv.ShowDialog().GetValueOrDefault())
            {
                foreach (MainGridColumnSettings mgcs in this.ColumnSettings)
                {
                    mgcs.Visible = mgcs.IsChecked;
                }
                RefreshDisplay(false);
                this.ExecuteClearSearchCommand();
            }
            if (ccv != null) { ccv.Close(); }
        }

        private bool CanBestFitColumns()
        {
            return (GridItemsSet != null && GridItemsSet.Count > 0);
        }

        /// <summary>
        /// The receiving view fits every column of the current list type, because BestFitAllColumns
        /// is true.
        /// </summary>
        private void ExecuteBestFitColumns()
        {   
                BestFitColumnsMessage msg = new BestFitColumnsMessage() { ListType = _CurrentListType, ScreenType = _ThisViewDataType, BestFitAllColumns= true };
                Messenger.Default.Send<BestFitColumnsMessage>(msg);
        }
        /// <summary>
        /// Expand and collapse are offered whenever the screen has a composite or drill-down view,
        /// even while the flat grid is the current list.
        /// </summary>
        private bool CanExecuteCollapseAllCommand()
        {
            if (this.SupportedViews != null)
            {
                foreach(var vm in this.SupportedViews)
                {
                    if (vm.ViewType == typeof(CompositeView) || vm.ViewType == typeof(DrillDownView)) { return true; }
                }
            }
           
            return false;
        }

        /// <summary>
        /// Keeps only selected rows at or above maxLevel after a collapse. If none remain, the
        /// collection is set to null and the getter then creates a new empty one.
        /// </summary>
        private void ResetSelectedItemsToMaxLevel(int maxLevel)
        {
            if(this.SelectedCompItems != null )
            {
                ObservableCollection<object> newitems = new ObservableCollection<object>();
                foreach (var itm in this.SelectedCompItems)
                {
                    if  (((BaseListItemModel)itm).Level <= maxLevel) { newitems.Add(itm); }
                }
                this.SelectedCompItems = null;
                if (newitems.Count > 0) { this.SelectedCompItems = newitems; }
            }
        }
        /// <summary>
        /// After each tree view collapses, selected rows below level 1 are dropped from
        /// SelectedCompItems, so the remaining selection refers only to top-level rows.
        /// </summary>
        private void ExecuteCollapseAllCommand()
        {
            if (this.SupportedViews != null)
            {
                foreach (var vm in this.SupportedViews)
                {
                    if (vm.ViewType == typeof(CompositeView))
                    {
                        CompositeView cmpvw = (CompositeView)vm.View;
                        cmpvw.CollapseAll();
                        ResetSelectedItemsToMaxLevel(1);
                    }
                    else if (vm.ViewType == typeof(DrillDownView))
                    {
                        DrillDownView ddvw = (DrillDownView)vm.View;
                        ddvw.CollapseAll();
                        ResetSelectedItemsToMaxLevel(1);
                    }

                }
            }
        }

        private bool CanExecuteExpandAllCommand()
        {
            if (this.SupportedViews != null)
            {
                foreach (var vm in this.SupportedViews)
                {
                    if (vm.ViewType == typeof(CompositeView)|| vm.ViewType ==  typeof(DrillDownView)) { return true; }
                }
            }
            return false;
        }

        protected void ExecuteExpandAllCommand()
        {
            if (this.SupportedViews == null) { return; }
            foreach (var vm in this.SupportedViews)
            {
                if (vm.ViewType == typeof(CompositeView))
                {
                    try
                    {
                        CompositeView cmpvw = (CompositeView)vm.View;
                        // Only the nodes of selected rows are expanded. With an empty selection,
                        // nothing expands.
                        foreach (var itm in this.SelectedCompItems)
                        {
                            var nd =cmpvw.tRView.GetNodeByContent(itm);
                            // Expansion is capped at one level below each selected node. The cap
                            // is then set back to 99 so later expand actions are not limited.
                            cmpvw.MaxExpandAllLevel = nd.Level + 1;
                            cmpvw.tRView.ExpandNode((nd as DevExpress.Data.TreeList.TreeListNodeBase).RowHandle);
                        }
                        cmpvw.MaxExpandAllLevel = 99;
                    }
                    catch (Exception ex)
                    {
                        // A failure is reported for each view separately, and the loop continues
                        // with the next view.
                        LogUtil.Log("Exception while Executing Main View Expand All", ELogPriority.Information);
                        LogUtil.LogException(ex);
                        _DialogService.ShowNonCriticalExceptionMessage("Fenvalix had a problem expanding all the requested records.", "Collapse all nodes and try again.", ex.Message, true);
                    }
                }
                else if (vm.ViewType == typeof(DrillDownView))
                {
                    try
                    {
                        DrillDownView ddvw = (DrillDownView)vm.View;
                        foreach (var itm in this.SelectedCompItems)
                        {
                            var nd = ddvw.tRView.GetNodeByContent(itm);
                            ddvw.MaxExpandAllLevel = nd.Level + 1;
                            ddvw.tRView.ExpandNode((nd as DevExpress.Data.TreeList.TreeListNodeBase).RowHandle);
                        }
                        ddvw.MaxExpandAllLevel = 99;
                    }
                    catch (Exception ex)
                    {
                        LogUtil.Log("Exception while Executing Main View Expand All", ELogPriority.Information);
                        LogUtil.LogException(ex);
                        _DialogService.ShowNonCriticalExceptionMessage("Fenvalix had a problem expanding all the requested records.", "Collapse all nodes and try again.", ex.Message, true);
                    }
                }
            }
        }

        /// <summary>
        /// Call this after any change to the selection, list type, editor lock or rows. It also
        /// raises SearchEnabled, whose getter depends on the row count.
        /// </summary>
        public virtual void InvalidateCommands ()
        {
            this.NewItemCommand.RaiseCanExecuteChanged();
            this.EditItemCommand.RaiseCanExecuteChanged();
            this.DeleteItemCommand.RaiseCanExecuteChanged();
            this.ExportItemCommand.RaiseCanExecuteChanged();
            this.ShowGroupByCommand.RaiseCanExecuteChanged();
            this.ShowToolbarCommand.RaiseCanExecuteChanged();
            this.ChooseColumnsCommand.RaiseCanExecuteChanged();
            this.BestFitColumnsCommand.RaiseCanExecuteChanged();
            this.RunReportCommand.RaiseCanExecuteChanged();
            this.RunAllExcelCommand.RaiseCanExecuteChanged();
            this.RunSelectedExcelCommand.RaiseCanExecuteChanged();
            this.RaisePropertyChanged("SearchEnabled");
            this.SimpleSearchCommand.RaiseCanExecuteChanged();
            this.AdvancedSearchCommand.RaiseCanExecuteChanged();
            this.ClearSearchCommand.RaiseCanExecuteChanged();
            this.SimpleFilterCommand.RaiseCanExecuteChanged();
            this.AdvancedFilterCommand.RaiseCanExecuteChanged();
            this.ClearFilterCommand.RaiseCanExecuteChanged();
            this.ToggleCompositeCommand.RaiseCanExecuteChanged();
            this.MergeItemsCommand.RaiseCanExecuteChanged();
            this.CloneItemCommand.RaiseCanExecuteChanged();
            this.ConvertItemCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Grid row actions open the editor when CanExecuteEditItem allows it. PageGrid and other
        /// list types ignore the request.
        /// </summary>
        protected virtual void OnActionRequest(object sender, EventParamArgs e)
        {
            switch (this._CurrentListType)
            {
                case EListControlTypes.Grid:
                    {
                        if (this.CanExecuteEditItem()) { this.ExecuteEditItem(); }
                        break;
                    }
                case EListControlTypes.Tree:
                    {
                        // In tree views only the alternate action opens the editor, so a plain
                        // double-click can expand a node instead.
                        if(e.AlternateAction && CanExecuteEditItem()) { this.ExecuteEditItem(); }
                        break;
                    }
                default:
                    return;
            }
        }

        private void OnListDataUpdated(object sender, DataService.ListRefreshEventArgs e)
        {
            if (e.DataType == this._ThisViewDataType)
            {
                // The list type value is an index into SupportedViews, so updates for a view this
                // screen does not have are ignored.
                if (SupportedViews != null && SupportedViews.Count > (int)e.UpdatedListType && (int)e.UpdatedListType >= 0)
                {
                    // GetGridList returns an empty list in this class. The new collection replaces
                    // the old one through the property, so bindings see the change.
                    GridItemsSet = GetGridList();
                    SupportedViews[(int)e.UpdatedListType].NavigateExecute();
                }
                this.InvalidateCommands();
                _SearchParamsChanged = true; // force search on next refresh since we didn't check the superclass returns for these changes.
            }
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Detaches the data-service handler and the views' action handlers, then disposes every
        /// view in SupportedViews that has been created.
        /// </summary>
        public void UnregisterEvents()
        {
            _DataService.ListDataUpdated -= OnListDataUpdated;

            if (SupportedViews != null)
            {
                foreach (var vm in SupportedViews)
                {
                    if (vm.View != null)
                    {
                        if (vm.ViewType == typeof(MainGridView))
                        {
                            MainGridView gridView = (MainGridView)vm.View;
                            gridView.GridActionRequested -= OnActionRequest;
                            gridView.Dispose();
                        }
                        else if (vm.ViewType == typeof(PivotGridView))
                        {
                            PivotGridView gridView = (PivotGridView)vm.View;
                            gridView.Dispose();
                        }
                        else if (vm.ViewType == typeof(CompositeView))
                        {
                            CompositeView cmpsview = (CompositeView)vm.View;
                            cmpsview.ItemActionRequested -= OnActionRequest;
                            cmpsview.Dispose();
                        }
                        else if (vm.ViewType == typeof(DrillDownView))
                        {
                            DrillDownView ddview = (DrillDownView)vm.View;
                            ddview.ItemActionRequested -= OnActionRequest;
                            ddview.Dispose();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Captures both views into the selected item and saves them through UpdateCustomColumnSet.
        /// A failure is shown but not rethrown, so screen switches, database changes and shutdown
        /// continue.
        /// </summary>
        protected virtual void SaveColumnDetails()
        {
            try
            {
                this.ExtractGridColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                this.ExtractCompositeColumnDetails(_DataService.GetCurrentExtFileID().HasValue);
                _DataService.UpdateCustomColumnSet(_SelectedTreeItem);
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while saving the grid column configuration.", "Contact Fenvalix support.", ex, true);
            }
        }

        /// <summary>
        /// Captures the current grid (or pivot) layout into the selected item's CustomGridColumns;
        /// returns whether a layout was captured.
        /// </summary>
        protected bool ExtractGridColumnDetails(bool primaryWasPrevSet)
        {
            bool extracted = false;
            if (SupportedViews.Count > 0 && _SelectedTreeItem != null)
            {
                if (SupportedViews[0].ViewType == typeof(PivotGridView))
                {
                    PivotGridView gridView = (PivotGridView)SupportedViews[0].View;
                    if (gridView != null && _SelectedTreeItem != null)
                    {
                        // Pivot views save their full layout text instead of column settings.
                        _SelectedTreeItem.CustomGridColumns = gridView.SavePivotLayout();
                        extracted = true;
                    }
                }
                else
                {
                    MainGridView gridView = (MainGridView)SupportedViews[0].View;
                    if (gridView != null)
                    {
                        // The flag tells the view whether the external-ID columns were shown
                        // before, so their saved visibility is read correctly.
                        _GridColSettings = gridView.UpdateColumnSettingsFromCurrent(_GridColSettings, primaryWasPrevSet);
                        // Sort settings are read only when the grid control exists; otherwise the
                        // previous sort list is kept.
                        if (gridView.MainGrid != null)
                        {  _GridSortSettings = gridView.UpdateCurrentSortSettings(); }
                    }

                    // An empty column set is never serialized, so a view without columns cannot
                    // overwrite a saved layout.
                    if (_GridColSettings != null && _GridColSettings.Count > 0 )
                    {
                        MainGridSettings msgv = new MainGridSettings() { Columns = _GridColSettings.ToList(), SortDescriptions = _GridSortSettings };
                        _SelectedTreeItem.CustomGridColumns = Serializer.Serialize(msgv);
                        extracted = true;
                    }
                }
            }
            return extracted;
        }
        /// <summary>
        /// Same capture for view 1, writing CustomCompositeColumns. A screen with one view, or with
        /// no selected item, leaves the composite layout unchanged.
        /// </summary>
        protected void ExtractCompositeColumnDetails(bool primaryWasPrevSet)
        {
            if (SupportedViews.Count > 1 && _SelectedTreeItem != null)
            {
                if (SupportedViews[1].ViewType == typeof(CompositeView))
                {
                    CompositeView cmpsview = (CompositeView)SupportedViews[1].View;
                    if (cmpsview != null)
                    {
                        _TreeColSettings = cmpsview.UpdateColumnSettingsFromCurrent(_TreeColSettings, primaryWasPrevSet);
                        _TreeSortSettings = cmpsview.UpdateCurrentSortSettings();
                    }

                    if (_TreeColSettings != null && _TreeColSettings.Count > 0)
                    {
                        MainGridSettings msgv = new MainGridSettings() { Columns = _TreeColSettings.ToList(), SortDescriptions = _TreeSortSettings };
                        _SelectedTreeItem.CustomCompositeColumns = Serializer.Serialize(msgv);
                    }
                }

                else if (SupportedViews[1].ViewType == typeof(DrillDownView))
                {
                    DrillDownView cmpsview = (DrillDownView)SupportedViews[1].View;
                    if (cmpsview != null)
                    {
                        _TreeColSettings = cmpsview.UpdateColumnSettingsFromCurrent(_TreeColSettings, primaryWasPrevSet);
                        _TreeSortSettings = cmpsview.UpdateCurrentSortSettings();
                    }

                    if (_TreeColSettings != null && _TreeColSettings.Count > 0)
                    {
                        MainGridSettings msgv = new MainGridSettings() { Columns = _TreeColSettings.ToList(), SortDescriptions = _TreeSortSettings };
                        _SelectedTreeItem.CustomCompositeColumns = Serializer.Serialize(msgv);
                    }
                }
            }
        }

       

        protected virtual string UpdateGridColumnSettings()
	    {
            String gridSettingsText = "";
            try
            {
                // The defaults and the custom set are separate deserialized objects. When no
                // custom layout exists yet, both are read from DefaultGridColumns, and the merge
                // then only re-syncs IDs and headers.
                MainGridSettings msgdflt = Serializer.Deserialize<MainGridSettings>(_SelectedTreeItem.DefaultGridColumns) as MainGridSettings;
                MainGridSettings msgcust;
                if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns)) 
                {
                    msgcust = Serializer.Deserialize<MainGridSettings>(_SelectedTreeItem.DefaultGridColumns) as MainGridSettings;
                }
                else
                {
                    msgcust = Serializer.Deserialize<MainGridSettings>(_SelectedTreeItem.CustomGridColumns) as MainGridSettings;
                }

                // Reconciles saved custom columns with the current defaults. A default with Width
                // > 0 is added if the custom set lacks it, and its ColumnID is re-synced. A
                // default with Width 0 removes that field from the custom set.
                foreach (MainGridColumnSettings msdflt in msgdflt.Columns)
                {
                    if (msdflt.Width > 0) 
                    {
                        bool isIn = false;
                        foreach(MainGridColumnSettings mscust in msgcust.Columns)
                        {
                            if (mscust.FieldName == msdflt.FieldName)
                            {
                                mscust.ColumnID = msdflt.ColumnID;
                                isIn = true;
                                // The user-field headers come from the options each time, so
                                // renamed user fields show up in saved layouts.
                                switch (mscust.FieldName)
                                {
                                    case "ALTFIELD1":
                                        {
                                            mscust.HeaderText = this.GetUserFieldText(1);
                                            break;
                                        }
                                    case "ALTFIELD2":
                                        {
                                            mscust.HeaderText = this.GetUserFieldText(2);
                                            break;
                                        } 
                                        case "USERFIELD1":
                                        {
                                            mscust.HeaderText = this.GetUserFieldText(3);
                                            break;
                                        }
                                    case "USERFIELD2":
                                        {
                                            mscust.HeaderText = this.GetUserFieldText(4);
                                            break;
                                        } 
                                 }
                                break;
                            }
                        }
                        if (!isIn) 
                        {
                            msgcust.Columns.Add(msdflt); 
                        } // didn't exist, has been added.
                    }
                    else
                    {  
                        foreach (MainGridColumnSettings mscust in msgcust.Columns) 
                        {
                            if(mscust.FieldName == msdflt.FieldName) 
                            {
                                // Removal inside the foreach is followed at once by break, so the
                                // enumeration does not continue over the changed list.
                                msgcust.Columns.Remove(mscust);
                                break;
                            }
                        }
                        
                    } // exists at zero, needs to be removed.
                }
                // Renumbering after the merge closes the gaps left by removed columns and places
                // added ones.
                msgcust.Columns = CheckPositions(msgcust.Columns);
                // Marks the layout as reconciled so RefreshDisplay does not merge it again until
                // the flag is cleared by a selection change or a user-field update.
                _SelectedTreeItem.UpdatedGridColumns = true;
                _GridColSettings = new ObservableCollection<MainGridColumnSettings>(msgcust.Columns);
                RaisePropertyChanged("GridColumnSettings");
                RaisePropertyChanged("ColumnSettings");
 
                gridSettingsText = Serializer.Serialize(msgcust);
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while updating the grid column settings.", "Contact Fenvalix support.", ex, true);
            }
            // An empty string is returned if anything above throws. UpdatedGridColumns is then not
            // set, so the next refresh tries the merge again.
            return gridSettingsText;
        }

        /// <summary>
        /// Renumbers the visible, placed columns to a gap-free 0..n order and then returns the list
        /// sorted by ColumnID. For example, PositionIndex {4, -1, 1, 7 (hidden)} becomes 4→1 and
        /// 1→0, while -1 and the hidden 7 stay as they are.
        /// </summary>
        private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings> columns)
        {
            // LINQ OrderBy is stable, so columns with equal PositionIndex keep their list order
            // when they are renumbered.
            List<MainGridColumnSettings> orderedList = columns.OrderBy(x => x.PositionIndex).ToList();
            int vIndex = 0;
            foreach (MainGridColumnSettings msglv in orderedList)
            {
                if (msglv.Visible && msglv.PositionIndex > -1)
                {
                    msglv.PositionIndex = vIndex;
                    vIndex++;
                }
            }
            // The result is ordered by ColumnID, the order in which the layout is serialized,
            // while PositionIndex carries the display order.
            return orderedList.OrderBy(x => x.ColumnID).ToList();
        } 

        /// <summary>
        /// Merges the derived composite defaults into the item's saved composite layout, marks the
        /// item reconciled and loads _TreeColSettings. It returns the serialized result, or an
        /// empty string on failure.
        /// </summary>
        protected string UpdateCompositeColumns(NavTreeModel selectedTreeItem)
        {
            String catCustColumnSettingsText = "";
            try
            {
                MainGridSettings msgdflt = GetDefaultCompositeColumnSettings();
                MainGridSettings msgcust;
                if (string.IsNullOrEmpty(selectedTreeItem.CustomCompositeColumns))
                {
                    // With no custom layout yet, the derived defaults are stored on the tree item
                    // and a separate deserialized copy is edited, so the defaults object itself is
                    // not changed.
                    selectedTreeItem.DefaultCompositeColumns = Serializer.Serialize(msgdflt);
                    msgcust = Serializer.Deserialize<MainGridSettings>(selectedTreeItem.DefaultCompositeColumns) as MainGridSettings;
                }
                else
                {
                    msgcust = Serializer.Deserialize<MainGridSettings>(selectedTreeItem.CustomCompositeColumns) as MainGridSettings;
                }

                foreach (MainGridColumnSettings msdflt in msgdflt.Columns)
                {
                    if (msdflt.Width > 0)
                    {
                        bool isIn = false;
                        foreach (MainGridColumnSettings mscust in msgcust.Columns)
                        {
                            if (mscust.FieldName == msdflt.FieldName)
                            {
                                isIn = true;
                                mscust.ColumnID = msdflt.ColumnID;
                                // For composite columns the display attributes always follow the
                                // defaults; only visibility, width, position and sorting stay
                                // user-owned.
                                mscust.HeaderText = msdflt.HeaderText;
                                mscust.ShowHeaderToolTip = msdflt.ShowHeaderToolTip;
                                mscust.SortComparerType = msdflt.SortComparerType;
                                mscust.TextAlignment = msdflt.TextAlignment;
                                mscust.TextTrimming = msdflt.TextTrimming;
                                mscust.ToolPanelConditionType = msdflt.ToolPanelConditionType;
                                break;
                            }
                        }
                        if (!isIn) 
                        {
                            msgcust.Columns.Add(msdflt);
                        }

                    }
                    else
                    {
                        foreach (MainGridColumnSettings mscust in msgcust.Columns)
                        {
                            if (mscust.FieldName == msdflt.FieldName)
                            {
                                msgcust.Columns.Remove(mscust);
                                break;
                            }
                        }
                    }
                }
                msgcust.Columns = CheckPositions(msgcust.Columns);
                selectedTreeItem.UpdatedCompColumns = true;
                _TreeColSettings = new ObservableCollection<MainGridColumnSettings>(msgcust.Columns);
                RaisePropertyChanged("TreeColumnSettings");
                RaisePropertyChanged("ColumnSettings");  

                catCustColumnSettingsText = Serializer.Serialize(msgcust);
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while updating the composite grid column settings.", "Contact Fenvalix support.", ex, true);
            }
            return catCustColumnSettingsText;
	    }

        /// <summary>
        /// Pushes the cached layouts and sort lists into view 0 and view 1 and tags each view with
        /// the screen type. The second argument tells each view whether a primary external ID
        /// exists.
        /// </summary>
        protected virtual void SetupGridColumns()
        {
            LogUtil.Log($"SetupGridColumns - {SupportedViews.Count.ToString()} SupportedViews", ELogPriority.Information);

            if (SupportedViews.Count > 0)
            {   
                MainGridView tempGridView = (MainGridView)SupportedViews[0].View;
                if (tempGridView != null)
                {
                    // The external-ID flag lets each view decide whether the external-ID columns
                    // can be shown.
                    tempGridView.SetupGridColumns(_GridColSettings, _DataService.GetPrimaryExternalID()!= null, false);
                    tempGridView.SetupGridSorting(_GridSortSettings);
                    tempGridView.MyScreenType = this._ThisViewDataType;
                }
                
                if (SupportedViews.Count > 1)
                {   
                    CompositeView tempTreeView = (CompositeView)SupportedViews[1].View;
                    if (tempTreeView != null)
                    {
                        tempTreeView.SetupGridColumns(_TreeColSettings, _DataService.GetPrimaryExternalID() != null, false);
                        tempTreeView.SetupGridSorting(_TreeSortSettings);
                        tempTreeView.MyScreenType = this._ThisViewDataType;
                    }
                }
            }
            RaisePropertyChanged("GridColumnSettings");
            RaisePropertyChanged("TreeColumnSettings");
            RaisePropertyChanged("ColumnSettings");
        }

        /// <summary>
        /// Called by ProcessViewNavigation and on first display. The base version adds no menu
        /// items.
        /// </summary>
        protected virtual void SetContextMenuItems()
        { return; }

        /// <summary>
        /// Called once on first display, before SetInitialPanel. SupportedViews must be filled by
        /// then, because SetInitialPanel and RegisterEvents index it.
        /// </summary>
        protected virtual void SetupSupportedViews()
        { return; }

        protected virtual void MsgMonitor(string action)
        {
            // Option changes restyle the lines and search borders on every screen, before the
            // per-screen handling below.
            if (action == "OPTION PROPERTY CHANGED") 
            {
                this.UpdateVisualSettings();
            }
            switch (_ThisViewDataType)
            {
                case EClzScreenTypes.Planning:
                    if (action == "PROJECT CLOSING" || action == "CLOSE SAVED PROJECT WINDOW" || action == "OBJECTIVE CLOSING" || action == "ACTIVITY CLOSING" ||
                        action == "CLOSE SAVED OBJECTIVE WINDOW" || action == "CLOSE SAVED ACTIVITY WINDOW" || action == "DOCUMENT CLOSING" || action == "CLOSE SAVED DOCUMENT WINDOW" ||
                        action == "SUBJECT CLOSING" || action == "CLOSE SAVED SUBJECT WINDOW") 
                    {
                        // Closing an editor releases the single-editor lock that ExecuteNewItem,
                        // ExecuteEditItem or EditorOpening set, and commands are re-evaluated.
                        this._EditorInUse = false;
                        this.InvalidateCommands();
                    }
                    break;

                // With Tree or PageGrid current, the closes of the listed child-record editors
                // also release the lock. With the flat grid current, only the screen's own record
                // editor does.
                case EClzScreenTypes.Repositories:
                    if (_CurrentListType == EListControlTypes.Tree || _CurrentListType == EListControlTypes.PageGrid)
                    {
                        if (action == "REPOSITORY CLOSING" || action == "CLOSE SAVED REPOS WINDOW" || action == "SOURCE CLOSING" || action == "CLOSE SAVED SOURCE WINDOW" ||
                        action == "DOCUMENT CLOSING" || action == "CLOSE SAVED DOCUMENT WINDOW" || action == "SUBJECT CLOSING" || action == "CLOSE SAVED SUBJECT WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    else
                    {
                        if (action == "REPOSITORY CLOSING" || action == "CLOSE SAVED REPOS WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    break;
                case EClzScreenTypes.Sources:
                    if (_CurrentListType == EListControlTypes.Tree || _CurrentListType == EListControlTypes.PageGrid)
                    {
                        if (action == "SOURCE CLOSING" || action == "CLOSE SAVED SOURCE WINDOW" || action == "DOCUMENT CLOSING" ||
                        action == "CLOSE DOCUMENT WINDOW" || action == "SUBJECT CLOSING" || action == "CLOSE SAVED SUBJECT WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    else
                    {
                        if (action == "SOURCE CLOSING" || action == "CLOSE SAVED SOURCE WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    break;
                case EClzScreenTypes.Information_Records:
                        if (_CurrentListType == EListControlTypes.Tree || _CurrentListType == EListControlTypes.PageGrid)
                        {
                            if (action == "DOCUMENT CLOSING" || action == "CLOSE SAVED DOCUMENT WINDOW" || action == "SUBJECT CLOSING" ||
                            action == "CLOSE SUBJECT WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    else
                    {
                        // A user-field rename clears both cached layouts and the reconciled flags,
                        // so RefreshDisplay reads the new headers in again.
                        if(action == "UPDATE THE USER FIELD COLUMNS" )
                        {
                            if(_SelectedTreeItem != null)
                            {
                                _SelectedTreeItem.UpdatedGridColumns = false;
                                _SelectedTreeItem.UpdatedCompColumns = false;
                                _GridColSettings = null;
                                _TreeColSettings = null;
                                this.RefreshDisplay();
                            }
                        }
                        else if (action == "DOCUMENT CLOSING" || action == "CLOSE SAVED DOCUMENT WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    break;
                case EClzScreenTypes.MEDIALIST:
                    if (_CurrentListType == EListControlTypes.Tree || _CurrentListType == EListControlTypes.PageGrid)
                    {
                        if (action == "SUBJECT CLOSING" || action == "CLOSE SAVED SUBJECT WINDOW" || action == "DOCUMENT CLOSING" ||
                        action == "CLOSE DOCUMENT WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    else
                    {
                        if (action == "UPDATE THE USER FIELD COLUMNS")
                        {
                            if (_SelectedTreeItem != null)
                            {
                                _SelectedTreeItem.UpdatedGridColumns = false;
                                _SelectedTreeItem.UpdatedCompColumns = false;
                                _GridColSettings = null;
                                _TreeColSettings = null;
                                this.RefreshDisplay();
                            }
                        }
                        else if (action == "SUBJECT CLOSING" || action == "CLOSE SAVED SUBJECT WINDOW")
                        {
                            this._EditorInUse = false;
                            this.InvalidateCommands();
                        }
                    }
                    break;
                // Report screens release the lock when the report designer closes.
                case EClzScreenTypes.Reports:
                    if (action == "REPORT DESIGNER CLOSING" || action == "CLOSE SAVED REPORT DESIGNER WINDOW")
                    {
                        this._EditorInUse = false;
                        this.InvalidateCommands();
                    }
                    break;
                // Analysis clears only the tree cache on a user-field update. _GridColSettings is
                // kept, so RefreshDisplay does not rebuild the grid layout.
                case EClzScreenTypes.Analysis:
                    if (action == "SUBJECT CLOSING" || action == "CLOSE SAVED SUBJECT WINDOW" || action == "DOCUMENT CLOSING" || action == "CLOSE DOCUMENT WINDOW")
                    {
                        this._EditorInUse = false;
                        this.InvalidateCommands();
                    }
                    else if(action == "UPDATE THE USER FIELD COLUMNS")
                    {
                        if (_SelectedTreeItem != null)
                        {
                            _SelectedTreeItem.UpdatedGridColumns = false;
                            _SelectedTreeItem.UpdatedCompColumns = false;
                            _TreeColSettings = null;
                            this.RefreshDisplay();
                        }
                    }
                    break;
            }
        }

        protected virtual void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            // During an orderly shutdown the layout is saved and the callback is answered with
            // false. During an unstable shutdown nothing is saved.
            if (!ShutdownService.UnstableShutdownInProgress)
            {
                this.SaveColumnDetails();
                nMsg(false);
            }
        }

        /// <summary>
        /// Returns an empty list here. Derived screens return their rows, which OnListDataUpdated
        /// assigns to GridItemsSet.
        /// </summary>
        protected virtual ObservableCollection<T> GetGridList()
        { return new ObservableCollection<T>(); }

        /// <summary>
        /// Called by RefreshDisplay after the columns are set up and before the search options are
        /// rebuilt.
        /// </summary>
        protected virtual void RefreshDataList()
        { return; }

        protected virtual void ExportItem()
        { return; }

        protected virtual void AddNewItem()
        { return; }

        protected virtual void EditExistingItem()
        { return; }

        /// <summary>
        /// Called once per selected row, last row first, with totalcount holding the size of the
        /// whole batch.
        /// </summary>
        protected virtual void DeleteItem(object item, int totalcount = 1)
        { return; }
        protected virtual void BulkEditItem(ObservableCollection<object> items)
        { return; }

        protected virtual void MergeItems(ObservableCollection<object> items)
        { return; }

        protected virtual void MergeItems2(ObservableCollection<object> items)
        { return; }

        protected virtual void CloneItems(ObservableCollection<object> items)
        { return; }

        protected virtual void ConvertItems(ObservableCollection<object> items)
        { return; }

        /// <summary>
        /// RefreshDisplay calls this instead of building columns when the document overview group
        /// is selected.
        /// </summary>
        public virtual void DisplayOverviewGroup() {return; }

        #region Search Stuff
        /// <summary>
        /// Enter in the search box runs a search or a filter according to the SearchFilterOnEnter
        /// option, and only when the matching Can check passes.
        /// </summary>
        public void tb_SearchRequested(object sender, EventArgs e)
        {
            
            if (this._ConfigService.GetOptions().SearchFilterOnEnter == ESearchFilterOnEnterType.Search)
            {
                if (CanExecuteSearchCommand()) { ExecuteSearchCommand(); }
            }
            else
            {
                if (CanExecuteFilterCommand()) { ExecuteFilterCommand(); }
            }            
        }

        private bool CanExecuteToggleCompositeCommand()
        {
            return CanDoToggleCompositeCommand();
        }

        /// <summary>
        /// The base class always allows switching; derived screens can override this to block it.
        /// </summary>
        public virtual bool CanDoToggleCompositeCommand()
        {
            return true;
        }

        private void ExecuteToggleCompositeCommand()
        {
            LogUtil.Log($"TOGGLE GRID/COMPOSITE: Current List type: {_CurrentListType.ToString()} on {_ThisViewDataType.ToString()} screen",ELogPriority.Information);
            int currRecord = -1;
            if (_CurrentListType == EListControlTypes.Grid)
            {
                // The current view is refreshed without match styling before the switch, and the
                // record index is taken so the same record can be selected in the other view.
                RefreshMainDisplayMessage msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = false };
                Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                
                currRecord = this.GetCurrentRecordIndex();
                _CurrentListType = EListControlTypes.Tree;
                this.ShowComposite = false;
                this.ShowGrid = true;
                // SupportedViews is indexed by the list type value, so GRID must map to position 0
                // and COMPOSITE to position 1, as in SetInitialPanel.
                SupportedViews[(int)_CurrentListType].NavigateExecute();
                // In the tree, matches are styled only for a plain search. With a filter or no
                // matches, the data is refreshed without match styling.
                if (MatchedRows.Count > 0 && !_FilterActive)
                    {
                        msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = true, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                        Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                    }
                    else if (MatchedRows.Count > 0 && _FilterActive)
                    {
                        msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                        Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                    }
                    else
                    { 
                        msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                        Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                    }
            }
            else if (_CurrentListType != EListControlTypes.PageGrid)
            {
                // Switching from the tree back to the grid follows the same steps. PageGrid takes
                // neither branch and only marks the parameters changed.
                RefreshMainDisplayMessage msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = false };
                Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                currRecord = this.GetCurrentRecordIndex();
                _CurrentListType = EListControlTypes.Grid;
                this.ShowGrid = false;
                this.ShowComposite = true;
                SupportedViews[(int)_CurrentListType].NavigateExecute();
                // A filter stays on after switching to the grid only if matches exist.
                FilterActive = _FilterActive && MatchedRows.Count > 0;  // and we really have results
                if (MatchedRows.Count > 0 && !_FilterActive)
                    {
                        msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = true, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                        Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                    }
                    else if (MatchedRows.Count > 0 && _FilterActive)
                    {
                        msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                        Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                    }
                    else
                    { 
                        msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                        Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                    }

            }
            // Record indexes are GridItemsSet positions, valid in both views; -1 means nothing was
            // focused.
            if(currRecord >= 0)
                this.SelectRecord(currRecord);
            _SearchParamsChanged = true;
        }

        private bool CanExecuteSearchCommand()
        {
            return CanDoSearchFilterCommand();
        }

        /// <summary>
        /// Empty text with a non-boolean option clears all match flags and reports it, while
        /// boolean options search without text. Otherwise grid updates are batched while parameters
        /// are rebuilt and rows flagged, and PerformFindAction then moves to a match.
        /// </summary>
        private void ExecuteSearchCommand()
        {
            if (String.IsNullOrEmpty(SearchText) && (_OptionItemList[_SelectedOptionID].ConditionType != EToolPanelConditionTypes.Boolean))
            {
                ClearMatches();  // handles updating grid data controls as necessary.
                _SearchActive = false;
                _CurrentMatchPsn = -1;
                _DialogService.ShowInfoMessage("Search criteria were not entered.", "Search Results");
                return;
            }

            Mouse.OverrideCursor = Cursors.Wait;
            {
                foreach (var itm in SupportedViews)
                {
                    if (itm.View.GetType() == typeof(MainGridView))
                        ((MainGridView)itm.View).MainGrid.BeginDataUpdate();
                    else if (itm.View.GetType() == typeof(CompositeView))
                        ((CompositeView)itm.View).TreeGrid.BeginDataUpdate();
                }
                // Only the subject selector shares its search settings with the search tool.
                if (this.GetType() == typeof(SubjectSelectorViewModel))
                { SetSearchToolSettings(); }
                _AdvancedAction = false;
                this.ProcessSearchParameters();
                foreach (var itm in SupportedViews)
                {
                    if (itm.View.GetType() == typeof(MainGridView))
                        ((MainGridView)itm.View).MainGrid.EndDataUpdate();
                    else if (itm.View.GetType() == typeof(CompositeView))
                        ((CompositeView)itm.View).TreeGrid.EndDataUpdate();
                }
                PerformFindAction();
            };
            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// DoAdvancedSearch resets the cursor before its dialog opens, so the wait cursor is not
        /// shown while the user fills it in.
        /// </summary>
        private void ExecuteAdvSearchCommand()
        {
            Mouse.OverrideCursor = Cursors.Wait;
            DoAdvancedSearch();
            
            Mouse.OverrideCursor = null;
        }

        private void ProcessSearchParameters()
        {
            try
            {
                if (_SearchParametersList == null) { LogUtil.Log("NavigatedViewModel.ProcessSearchParams:  Null SearchParametersList!!", ELogPriority.Error); return; }
                if (_OptionItemList == null) { LogUtil.Log("NavigatedViewModel.ProcessSearchParams:  Null OptionItemList!!", ELogPriority.Error); return; }
                if (string.IsNullOrEmpty(_SearchText)) { _SearchText = string.Empty; }
                // Parameters are rebuilt only when something changed, or when a filter is active
                // and the search must be combined with it.
                if (_SearchParamsChanged || _FilterActive)
                {
                    IsAllMatchS = true;
                    if (_SearchParametersList.Count > 0)
                    { _SearchParametersList.Clear(); }

                    // The two advanced options split the text at the first comma into two string
                    // parameters. "Smith, John" gives "Smith" and "John"; text without a comma
                    // gives "Smith" and "". The "<advanced 2>" option compares the first part
                    // against OTHERSURNAMES instead of Name1.
                    if ((string.Compare(_OptionItemList[_SelectedOptionID].MappingName, "<advanced 1>") == 0) ||
                       string.Compare(_OptionItemList[_SelectedOptionID].MappingName, "<advanced 2>") == 0)
                    {
                        _AdvancedAction = false;
                        // perform old advanced.
                        int nSep = _SearchText.IndexOf(",");
                        // For "Smith, John", nSep is 5 and the text length is 11. The first part
                        // is "Smith", and the second Substring starts at 6 with length 11-5-1 = 5,
                        // giving " John", which is trimmed to "John".
                        if (nSep < 0) { nSep = _SearchText.Length; }
                        string sTxt1 = _SearchText.Substring(0, nSep).Trim();
                        string sTxt2 = "";
                        if (nSep < SearchText.Length) { sTxt2 = _SearchText.Substring(nSep + 1, _SearchText.Length - nSep - 1).Trim(); }
                        string sMapNm = "Name1";

                        if (string.Compare(_OptionItemList[_SelectedOptionID].MappingName, "<advanced 2>") == 0)
                        {
                            sMapNm = "OTHERSURNAMES";
                        }
                        _SearchParametersList.Add(new SearchParameterItem()
                        {
                            ColumnLabel = "",
                            SearchText = sTxt1,
                            MappingName = sMapNm,
                            ConditionType = EToolPanelConditionTypes.String,
                            Include = true,
                            SearchCondition = _SelectedConditionID
                        });
                        _SearchParametersList.Add(new SearchParameterItem()
                        {
                            ColumnLabel = "",
                            SearchText = sTxt2,
                            MappingName = "Name2",
                            ConditionType = EToolPanelConditionTypes.String,
                            Include = true,
                            SearchCondition = _SelectedConditionID
                        });
                    }
                    else
                    {
                        // For ordinary options, one parameter per searchable column is created.
                        // Only the selected column is included and carries the text, and the
                        // others are placeholders the advanced dialog can fill in.
                        foreach (var itmHdr in _OptionItemList)
                        {
                            if (itmHdr.Header.GetType() == typeof(String) && !string.IsNullOrEmpty(itmHdr.Header.ToString()))
                            {
                                if ((string.Compare(itmHdr.MappingName, "<advanced 1>") != 0) &&
                                    (string.Compare(itmHdr.MappingName, "<advanced 2>") != 0))
                                {

                                    if (itmHdr.MappingName == _OptionItemList[_SelectedOptionID].MappingName)
                                    {
                                        _SearchParametersList.Add(new SearchParameterItem()
                                        {
                                            ColumnLabel = itmHdr.Header.ToString(),
                                            SearchText = _SearchText,
                                            MappingName = _OptionItemList[_SelectedOptionID].MappingName,
                                            ConditionType = _OptionItemList[_SelectedOptionID].ConditionType,
                                            Include = true,
                                            SearchCondition = _SelectedConditionID,
                                            CriteriaList = this.GetConditionsList(itmHdr.ConditionType)
                                        });
                                    }
                                    else
                                    {
                                        _SearchParametersList.Add(new SearchParameterItem()
                                        {
                                            SearchText = "",
                                            MappingName = itmHdr.MappingName,
                                            ConditionType = itmHdr.ConditionType,
                                            SearchCondition = 0,
                                            Include = false,
                                            ColumnLabel = itmHdr.Header.ToString(),
                                            CriteriaList = this.GetConditionsList(itmHdr.ConditionType)
                                        });
                                    }
                                }
                            }
                        }
                    }
                    // Rows are flagged for the search while any active filter is re-tested, so a
                    // search inside a filtered list records only rows that pass both.
                    this.BuildMatchedRows(_FilterActive, true);
                    _SearchParamsChanged = false;
                }
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while processing the search/filter parameters.", "Contact Fenvalix support", ex, true);
            }
        }

        private void DoAdvancedSearch()
        {
            // create an advancedSearch object
            // display it. It will set up the FilerParameterItem list.
            // build the matchedIDs list
            try
            {
                // Parameters are prepared before the dialog opens. A fresh list holds one
                // unchecked entry per searchable column; after a confirmed advanced action the
                // kept list is reused.
                this.BuildSearchParameterList();
                IsAllMatchS = true;
                AdvancedSearchView advwin = new AdvancedSearchView();
                advwin.Owner = Application.Current.MainWindow;
                advwin.DataContext = this;
                advwin.Title = "Advanced Search";
                ((Button)advwin.okButton).Content = "Search";
                this.RaisePropertyChanged("SearchParameterList");
                this.RaisePropertyChanged("IncludeBlanks");
                this.RaisePropertyChanged("IsAllMatchS");
                // Clearing _AdvancedAction before the dialog opens means an ordinary search later
                // rebuilds the parameter list. It is set to true again only if the dialog is
                // confirmed.
                _AdvancedAction = false; // so FilterParamList will be refreshed.
                Mouse.OverrideCursor = null;
                if (advwin.ShowDialog() == true)
                {
                    Mouse.OverrideCursor = Cursors.Wait;
                    {
                        foreach (var itm in SupportedViews)
                        {
                            if (itm.View.GetType() == typeof(MainGridView))
                                ((MainGridView)itm.View).MainGrid.BeginDataUpdate();
                            else if (itm.View.GetType() == typeof(CompositeView))
                                ((CompositeView)itm.View).TreeGrid.BeginDataUpdate();
                        }
                        _AdvancedAction = true;
                        // The dialog has already filled the parameters, so rows are tested at
                        // once, without ProcessSearchParameters.
                        this.BuildMatchedRows(_FilterActive, true);
                        foreach (var itm in SupportedViews)
                        {
                            if (itm.View.GetType() == typeof(MainGridView))
                                ((MainGridView)itm.View).MainGrid.EndDataUpdate();
                            else if (itm.View.GetType() == typeof(CompositeView))
                                ((CompositeView)itm.View).TreeGrid.EndDataUpdate();
                        }
                        PerformFindAction();
                    };

                }
                advwin.Close();
                // Cancelling the dialog also marks the parameters as current.
                _SearchParamsChanged = false;

            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while performing an advanced search operation.", "Contact Fenvalix support", ex, true);
            }
        }

        protected virtual bool MatchTestSearch(object data)
        {
            // With all-match, the result starts true and each counted test is ANDed in. Otherwise
            // it starts false and the tests are ORed. Parameters with empty text are not counted,
            // so with all-match and no filled parameter every row matches.
            bool match = _IsAllMatchS; // If Or  or If All start at false,  For And start at true
            bool result = match;
            if (data == null) { return result; }

            // child records (level > 1) are always treated as matches
            if ((int)GetCellValue(data, "Level") > 1)
            {
                                return true;
            }
            try
            {
                foreach (SearchParameterItem searchMapItem in SearchParametersList)
                {
                    // Every parameter is tested, and an excluded one returns false. With AND, an
                    // excluded parameter that still holds text fails the row. With OR, it adds
                    // nothing.
                    bool tstresult = TestParamItem(data, searchMapItem);
                    if (!string.IsNullOrEmpty(searchMapItem.SearchText))
                    {
                        if (_IsAllMatchS)
                        {
                            result &= tstresult;
                        }
                        else
                        {
                            result |= tstresult;
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while testing for possible matches.", "Contact Fenvalix support", ex, true);
            }
            return result;
        }

        protected void ClearMatches()
        {
            // Match flags exist only on list item models, so other element types are left alone.
            if (typeof(T) == typeof(BaseListItemModel) || typeof(T).IsSubclassOf(typeof(BaseListItemModel)))
            {
                if (this.GridItemsSet != null && GridItemsSet.Count > 0 && this.SupportedViews != null)
                {
                    // Grid updates are batched between Begin and EndDataUpdate, so clearing many
                    // flags causes a single redraw.
                    foreach (var vm in SupportedViews)
                    {
                        if (vm != null && vm.View != null)
                        {
                            if (vm.View.GetType() == typeof(MainGridView) && ((MainGridView)vm.View).MainGrid != null)
                                ((MainGridView)vm.View).MainGrid.BeginDataUpdate();
                            else if (vm.View.GetType() == typeof(CompositeView) && ((CompositeView)vm.View).TreeGrid != null)
                                ((CompositeView)vm.View).TreeGrid.BeginDataUpdate();
                        }
                    }

                    if (this._listItems != null && this._listItems.Count > 0)
                    {
                        foreach (T itm in this._listItems)
                        {
                            if (itm != null)
                            {
                                BaseListItemModel listItem = itm as BaseListItemModel;
                                if (listItem.IsSearchMatch)
                                {
                                    listItem.IsSearchMatch = false;
                                }
                                if (listItem.IsFilterMatch)
                                {
                                    listItem.IsFilterMatch = false;
                                }
                            }
                        }
                    }
                }
                // Within the list-item branch, MatchedRows is emptied even when there are no rows,
                // so old indexes cannot point into a new list.
                if (MatchedRows != null)
                {
                    if(MatchedRows.Count > 0)
                    { MatchedRows.Clear(); }
                }

                if (this.GridItemsSet != null && GridItemsSet.Count > 0 && this.SupportedViews != null)
                {
                    foreach (var vm in SupportedViews)
                    {
                        if (vm != null && vm.View != null)
                        {
                            if (vm.View.GetType() == typeof(MainGridView) && ((MainGridView)vm.View).MainGrid != null)
                                ((MainGridView)vm.View).MainGrid.EndDataUpdate();
                            else if (vm.View.GetType() == typeof(CompositeView) && ((CompositeView)vm.View).TreeGrid != null)
                                ((CompositeView)vm.View).TreeGrid.EndDataUpdate();
                        }
                    }
                }

                this.RaisePropertiesChanged("GridItemsSet");
            }
        }

        protected void BuildSearchParameterList()
        {
            try
            {
                // After an advanced action the existing list is kept so the dialog reopens with
                // the previous criteria; otherwise it starts empty.
                if (_SearchParametersList.Count > 0)
                {
                    if (!_AdvancedAction) { _SearchParametersList.Clear(); }
                    else { return; }
                }

                // The header must be a non-empty string. This skips the separator entry and any
                // non-text header, and the two advanced name options are left out as well.
                foreach (var itmHdr in _OptionItemList)
                {
                    if (itmHdr.Header.GetType() == typeof(String) && !string.IsNullOrEmpty(itmHdr.Header.ToString()))
                    {
                        if ((string.Compare(itmHdr.MappingName, "<advanced 1>") != 0) &&
                            (string.Compare(itmHdr.MappingName, "<advanced 2>") != 0))
                        {
                            _SearchParametersList.Add(new SearchParameterItem()
                            {
                                SearchText = "",
                                MappingName = itmHdr.MappingName,
                                ConditionType = itmHdr.ConditionType,
                                SearchCondition = 0,
                                Include = false,
                                ColumnLabel = itmHdr.Header.ToString(),
                                CriteriaList = this.GetConditionsList(itmHdr.ConditionType)
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while building the search parameter list.", "Contact Fenvalix support", ex, true);
            }
        }

        protected virtual void PerformFindAction()
        {
            try
            {
                int newRowHandle = -1;
                _SearchActive = false;
                if (this.MatchedRows.Count > 0)
                {
                    _SearchActive = true;

                    // Holding Shift while searching walks the matches backward.
                    if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
                    {
                        newRowHandle = GetPrevMatchRecordIndex();
                    }
                    else
                    {
                        newRowHandle = GetNextMatchRecordIndex();
                    }
                }
                else if (string.IsNullOrEmpty(_SearchText) && !_AdvancedAction)
                {
                    // With no matches, empty text means no criteria were given and the data is
                    // refreshed. Otherwise only the display is refreshed, without reloading the
                    // data.
                    _DialogService.ShowInfoMessage("Search criteria were not entered.", "Search Results");
                    RefreshMainDisplayMessage msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = true };
                    Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                }
                else
                {
                    _DialogService.ShowInfoMessage("No matching records found.", "Search Results");
                    RefreshMainDisplayMessage msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = false };
                    Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                }

                // Focus moves only when a match was found; -1 means nothing to select.
                if (newRowHandle == -1) { return; }   // no matches, no actions needed

                // after this, only works with records that qualify
                if (_CurrentListType == EListControlTypes.Grid)
                {
                    MainGridView gridView = (MainGridView)SupportedViews[0].View;
                    if (gridView != null)
                    {
                        // The grid selection uses both the row index (Value) and the key of the
                        // current match in MatchedRows.
                        gridView.SelectRow(newRowHandle, MatchedRows.ElementAt(_CurrentMatchPsn).Key);
                    }
                }
                else
                {
                    if (SupportedViews[1].ViewType == typeof(CompositeView))
                    {
                        CompositeView cmpView = (CompositeView)SupportedViews[1].View;
                        if (cmpView != null)
                        {
                            // In tree views, the match's row index is mapped back to its record
                            // through GridItemsSet, and that record's node is selected.
                            cmpView.SelectNode(GridItemsSet[newRowHandle]);

                        }
                    }
                    else if (SupportedViews[1].ViewType == typeof(DrillDownView))
                    {
                        DrillDownView cmpView = (DrillDownView)SupportedViews[1].View;
                        if (cmpView != null)
                        {
                            cmpView.SelectNode(GridItemsSet[newRowHandle]);
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while performing a search.", "Contact Fenvalix support", ex, true);
            }
        }

        /// <summary>
        /// Returns null for an index at or beyond Count.
        /// </summary>
        public object GetContentByIndex(int index)
        {
            if (GridItemsSet.Count > index) { return GridItemsSet[index]; }
            return null;
        }

        /// <summary>
        /// The grid reports its focused index directly, while tree views map the focused content
        /// through GetListIndex. -1 comes back when nothing is focused, for PageGrid, or after an
        /// error.
        /// </summary>
        protected int GetCurrentRecordIndex()
        {
            int cri = -1;   // current record index
            try
            {
                if (_CurrentListType == EListControlTypes.Grid)
                {
                    if (SupportedViews[0].ViewType == typeof(MainGridView))
                    {
                        MainGridView gridView = (MainGridView)SupportedViews[0].View;
                        if (gridView != null)
                        {
                            cri = gridView.GetCurrentIndex();
                        }
                    }
                }
                else if(_CurrentListType != EListControlTypes.PageGrid)
                {
                    if (SupportedViews[1].ViewType == typeof(CompositeView))
                    {
                        CompositeView cmpView = (CompositeView)SupportedViews[1].View;
                        if (cmpView != null)
                        {
                            object tmp = cmpView.GetCurrentContent();
                            if (tmp != null)
                            {
                                cri = GetListIndex(tmp);
                            }
                        }
                    }
                    else if (SupportedViews[1].ViewType == typeof(DrillDownView))
                    {
                        DrillDownView cmpView = (DrillDownView)SupportedViews[1].View;
                        if (cmpView != null)
                        {
                            object tmp = cmpView.GetCurrentContent();
                            if (tmp != null)
                            {
                                cri = GetListIndex(tmp);
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while identifying the selected record.", "Contact Fenvalix support", ex, true);
            }
            return cri;
        }

        /// <summary>
        /// The grid selects by row index. Tree views select the node for GridItemsSet[recordIndex].
        /// </summary>
        protected void SelectRecord(int recordIndex)
        {
            try
            {
                if (_CurrentListType == EListControlTypes.Grid )
                {
                    MainGridView gridView = (MainGridView)SupportedViews[0].View;
                    if (gridView != null)
                    {
                        gridView.SelectRow(recordIndex, -1);
                    }
                }
                else
                {
                    if (SupportedViews[1].ViewType == typeof(CompositeView))
                    {
                        CompositeView cmpView = (CompositeView)SupportedViews[1].View;
                        if (cmpView != null)
                        {
                            cmpView.SelectNode(GridItemsSet[recordIndex]);
                        }
                    }
                    else if (SupportedViews[1].ViewType == typeof(DrillDownView))
                    {
                        DrillDownView cmpView = (DrillDownView)SupportedViews[1].View;
                        if (cmpView != null)
                        {
                            cmpView.SelectNode(GridItemsSet[recordIndex]);
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while selecting (focus) a record.", "Contact Fenvalix support", ex, true);
            }
        }

        public void UpdateVisualSettings()
        {
            // Both borders are reset first, so only the Enter target gets the 0.75 highlight. Any
            // other option value leaves both at 0.
            this.SearchBorderThickness = 0.0;
            this.FilterBorderThickness = 0.0;
            switch (_ConfigService.GetOptions().SearchFilterOnEnter)
            { 
                case ESearchFilterOnEnterType.Search:
                    {
                        this.SearchBorderThickness = 0.75;
                        break;
                    }
                case ESearchFilterOnEnterType.Filter:
                    {
                        this.FilterBorderThickness = 0.75;
                        break;
                    }
            }

            this.AltCompViewLines = _ConfigService.GetOptions().ShowCompViewAltLines; 
            this.AltMainGridLines = _ConfigService.GetOptions().ShowMainGridAltLines;
            this.ShowCompViewHorzLines = _ConfigService.GetOptions().ShowCompViewHorzLines;
            this.ShowCompViewVertLines = _ConfigService.GetOptions().ShowCompViewVertLines;
            this.ShowMainGridHorzLines = _ConfigService.GetOptions().ShowMainGridHorzLines;
            this.ShowMainGridVertLines = _ConfigService.GetOptions().ShowMainGridVertLines;

        }

        protected void SetSearchToolSettings()
        {
            // updates the current LastLinkSearchSettings data stored by the searchtool
            LastLinkSearchSettings mds = new LastLinkSearchSettings() 
            { PrevSubjectType = PrevSettingsSubjectType, OptionID = _SelectedOptionID, ConditionID = _SelectedConditionID, SearchText = _SearchText} ;
            Messenger.Default.Send(mds);  // main view model uses messenger to tell searchtool changes have been made.
        }

        private bool CanExecuteFilterCommand()
        {
            return CanDoSearchFilterCommand();
        }

        private void ExecuteFilterCommand()
        {
            if (SupportedViews == null) { return; }
            // Same empty-text rule as ExecuteSearchCommand: boolean options can filter without
            // text.
            if (String.IsNullOrEmpty(SearchText) && (_OptionItemList[_SelectedOptionID].ConditionType != EToolPanelConditionTypes.Boolean))
            {
                ClearMatches();  // handles updating grid data controls as necessary.
                _SearchActive = false;
                _CurrentMatchPsn = -1;
                _DialogService.ShowInfoMessage("Search criteria were not entered.", "Filter Results");
                return;
            }

            if (this.GetType() == typeof(SubjectSelectorViewModel))
            { SetSearchToolSettings(); }
            _AdvancedAction = false;
            // A simple filter first clears any active search but keeps the entered controls, then
            // filters on them.
            DoClearSearchCommand(false);
            this.DoFilter(true);
        }

        /// <summary>
        /// Filter parameters are built, then rows are flagged for the filter and, while a search is
        /// active, for that search as well. PerformFilterAction decides whether the filter stays
        /// on. When RefreshDisplay re-applies a filter it passes false, which keeps the filter on
        /// even with no matches.
        /// </summary>
        private void DoFilter(bool resetOnNoMatches)
        {
            Mouse.OverrideCursor = Cursors.Wait;
            {
                foreach (var itm in SupportedViews)
                {
                    if (itm.View.GetType() == typeof(MainGridView))
                        ((MainGridView)itm.View).MainGrid.BeginDataUpdate();
                    else if (itm.View.GetType() == typeof(CompositeView))
                        ((CompositeView)itm.View).TreeGrid.BeginDataUpdate();
                }
                ProcessFilterParameters();
                BuildMatchedRows(true, _SearchActive);
                foreach (var itm in SupportedViews)
                {
                    if (itm.View.GetType() == typeof(MainGridView))
                        ((MainGridView)itm.View).MainGrid.EndDataUpdate();
                    else if (itm.View.GetType() == typeof(CompositeView))
                        ((CompositeView)itm.View).TreeGrid.EndDataUpdate();
                }
                PerformFilterAction(resetOnNoMatches);
            };
            Mouse.OverrideCursor = null;
        }

        private void ExecuteAdvFilterCommand()
        {
            Mouse.OverrideCursor = Cursors.Wait;
            DoAdvancedFilter();
            
            Mouse.OverrideCursor = null;
        }

        private void ProcessFilterParameters()
        {
            try
            {
                if (_FilterParametersList == null) { LogUtil.Log("NavigatedViewModel.ProcessFilterParams:  Null FilterParametersList!!", ELogPriority.Error); return; }
                if (_OptionItemList == null) { LogUtil.Log("NavigatedViewModel.ProcessFilterParams:  Null OptionItemList!!", ELogPriority.Error); return; }
                if (string.IsNullOrEmpty(_SearchText)) { _SearchText = string.Empty; }
                // Filter parameters are rebuilt when something changed or when a search is active.
                if (_SearchParamsChanged || _SearchActive)
                {
                    IsAllMatchF = true;
                    if (_FilterParametersList.Count > 0)
                    { _FilterParametersList.Clear(); }

                    // Same comma split as on the search side, written into the filter list.
                    if ((string.Compare(_OptionItemList[_SelectedOptionID].MappingName, "<advanced 1>") == 0) ||
                       string.Compare(_OptionItemList[_SelectedOptionID].MappingName, "<advanced 2>") == 0)
                    {
                        _AdvancedAction = false;
                        // perform old advanced.
                        int nSep = _SearchText.IndexOf(",");
                        if (nSep < 0) { nSep = _SearchText.Length; }
                        string sTxt1 = _SearchText.Substring(0, nSep).Trim();
                        string sTxt2 = "";
                        if (nSep < SearchText.Length) { sTxt2 = _SearchText.Substring(nSep + 1, _SearchText.Length - nSep - 1).Trim(); }
                        string sMapNm = "Name1";

                        if (string.Compare(_OptionItemList[_SelectedOptionID].MappingName, "<advanced 2>") == 0)
                        {
                            sMapNm = "OTHERSURNAMES";
                        }

                        _FilterParametersList.Add(new SearchParameterItem()
                        {
                            ColumnLabel = "",
                            SearchText = sTxt1,
                            MappingName = sMapNm,
                            ConditionType = EToolPanelConditionTypes.String,
                            Include = true,
                            SearchCondition = _SelectedConditionID
                        });
                        _FilterParametersList.Add(new SearchParameterItem()
                        {
                            ColumnLabel = "",
                            SearchText = sTxt2,
                            MappingName = "Name2",
                            ConditionType = EToolPanelConditionTypes.String,
                            Include = true,
                            SearchCondition = _SelectedConditionID
                        });
                    }
                    else
                    {

                        foreach (var itmHdr in _OptionItemList)
                        {
                            if (itmHdr.Header.GetType() == typeof(String) && !string.IsNullOrEmpty(itmHdr.Header.ToString()))
                            {
                                if ((string.Compare(itmHdr.MappingName, "<advanced 1>") != 0) &&
                                    (string.Compare(itmHdr.MappingName, "<advanced 2>") != 0))
                                {

                                    if (itmHdr.MappingName == _OptionItemList[_SelectedOptionID].MappingName)
                                    {
                                        _FilterParametersList.Add(new SearchParameterItem()
                                        {
                                            ColumnLabel = itmHdr.Header.ToString(),
                                            SearchText = _SearchText,
                                            MappingName = _OptionItemList[_SelectedOptionID].MappingName,
                                            ConditionType = _OptionItemList[_SelectedOptionID].ConditionType,
                                            Include = true,
                                            SearchCondition = _SelectedConditionID,
                                            CriteriaList = this.GetConditionsList(itmHdr.ConditionType)
                                        });
                                    }
                                    else
                                    {
                                        _FilterParametersList.Add(new SearchParameterItem()
                                        {
                                            SearchText = "",
                                            MappingName = itmHdr.MappingName,
                                            ConditionType = itmHdr.ConditionType,
                                            SearchCondition = 0,
                                            Include = false,
                                            ColumnLabel = itmHdr.Header.ToString(),
                                            CriteriaList = this.GetConditionsList(itmHdr.ConditionType)
                                        });
                                    }
                                }
                            }
                        }
                    }
                    // Unlike the search builder, this one does not flag rows; DoFilter calls
                    // BuildMatchedRows next.
                    _SearchParamsChanged = false;
                }

            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while processing the filter parameters.", "Contact Fenvalix support", ex, true);
            }
        }

        /// <summary>
        /// Same dialog flow as DoAdvancedSearch, using the filter list and IsAllMatchF. On
        /// confirmation the filter is applied, and an active search is flagged again along with it.
        /// </summary>
        private void DoAdvancedFilter()
        {
            // create an advancedFilter object
            // display it. It will set up the FilerParameterItem list.
            // build the matchedIDs list
            try
            {
                this.BuildFilterParameterList();
                IsAllMatchF = true;
                AdvancedFilterView advwin = new AdvancedFilterView();

                advwin.Owner = Application.Current.MainWindow;
                advwin.DataContext = this;
                advwin.Title = "Advanced Filter";
                ((Button)advwin.okButton).Content = "Filter";
                this.RaisePropertyChanged("FilterParameterList");
                this.RaisePropertyChanged("IncludeBlanks");
                this.RaisePropertyChanged("IsAllMatchF");
                _AdvancedAction = false; // so FilterParamList will be refreshed.
                Mouse.OverrideCursor = null;
                if (advwin.ShowDialog() == true)
                {
                    Mouse.OverrideCursor = Cursors.Wait;
                    {
                        foreach (var itm in SupportedViews)
                        {
                            if (itm.View.GetType() == typeof(MainGridView))
                                ((MainGridView)itm.View).MainGrid.BeginDataUpdate();
                            else if (itm.View.GetType() == typeof(CompositeView))
                                ((CompositeView)itm.View).TreeGrid.BeginDataUpdate();
                        }
                        _AdvancedAction = true;
                        this.BuildMatchedRows(true, _SearchActive);
                        foreach (var itm in SupportedViews)
                        {
                            if (itm.View.GetType() == typeof(MainGridView))
                                ((MainGridView)itm.View).MainGrid.EndDataUpdate();
                            else if (itm.View.GetType() == typeof(CompositeView))
                                ((CompositeView)itm.View).TreeGrid.EndDataUpdate();
                        }
                        PerformFilterAction(true);
                        // The cursor is reset inside the confirmed branch and in the catch.
                        Mouse.OverrideCursor = null;
                    };
                }

                advwin.Close();
                _SearchParamsChanged = false;
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while performing an advanced filter operation.", "Contact Fenvalix support", ex, true);
                Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// Flags rows in GridItemsSet and records them in MatchedRows through the current view's
        /// AddMatch. Nothing is flagged unless there is search text or the option is boolean, and
        /// PageGrid lists are not processed.
        /// </summary>
        protected void BuildMatchedRows(bool forFilter, bool forSearch)
        {
            try
            {
                if (SupportedViews == null || (SupportedViews.Count == 0) || GridItemsSet == null)
                {
                    if (SupportedViews == null) { LogUtil.Log("Supported Views were null in BuildMatchedRows", ELogPriority.Error); }
                    if (SupportedViews != null && SupportedViews.Count == 0) { LogUtil.Log("Empty Supported Views array in BuildMatchedRows", ELogPriority.Error); }
                    if (GridItemsSet == null) { LogUtil.Log("GridItemsSet was null in BuildMatchedRows", ELogPriority.Error); }
                    if (SupportedViews == null) { LogUtil.Log("Supported Views were null in BuildMatchedRows", ELogPriority.Error); }
                    return;
                }
                // _SelectedOptionID is used as an index into _OptionItemList below, so the list
                // must hold at least that many entries.
                if (this._OptionItemList == null || this._OptionItemList.Count < (this._SelectedOptionID + 1))
                {
                    LogUtil.Log("OptionItemList null or insufficiently filled in BuildMatchedRows", ELogPriority.Error); return;
                }
                // The count check above lets -1 through, because Count < 0 is never true; this
                // test rejects it.
                if (this._SelectedOptionID == -1) { LogUtil.Log("OptionItemList null in BuildMatchedRows", ELogPriority.Error); return; }


                // Resetting the match position makes the next Find start from the first match.
                _CurrentMatchPsn = -1; // Global search position used to support Find Next functionality.

                if (_CurrentListType == EListControlTypes.Grid)
                {
                    MainGridView gridView = (MainGridView)SupportedViews[0].View;
                    if (gridView != null)
                    {
                        ClearMatches();

                        int rowidx = -1;
                        // An advanced action puts a placeholder into SearchText so the empty-text
                        // check below does not stop matching.
                        if (_AdvancedAction) { this.SearchText = "<Advanced>"; }
                        if ((!string.IsNullOrEmpty(SearchText) || (this._OptionItemList[_SelectedOptionID].ConditionType == EToolPanelConditionTypes.Boolean)) &&
                            (typeof(T) == typeof(BaseListItemModel) || typeof(T).IsSubclassOf(typeof(BaseListItemModel))))
                        {
                            foreach (T itm in GridItemsSet)
                            {
                                if (itm != null)
                                {
                                    bool rowValid = false;
                                    // rowidx counts only non-null rows, so it equals the
                                    // GridItemsSet position only while the list holds no null
                                    // entries.
                                    rowidx++;

                                    if (forFilter)
                                    {
                                        if (MatchTestFilter(itm))
                                        {
                                            (itm as BaseListItemModel).IsFilterMatch = true;
                                            rowValid = true;
                                        }
                                    }
                                    if (forSearch)
                                    {
                                        if (MatchTestSearch(itm))
                                        {
                                            ((BaseListItemModel)(object)itm).IsSearchMatch = true;
                                            rowValid = true;
                                        }
                                    }
                                    // When filter and search run together, a row is recorded only
                                    // if it also passed the filter, even if the search matched it.
                                    if (forFilter & forSearch)
                                    {
                                        rowValid &= (itm as BaseListItemModel).IsFilterMatch;
                                    }
                                    if (rowValid)
                                    {
                                        gridView.AddMatch(MatchedRows, rowidx);
                                    }
                                }
                                else
                                {
                                    LogUtil.Log("A null record was present in the GridItemsSet (BuildMatchedRows)", ELogPriority.Error);
                                }
                            }
                        }
                    }
                }
                else if (_CurrentListType == EListControlTypes.Tree)
                {
                    CompositeView cmpView = (CompositeView)SupportedViews[1].View;
                    if (cmpView != null)
                    {
                        ClearMatches();
                        int rowidx = -1;
                        if (_AdvancedAction) { this.SearchText = "<Advanced>"; }
                        if (!string.IsNullOrEmpty(SearchText) || (this._OptionItemList[_SelectedOptionID].ConditionType == EToolPanelConditionTypes.Boolean))
                        {
                            if (typeof(T) == typeof(BaseListItemModel) || typeof(T).IsSubclassOf(typeof(BaseListItemModel)))
                            {
                                foreach (T itm in GridItemsSet)
                                {
                                    if (itm != null)
                                    {
                                        bool rowValid = false;
                                        rowidx++;
                                        // The composite branch also resets the flags of rows that
                                        // fail, while the grid branch relies on ClearMatches
                                        // having reset them just before.
                                        if (forFilter && MatchTestFilter(itm))
                                        {
                                            (itm as BaseListItemModel).IsFilterMatch = true;
                                            rowValid = true;
                                        }
                                        else
                                        {
                                            (itm as BaseListItemModel).IsFilterMatch = false;
                                        }
                                        if (forSearch && MatchTestSearch(itm))
                                        {
                                            ((BaseListItemModel)(object)itm).IsSearchMatch = true;
                                            rowValid = true;
                                        }
                                        else
                                        {
                                            ((BaseListItemModel)(object)itm).IsSearchMatch = false;
                                        }
                                        if (forFilter & forSearch)
                                        {
                                            rowValid &= (itm as BaseListItemModel).IsFilterMatch;
                                        }
                                        if (rowValid)
                                        {
                                            cmpView.AddMatch(MatchedRows, itm, rowidx);
                                        }
                                    }
                                    else
                                    {
                                        LogUtil.Log("A null record was present in the GridItemsSet (BuildMatchedRows)", ELogPriority.Error);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while build a list of filtered records.", "Contact Fenvalix support", ex, true);
            }
        }

        /// <summary>
        /// Same rules as BuildSearchParameterList, applied to the filter list.
        /// </summary>
        protected void BuildFilterParameterList()
        {
            try
            {
                if (_FilterParametersList.Count > 0)
                {
                    if (!_AdvancedAction) { _FilterParametersList.Clear(); }
                    else { return; }
                }
                foreach (var itmHdr in _OptionItemList)
                {
                    if (itmHdr.Header.GetType() == typeof(String) && !string.IsNullOrEmpty(itmHdr.Header.ToString()))
                    {
                        if ((string.Compare(itmHdr.MappingName, "<advanced 1>") != 0) &&
                            (string.Compare(itmHdr.MappingName, "<advanced 2>") != 0))
                        {
                            _FilterParametersList.Add(new SearchParameterItem()
                            {
                                SearchText = "",
                                MappingName = itmHdr.MappingName,
                                ConditionType = itmHdr.ConditionType,
                                SearchCondition = 0,
                                Include = false,
                                ColumnLabel = itmHdr.Header.ToString(),
                                CriteriaList = this.GetConditionsList(itmHdr.ConditionType)
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while building the filter parameter list.", "Contact Fenvalix support", ex, true);
            }
        }

        protected virtual bool MatchTestFilter(object data)
        {
            // Same AND/OR seeding as the search test. Here only included parameters count, and a
            // boolean parameter counts even with empty text.
            bool match = _IsAllMatchF; // If Or  or If All start at false,   For And start at true
            bool result = match;

            bool tstresult = false;
            if (data == null) { return result; }

            // child records (level > 1) are always treated as matches
            if ((int)GetCellValue(data, "Level") > 1)
            {
                                 return true;
            }
            try
            {

                foreach (SearchParameterItem searchMapItem in FilterParametersList)
                {
                    tstresult = TestParamItem(data, searchMapItem);
                    if (searchMapItem.Include)
                    {
                        if (!string.IsNullOrEmpty(searchMapItem.SearchText) || (searchMapItem.ConditionType == EToolPanelConditionTypes.Boolean))
                        {
                            if (_IsAllMatchF)
                            {
                                result &= tstresult;
                            }
                            else
                            {
                                result |= tstresult;
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while testing for possible matches.", "Contact Fenvalix support", ex, true);
            }
            return result;
        }

        private bool CanFilterRecords(RowFilterArgs arg)
        {
            return true;
        }
        public virtual void FilterRecords(RowFilterArgs args)
        {
            if (_FilterActive)
            {
                // When a filter is active, rows are shown only if BuildMatchedRows flagged them;
                // otherwise visibility is left to the grid.
                args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
            }
        }

        private bool CanFilterNodes(NodeFilterArgs arg)
        {
            return true;
        }

        // The shown state of the last top-level node, which its child nodes, filtered after it, take.
        bool visval = false;

        public virtual void FilterNodes(NodeFilterArgs args)
        {
            // Depth is the path length, where 1 is a top-level row. Deeper nodes copy visval
            // instead of being tested, so a child is shown exactly when its top-level row matched.
            int pathLevel = args.Path.Count();
            if (_FilterActive)
            {
                if (pathLevel == 1)
                {
                    args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
                    visval = (bool)args.Visible;
                }
                else
                {
                    args.Visible = (visval);
                }
            }
        }

        protected void PerformFilterAction(bool resetOnNoMatches)  
        {
            // The previous filter state decides whether the views must reload. FilterActive is
            // turned off first and set again only when the outcome keeps a filter.
            bool forceCompUpdate = _FilterActive;
            // backup filter state before data refresh.
            FilterActive = false;

            try
            {
                if (MatchedRows.Count > 0)
                {
                    FilterActive = true;
                    forceCompUpdate = true;
                }
                else if (string.IsNullOrEmpty(_SearchText) && !_AdvancedAction)
                {
                    // we've already turned off FilterActive,... it will trigger a refresh that will toggle off the Matches formatting
                    _DialogService.ShowInfoMessage("Filter criteria was not entered.", "Filter Results");
                    FilterActive = false;
                    forceCompUpdate = true;
                }
                else if (resetOnNoMatches)
                {
                    _DialogService.ShowInfoMessage("No matching records found.", "Filter Results");
                    FilterActive = false;
                }
                else
                {
                    // just leave it unfiltered.
                    forceCompUpdate = true;
                    FilterActive = true;
                }
                // RefreshDataNeeded is true except when no matches were found, resetOnNoMatches
                // was set, and no filter had been active before.
                RefreshMainDisplayMessage msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = forceCompUpdate };
                Messenger.Default.Send<RefreshMainDisplayMessage>(msg);

                ResetFilterStatusIcon();
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while filtering records.", "Contact Fenvalix support", ex, true);
            }
        }
        #region centralized search testing
        /// <summary>
        /// Search and filter need a Grid or Tree list with at least one row, so PageGrid screens
        /// cannot search.
        /// </summary>
        public virtual bool CanDoSearchFilterCommand()
        {
            return (_CurrentListType == EListControlTypes.Grid || _CurrentListType == EListControlTypes.Tree) && (SupportedViews.Count > 0 && GridItemsSet != null && GridItemsSet.Count > 0);
        }
        private bool CanExecuteClearSearchCommand()
        {
            return CanDoClearSearchCommand();
        }

        private void ExecuteClearSearchCommand()
        {
            _AdvancedAction = false;  // restore filterinclusions
            DoClearSearchCommand(true);
        }

        public virtual bool CanDoClearSearchCommand()
        {
            return true;
        }
        /// <summary>
        /// Turns off filter and search, clears the flags and both parameter lists, optionally
        /// blanks the text while keeping option and condition, and refreshes the views. Data is
        /// reloaded only if a filter had been active.
        /// </summary>
        public virtual void DoClearSearchCommand(bool clearControls)
        {
            try
            {
                // since we are clearing the search, we need to make sure it's turned off
                bool forceCompUpdate = _FilterActive;
                FilterActive = false;
                _SearchActive = false;
                ClearMatches();
                _CurrentMatchPsn = -1;
                _SearchParamsChanged = true;
                _SearchParametersList.Clear();
                _FilterParametersList.Clear();
                if (clearControls) { this.ResetControlsList("", this._SelectedOptionID, this._SelectedConditionID); }
                RefreshMainDisplayMessage msg = new RefreshMainDisplayMessage() { ShowMatchesRowStyle = false, ListType = _CurrentListType, ScreenType = _ThisViewDataType, RefreshDataNeeded = forceCompUpdate };
                Messenger.Default.Send<RefreshMainDisplayMessage>(msg);
                
                ResetFilterStatusIcon();
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while trying to clear the search/filter fields.", "Contact Fenvalix support", ex, true);
            }
        }
        /// <summary>
        /// True only for the column whose mapping name the selected toolbar option uses. -1 matches
        /// no column.
        /// </summary>
        public virtual bool IsSearchColumn(string colMappingName)
        {
            if (_SelectedOptionID > -1 && colMappingName == _OptionItemList[_SelectedOptionID].MappingName)
            { return true; }
            return false;
        }
        #endregion
        /// <summary>
        /// Derived screens add options ahead of the column options here. Any entry added to
        /// _SearchOptionsList must also be added to _OptionItemList at the same index.
        /// </summary>
        protected virtual void AddCustomSearchOptions() { }
        protected virtual void AddColumnsToSearchOptionList()
        {
            if (_GridColSettings != null)
            {
                // Custom options come first and a separator follows them. The separator is added
                // to both lists so that an index in _SearchOptionsList always refers to the same
                // entry in _OptionItemList.
                AddCustomSearchOptions();   // add custom options first, 
                if (_SearchOptionsList.Count > 0)
                {   // if SearchOptionsList has been filled, add a separator before the column options.
                    // With custom options at IDs 0 to 2, the separator gets ID 3 and the first
                    // column option ID 4. The separator's blank header keeps it out of the
                    // parameter lists.
                    _SearchOptionsList.Add(new IndexedStringItem() { ID = _SearchOptionsList.Count, Value = "", IsSeparator = true });
                    _OptionItemList.Add(new OptionListItem() { Header = "", MappingName = "", ConditionType = EToolPanelConditionTypes.String, DefaultCondition = 0 });
                }

                foreach (MainGridColumnSettings msg in _GridColSettings)  // then add visible columns from the grid.
                {
                    // Only visible grid columns can be searched; the HIDDEN field is always left
                    // out.
                    if (msg.Visible && msg.FieldName != "HIDDEN")
                    {
                        String hdrTxt = msg.HeaderText;
                        // Header text may carry extra text after a '|'; only the part before it is
                        // shown. "Name|tip" becomes "Name".
                        int ichar = hdrTxt.IndexOf("|");
                        if(ichar > -1) { hdrTxt = msg.HeaderText.Substring(0, ichar); }
                        _SearchOptionsList.Add(new IndexedStringItem() { ID = _SearchOptionsList.Count, Value = hdrTxt });
                        _OptionItemList.Add(new OptionListItem() { Header = hdrTxt, MappingName = msg.FieldName, ConditionType = (EToolPanelConditionTypes)msg.ToolPanelConditionType, DefaultCondition = 0 });
                    }
                }
            }
        }

        protected virtual bool SearchOptionListValid()
        {
            List<String> gridColNames = new List<String>();
            foreach(MainGridColumnSettings msg in _GridColSettings)
            {
                String hdrTxt = msg.HeaderText;
                int ichar = hdrTxt.IndexOf("|");
                if (ichar > -1) { hdrTxt = msg.HeaderText.Substring(0, ichar); }
                gridColNames.Add(hdrTxt);

            }
            // The option list stays valid only for the same subject type and when every
            // non-separator option still names a grid column header.
            bool bValid = _SearchOptionsSubjType == _SubjectType;
            // The names are taken from all grid columns, visible or not. Hiding a column therefore
            // keeps the options valid, while renaming a column's header invalidates them.
            foreach (var item in _SearchOptionsList)
            {
                if(!item.IsSeparator && !gridColNames.Contains(item.Value)) { bValid = false; }
            }
            return bValid;
        }

        protected virtual void SetupDefaultOptionID()
        { this.DefaultOptionID = 0; }

        public virtual void RebuildSearchOptionsList(bool forceReset = true)
        {
            bool bUseCurrent = false;
            try
            {
                if (_SearchOptionsList != null && !forceReset)
                {
                    // if _SearchOptionsList is filled and still matches the grid columns, we don't need to rebuild it.
                    bUseCurrent = SearchOptionListValid();
                }

                // When the old options are no longer valid and a reset was not requested, the
                // running search and filter are cleared first, because their option index would
                // point at another column.
                if (!bUseCurrent && !forceReset)
                { 
                    DoClearSearchCommand(true);
                }

                if (_SearchOptionsList == null) { this._SearchOptionsList = new ObservableCollection<IndexedStringItem>(); }
                else if (forceReset) { this._SearchOptionsList.Clear(); }
                else if (!bUseCurrent) { this._SearchOptionsList.Clear(); }


                if (_OptionItemList == null) { _OptionItemList = new ObservableCollection<OptionListItem>(); }
                else if (forceReset) { _OptionItemList.Clear(); }
                else if (!bUseCurrent) { _OptionItemList.Clear(); }


                // Options are filled only when the list is empty and grid columns exist, so a list
                // that was kept is left as it is.
                if (_SearchOptionsList.Count == 0 && _GridColSettings != null)
                {
                    AddColumnsToSearchOptionList();
                }

            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while rebuilding the list of search options.", "Contact Fenvalix support.", ex, true);
            }

            
            // rebuild the settings and adjust the visibility if search options
            RaisePropertyChanged("SearchOptionsList");
            // After a rebuild the default option and condition are selected again and any filter
            // is switched off.
            if (!bUseCurrent)
            {
                SetupDefaultOptionID();
                this.FilterActive = false;
                // The field is written directly, bypassing the setter's change tracking and
                // condition rebuild. BuildConditionsList below then rebuilds the conditions for
                // the default option's type.
                _SelectedOptionID = DefaultOptionID;
                RaisePropertyChanged("SelectedOptionID");
                _CurrentConditionType = this.GetConditionType(_SelectedOptionID);
                BuildConditionsList(_CurrentConditionType, this.DefaultConditionID);
            }
        }

        public virtual EToolPanelConditionTypes GetConditionType(int selectedOptionID)
        {
            // With no options or a -1 selection, the STRING condition type is used.
            if (_OptionItemList != null && _OptionItemList.Count > 0 && selectedOptionID > -1)
            {
                return _OptionItemList[selectedOptionID].ConditionType;
            }
            else
                return EToolPanelConditionTypes.String;
        }

        /// <summary>
        /// Labels are listed in the same order as the IDs from BuildConditionsList, so a
        /// parameter's SearchCondition indexes into them.
        /// </summary>
        private List<string> GetConditionsList(EToolPanelConditionTypes conditionType)
        {
            List<string> condItems = new List<string>();
            switch (conditionType)
            {
                case EToolPanelConditionTypes.String:
                    condItems.Add(((EStringSearchTypes)(int)(EStringSearchTypes.Contains)).GetLabel());
                    condItems.Add(((EStringSearchTypes)(int)(EStringSearchTypes.EQUALS)).GetLabel());
                    condItems.Add(((EStringSearchTypes)(int)(EStringSearchTypes.StartsWith)).GetLabel());
                    break;
                case EToolPanelConditionTypes.Year:
                    condItems.Add(((EYearSearchTypes)(int)(EYearSearchTypes.During)).GetLabel());
                    condItems.Add(((EYearSearchTypes)(int)(EYearSearchTypes.Before)).GetLabel());
                    condItems.Add(((EYearSearchTypes)(int)(EYearSearchTypes.After)).GetLabel());
                    break;

                case EToolPanelConditionTypes.Numeric:
                    condItems.Add(((ENumericSearchTypes)(int)(ENumericSearchTypes.Equals)).GetLabel());
                    condItems.Add(((ENumericSearchTypes)(int)(ENumericSearchTypes.GreaterThan)).GetLabel());
                    condItems.Add(((ENumericSearchTypes)(int)(ENumericSearchTypes.LessThan)).GetLabel());
                    condItems.Add(((ENumericSearchTypes)(int)(ENumericSearchTypes.BETWEEN)).GetLabel());
                    break;
                case EToolPanelConditionTypes.Boolean:
                    condItems.Add(((EBooleanSearchTypes)(int)(EBooleanSearchTypes.True)).GetLabel());
                    condItems.Add(((EBooleanSearchTypes)(int)(EBooleanSearchTypes.False)).GetLabel());
                    break;
            }
            return condItems;
        }
        /// <summary>
        /// Condition IDs are positions in the list: 0..2 for string and date, 0..3 for numeric,
        /// 0..1 for boolean. TestParamItem casts SearchCondition straight to the matching
        /// search-type enum, so this order must follow those enums.
        /// </summary>
        protected virtual void BuildConditionsList(EToolPanelConditionTypes conditionType, Int32 selection = 0)
        {
            _SelectedConditionID = -1;
            _ConditionsList.Clear();
            switch (conditionType)
            {
                case EToolPanelConditionTypes.String:
                    _ConditionsList.Add(new IndexedStringItem() { ID = 0, Value = ((EStringSearchTypes)(int)(EStringSearchTypes.Contains)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 1, Value = ((EStringSearchTypes)(int)(EStringSearchTypes.EQUALS)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 2, Value = ((EStringSearchTypes)(int)(EStringSearchTypes.StartsWith)).GetLabel() });
                    break;
                case EToolPanelConditionTypes.Year:
                    _ConditionsList.Add(new IndexedStringItem() { ID = 0, Value = ((EYearSearchTypes)(int)(EYearSearchTypes.During)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 1, Value = ((EYearSearchTypes)(int)(EYearSearchTypes.Before)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 2, Value = ((EYearSearchTypes)(int)(EYearSearchTypes.After)).GetLabel() });

                    break;
                case EToolPanelConditionTypes.Numeric:
                     _ConditionsList.Add(new IndexedStringItem() { ID = 0, Value = ((ENumericSearchTypes)(int)(ENumericSearchTypes.Equals)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 1, Value = ((ENumericSearchTypes)(int)(ENumericSearchTypes.GreaterThan)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 2, Value = ((ENumericSearchTypes)(int)(ENumericSearchTypes.LessThan)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 3, Value = ((ENumericSearchTypes)(int)(ENumericSearchTypes.BETWEEN)).GetLabel() });
                    break;
                case EToolPanelConditionTypes.Boolean:
                    _ConditionsList.Add(new IndexedStringItem() { ID = 0, Value = ((EBooleanSearchTypes)(int)(EBooleanSearchTypes.True)).GetLabel() });
                    _ConditionsList.Add(new IndexedStringItem() { ID = 1, Value = ((EBooleanSearchTypes)(int)(EBooleanSearchTypes.False)).GetLabel() });
                    break;
            }
            RaisePropertyChanged("ConditionsList");
            _SelectedConditionID = selection;
            RaisePropertyChanged("SelectedConditionID");
        }

        protected virtual void SendFilterActivityMessage(bool filterActive)
        {
            FilterActivityMessage msg = new FilterActivityMessage() { FilterActive = false, ReportTemplateGroupCode = 0, SpecialTemplateGroup = 0 };
            Messenger.Default.Send<FilterActivityMessage>(msg);
        }

        /// <summary>
        /// Collects up to two 4-digit numbers from free text as a year range. "1850-1860" gives
        /// [1850, 1860]. "about 1850" gives [1850, 1850]. Text with no 4-digit group keeps the
        /// default [-99999999, 99999999]. Digit runs of any other length, such as "18500" or "50",
        /// are skipped.
        /// </summary>
        private int[] GetDateRange(string input)
        {
            // minimum of one must be present.
            int[] yrRng = new int[2] { -99999999, 99999999 }; // no more than 8 digits in an oa sortdate
            // Splitting on \D+ leaves empty strings at either end when the text starts or ends
            // with a non-digit; their length of 0 keeps them out.
            string[] elements = Regex.Split(input, @"\D+");  // splits the string on anything that isn't a digit
            int ndx = 0;
            foreach (string element in elements)  // for each number found
            {
                int n;
                if (element.Length == 4 && int.TryParse(element, out n))   // convert and add to the list if it's valid
                {
                    yrRng[ndx] = n;
                    ndx++;
                }
                if (ndx == 2) { return yrRng; }  // we're done if both are found
            }
            // With one year found, the range collapses to that single year on both ends.
            if (ndx == 1) { yrRng[1] = yrRng[0]; }  // use the same for both if only one found
            return yrRng;
        }
        #region SearchTestsandFeatures
        /// <summary>
        /// Reads a public property by name through reflection. An unknown property name gives null
        /// rather than an exception.
        /// </summary>
        protected object GetCellValue(object data, string colname)
        {
            PropertyInfo pi = data.GetType().GetProperty(colname);
            if (pi != null) { return pi.GetValue(data, null); }
            return null;
        }

        /// <summary>
        /// Reads the cell for the parameter's column, turns dates into a shared range text, then
        /// applies the test. The column's condition type from the grid settings decides how the
        /// value is read, while the parameter's own ConditionType decides which test runs.
        /// </summary>
        private bool TestParamItem(object data, SearchParameterItem paramItem)
        {
            string searchTest = paramItem.SearchText;
            bool result = false;
            string colMapName = paramItem.MappingName;
            object colValue = null;
            // Parameters with Include false always return false; the callers decide whether that
            // result is counted.
            if (paramItem.Include)
            {
                EToolPanelConditionTypes conditionType = EToolPanelConditionTypes.String;
                MainGridColumnSettings mgcs = _GridColSettings.Where(c => c.FieldName == colMapName).FirstOrDefault();
                // A parameter whose column is no longer in the grid settings clears the whole
                // search and counts as a match, so a stale parameter never hides rows.
                if (mgcs == null) { this.ExecuteClearSearchCommand(); return true; }

                conditionType = (EToolPanelConditionTypes)mgcs.ToolPanelConditionType;

                switch (conditionType)
                {
                    case EToolPanelConditionTypes.String:
                        colValue = data.GetType().GetProperty(colMapName).GetValue(data, null);
                        break;
                    case EToolPanelConditionTypes.Year:
                        string propName;
                        // AA Event start and end dates are stored as sortdates and stringdates.
                        // the Sort date starts at the 9th position and runs 17 chars.
                        // all other dates run 17 chars.
                        if (colMapName.StartsWith("EVENT"))
                        {
                            // Every "DATE" in the name is replaced, so a column named EVENTxDATE
                            // reads the property EVENTxSORTDATE.
                            propName = colMapName.Replace("DATE", "SORTDATE");
                            colValue = GetCellValue(data, propName);
                            if (!string.IsNullOrEmpty(colValue.ToString())) 
                            {
                                // The sort date carries a 17-character range starting at index 9;
                                // only that part is compared. An empty sort date is left as is and
                                // then counts as a blank value below.
                                colValue = colValue.ToString().Substring(9, 17);
                            }
                        }
                        else if(colMapName =="AccessDateStr")
                        {
                            long?  predate = (long?)GetCellValue(data, "ACCESSDATE");
                            
                            if (predate != null && predate >0)
                            {
                                // nnnn 4 Year  nn month, nn day
                                int accessDate = (int)predate;
                                // ACCESSDATE is packed as yyyymmdd. For 12340506, temp = 1234,
                                // month = (12340506 - 12340000) / 100 = 5 and day = 506 - 500 = 6.
                                // That gives "12340506~12340506" as a one-day range.
                                int temp = accessDate /(10000); // recover the year
                                int month = (accessDate - (temp * 10000))/ 100;
                                int day = accessDate - (temp * 10000) - (month *100);
                                string ymd = temp.ToString("D4") + month.ToString("D2") + day.ToString("D2");
                                if (!string.IsNullOrEmpty(ymd))
                                { colValue = ymd + "~" + ymd; }
                            }
                        }
                        else if(colMapName == "ExportDateStr")
                        {
                            object predate = GetCellValue(data, "ExportDate");
                            if(predate != null)
                            {
                                // DateTime columns are written as yyyymmdd~yyyymmdd with both
                                // halves equal, so the value is a one-day range in the same form
                                // as the sort-date slices.
                                DateTime ymd = ((DateTime)predate);
                                colValue = ymd.Year.ToString("D4") + ymd.Month.ToString("D2") + ymd.Day.ToString("D2") + "~" +
                                         ymd.Year.ToString("D4") + ymd.Month.ToString("D2") + ymd.Day.ToString("D2");
                            }
                        }
                        else if (colMapName == "CreatedDateStr")
                        {
                            object predate = GetCellValue(data, "CREATEDDATE");
                            if (predate != null)
                            {
                                DateTime ymd = ((DateTime)predate);
                                colValue = ymd.Year.ToString("D4") + ymd.Month.ToString("D2") + ymd.Day.ToString("D2") + "~" +
                                         ymd.Year.ToString("D4") + ymd.Month.ToString("D2") + ymd.Day.ToString("D2");
                            }
                        }
                        else if (colMapName == "UpdatedDateStr")
                        {
                            object predate = GetCellValue(data, "UPDATEDDATE");
                            if (predate != null)
                            {
                                DateTime ymd = ((DateTime)predate);
                                colValue = ymd.Year.ToString("D4") + ymd.Month.ToString("D2") + ymd.Day.ToString("D2") + "~" +
                                         ymd.Year.ToString("D4") + ymd.Month.ToString("D2") + ymd.Day.ToString("D2");
                            }
                        }
                        else if (colMapName == "YEAR")
                        {
                            propName = "SORTDATE";
                            
                            colValue = GetCellValue(data, propName);
                            if (!string.IsNullOrEmpty(colValue.ToString())) 
                            {
                                colValue = colValue.ToString().Substring(9, 17);
                            }
                        }
                        else
                        {
                            // Date columns not mapped above are treated as spanning every possible
                            // date, so any date condition can test against them.
                            colValue = "00000000~99999999";
                        }
                        // The typed criterion goes through the same sort-date conversion and
                        // 17-character slice, so both sides of the date test share one format.
                        searchTest = _DataService.GetSortDate(searchTest).Substring(9,17);
                        break;
                    case EToolPanelConditionTypes.Numeric:
                        colValue = GetCellValue(data, colMapName);
                        break;
                    case EToolPanelConditionTypes.Boolean:
                        colValue = GetCellValue(data, colMapName);
                        // Boolean tests ignore the typed text, so they must not be skipped for
                        // having empty search text.
                        searchTest = "n/a";
                        break;
                }
                // Missing or empty cell values match only when the parameter asks to include
                // blanks.
                if (colValue == null || String.IsNullOrEmpty(colValue.ToString()))
                {   // and if there are action items, check for blank

                    if (paramItem.IncludeBlanks)
                    {
                        result = true;
                    }
                    else { result = false; }
                }
                else
                {
                    // SearchCondition is cast directly to the search-type enum of the condition
                    // type. Numeric cells and typed text are both passed as strings, and parsing
                    // is left to MatchTests.
                    switch (paramItem.ConditionType)
                    {
                        case EToolPanelConditionTypes.String:
                            EStringSearchTypes stsType = (EStringSearchTypes)paramItem.SearchCondition;
                            result = MatchTests.TestStringValue(colValue.ToString(), searchTest, stsType, _AllowCaseSensitiveSearch);
                            break;
                        case EToolPanelConditionTypes.Year:
                            EYearSearchTypes ysType = (EYearSearchTypes)paramItem.SearchCondition;
                            result = MatchTests.TestDateValue(colValue.ToString(), searchTest, _DialogService, ysType);
                            break;
                        case EToolPanelConditionTypes.Numeric:
                            ENumericSearchTypes nsType = (ENumericSearchTypes)paramItem.SearchCondition;
                            result = MatchTests.TestNumericValue(colValue.ToString(), searchTest, nsType);
                            break;
                        case EToolPanelConditionTypes.Boolean:
                            EBooleanSearchTypes bsType = (EBooleanSearchTypes)paramItem.SearchCondition;
                            result = MatchTests.TestBooleanValue(colValue.ToString(), bsType);
                            break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Steps forward through MatchedRows and wraps. With 3 matches and position 2, the next
        /// position is 0. With no matches the position becomes -1 and -1 is returned.
        /// </summary>
        private int GetNextMatchRecordIndex()
        {
            _CurrentMatchPsn++;
            if (_CurrentMatchPsn >= MatchedRows.Count) { _CurrentMatchPsn = 0; }

            if (MatchedRows.Count == 0) { _CurrentMatchPsn = -1; return -1;  }

            if (MatchedRows != null)
            {
                // ElementAt walks the SortedDictionary from its start, so each step takes time
                // proportional to the position.
                return MatchedRows.ElementAt(_CurrentMatchPsn).Value;
            }
            return -1;
        }

        /// <summary>
        /// Steps backward and wraps from 0 to Count - 1. An empty MatchedRows leaves the position
        /// at -1, which is returned.
        /// </summary>
        private int GetPrevMatchRecordIndex()
        {
            _CurrentMatchPsn--;
            if (_CurrentMatchPsn < 0) { _CurrentMatchPsn = MatchedRows.Count - 1; }
            if (_CurrentMatchPsn == -1) { return -1; }
            if (MatchedRows != null)
            {
                return MatchedRows.ElementAt(_CurrentMatchPsn).Value;
            }
            return -1;
        }

        #endregion
        #endregion
        #endregion

        public string GetExcelExportPath()
        {
            String rslt = _DataService.GetDataAccess().GetExcelExportPath();
            if (string.IsNullOrEmpty(rslt)) { rslt = _ConfigService.GetOptions().StartingExcelExportFolderPath; }
            try
            {
                // Fallback chain: last used path, then the Excel start folder from the options,
                // then the general export start folder, then an empty string when none of them
                // exists.
                if (!string.IsNullOrEmpty(rslt) && !Directory.Exists(rslt)) 
                {
                    if (string.Compare(rslt, _ConfigService.GetOptions().StartingExcelExportFolderPath, true) == 0)
                    {
                        rslt = "";
                    }
                    else
                    {
                        rslt = _ConfigService.GetOptions().StartingExportFolderPath;
                    }
                }
                if (!string.IsNullOrEmpty(rslt) && !Directory.Exists(rslt)) { rslt = ""; }
            }
            catch (Exception)
            {
                // Any exception while checking the folders shows a warning, clears the stored last
                // path, and returns an empty string.
                _DialogService.ShowWarningMessage("The starting folder location in your Fenvalix options (or last path used) for Excel exports is invalid or could not be found.", "Invalid Starting Folder Option");
                _DataService.GetDataAccess().SetExcelExportPath(String.Empty);
                rslt = "";
            }
            return rslt;
        }

        public void SetExcelExportPath(string excelPath)
        {
            if (!string.IsNullOrEmpty(excelPath))
            {
                // Only the folder of the chosen file is stored.
                string strictPath = Path.GetDirectoryName(excelPath);
                _DataService.GetDataAccess().SetExcelExportPath(strictPath);
            }
        }


 
        /// <summary>
        /// The child query depends on the parent's model type: GetSourcesByRepository,
        /// GetDocumentsBySource, GetSubjectListByDocument, GetDocumentLinksBySubject,
        /// GetObjectivesByProject, GetTasksByObjective or GetDocumentsBySearchResult. A root group
        /// gives an empty list, and unlisted types give null.
        /// </summary>
        protected virtual ObservableCollection<BaseListItemModel> GetChildRecords(object parentItem)
        {
            // A null parent has no children.
            if (parentItem == null) { return null; }
            long? prExtFileID = _DataService.GetCurrentExtFileID();
            // what type of model is the parent item flagged as?
            switch ((EListModelType)(int)(((BaseListItemModel)parentItem).ModelType))
            {
                case EListModelType.ROOT_GRP:
                    {
                       return new ObservableCollection<BaseListItemModel>();
                    }
                case EListModelType.repos:
                    {
                        ReposListItemModel rosItm = parentItem as ReposListItemModel;
                        List<SourceListItemModel> list = _DataService.GetSourcesByRepository(rosItm);
                        // A repository without sources returns null, so its node gets no children.
                        if (list == null) { return null; }
                        if (list.Count == 0) { return null; }
                        return new ObservableCollection<BaseListItemModel>(list);
                    }
                case EListModelType.source:
                    {
                        SourceListItemModel srcItm = parentItem as SourceListItemModel;
                        return new ObservableCollection<BaseListItemModel>(_DataService.GetDocumentsBySource(srcItm, false));
                    }
                case EListModelType.document:
                    {
                        DocListItemModel docItm = parentItem as DocListItemModel;
                        return new ObservableCollection<BaseListItemModel>(_DataService.GetSubjectListByDocument(docItm, prExtFileID, true));
                    }
                case EListModelType.subject:
                    {
                        SubjListItemModel subjItm = parentItem as SubjListItemModel;
                        return new ObservableCollection<BaseListItemModel>(_DataService.GetDocumentLinksBySubject(subjItm, true));
                    }
                case EListModelType.project:
                    {
                        PlanningListItemModel plItm = parentItem as PlanningListItemModel;
                        return new ObservableCollection<BaseListItemModel>(_DataService.GetObjectivesByProject(plItm));
                    }
                case EListModelType.researchobj:
                    {
                        PlanningListItemModel objItm = parentItem as PlanningListItemModel;
                        return new ObservableCollection<BaseListItemModel>(_DataService.GetTasksByObjective(objItm));
                    }
                case EListModelType.ACTIVITY:
                    {
                        PlanningListItemModel objItm = parentItem as PlanningListItemModel;
                        return new ObservableCollection<BaseListItemModel>(_DataService.GetDocumentsBySearchResult(objItm));
                    }
                default:
                {
                        return null;
                    }
            }
        }

        private Int64 GetItemId(BaseListItemModel item)
        { 
            // Model types not listed here keep -1, so they compare equal to each other by ID; the
            // model type check in IsRepeatingItem keeps them apart.
            Int64 rsltID = -1;
            switch((EListModelType)(int)(item.ModelType))      
             {
                case EListModelType.repos:
                    {
                        rsltID = ((ReposListItemModel)item).REPOSITORYID;
                        break;
                    }
                case EListModelType.source:
                    {
                        rsltID = ((SourceListItemModel)item).SOURCEID;
                        break;
                    }
                case EListModelType.document:
                    {
                        rsltID = ((DocListItemModel)item).DOCUMENTID;
                        break;
                    }
                case EListModelType.subject:
                    {
                        rsltID = ((SubjListItemModel)item).SUBJECTID;
                        break;
                    }
                case EListModelType.DOC_GRP:
                    {
                        rsltID = item.ID;
                        break;
                    }
                case EListModelType.report:
                    {
                        rsltID = item.ID;
                        break;
                    }
                case EListModelType.INT_ROOT:
                    {
                        rsltID = item.ID;
                        break;
                    }
                case EListModelType.ROOT_GRP:
                    {
                        break;
                    }
            }
            return rsltID;
        }

        /// <summary>
        /// Walks up the Parent chain and reports a repeat when an ancestor has the same ID and
        /// model type. The first hit returns, since one repeat is enough to stop expansion.
        /// </summary>
        protected bool IsRepeatingItem(BaseListItemModel parentItem)
        {
            if (parentItem == null) { return false; }
            Int64 refId = this.GetItemId(parentItem);
            EListModelType refType = (EListModelType)(int)parentItem.ModelType;
            int count = 0;
            parentItem = parentItem.Parent as BaseListItemModel;
            while(parentItem != null)
            { 
                if ((this.GetItemId(parentItem) == refId) && ((EListModelType)(int)(parentItem.ModelType) == refType))
                {
                    count++;
                        // proxies are repeats, so only need to go to one level for true repeating data structures.
                    return true;
                }
                parentItem = parentItem.Parent as BaseListItemModel;
            }
            return false;
        }

        /// <summary>
        /// The cursor is reset on success and on failure. Errors are shown as non-critical, with
        /// only the exception message.
        /// </summary>
        public void OutputGridListToExcel(MainGridView mainGrid, bool selectedOnly, string sheetTitle)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;

                _ReportService.OutputMainGridWorkbook(mainGrid.MainGrid, selectedOnly, true, sheetTitle);

                Mouse.OverrideCursor = null;
            }
            catch(Exception ex)
            {
                Mouse.OverrideCursor = null;
                LogUtil.LogException(ex);
                _DialogService.ShowNonCriticalExceptionMessage("Error exporting grid list.", "Contact Fenvalix Support", ex.Message, true);
            }
        }

        /// <summary>
        /// Since Messenger is a global center, we have to unregister stuff when the viewmodel is disposed to prevent unwanted invocations.
        /// </summary>
        public virtual void Cleanup()
        {
            Messenger.Default.Unregister<ScreenChangeMessage>(this, OnScreenChange);
            Messenger.Default.Unregister<DbPathChangeMessage>(this, DbPathChange);
            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, EditorOpening);
            Messenger.Default.Unregister<string>(this, (action) => MsgMonitor(action));
            // The shutdown registration is removed with the same token it was registered with.
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<PrimaryExternalLinkChangeMessage>(this, PrimaryExternalLinkChange);
        }
    }
}
