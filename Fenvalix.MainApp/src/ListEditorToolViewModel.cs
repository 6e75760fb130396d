/*
 * Backs the list editor panel, where the user browses the pick-list values stored for each field
 * type and can search, add, edit, merge and delete them. A field tree (ListTree) is loaded for all
 * templates or for one template; choosing a node, running a text search, or entering the
 * duplicates or orphans mode rebuilds ContentTextList through UpdateContentList, and the shared
 * _DirtyContent flag decides whether a rebuild actually happens. Grid selections feed a usage
 * count that drives command availability, dialog headings and confirmation prompts. Pending grid
 * edits are written by SaveContentEdits before a mode change, after the edit dialog and at
 * shutdown, and Messenger string messages keep this list and the other screens' lists in step.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using DevExpress.Mvvm;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Collections.ObjectModel;
using Fenvalix.Common;
using Fenvalix.Models;
using System.Windows;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The modal dialogs used here are created without arguments, and their results, such as
    /// ContentEditText, are read back from this view model after ShowDialog returns. Every dialog
    /// follows the same sequence: set the main window as owner, ShowDialog, clear the owner, then
    /// Close.
    /// </summary>
    public class ListEditorToolViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Enabled only for non-empty text; the text is trimmed before it is stored and searched.
        /// </summary>
        public DelegateCommand<string> SearchTextCommand { get; set; }

        public DelegateCommand DisplayTemplatesCommand { get; set; }
        public DelegateCommand DisplayRecordsCommand { get; set; }
        public DelegateCommand DisplayOrphanRecordsCommand { get; set; }
        public DelegateCommand DisplayDuplicateRecordsCommand { get; set; }

        /// <summary>
        /// Delete and merge both refuse any selection that contains a read-only row, and both ask
        /// the data service how many records are affected before writing.
        /// </summary>
        public DelegateCommand DeleteValueCommand { get; set; }
        public DelegateCommand MergeValuesCommand { get; set; }
        public DelegateCommand AddNewItemCommand { get; set; }
        public DelegateCommand EditItemCommand { get; set; }

        /// <summary>
        /// The order matters: the data service must be assigned before TemplateList is fetched, and
        /// the selection handler is attached before any row can be selected.
        /// </summary>
        public ListEditorToolViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;            

            SearchTextCommand = new DelegateCommand<string>(ExecuteSearchTextCommand, CanSearchTextCommand);
            DisplayTemplatesCommand = new DelegateCommand(ExecuteDisplayTemplatesCommand, CanDisplayTemplatesCommand);
            DisplayOrphanRecordsCommand = new DelegateCommand(ExecuteDisplayOrphansCommand, CanDisplayOrphansCommand);
            DisplayDuplicateRecordsCommand = new DelegateCommand(ExecuteDisplayDuplicatesCommand, CanDisplayDuplicatesCommand);
            DisplayRecordsCommand = new DelegateCommand(ExecuteDisplayRecordsCommand, CanDisplayRecordsCommand);
            DeleteValueCommand = new DelegateCommand(ExecuteDeleteValueCommand, CanDeleteValueCommand);
            MergeValuesCommand = new DelegateCommand(ExecuteMergeValuesCommand, CanMergeValuesCommand);
            AddNewItemCommand = new DelegateCommand(ExecuteAddNewItemCommand, CanAddNewItemCommand);
            EditItemCommand = new DelegateCommand(ExecuteEditItemCommand, CanEditItemCommand);
                        
            // Template choices are read once here; the field tree itself is loaded only when a
            // template mode is entered.
            TemplateList = _DataService.GetTemplateList();
            // Going through the setter also resets _DirtyContent to false.
            ContentTextList = null;
            FieldsTreeEnabled = true;
            // _listEditorMode stays null until the first mode is set, so no tree is loaded yet and
            // the first assignment always counts as a change that runs ProcessModeChange.
            ListEditorSearchMode = EListEditorSearchMode.Contains;

            _selectedTextItems.CollectionChanged += _selectedTextItems_CollectionChanged;
            ShowAddRow = false;            

            // The shutdown handler is registered under the MSG_SHUTDOWN token, so only
            // Action<bool> messages sent with that token reach it.
            Messenger.Default.Register<Action<bool>>(this, MSG_SHUTDOWN, false, ShutdownActionMessageMonitor);
            // Every string message goes to MsgMonitor, including the refresh strings that this
            // class sends itself after merges, deletes and saves.
            Messenger.Default.Register<string>(this, (action) => MsgMonitor(action));
            Messenger.Default.Register<ScreenChangeMessage>(this, OnScreenChange);

            // The stored width is used unless the setting is empty or "0"; in that case the main
            // window's width is halved, e.g. a window 1200 wide gives 600.
            if (string.IsNullOrEmpty(Properties.Settings.Default.ListEditorLeftColWidth) || (Properties.Settings.Default.ListEditorLeftColWidth == "0"))
                _RightColWidth = XTools.GetGridLength(Application.Current.MainWindow.Width / 2);
            else
                _RightColWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ListEditorLeftColWidth);
        }   

        //---------------
        public List<ListEditorTreeModel> ListTree { get { return _listTree; } 
            // Assigning raises the change notice; LoadTemplateTreeData and MsgMonitor change
            // _listTree in place, so they raise the notice themselves or not at all.
            set {
                _listTree = value;
                RaisePropertiesChanged(nameof(ListTree));
            } 
        }

        /// <summary>
        /// Gates the edit, delete and merge commands; it is set false when the selected tree node
        /// has no positive InfoTypeCode.
        /// </summary>
        public bool AllowContentEditing
        {
            get { return _allowContentEditing; }
            set
            {
                _allowContentEditing = value;
                RaisePropertiesChanged(nameof(AllowContentEditing));
            }
        }

        private bool _allowContentEditing = true;

        /// <summary>
        /// Choosing a node refreshes the template usage list, its headers and count text, then
        /// rebuilds the content grid and decides whether the add row is shown. A null node, or one
        /// with ParentID 0, clears the usage information instead.
        /// </summary>
        public ListEditorTreeModel SelectedListTreeItem
        {
            get { return _selectedListTreeItem; }                      
            set
            {
                _selectedListTreeItem = value;
                AllowContentEditing = true;
                // ParentID 0 is treated as a node without field content, the same rule the orphan
                // and duplicate scans use when they skip nodes whose ParentID is not above zero.
                if ((_selectedListTreeItem == null) || (_selectedListTreeItem.ParentID == 0))
                {
                    TemplateCountText = "";
                    CurrentTemplateUseList = new List<InfoTypeUsageModel>();
                    TemplateListHeader = LISTEDITOR_TEXT_NOTEMPLATES;
                }
                else
                {
                    // Changing the mode runs ProcessModeChange, which assigns SelectedListTreeItem
                    // = null and so re-enters this setter. That null pass overwrites
                    // _selectedListTreeItem, which is why the incoming value is stored again on
                    // the next line.
                    if (ListEditorMode == EListEditorMode.SEARCHTEXT)
                    {
                        //need to wait until data content has been loaded before allowing a selection switch.
                        ListEditorMode = EListEditorMode.ALLTEMPLATES;
                        _selectedListTreeItem = value;
                    }

                    //get the usage list - the templates using this pick-list item.
                    CurrentTemplateUseList = _DataService.GetTemplateList(_selectedListTreeItem.InfoTypeCode);
                    TemplateListHeader = String.Format(LISTEDITOR_TEXT_TEMPLATE_LIST, _selectedListTreeItem.Text);

                    // Example: one using template gives "1 template uses this field type.", while
                    // three give "3 templates use this field type.".
                    if (_currentTemplateUseList.Count == 1)
                        TemplateCountText = String.Format(LISTEDITOR_TEXT_TEMPLATE_ONE, _currentTemplateUseList.Count.ToString());
                    else
                        TemplateCountText = String.Format(LISTEDITOR_TEXT_TEMPLATE_PLURAL, _currentTemplateUseList.Count.ToString());
                }

                //if this call comes while the db is closing - value changes can occur after the listtree collection is cleared
                //so we must ignore the changes stemming directly from the db closing. 
                if (_DataService.FenvalixDBReady())
                {
                    // The flag must be set before UpdateContentList, which only rebuilds the list
                    // while _DirtyContent is true.
                    _DirtyContent = true;
                    UpdateContentList(true);
                    if (_selectedListTreeItem != null)
                    {
                        if (ListEditorMode != EListEditorMode.SEARCHTEXT)
                        {
                            // Nodes whose InfoTypeCode is 0 or below get a grid that cannot be
                            // edited.
                            AllowContentEditing = _selectedListTreeItem.InfoTypeCode > 0;
                            // Table types in the first group never show the add row; the second
                            // group shows it only for a positive InfoTypeCode; any other table
                            // type keeps the ShowAddRow value that UpdateContentList just set.
                            switch ((EContentListTable)_selectedListTreeItem.ListTableType)
                            {
                                case EContentListTable.SUBJECT:
                                case EContentListTable.Sources:
                                case EContentListTable.DOCUMENTCOMMONCONTENT:
                                case EContentListTable.DOCUMENTDETAILSCONTENT:
                                case EContentListTable.SOURCEFIELDCONTENT:
                                case EContentListTable.Documents:
                                    ShowAddRow = false;
                                    break;
                                case EContentListTable.Events:
                                case EContentListTable.Names:
                                case EContentListTable.NamesWithAlias:
                                case EContentListTable.Roles:
                                case EContentListTable.ListValue:
                                case EContentListTable.PLACEPART:
                                case EContentListTable.RoleSequence:
                                case EContentListTable.EventType:
                                case EContentListTable.Calendar:
                                case EContentListTable.SourceTypesOf:
                                    ShowAddRow = _selectedListTreeItem.InfoTypeCode > 0;
                                    break;
                                default:
                                    break;
                            }
                        }
                        
                    }

                    // The notice is raised only while the database is ready, so selection changes
                    // that happen during a close do not reach the view.
                    RaisePropertiesChanged("SelectedListTreeItem");
                }
            }
        }

        public ObservableCollection<IndexedNameListItem> TemplateList { get { return _templateList; } set 
            { 
                _templateList = value; 
                RaisePropertiesChanged(nameof(TemplateList));
            } }

        public IndexedNameListItem SelectedTemplateType { get { return _selectedTemplateType; } 
            set { 
             // A new template reloads the tree only in SELECTEDTEMPLATE mode; in other modes the
             // choice is kept and applied by ProcessModeChange when that mode is entered. The
             // change notice is raised even when the value did not change.
             if (value != _selectedTemplateType)
                {
                        _selectedTemplateType = value;                        
                        if ((_listEditorMode == EListEditorMode.SELECTEDTEMPLATE) && (_selectedTemplateType != null))
                            LoadTemplateTreeData(_selectedTemplateType.ID);
                    }
                    RaisePropertiesChanged(nameof(SelectedTemplateType));
                } 
        }

        public ChangeTrackingCollection<ListItemContentModelVM> ContentTextList { get { return _contentTextList; }
            set
            {
                _contentTextList = value;
                // Every assignment, including null, marks the content as clean. Builders that
                // replace the list therefore leave _DirtyContent false, and callers that need a
                // later rebuild must set the flag again afterwards.
                _DirtyContent = false;

                RaisePropertiesChanged(nameof(ContentTextList));
            }
        }

        public ListItemContentModelVM SelectedTextItem
        {
            get { return _selectedTextItem; } 
            set 
            {
                _selectedTextItem = value;
                RaisePropertiesChanged(nameof(SelectedTextItem));
                RaisePropertiesChanged("ReadOnlyCell");
            }
        }

        /// <summary>
        /// Holds the multi-row grid selection; its CollectionChanged handler recomputes the usage
        /// count, headers and command states. The collection is created here and not reassigned, so
        /// the handler stays attached until Cleanup.
        /// </summary>
        private ObservableCollection<ListItemContentModelVM> _selectedTextItems = new ObservableCollection<ListItemContentModelVM>();
        public ObservableCollection<ListItemContentModelVM> SelectedTextItems { get { return _selectedTextItems;} }

        public EListEditorMode? ListEditorMode { get { return _listEditorMode; } 
            set
            {
                // ProcessModeChange runs only when the mode really changes. The add-row flag is
                // reset on every assignment and shown again only outside search mode for a node
                // with a positive InfoTypeCode.
                AllowContentEditing = true;
                EListEditorMode? prev = _listEditorMode;
                
                _listEditorMode = value;
                if (_listEditorMode != prev)
                    ProcessModeChange();

                ShowAddRow = false;
                // When this setter is reached from the tree-node setter, ProcessModeChange has
                // just cleared _selectedListTreeItem, so the add row stays hidden here; the node
                // setter decides it again afterwards.
                if ((value != EListEditorMode.SEARCHTEXT) && (_selectedListTreeItem != null))
                    ShowAddRow = _selectedListTreeItem.InfoTypeCode > 0;               

                RaisePropertyChanged(nameof(ListEditorMode));
            }
        }

        public EListEditorSearchMode ListEditorSearchMode {
            get { return _listEditorSearchMode;  }
            set {
                _listEditorSearchMode = value;

                RaisePropertyChanged(nameof(ListEditorSearchMode));
            }
        }

        public string TemplateCountText { get { return _TemplateCountText; } 
            set
            {
                _TemplateCountText = value;
                RaisePropertiesChanged(nameof(TemplateCountText));
            }
        }

        public string RecordCountText
        {
            get { return _RecordCountText; }
            set
            {
                _RecordCountText = value;
                RaisePropertiesChanged(nameof(RecordCountText));
            }
        }

        public List<InfoTypeUsageModel> CurrentTemplateUseList {
            get { return _currentTemplateUseList; }
            set {
                _currentTemplateUseList = value;
                RaisePropertiesChanged(nameof(CurrentTemplateUseList));
            }
        }

        public List<ContentUsageModel> CurrentRecordUseList {
            get { return _currentRecordUseList; }
            set
            {
                _currentRecordUseList = value;
                RaisePropertiesChanged(nameof(CurrentRecordUseList));
            }
        }

        public string TemplateListHeader { get { return _templateListHeader; } set { _templateListHeader = value; RaisePropertiesChanged(nameof(TemplateListHeader)); } }
        public string RecordListHeader { get { return _recordListHeader; } set { _recordListHeader = value; RaisePropertiesChanged(nameof(RecordListHeader)); } }

        public bool ShowAddRow { get { return _showAddRow; } set
            { 
                _showAddRow = value;
                RaisePropertiesChanged(nameof(ShowAddRow));
            } 
        }

        public string ActionDescription { get { return _actionDescription; } set { _actionDescription = value; RaisePropertiesChanged(nameof(ActionDescription)); } }

        /// <summary>
        /// When set, ConfirmOperation shows its dialog even when zero or one record is affected.
        /// </summary>
        public bool SkipConfirmation
        {
            get { return _skipConfirmation; }
            set
            {
                _skipConfirmation = value;
                RaisePropertiesChanged(nameof(SkipConfirmation));
            }
        }
        /// <summary>
        /// The row whose value is kept by a merge; it is preset to the focused row before the merge
        /// dialog opens and passed to MergeTextItems afterwards.
        /// </summary>
        public ListItemContentModelVM SelectedMergeItem 
        { 
            get { return _selectedMergeItem; } 
            set
            {
                _selectedMergeItem = value;
                RaisePropertiesChanged(nameof(SelectedMergeItem));
            }
        }

        /// <summary>
        /// Text shown by the edit dialog; ContentEditText also carries the entered text back to
        /// EditContent once the dialog returns true.
        /// </summary>
        public string ContentEditTitle { get { return _contentEditTitle; } set { _contentEditTitle = value; RaisePropertiesChanged(nameof(ContentEditTitle)); } }
        public string ContentEditHeading { get { return _contentEditHeading; } set { _contentEditHeading = value; RaisePropertiesChanged(nameof(ContentEditHeading)); } }
        public string ContentEditUseHeading { get { return _contentEditUseHeading; } set { _contentEditUseHeading = value; RaisePropertiesChanged(nameof(ContentEditUseHeading)); } }
        public string ContentEditText { get { return _contentEditText; } set { _contentEditText = value; RaisePropertiesChanged(nameof(ContentEditText)); } }
        /// <summary>
        /// False in the search, duplicates and orphans modes, where the grid's rows do not come
        /// from a single tree node.
        /// </summary>
        public bool FieldsTreeEnabled { get { return _fieldsTreeEnabled; } set { _fieldsTreeEnabled = value; RaisePropertiesChanged(nameof(FieldsTreeEnabled)); } }
        /// <summary>
        /// Restored from the ListEditorLeftColWidth setting in the constructor and written back to
        /// it at shutdown.
        /// </summary>
        public GridLength RightColWidth { get { return _RightColWidth; } set { _RightColWidth = value; RaisePropertiesChanged(nameof(RightColWidth)); } }

        /// <summary>
        /// Null means the unfiltered tree; LoadTemplateTreeData skips reloading when a non-null
        /// filter equals this value.
        /// </summary>
        public long? LoadedTemplateType { get; set; } //templatetypecode of the filtered loaded tree data.
        //----------
        private const string MSG_SHUTDOWN = "CONFIRMING SHUTDOWN";
        /// <summary>
        /// MsgMonitor compares incoming strings with these values, so any sender must use exactly
        /// the same text.
        /// </summary>
        private const string MSG_SUBJECTSREFRESH = "REFRESH THE SUBJECTS LIST";
        private const string MSG_DOCUMENTSREFRESH = "REFRESH THE DOCUMENTS LIST";
        private const string MSG_SOURCESREFRESH = "REFRESH THE SOURCES LIST";
        private const string MSG_DB_OPEN = "DB OPEN";
        private const string MSG_DB_CLOSE = "DB CLOSE";
        /// <summary>
        /// Put in every MoveGridSelectionMessage so the receiver can tell which grid should move
        /// its selection.
        /// </summary>
        private const string GRID_CONTENTLIST = "contentGridControl";
        private const string LISTEDITOR_TEXT_NOTEMPLATES = "No Applicable Templates.";
        private const string LISTEDITOR_TEXT_TEMPLATE_LIST = "List of Record Templates using {0}";
        private const string LISTEDITOR_TEXT_TEMPLATE_ONE = "{0} template uses this field type.";
        private const string LISTEDITOR_TEXT_TEMPLATE_PLURAL = "{0} templates use this field type.";
        /// <summary>
        /// The count is inserted at {0}; the singular or plural template is chosen by the selection
        /// handler.
        /// </summary>
        private const string LISTEDITOR_TEXT_USE_ONE = "{0} record uses the selected value.";
        private const string LISTEDITOR_TEXT_USE_PLURAL = "{0} records use the selected value.";
        private const string LOG_TOOLVM_REMOVEDITEM = "Unexpected items to delete from the ContentTextList.";

        /// <summary>
        /// Tree nodes with these InfoTypeCode values are removed from every tree loaded by
        /// LoadTemplateTreeData.
        /// </summary>
        private const long FIL_SUBJECT_SEXPLUS = 50922524713815216L;
        private const long FIL_SOURCE_SEX = 50922524713932581L;
        private const long FIL_NAMESWITHALIAS_SEXPLUS = 50922524721962890L;
        private const long FIL_NAMES_SEXPLUS = 50922524721816677L;
        /// <summary>
        /// For SUBJECT table nodes this code selects GetSexContentList instead of the details and
        /// common lookups.
        /// </summary>
        private const long INFO_SEX = 50922524714169122L;

        /// <summary>
        /// The INFO_ groups below map a field's InfoTypeCode to an ESubjectType when adding items
        /// and when loading name, event and role lists; the last four decide which source-type
        /// codes get a list-value list.
        /// </summary>
        private const long INFO_EVENTTYPE = 241833475002632240L;
        private const long INFO_EVENTCATEGORY = 316627270992300626L;
        private const long INFO_ORGANIZATIONEVENT = 316627388555172162L;
        private const long INFO_CONCEPTEVENT = 316627527216192174L;
        private const long INFO_SUBSTANCEEVENT = 316627823319609897L;

        private const long INFO_NAMES = 241833616058944025L;
        private const long INFO_NAMESORGANIZATION = 241834275273569021L;
        private const long INFO_NAMESSUBSTANCE = 241834314842008942L;
        private const long INFO_NAMESEVENTCATEGORY = 241834389700114128L;

        private const long INFO_NAMESWITHALIAS = 241833695499691893L;
        private const long INFO_NAMESWITHALIASCONCEPT = 241834129576851828L;
        private const long INFO_NAMESWITHALIASEVENTCATEGORY = 241834412513279678L;

        private const long INFO_ROLES = 241833757182418203L;
        private const long INFO_ROLESCONCEPT = 241834204099079403L;
        private const long INFO_ROLESSUBSTANCE = 241834349139299790L;
        private const long INFO_ROLESEVENTCATEGORY = 241834438913711185L;

        private const long INFO_DOCUMENTSOURCETYPE = 77446859820997381L;
        private const long INFO_MEDIASOURCETYPE = 77446710276827771L;
        private const long INFO_OTHERDOCUMENTSOURCETYPE = 226269192341769017L;
        private const long INFO_WEBPAGESOURCETYPE = 77447242398366979L;

        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IConfigService _ConfigService;

        private List<ListEditorTreeModel> _listTree;

        /// <summary>
        /// Starts empty so CanDisplayTemplatesCommand can read Count before any node is chosen;
        /// choosing a null node replaces it with a new empty list.
        /// </summary>
        private List<InfoTypeUsageModel> _currentTemplateUseList = new List<InfoTypeUsageModel>();
        private List<ContentUsageModel> _currentRecordUseList = new List<ContentUsageModel>();
        
        private ChangeTrackingCollection<ListItemContentModelVM> _contentTextList;
        private ListItemContentModelVM _selectedTextItem;
        private ListEditorTreeModel _selectedListTreeItem;
        private ObservableCollection<IndexedNameListItem> _templateList;
        private IndexedNameListItem _selectedTemplateType;
        private bool _showAddRow;        

        private string _TemplateCountText;
        private string _RecordCountText;
        /// <summary>
        /// Usage count of the single selected row, set by the selection handler and reset to 0 when
        /// several rows are selected. It feeds CanDisplayRecordsCommand, the edit dialog heading
        /// and ConfirmOperation's default count.
        /// </summary>
        private long _currentRecordUseCount;

        private string _recordListHeader;
        private string _templateListHeader;
        /// <summary>
        /// The last trimmed search text; it is cleared after a delete re-runs the search, so a
        /// later screen change does not reload that search.
        /// </summary>
        private string _searchText;
        /// <summary>
        /// True when ContentTextList must be rebuilt by the next UpdateContentList or
        /// RefreshContentTextList. Edits, searches, node changes and refresh messages set it, and
        /// every assignment of ContentTextList clears it.
        /// </summary>
        private bool _DirtyContent;

        /// <summary>
        /// Null until the first mode is set.
        /// </summary>
        private EListEditorMode? _listEditorMode;
        private EListEditorSearchMode _listEditorSearchMode;

        private string _actionDescription;
        private bool _skipConfirmation;

        private ListItemContentModelVM _selectedMergeItem;

        private string _contentEditTitle;
        private string _contentEditHeading;
        private string _contentEditUseHeading;
        private string _contentEditText;
        private bool _fieldsTreeEnabled;
        private GridLength _RightColWidth;
        //-------------
        private bool CanDisplayDuplicatesCommand()
        {
            // The duplicate and orphan scans walk ListTree, so both commands need a loaded,
            // non-empty tree.
            return (ListTree != null) && (ListTree.Count > 0);
        }

        private void ExecuteDisplayDuplicatesCommand()
        {
            // Setting the mode first runs ProcessModeChange when the mode differs, which saves
            // pending edits and clears the list before the scan fills it.
            ListEditorMode = EListEditorMode.DUPLICATES;
            ShowAddRow = false;
            AllowContentEditing = true;
            // If the mode changed while the database is ready, the SelectedListTreeItem = null
            // step in ProcessModeChange has already built this list; this call builds it again,
            // which also covers running the command a second time in the same mode.
            BuildDuplicateContentList();
        }

        private bool CanDisplayOrphansCommand()
        {
            return (ListTree != null) && (ListTree.Count > 0);
        }
        private void ExecuteDisplayOrphansCommand()
        {
            ListEditorMode = EListEditorMode.ORPHANS;
            ShowAddRow = false;
            AllowContentEditing = true;
            BuildOrphanContentList();
        }
        private void OnScreenChange(ScreenChangeMessage message)
        {
            //if the screen is being closed or being toggled off - reload the content
            if (_DirtyContent && (message.NewValue == EClzScreenTypes.Undefined))
            {
                //if picklist - we must have a filter loaded (see null check on lte selected) if not, no reloading the results. 
                if ((SelectedListTreeItem != null) || ((ListEditorMode == EListEditorMode.SEARCHTEXT) && (!String.IsNullOrEmpty(_searchText))))
                {
                    // RefreshContentTextList rebuilds only while _DirtyContent is still set and
                    // then clears the flag.
                    RefreshContentTextList();
                }
            }
        }
        protected void MsgMonitor(string action)
        {
            // Refresh messages only mark the list as stale; the rebuild waits for a screen change,
            // a node choice or a search.
            if ((action == MSG_SUBJECTSREFRESH) || (action == MSG_DOCUMENTSREFRESH) || (action == MSG_SOURCESREFRESH))
            {                
                _DirtyContent = true;
                return;
            }

            if ((action == MSG_DB_OPEN) || (action == MSG_DB_CLOSE))
            {
                // Opening or closing a database resets the panel: the mode goes to SEARCHTEXT
                // (which saves edits only if the mode changes and the database is still ready),
                // both selections are dropped and the tree is emptied.
                _DirtyContent = false;
                ListEditorMode = EListEditorMode.SEARCHTEXT;
                SelectedListTreeItem = null;
                SelectedTextItem = null;

                // Clear empties the existing list in place and raises no property change for
                // ListTree.
                if (ListTree != null)
                    ListTree.Clear();
            }
        }

        #region "Menu Commands"
        //--------------
        private bool CanMergeValuesCommand()
        {
            // _selectedTextItems is created at construction and never reassigned, so this comes
            // down to AllowContentEditing; the number of rows is checked when the command runs.
            return (_selectedTextItems != null && AllowContentEditing);
        }

        private void ExecuteMergeValuesCommand()
        {
            //validate we have rows for merging.
            if (_selectedTextItems.Count <= 1)
            {
                // A selection of zero or one row ends here with a warning.
                _DialogService.ShowWarningMessage("More than one row must be selected to complete a merge request.", "Invalid Request");
                return;
            }

            long thisinfotypecode;

            // In search, duplicates and orphans modes rows can come from different fields, so the
            // first row's code is the reference and every row must match it; in tree modes all
            // rows share the node's code.
            if (ListEditorMode == EListEditorMode.SEARCHTEXT || ListEditorMode == EListEditorMode.DUPLICATES || ListEditorMode == EListEditorMode.ORPHANS)
            {
                // Example: rows with codes 12, 12 and 15 stop at the third row with the "same
                // field type" warning.
                thisinfotypecode = GetSearchInfoTypeCode(_selectedTextItems[0]);

                //they must all have the same list type code. This code change removes the known readonly items that would be caught by the subsequent check.
                foreach (ListItemContentModelVM messageitem in _selectedTextItems)
                {
                    if (messageitem.InfoTypeCode != thisinfotypecode)
                    {
                        _DialogService.ShowWarningMessage("Only rows of the same field type can be merged.", "Invalid Request");
                        return;
                    }
                }
            }
            else
            {
                thisinfotypecode = _selectedListTreeItem.InfoTypeCode;
            }

            //validate that none of the readonly items are involved.
            long readonlyItemsCount = 0;
            // A single read-only row cancels the whole merge.
            foreach (ListItemContentModelVM messageitem in _selectedTextItems)
            {
                if (messageitem.IsReadOnly)
                    readonlyItemsCount++;
            }

            if (readonlyItemsCount > 0)
            {
                _DialogService.ShowWarningMessage("You cannot merge fixed (read-only) items. ", "Merge Request Cancelled");
                return;
            }

            // The focused row is preset as the value to keep before the merge dialog opens.
            SelectedMergeItem = SelectedTextItem;

            ListEditorMergeView dlgmerge = new ListEditorMergeView();

            dlgmerge.Owner = Application.Current.MainWindow;
            // ShowDialog returns a nullable result; only an explicit true continues, and false or
            // null abandons the merge.
            bool? dialogResult = dlgmerge.ShowDialog();

            dlgmerge.Owner = null;
            dlgmerge.Close();

            if (dialogResult == true)
            {
                // The number of records that would change is fetched before anything is written;
                // ConfirmOperation asks the user when it exceeds one or when SkipConfirmation is
                // set.
                long itemcount = _DataService.GetCountAffectedRecords(_selectedTextItems, _selectedMergeItem, thisinfotypecode);
                if (ConfirmOperation("merge", itemcount))
                {
                    _DataService.MergeTextItems(_selectedTextItems, _selectedMergeItem);
                    // Tracked changes are accepted right after the database write so the grid's
                    // state is not later sent again by SaveContentEdits.
                    ContentTextList.AcceptChanges();

                    // These sends also reach this object's own MsgMonitor, which sets
                    // _DirtyContent; the flag is set again explicitly before the rebuild below.
                    Messenger.Default.Send(MSG_DOCUMENTSREFRESH);
                    Messenger.Default.Send(MSG_SUBJECTSREFRESH);
                    Messenger.Default.Send(MSG_SOURCESREFRESH);

                    _DirtyContent = true;
                    UpdateContentList(true);
                }
            }
        }

        //--------------
        private bool CanDeleteValueCommand()
        {
            // Needs at least one selected row and an editable grid.
            return (_selectedTextItems.Count > 0 && AllowContentEditing);
        }

        private void ExecuteDeleteValueCommand()
        {
            //get the info typecode we are working with - either the selected grid listitem or the infotypecode of the selected content items.
            long thisinfotypecode;
            if (ListEditorMode == EListEditorMode.SEARCHTEXT || ListEditorMode == EListEditorMode.DUPLICATES || ListEditorMode == EListEditorMode.ORPHANS)
            {
                // Only the first row's code is used here; unlike a merge, a delete does not
                // compare the codes of the other selected rows.
                thisinfotypecode = GetSearchInfoTypeCode(_selectedTextItems[0]);
            }
            else
            {
                //all elements are from the same infotype/tree item
                thisinfotypecode = _selectedListTreeItem.InfoTypeCode;
            }

            //if some items are read-only - don't allow any deletions to take place.
            long readonlyItemsCount = 0;
            foreach (ListItemContentModelVM messageitem in _selectedTextItems)
            {
                if (messageitem.IsReadOnly)
                    readonlyItemsCount++;
            }
            if (readonlyItemsCount > 0)
            {
                _DialogService.ShowWarningMessage("You cannot delete fixed (read-only) items. ", "Deletion Request Cancelled");
                return;
            }

            //no readonly items - now check integrity of the request.
            readonlyItemsCount = _DataService.GetCountAffectedRecords(_selectedTextItems, null, thisinfotypecode);
            if (readonlyItemsCount > 0)
            {
                if (_selectedTextItems.Count > 1)
                {
                    _DialogService.ShowWarningMessage(String.Format("The selected items cannot be deleted because they include items used by {0} Information, Source or Subject record{1}. " +
                                                                            "Only items not used by records can be deleted. ", readonlyItemsCount, readonlyItemsCount > 1 ? "s" : ""), "Deletion Request Cancelled");
                    return;
                }
                else
                {
                    _DialogService.ShowWarningMessage(String.Format("This item cannot be deleted because it is used by {0} Information, Source or Subject record{1}. " +
                                                                            "Only items not used by records can be deleted. ", readonlyItemsCount, readonlyItemsCount > 1 ? "s" : ""), "Deletion Request Cancelled");
                    return;
                }
            }

            //no readonly items and no integrity issues - go confirm!
            if (ConfirmOperation("delete", readonlyItemsCount))
            {
                // The count passed to ConfirmOperation is 0 at this point, so it returned true
                // without a dialog unless SkipConfirmation is set.
                _DataService.DeleteTextItems(_selectedTextItems);
                ContentTextList.AcceptChanges();

                Messenger.Default.Send(MSG_DOCUMENTSREFRESH);
                Messenger.Default.Send(MSG_SUBJECTSREFRESH);
                Messenger.Default.Send(MSG_SOURCESREFRESH);

                _DirtyContent = true;
                // newSearch false means a re-run search shows no "not found" message and clears
                // _searchText afterwards.
                UpdateContentList(true, false);
            }
        }

        //---------
        private bool CanDisplayRecordsCommand()
        {
            // Needs a focused row in a non-empty grid before anything else is checked.
            if (_selectedTextItem == null || ContentTextList == null || ContentTextList.Count == 0)
                return false;
            // Search-like modes need only a row that is used by at least one record; tree modes
            // also need a node with a positive InfoTypeCode.
            if ((ListEditorMode == EListEditorMode.SEARCHTEXT) || (ListEditorMode == EListEditorMode.ORPHANS) || (ListEditorMode == EListEditorMode.DUPLICATES))
                return (_currentRecordUseCount > 0);     
            else
                return ((_selectedListTreeItem != null) && (_selectedListTreeItem.InfoTypeCode > 0) && (_currentRecordUseCount > 0));
        }

        private void ExecuteDisplayRecordsCommand()
        {
            // Usage lists are built for one value at a time, so a multi-row selection is refused.
            if (_selectedTextItems.Count > 1)
            {
                _DialogService.ShowWarningMessage("Only one row can be selected when requesting display of records using the given value.", "Invalid Request");
                return;
            }

            long thisinfotypecode;
            if ((ListEditorMode == EListEditorMode.SEARCHTEXT) || (ListEditorMode == EListEditorMode.ORPHANS) || (ListEditorMode == EListEditorMode.DUPLICATES))
            {
                thisinfotypecode = GetSearchInfoTypeCode(_selectedTextItem);
            }
            else
            {
                if (_selectedListTreeItem == null)
                    return;
                else
                    thisinfotypecode = _selectedListTreeItem.InfoTypeCode;
            }

            // The list is stored on this view model before the dialog is opened, because
            // ListEditorUsingRecords is created without any arguments.
            CurrentRecordUseList = _DataService.GetContentUsageList(_selectedTextItem, thisinfotypecode);

            ListEditorUsingRecords dlg = new ListEditorUsingRecords();

            dlg.Owner = Application.Current.MainWindow;
            dlg.ShowDialog();

            dlg.Owner = null;
            dlg.Close();
        }

        //---------
        private bool CanDisplayTemplatesCommand()
        {
            // Enabled only after a chosen node has at least one template that uses it.
            return ((_selectedListTreeItem != null) && (_selectedListTreeItem.InfoTypeCode > 0) && (_currentTemplateUseList.Count > 0));
        }

        private void ExecuteDisplayTemplatesCommand()
        {
            ListEditorUsingTemplates dlg = new ListEditorUsingTemplates();

            dlg.Owner = Application.Current.MainWindow;
            dlg.ShowDialog();

            dlg.Owner = null;
            dlg.Close();
        }

        //----------
        private bool CanSearchTextCommand(string text)
        {
            return (!String.IsNullOrEmpty(text));
        }

        private void ExecuteSearchTextCommand(string text)
        { 
            // The mode is set before _searchText is replaced, so any rebuild that
            // ProcessModeChange starts still runs with the previous text.
            ListEditorMode = EListEditorMode.SEARCHTEXT;
          
            _searchText = text.Trim();
            // Marking the content dirty forces UpdateContentList to run the search even when the
            // mode did not change.
            _DirtyContent = true;
            UpdateContentList(true);
        }

        //----------
        private bool CanEditItemCommand()
        {
            if ((SelectedTextItem != null) && (AllowContentEditing))
                return true;
            else
                return false;
        }

        private void ExecuteEditItemCommand()
        {
            EditContent(false, SelectedTextItem);
        }

        private bool CanAddNewItemCommand()
        {
            // Adding is offered only under a tree node; SUBJECT nodes and nodes with code 0 never
            // allow it, and otherwise the result follows ShowAddRow.
            if (ListEditorMode == EListEditorMode.SEARCHTEXT || ListEditorMode == EListEditorMode.DUPLICATES || ListEditorMode == EListEditorMode.ORPHANS)
            {
                return false;
            }

            if ((SelectedListTreeItem == null) || (SelectedListTreeItem.InfoTypeCode == 0) || (SelectedListTreeItem.ListTableType == EContentListTable.SUBJECT))
            {
                return false;
            }
            
            return ShowAddRow;
        }

        private void ExecuteAddNewItemCommand()
        {
            // The subject type is chosen from the node's table type together with its exact
            // InfoTypeCode, and any unmatched pair gets Undefined. Example: an Events node whose
            // code equals INFO_CONCEPTEVENT gives Concept.
            ESubjectType stype;
            long infotype = SelectedListTreeItem.InfoTypeCode;
            switch ((EContentListTable)SelectedListTreeItem.ListTableType)
            {
                case EContentListTable.Events:
                    if (infotype == INFO_EVENTTYPE)
                    {
                        stype = ESubjectType.Scene;
                    }
                    else if (infotype == INFO_EVENTCATEGORY)
                    {
                        stype = ESubjectType.EventCategory;
                    }
                    else if (infotype == INFO_ORGANIZATIONEVENT)
                    {
                        stype = ESubjectType.Organization;
                    }
                    else if (infotype == INFO_CONCEPTEVENT)
                    {
                        stype = ESubjectType.Concept;
                    }
                    else if (infotype == INFO_SUBSTANCEEVENT)
                    {
                        stype = ESubjectType.Substance;
                    }
                    else
                    {
                        stype = ESubjectType.Undefined;
                    }
                    break;
                case EContentListTable.Names:
                    if (infotype == INFO_NAMES)
                    {
                        stype = ESubjectType.Scene;
                    }
                    else if (infotype == INFO_NAMESORGANIZATION)
                    {
                        stype = ESubjectType.Organization;
                    }
                    else if (infotype == INFO_NAMESSUBSTANCE)
                    {
                        stype = ESubjectType.Substance;
                    }
                    else if (infotype == INFO_NAMESEVENTCATEGORY)
                    {
                        stype = ESubjectType.EventCategory;
                    }
                    else
                    {
                        stype = ESubjectType.Undefined;
                    }
                    break;
                case EContentListTable.NamesWithAlias:
                    if (infotype == INFO_NAMESWITHALIAS)
                    {
                        stype = ESubjectType.Scene;
                    }
                    else if (infotype == INFO_NAMESWITHALIASCONCEPT)
                    {
                        stype = ESubjectType.Concept;
                    }
                    else if (infotype == INFO_NAMESWITHALIASEVENTCATEGORY)
                    {
                        stype = ESubjectType.EventCategory;
                    }
                    else
                    {
                        stype = ESubjectType.Undefined;
                    }
                    break;
                case EContentListTable.Roles:
                    if (infotype == INFO_ROLES)
                    {
                        stype = ESubjectType.Scene;
                    }
                    else if (infotype == INFO_ROLESCONCEPT)
                    {
                        stype = ESubjectType.Concept;
                    }
                    else if (infotype == INFO_ROLESSUBSTANCE)
                    {
                        stype = ESubjectType.Substance;
                    }
                    else if (infotype == INFO_ROLESEVENTCATEGORY)
                    {
                        stype = ESubjectType.EventCategory;
                    }
                    else
                    {
                        stype = ESubjectType.Undefined;
                    }
                    break;
                default:
                    stype = ESubjectType.Undefined;
                    break;
            }
            // Only LABEL is used from the result, for the edit dialog's title and heading.
            INFORMATIONTYPE newInfoType = _DataService.GetInformationType(infotype, 0L, false, false, false);
            // The new row gets LookupID -1 and no use count; it reaches the database only when
            // EditContent adds it to ContentTextList and SaveContentEdits inserts the added items.
            ListItemContentModelVM ecv = new ListItemContentModelVM(new ListItemContentModel
            {
                LookupID = -1,
                ParentID = (long)SelectedListTreeItem.ParentID,
                Text = "",
                InfoTypeCode = SelectedListTreeItem.InfoTypeCode,
                InfoTypeLabel = newInfoType.LABEL,
                IsLookupTableType = true,
                ParentType = EUsageTableType.INFO_REC,
                SubjectType = stype,
                TableType = SelectedListTreeItem.ListTableType,
                UseCount = null
            });
            EditContent(true, ecv);
        }
        #endregion

        //----------------
        private void _selectedTextItems_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // An empty selection blanks the usage text but leaves _currentRecordUseCount at its
            // last value.
            if (_selectedTextItems == null || _selectedTextItems.Count == 0)
            {
                RecordCountText = "";
            }
            else
            {
                // Reset first, so a multi-row selection ends with a count of 0 and no usage text.
                _currentRecordUseCount = 0;
                RecordCountText = String.Empty;

                long thisinfotypecode;
                if (ListEditorMode == EListEditorMode.SEARCHTEXT || ListEditorMode == EListEditorMode.DUPLICATES || ListEditorMode == EListEditorMode.ORPHANS)
                {
                    thisinfotypecode = GetSearchInfoTypeCode(_selectedTextItems[0]);
                }
                else 
                {
                    // In tree modes with no node chosen the handler returns early, skipping the
                    // header update and UpdateCommands.
                    if (_selectedListTreeItem != null)
                        thisinfotypecode = _selectedListTreeItem.InfoTypeCode;
                    else
                        return;
                }

                // Usage is counted only for a single row; e.g. a count of 1 gives "1 record uses
                // the selected value.", and 0 gives the "not used" text.
                if (_selectedTextItems.Count == 1)
                {
                    _currentRecordUseCount = _DataService.GetUsageCount(_selectedTextItems[0], thisinfotypecode);
                    if (_currentRecordUseCount == 0)
                        RecordCountText = String.Format("Selected value not used by any records.", _currentRecordUseCount.ToString());
                    else if (_currentRecordUseCount == 1)
                        RecordCountText = String.Format(LISTEDITOR_TEXT_USE_ONE, _currentRecordUseCount.ToString());
                    else
                        RecordCountText = String.Format(LISTEDITOR_TEXT_USE_PLURAL, _currentRecordUseCount.ToString());
                }

                // The header uses the first selected row's text; tree modes also name the node.
                if ((ListEditorMode == EListEditorMode.SEARCHTEXT) || (ListEditorMode == EListEditorMode.ORPHANS) || (ListEditorMode == EListEditorMode.DUPLICATES))
                    RecordListHeader = String.Format("Occurences of text values containing {0}", _selectedTextItems[0].Text);
                else
                    RecordListHeader = String.Format("Occurences of '{0}' values containing {1}", _selectedListTreeItem.Text, _selectedTextItems[0].Text);
            }

            // Command availability depends on the new count and selection, so it is refreshed
            // after every selection change.
            UpdateCommands();
        }

        /// <summary>
        /// Pending edits are saved first, while ContentTextList still holds them; the tree is then
        /// reloaded for the new mode, and the list and node choice are cleared last.
        /// </summary>
        private void ProcessModeChange()
        {
            if (ContentTextList != null && ContentTextList.IsChanged)
            {
               SaveContentEdits();
            }

            if (_listEditorMode == EListEditorMode.ALLTEMPLATES)
            {
                // ALLTEMPLATES always reloads, because LoadTemplateTreeData never skips a null
                // filter.
                LoadTemplateTreeData();
                FieldsTreeEnabled = true;
            }
            else if (_listEditorMode == EListEditorMode.SELECTEDTEMPLATE)
            {
                FieldsTreeEnabled = true;
                // With no template chosen yet, the unfiltered tree is loaded until one is picked.
                if (SelectedTemplateType == null)
                    LoadTemplateTreeData();
                else
                    LoadTemplateTreeData(SelectedTemplateType.ID);
            }
            else
            {
                FieldsTreeEnabled = false;
            }

            ContentTextList = null;
            // Clearing the node re-enters the SelectedListTreeItem setter, which rebuilds the grid
            // for the new mode when the database is ready.
            SelectedListTreeItem = null;
        }        

        /// <summary>
        /// Asks the content grid to select the focused row again, or the first row when no row is
        /// focused, after an edit has been abandoned.
        /// </summary>
        public void EditCancelled()
        {
            if ((ContentTextList != null) && (ContentTextList.Count > 0))
            {
                int index = 0;
                if (SelectedTextItem != null)
                {
                    index = ContentTextList.IndexOf(SelectedTextItem);
                }
                Messenger.Default.Send(new MoveGridSelectionMessage { GridName = GRID_CONTENTLIST, MoveIndex = index, SelectIndex = index });
            }
        }

        /// <summary>
        /// -99 means no count was passed, and the single-row usage count is used instead. It
        /// returns true without a dialog when at most one record is affected and SkipConfirmation
        /// is off; e.g. a merge touching 1 record goes ahead directly, while one touching 4 records
        /// asks first.
        /// </summary>
        public bool ConfirmOperation(string actionName, long numAffected = -99)
        {
            bool dialogResult = true;

            if (numAffected == -99)
                numAffected = _currentRecordUseCount;

            if ((numAffected > 1) || (_skipConfirmation))
            {
                // ActionDescription is set before the dialog is created; e.g. ("merge", 4) gives
                // "The merge action you requested will affect 4 records.".
                ActionDescription = String.Format("The {0} action you requested will affect {1} records.", actionName, numAffected.ToString());

                ListEditorConfirmView dlg = new ListEditorConfirmView();
                dlg.Owner = Application.Current.MainWindow;

                // A dialog closed without a result counts as a refusal.
                dialogResult = dlg.ShowDialog()?? false;

                dlg.Owner = null;
                dlg.Close();
            }

            return dialogResult;
        }
        //------
        public void LoadTemplateTreeData(long? templateCodeFilter = null)
        {
            // When the database is not ready, the tree is set to null instead.
            if (_DataService.FenvalixDBReady())
            { 
                //base context
                if ((LoadedTemplateType == templateCodeFilter) && (templateCodeFilter != null))
                    return;

                // The filter is recorded before loading, so a repeated request for the same
                // template returns early, while a null filter reloads every time.
                LoadedTemplateType = templateCodeFilter;

                // This writes the field directly, so no change notice is raised until the
                // filtering below is done.
                _listTree = _DataService.GetListTree(templateCodeFilter);
                //filtered list - excludes ids 
                List<ListEditorTreeModel> excludelist = new List<ListEditorTreeModel>();
                
                // Matches are gathered first and removed in a second loop, because removing items
                // from a List<T> while a foreach enumerates it throws InvalidOperationException.
                foreach (ListEditorTreeModel tinode in ListTree)
                {
                    if ((tinode.InfoTypeCode == FIL_SUBJECT_SEXPLUS) ||
                        (tinode.InfoTypeCode == FIL_SOURCE_SEX) ||
                        (tinode.InfoTypeCode == FIL_NAMESWITHALIAS_SEXPLUS) ||
                        (tinode.InfoTypeCode == FIL_NAMES_SEXPLUS))
                    {
                        excludelist.Add(tinode);
                    }
                }

                foreach (ListEditorTreeModel tinodeEx in excludelist)
                {
                    _listTree.Remove(tinodeEx);
                }

                RaisePropertiesChanged(nameof(ListTree));
                return;
            }
            else
            {
                ListTree = null;
            }
        }

        /// <summary>
        /// Empty search text gives a null list rather than an empty one; any service error is
        /// logged and reported, and it also leaves the list null.
        /// </summary>
        private void BuildSearchResultsList()
        { 
            try
            {
                if (String.IsNullOrEmpty(_searchText))
                {
                    ContentTextList = null;
                }
                else
                { 
                    // The search mode, Contains by default, is passed to the data service
                    // unchanged.
                    ContentTextList = _DataService.SearchForContentList(_searchText, ListEditorSearchMode);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while building the list of text content from the search.", "Contact Fenvalix Support", ex.Message, true);
                ContentTextList = null;
            }            
        }

        /// <summary>
        /// Chooses the data-service loader for one field from its table type, and for name-style
        /// tables also fixes the subject type from the exact InfoTypeCode. It returns null for
        /// Calendar, SOURCEFIELDCONTENT and any unlisted table type, for unmatched role and
        /// source-type codes, and after any exception, which is logged and shown.
        /// </summary>
        private ChangeTrackingCollection<ListItemContentModelVM> BuildContentListByInfoType(long infotypecode, ESubjectType stype, EContentListTable listTableType)
        {
            ChangeTrackingCollection<ListItemContentModelVM> cnt = null;
            try
            {
                switch (listTableType)
                {
                    case EContentListTable.SUBJECT:
                        if (infotypecode == INFO_SEX)
                        {
                            cnt = _DataService.GetSexContentList();
                        }
                        else
                        {
                            // A null result is returned as it is; only an empty list falls through
                            // to the common lookup.
                            cnt = _DataService.GetDetailsContentList(infotypecode);
                            if ((cnt != null) && (cnt.Count == 0)) //so this infotype is not a detail item - try common.
                                cnt = _DataService.GetCommonContentList(infotypecode);
                        }
                        break;

                    case EContentListTable.DOCUMENTDETAILSCONTENT:
                        cnt = _DataService.GetDetailsContentList(infotypecode);
                        break;

                    case EContentListTable.DOCUMENTCOMMONCONTENT:
                        cnt = _DataService.GetCommonContentList(infotypecode);
                        break;

                    case EContentListTable.NamesWithAlias:
                        // Unmatched codes keep the subject type passed in, which every caller in
                        // this class passes as Undefined.
                        if (infotypecode == INFO_NAMESWITHALIAS)
                            stype = ESubjectType.Scene;
                        else if (infotypecode == INFO_NAMESWITHALIASCONCEPT)
                            stype = ESubjectType.Concept;
                        else if (infotypecode == INFO_NAMESWITHALIASEVENTCATEGORY)
                            stype = ESubjectType.EventCategory;
                        cnt = _DataService.GetNameContentList((int)EContentListTable.NamesWithAlias, stype, infotypecode);
                        break;

                    case EContentListTable.Names:
                        if (infotypecode == INFO_NAMES)
                            stype = ESubjectType.Scene;
                        else if (infotypecode == INFO_NAMESORGANIZATION)
                            stype = ESubjectType.Organization;
                        else if (infotypecode == INFO_NAMESSUBSTANCE)
                            stype = ESubjectType.Substance;
                        else if (infotypecode == INFO_NAMESEVENTCATEGORY)
                            stype = ESubjectType.EventCategory;
                        cnt = _DataService.GetNameContentList((int)EContentListTable.Names, stype, infotypecode);
                        break;

                    case EContentListTable.Events:
                        if (infotypecode == INFO_EVENTTYPE)
                            stype = ESubjectType.Scene;
                        else if (infotypecode == INFO_EVENTCATEGORY)
                            stype = ESubjectType.EventCategory;
                        else if (infotypecode == INFO_ORGANIZATIONEVENT)
                            stype = ESubjectType.Organization;
                        else if (infotypecode == INFO_CONCEPTEVENT)
                            stype = ESubjectType.Concept;
                        else if (infotypecode == INFO_SUBSTANCEEVENT)
                            stype = ESubjectType.Substance;
                        cnt = _DataService.GetNameContentList((int)EContentListTable.Events, stype, infotypecode);
                        break;

                    case EContentListTable.Roles:
                        // Unlike the other name-style tables, an unmatched role code leaves cnt
                        // null without calling the service.
                        if (infotypecode == INFO_ROLES)
                            stype = ESubjectType.Scene;
                        else if (infotypecode == INFO_ROLESCONCEPT)
                            stype = ESubjectType.Concept;
                        else if (infotypecode == INFO_ROLESSUBSTANCE)
                            stype = ESubjectType.Substance;
                        else if (infotypecode == INFO_ROLESEVENTCATEGORY)
                            stype = ESubjectType.EventCategory;
                        else
                            break;
                        cnt = _DataService.GetNameContentList((int)EContentListTable.Roles, stype, infotypecode);
                        break;

                    case EContentListTable.ListValue:
                        cnt = _DataService.GetListValueList(infotypecode);
                        break;

                    case EContentListTable.PLACEPART:
                        cnt = _DataService.GetPlacesList(infotypecode);
                        break;

                    case EContentListTable.RoleSequence:
                        cnt = _DataService.GetRolesList(infotypecode);
                        break;

                    case EContentListTable.EventType:
                        // Codes of 1 or below take the event-type list, with the code narrowed to
                        // int; larger codes are loaded as ordinary list values.
                        if (infotypecode <= 1)
                            cnt = _DataService.GetEventTypeList((int)infotypecode);
                        else
                            cnt = _DataService.GetListValueList(infotypecode);
                        break;

                    case EContentListTable.Calendar:
                        cnt = null;
                        break;

                    case EContentListTable.Sources:
                        cnt = _DataService.GetSourcesList(infotypecode);
                        break;

                    case EContentListTable.SourceTypesOf:
                        // Only these four source-type codes load a list, and all four use the
                        // plain list-value loader.
                        if (infotypecode == INFO_DOCUMENTSOURCETYPE)
                            cnt = _DataService.GetListValueList(infotypecode);
                        else if (infotypecode == INFO_MEDIASOURCETYPE)
                            cnt = _DataService.GetListValueList(infotypecode);
                        else if (infotypecode == INFO_OTHERDOCUMENTSOURCETYPE)
                            cnt = _DataService.GetListValueList(infotypecode);
                        else if (infotypecode == INFO_WEBPAGESOURCETYPE)
                            cnt = _DataService.GetListValueList(infotypecode);
                        else
                            cnt = null;
                        break;

                    case EContentListTable.SOURCEFIELDCONTENT:
                        cnt = null;
                        break;

                    case EContentListTable.Documents:
                        cnt = _DataService.GetDocumentContentList(infotypecode);
                        break;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while building the list of text content.", "Contact Fenvalix Support", ex.Message, true);
                cnt = null;
            }

            return cnt;
        }

        private void BuildContentList()
        {
            // With no node chosen the grid is emptied; both branches assign ContentTextList and so
            // reset _DirtyContent.
            if (_selectedListTreeItem == null)
                ContentTextList = null;
            else
            {
                ESubjectType stype = ESubjectType.Undefined;
                long infotypecode = SelectedListTreeItem.InfoTypeCode;
                ContentTextList = BuildContentListByInfoType(infotypecode, stype, SelectedListTreeItem.ListTableType);
            }
        }

        private void BuildOrphanContentList()
        {
            List<ListItemContentModel> empty = new List<ListItemContentModel>(); //initialize to plain empty list.
                        
            // Starting from a fresh, empty tracking collection keeps the orphan scan from mixing
            // with rows from the previous view.
            ContentTextList = new ChangeTrackingCollection<ListItemContentModelVM>(empty.Select(e => new ListItemContentModelVM(e)));
                        
            //go through the fields to find orphaned items.
            foreach (ListEditorTreeModel tnode in ListTree)
            {
                if (tnode.ParentID > 0) //exclude root and templates
                {
                    ESubjectType stypeunused = ESubjectType.Undefined;
                    long infotypecodeunused = tnode.InfoTypeCode;

                    // Fields whose loader returns null are skipped.
                    ChangeTrackingCollection<ListItemContentModelVM> thiscontentlist = BuildContentListByInfoType(infotypecodeunused, stypeunused, tnode.ListTableType);
                    if (thiscontentlist == null)
                        continue;
                    
                    foreach (ListItemContentModelVM crec in thiscontentlist)
                    {
                        // UseCount 0 marks an unused value; rows with a null or positive count are
                        // left out.
                        if (crec.UseCount == 0)
                        {
                            // Each kept row gets a new view-model wrapper around the same Model
                            // object.
                            ContentTextList.Add(new ListItemContentModelVM(crec.Model)); 
                        }
                    }
                }
            }

            // Accepting here keeps these loaded rows from counting as user additions when
            // SaveContentEdits looks at AddedItems.
            ContentTextList.AcceptChanges();
            // The list was assigned before it was filled, so the change notice is raised again
            // once all rows are in.
            RaisePropertiesChanged(nameof(ContentTextList));
        }

        /// <summary>
        /// Loads every field's values once, then lists each value whose text, ignoring case, occurs
        /// more than once under the same InfoTypeCode.
        /// </summary>
        private void BuildDuplicateContentList()
        {
            List<ListItemContentModel> listitemsall = new List<ListItemContentModel>(); //initialize to plain empty list.
            ContentTextList = new ChangeTrackingCollection<ListItemContentModelVM>(listitemsall.Select(e => new ListItemContentModelVM(e)));

            // A second empty collection gathers the values of all fields before any duplicates are
            // looked for.
            ChangeTrackingCollection<ListItemContentModelVM> listindividual = new ChangeTrackingCollection<ListItemContentModelVM>(listitemsall.Select(e => new ListItemContentModelVM(e)));

            List<long> processedlists= new List<long>();
            //run through the lists
            foreach (ListEditorTreeModel tnode in ListTree)
            {
                // processedlists makes each InfoTypeCode load only once even when several tree
                // nodes share it, so one stored value is not counted twice and reported as its own
                // duplicate.
                if ((tnode.ParentID > 0) && !processedlists.Contains(tnode.InfoTypeCode))
                {
                    processedlists.Add(tnode.InfoTypeCode);
                    ESubjectType stypeunused = ESubjectType.Undefined;
                    long infotypecodeunused = tnode.InfoTypeCode;

                    ChangeTrackingCollection<ListItemContentModelVM> thiscontentlist = BuildContentListByInfoType(infotypecodeunused, stypeunused, tnode.ListTableType);
                    if (thiscontentlist == null)
                        continue;
                    
                    //add items to individual items collection.
                    foreach (ListItemContentModelVM crec in thiscontentlist)
                    {
                        // Rows are added as the same wrapper objects, unlike the orphan scan,
                        // which wraps each Model again.
                        listindividual.Add(crec); //add items to individual items collection.
                    }
                }
            }

            //now run through the individual list to find duplicates
            var duplicates = listindividual.GroupBy(d => new { Name = d.Text.ToUpper(), Tlt = d.InfoTypeCode })
                    .Where(g => g.Count() > 1)
                    .SelectMany(g => g)
                    .ToList();
            // Rows are grouped by upper-cased text together with InfoTypeCode, and every row of a
            // group with two or more members is kept. Example: "Paris" and "PARIS" under the same
            // code both appear, while "Paris" under two different codes does not.
            foreach(ListItemContentModelVM dupitem in duplicates)
            {
                ContentTextList.Add(dupitem);
            }
            // Accepted for the same reason as in the orphan scan, so the found rows are not
            // treated as new entries.
            ContentTextList.AcceptChanges();
            RaisePropertiesChanged(nameof(ContentTextList));
        }

        /// <summary>
        /// Rebuilds only when the content is stale, and clears the flag afterwards even when the
        /// search branch of UpdateContentList left it alone.
        /// </summary>
        public void RefreshContentTextList()
        {
            if (_DirtyContent)
            {
                UpdateContentList(true);
                _DirtyContent = false;
            }
        }

        /// <summary>
        /// The busy indicator stays on for the whole call and is always turned off in finally, even
        /// when a builder throws. clearSelections drops both selections, and it is forced on when
        /// the selected row is no longer in the list.
        /// </summary>
        private void UpdateContentList(bool clearSelections, bool newSearch = true)
        {
            Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = true, Header = "Loading data...", ForMainWindow = true });
            try
            {
                if (_DirtyContent)
                {
                    // Each mode rebuilds from its own source; tree modes go through
                    // BuildContentList and the chosen node.
                    if (_listEditorMode == EListEditorMode.SEARCHTEXT)
                    {
                        ShowAddRow = false;
                        BuildSearchResultsList(); //clears the selections.
                        
                        // A fresh search that finds nothing tells the user; a null list, from
                        // empty text or an error, shows no message.
                        if (newSearch ) 
                        { 
                            if ((ContentTextList != null) && (ContentTextList.Count == 0))
                                _DialogService.ShowInfoMessage(String.Format("No occurences of '{0}' were found.", _searchText), "Text Not Found");
                        }
                        else //new search is false - meaning we are re-running the last search. Probably because the user requested a save on container closing.
                        {
                            _searchText = string.Empty; //if we don't clear this - it reloads the saved search.
                        }
                    }
                    else if (_listEditorMode == EListEditorMode.DUPLICATES)
                    {
                        ShowAddRow = false;
                        AllowContentEditing = true;
                        ContentTextList = null; //clears the selections
                        BuildDuplicateContentList();
                        // The builder's assignment already cleared the flag; it is cleared again
                        // here and once more after the branches.
                        _DirtyContent = false;
                    }
                    else if (_listEditorMode == EListEditorMode.ORPHANS)
                    {
                        ShowAddRow = false;
                        AllowContentEditing = true;
                        ContentTextList = null; //clears the selections
                        BuildOrphanContentList();
                        _DirtyContent = false;
                    }
                    else
                    {
                        // The add row follows the node: shown for a positive InfoTypeCode and
                        // hidden otherwise; the SelectedListTreeItem setter may change it per
                        // table type afterwards.
                        if (_selectedListTreeItem !=null && _selectedListTreeItem.InfoTypeCode > 0)
                        {
                            ShowAddRow = true;
                        }
                        else
                        {
                            ShowAddRow = false;
                        }

                        BuildContentList(); //clears the selections
                    }

                    _DirtyContent = false;
                }

                // Example: if the rebuilt list no longer contains the focused row, selections are
                // cleared even when the caller passed false.
                if ((ContentTextList != null) && (SelectedTextItem != null) && (!ContentTextList.Contains(SelectedTextItem)))
                    clearSelections = true;

                if (clearSelections) //rebuilding the collection always clears the item selection.
                {
                    // Clearing SelectedTextItems fires its CollectionChanged handler, which blanks
                    // the usage text.
                    SelectedTextItems.Clear();
                    SelectedTextItem = null;
                }

                // Commands are refreshed even when no rebuild took place.
                UpdateCommands();
            }
            finally
            {                
                Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
            }
        }

        /// <summary>
        /// Writes the grid's pending additions and edits to the database, then rebuilds the list
        /// when needed and moves the grid selection to the last inserted or edited row. Nothing
        /// happens while the database is not ready or when there are no tracked changes.
        /// </summary>
        private void SaveContentEdits()
        {            
            long? newSelectionItem = null;
            bool hasDuplicates = false;
            if (!_DataService.FenvalixDBReady())
                return;

            if (ContentTextList != null && ContentTextList.IsChanged)
            {
                // Rows removed from the grid are not deleted from the database here; they are only
                // logged, and they force a rebuild that reloads the list from storage and clears
                // the selection.
                if (ContentTextList.RemovedItems.Count > 0)
                {
                    LogUtil.Log(LOG_TOOLVM_REMOVEDITEM, ELogPriority.Warning);
                    hasDuplicates = true;
                    _DirtyContent = true;
                }

                int editCount = 0;

                if (ContentTextList.AddedItems.Count > 0)
                {
                    // Walking from the end keeps the index valid if Remove also drops the row from
                    // AddedItems. The comparison is case-sensitive: two new "Oak" rows leave one,
                    // but "Oak" and "oak" are both kept.
                    for (int i = ContentTextList.AddedItems.Count - 1; i >= 0; i--)
                    {
                        ListItemContentModelVM additem = ContentTextList.AddedItems[i];

                        var items = ContentTextList.Where(d => String.Compare(d.Text, additem.Text, false) == 0);
                        if (items != null && items.Count() > 1)
                        {
                            ContentTextList.Remove(additem); //get rid of this dups copy item. we'll deal with it in AcceptChanges.
                        }
                    }

                    // Counted after duplicate removal, so only the rows actually sent to the
                    // database are reported.
                    editCount += ContentTextList.AddedItems.Count;
                    foreach (ListItemContentModelVM additem in ContentTextList.AddedItems)
                    {
                        // Only the id returned by the last insert is kept for the final selection.
                        newSelectionItem = _DataService.InsertTextItems(additem);
                    }

                    // Any insert forces a rebuild with cleared selections, so the grid shows rows
                    // reloaded from the database.
                    hasDuplicates = true;
                    _DirtyContent = true;
                }

                if (ContentTextList.ModifiedItems.Count > 0)
                {
                    editCount += ContentTextList.ModifiedItems.Count;
                    // The service's result decides whether a rebuild is needed; the duplicate
                    // check below can narrow it further.
                    _DirtyContent = _DataService.EditTextItems(ContentTextList.ModifiedItems);

                    bool dupsfound = false;
                    foreach (ListItemContentModelVM moditem in ContentTextList.ModifiedItems)
                    {
                        //if a duplicate name/text would be created for sources, common, details or documents table type
                        if (moditem.TableType == EContentListTable.Sources ||
                            moditem.TableType == EContentListTable.DOCUMENTCOMMONCONTENT ||
                            moditem.TableType == EContentListTable.DOCUMENTDETAILSCONTENT ||
                            moditem.TableType == EContentListTable.Documents)
                        {
                            // For these table types, an edited text that now matches another row
                            // exactly (case-sensitive) counts as a duplicate.
                            var items = ContentTextList.Where(d => String.Compare(d.Text, moditem.Text, false) == 0);
                            if (items != null && items.Count() > 1)
                            {
                                //don't proceed with the save if this item is being modified using the duplicates grid display
                                //the dups function cannot run when there are pending dup saves
                                dupsfound = true;
                            }
                        }
                        else
                        {
                            //test done against db - all saved modified items can be expected to remain in the grid display
                            dupsfound = _DirtyContent;
                        }

                        // Only the last modified row's LookupID is kept for the final selection.
                        newSelectionItem = moditem.LookupID;
                    }

                    // Example: EditTextItems returns true and no duplicate is found, so
                    // _DirtyContent becomes false and the grid is kept as it is; true from both
                    // keeps the rebuild.
                    _DirtyContent &= dupsfound; //if dupsfound is false - save all items throughout. All items are ok.
                    hasDuplicates |= dupsfound;
                }

                // Example: two inserts and one edit give "3 list values added or updated.".
                if (editCount > 0)
                    Messenger.Default.Send(new UserMessage { Message = String.Format("{0} list values added or updated.", editCount), IncludeEventRefresh = false });

                ContentTextList.AcceptChanges();

                // The refresh messages below reach this object's own MsgMonitor, which would set
                // _DirtyContent; the value is saved and restored so that only this method's result
                // decides the rebuild.
                bool _dirtycontentOriginallySet = _DirtyContent;

                Messenger.Default.Send(MSG_DOCUMENTSREFRESH);
                Messenger.Default.Send(MSG_SUBJECTSREFRESH);
                Messenger.Default.Send(MSG_SOURCESREFRESH);

                _DirtyContent = _dirtycontentOriginallySet;

                // hasDuplicates also serves as clearSelections: inserts, removed rows and
                // duplicate edits all drop the old selection.
                UpdateContentList(hasDuplicates);

                if ((ContentTextList != null) && (ContentTextList.Count > 0))
                {
                    int index = 0;
                    if (newSelectionItem != null)
                    {
                        // The row is found again by LookupID in the rebuilt list; when the id is
                        // not found the index stays 0, so the first row is selected.
                        SelectedTextItem = ContentTextList.Where(c => c.LookupID == newSelectionItem).FirstOrDefault();
                        if (SelectedTextItem != null)
                        {
                            index = ContentTextList.IndexOf(SelectedTextItem);
                        }
                    }
                    Messenger.Default.Send(new MoveGridSelectionMessage { GridName = GRID_CONTENTLIST, MoveIndex = index, SelectIndex = index });
                }
            }
        }

        /// <summary>
        /// Fills the edit dialog's texts, shows the dialog and, on OK, copies the entered text into
        /// the row and saves at once. AddNew adds the row to the grid first; cancelling changes
        /// nothing.
        /// </summary>
        private void EditContent(bool AddNew, ListItemContentModelVM contentModel)
        {
            if (AddNew)
            {
                // Adding sets only the title, heading and text; ContentEditUseHeading keeps
                // whatever it held before.
                ContentEditTitle = String.Format("New {0} Item", contentModel.InfoTypeLabel); ;
                ContentEditHeading = String.Format("Enter the {0} text item to be added:", contentModel.InfoTypeLabel);
                ContentEditText = contentModel.Text;
            }
            else
            {
                ContentEditTitle = String.Format("Edit {0} Item", contentModel.InfoTypeLabel); ;
                ContentEditHeading = String.Format("Edit this {0} text item:", contentModel.InfoTypeLabel);

                //double check that usage is still 0 to account for display of save warning dialogs where user chose to save and generate the query again.
                if (_currentRecordUseCount == 1)
                    ContentEditUseHeading = String.Format("(Used in {0} record.)", _currentRecordUseCount.ToString());
                else if (_currentRecordUseCount > 0)
                    ContentEditUseHeading = String.Format("WARNING: This item is used in {0} records.", _currentRecordUseCount.ToString());
                else
                    ContentEditUseHeading = String.Format("(Not currently used in any records.)");

                ContentEditText = contentModel.Text;
            }

            ListEditorEditView dlg = new ListEditorEditView();
            dlg.Owner = Application.Current.MainWindow;

            // Only an explicit true applies the text; the same row object is updated, so editing
            // changes the row already held by ContentTextList.
            if (dlg.ShowDialog() == true)
            {
                contentModel.Text = ContentEditText;
                if (AddNew)
                {
                    if (ContentTextList == null)
                        ContentTextList = new ChangeTrackingCollection<ListItemContentModelVM>(new List<ListItemContentModelVM>());
                    ContentTextList.Add(contentModel);                    
                }
                // Saving right away writes the new or changed row and rebuilds and reselects as
                // SaveContentEdits decides.
                SaveContentEdits();
            }

            dlg.Owner = null;
            dlg.Close();
        }

        /// <summary>
        /// Non-positive codes map to 0: e.g. 25 stays 25, while 0 or -4 both become 0.
        /// </summary>
        private long GetSearchInfoTypeCode(ListItemContentModelVM itemModel)
        {
            if (itemModel.InfoTypeCode > 0)
            {
                return itemModel.InfoTypeCode;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Raises CanExecuteChanged for the five commands whose conditions follow changes in the
        /// selection, node and usage count.
        /// </summary>
        private void UpdateCommands()
        {
            DisplayTemplatesCommand.RaiseCanExecuteChanged();
            DisplayRecordsCommand.RaiseCanExecuteChanged();
            DeleteValueCommand.RaiseCanExecuteChanged();
            MergeValuesCommand.RaiseCanExecuteChanged();
            SearchTextCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Unless an unstable shutdown is in progress, pending edits are saved while the database
        /// is open and the callback is invoked with false. In every case this object then stops
        /// receiving messages and stores the column width setting.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (!ShutdownService.UnstableShutdownInProgress)
            {
                if ((ContentTextList != null) && (ContentTextList.IsChanged && _DataService.FenvalixDBReady()))
                    SaveContentEdits();
                nMsg(false);
            }

            Messenger.Default.Unregister(this);            
            Properties.Settings.Default.ListEditorLeftColWidth = XTools.ConvertGLToSettingsStr(_RightColWidth);
            Properties.Settings.Default.Save();
        }

        /// <summary>
        /// Detaches the selection handler and unregisters this object from Messenger; it is meant
        /// for when the panel is discarded.
        /// </summary>
        public void Cleanup()
        {            
            _selectedTextItems.CollectionChanged -= _selectedTextItems_CollectionChanged;
            Messenger.Default.Unregister<Action<bool>>(this);
            Messenger.Default.Unregister<ScreenChangeMessage>(this, OnScreenChange);
            Messenger.Default.Unregister<string>(this, (action) => MsgMonitor(action));
        }

        public DevExpress.Utils.DefaultBoolean View { get { return view; } set { SetValue(ref view, value, nameof(View)); } }
        private DevExpress.Utils.DefaultBoolean view;
    }
}
