/*
 * Runs a WPF editor for a single research task. The editor loads or creates the task through the
 * data service, shows the task's linked result records in a grid view, and lets the user pick a
 * project and objective, add or remove record links, choose columns, run a report, export, save,
 * cancel or delete. The task lives only in the data service, so TaskData and the properties built
 * on it read GetCurrentResearchTask each time instead of keeping a copy. A caller opens a task
 * with OpenResearchTask, which ends in SetupResultsList; calls FinishDataSetup once
 * SupportedViews[0].View holds the grid; and later detaches with UnregisterEvents and Cleanup. The
 * commands share one busy flag, and other parts of the app talk to the editor through Messenger
 * string tokens and typed messages.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.PivotGrid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Fenvalix.MainApp.Properties;
using Kjs.AppLife.Update.Controller;

namespace Fenvalix.MainApp;

public class TaskEditorViewModel : NotifyDataErrorInfoBase, IInfoGridViewModel
{
    #region Private fields

    /// <summary>
    /// Owns the current research task, project and objective that this view model edits; nearly
    /// every property and command reads or writes through it.
    /// </summary>
    private readonly IDataService _DataService;
    private readonly IFenvalixDialogService _DialogService;
    private readonly IConfigService _ConfigService;

    /// <summary>
    /// Filled once by GetNavData and kept for the life of the instance; _ViewNavigation holds the
    /// visible child nodes of one subgroup, and ExecuteNewItem passes them to the template
    /// selector.
    /// </summary>
    protected NavTreeModel _FullNavTree;
    protected ObservableCollection<NavTreeModel> _ViewNavigation;

    /// <summary>
    /// A new value per instance, used only in log lines so that constructor, command and cleanup
    /// entries can be matched to one editor.
    /// </summary>
    private Guid _TaskEditVMGuid;

    /// <summary>
    /// False until RefreshDisplay has run once. While it is false, RefreshDisplay merges the
    /// default columns into CustomColumns even when custom settings already exist, so an admin
    /// change to the defaults shows up on the first display.
    /// </summary>
    private bool UpdatedCols;
    private bool _maintainScrollbarPosition;
    /// <summary>
    /// -1 when OpenResearchTask created a new task, otherwise the loaded task id. A negative value
    /// makes cancel and close treat the task as unsaved, and makes SaveResearchTask report IsNew in
    /// its RecordChangeMessage.
    /// </summary>
    private long _OriginalID;
    /// <summary>
    /// Set by Initialize and OpenResearchTask and cleared on "ACTIVITY CLOSING"; while it is false,
    /// MsgMonitor ignores the refresh and data-update tokens.
    /// </summary>
    private bool _EditorActive;
    /// <summary>
    /// Set when the "REFRESH THE DOCUMENTS LIST" token arrives while the editor is active;
    /// RefreshChildList checks it before raising a change for ResultsListItems.
    /// </summary>
    private bool _RefreshChildListNeeded = false;
    private ObservableCollection<MainGridColumnSettings> _ColSettings;
    private SEARCHRESULTLINKVM _SelectedResultItem;

    private ObservableCollection<ObservableCollection<IndexedNameListItem>> _indexedListCollection = null;
    private bool _ShowDocumentButtons = true;
    /// <summary>
    /// Busy flag shared by the commands. The Execute methods return at once while it is set and the
    /// CanExecute methods report false, so a second click or a message-driven call cannot start
    /// another operation in the middle of one.
    /// </summary>
    private bool _CommandInProgress;
    /// <summary>
    /// Read only by FilterRecords; while it is false, the custom row filter leaves each row's
    /// visibility as the grid set it.
    /// </summary>
    protected bool _FilterActive;
    private GridLength _SidePanelWidth = new GridLength(0);
    private GridLength _SubItemListHgt;
    private IndexedNameListItem _SelectedProject;
    private IndexedNameListItem _SelectedObjective;
    private List<IndexedNameListItem> _ObjectiveList = new List<IndexedNameListItem>();

    #endregion


    #region Public properties

    /// <summary>
    /// Set to ncDocument in the constructor. GetNavData casts it to int and uses it as an index
    /// into _FullNavTree.SubGroups, so the enum value has to match the position of the wanted
    /// subgroup.
    /// </summary>
    public ENavigation_Class NavClass { get; set; }
    /// <summary>
    /// These three bindings are built by SetupResultsList with property paths relative to the
    /// grid's DataContext and are cleared on "ACTIVITY CLOSING". ExecuteChooseColumns reapplies
    /// ResultsItemsBinding to the grid after the column dialog closes.
    /// </summary>
    public Binding ResultsItemsBinding { get; set; }
    public Binding ResultsSelectBinding { get; set; }
    public Binding ResultsColumnsBinding { get; set; }

    //Research editor
    public DelegateCommand SaveResearchCommand { get; set; }
    public DelegateCommand<bool> CancelResearchEditCommand { get; set; }
    public DelegateCommand NewResearchCommand { get; set; }
    public DelegateCommand<int> ExportRecordCommand { get; set; }
    public DelegateCommand RunReportCommand { get; set; }   
    public DelegateCommand NewItemCommand { get; set; }
    public DelegateCommand EditItemCommand { get; set; }
    public DelegateCommand DeleteItemCommand { get; set; }
    public DelegateCommand UnlinkResultCommand { get; set; }
    public DelegateCommand LinkResultCommand { get; set; }
    public DelegateCommand ChooseColumnsCommand { get; set; }
    public DelegateCommand BestFitColumnsCommand { get; set; }
    public DelegateCommand DeleteTaskCommand { get; set; }
    public ICommand<RowFilterArgs> CustomRowFilterCommand { get => GetValue<ICommand<RowFilterArgs>>(); set => SetValue(value); }
    public Typeface Typeface { get; set; }
    public double TypeFontSize { get; set; }
    public Typeface Typeface2 { get; set; }
    public double TypeFontSize2 { get; set; }
    public double DpiScale { get; set; }
    /// <summary>
    /// SetupResultsList appends one ViewVM per call. Every later use takes index 0 and casts its
    /// View to InfoGridView, so the first entry must be the results grid, and the list must be
    /// cleared before the editor is set up again.
    /// </summary>
    public List<ViewVM> SupportedViews { get; set; }

    /// <summary>
    /// Each set marks DirtyHgtSettings, even when the width does not change; SavePropertySettings
    /// and GetPropertySettings clear the flag again.
    /// </summary>
    public GridLength SidePanelWidth
    {
        get { return _SidePanelWidth; }
        set
        {
            _SidePanelWidth = value;
            DirtyHgtSettings = true;
            RaisePropertyChanged("SidePanelWidth");
        }
    }

    public GridLength SubItemListHgt
    {
        get { return _SubItemListHgt; }
        set
        {
            _SubItemListHgt = value;
            DirtyHgtSettings = true;
            RaisePropertyChanged("SubItemListHgt");
        }
    }
    public bool ShowDocumentButtons
    {
        get { return _ShowDocumentButtons; }
        set
        {
            _ShowDocumentButtons = value;
            RaisePropertyChanged("ShowDocumentButtons");
        }
    }

    /// <summary>
    /// Collection of lists (of IndexedNameListItem) for use in Stacked Combo edit controls. Before using it first add a
    ///     collection for the stacked combo list and then call it by proper index. 
    /// </summary>
    public ObservableCollection<ObservableCollection<IndexedNameListItem>> IndexedListCollection
    {
        get { return _indexedListCollection; }
        set
        {
            _indexedListCollection = value;
            RaisePropertyChanged("IndexedListCollection");
        }
    }

    /// <summary>
    /// True once a layout setter has run, false after the layout has been loaded from or written to
    /// Settings.
    /// </summary>
    public bool DirtyHgtSettings { get; set; }

    /// <summary>
    /// Returns whatever task the data service holds at the moment, so it becomes null after
    /// ClearCurrentTask; callers that run after clearing must capture the values they need first.
    /// </summary>
    public RESEARCHTASKVM TaskData
    {
        get
        {
            if (_DataService.GetCurrentResearchTask() != null)
                return _DataService.GetCurrentResearchTask();
            else
                return null;
        }
    }

    /// <summary>
    /// Null when no task is loaded; ExecuteResearchReport uses that null to abort without sending a
    /// report request.
    /// </summary>
    public long? CurrentResearchTaskId
    {
        get
        {
            if (_DataService.GetCurrentResearchTask() == null)
                return null;
            else
                return _DataService.GetCurrentResearchTask().TASKID;
        }
    }

    /// <summary>
    /// Collection of linked records.  Using an override on a caption list to get the required display fields.
    /// </summary>
    public ChangeTrackingCollection<SEARCHRESULTLINKVM> ResultsListItems
    {
        // Returns null, not an empty collection, when there is no task; CanBestFitColumns checks
        // for null before it reads Count.
        get
        {
            if (TaskData != null)
                return TaskData.ResultInfoRecs;
            else
                return null;
        }
        // Requires a current task, because it writes straight into TaskData.ResultInfoRecs.
        set
        {
            TaskData.ResultInfoRecs = value;
            RaisePropertyChanged("ResultsListItems");
        }
    }

    /// <summary>
    /// UpdateCommands runs on every set, even when the item is unchanged, so the edit and unlink
    /// commands follow the grid selection that arrives through the two-way ResultsSelectBinding.
    /// </summary>
    public SEARCHRESULTLINKVM SelectedResultItem
    {
        get { return _SelectedResultItem; }
        set
        {
            if (_SelectedResultItem != value)
            {
                _SelectedResultItem = value;
                RaisePropertyChanged("SelectedResultItem");
            }
            UpdateCommands();
        }
    }

    public ObservableCollection<NavTreeModel> ViewNavigation
    {
        get { return _ViewNavigation; }
        set { SetValue(ref _ViewNavigation, value); }
    }

    public bool MaintainScrollbarPosition
    {
        get { return _maintainScrollbarPosition; }
        set
        {
            _maintainScrollbarPosition = value;
            RaisePropertyChanged("MaintainScrollbarPosition");
        }
    }
    /// <summary>
    /// The column chooser dialog binds to this list after ExecuteChooseColumns sets its DataContext
    /// to this view model; UpdateColumnSettings and ExtractColumnDetails replace the backing field
    /// directly.
    /// </summary>
    public ObservableCollection<MainGridColumnSettings> ColumnSettings
    {
        get { return _ColSettings; }
        set
        {
            _ColSettings = value;
            RaisePropertyChanged("ColumnSettings");
        }
    }
    public string CustomColumns { get; set; }        // the user custom column settings = ColumnSettings serialized
    /// <summary>
    /// Returns an empty string when there is no task, which RefreshDisplay treats the same as
    /// missing defaults. The setter requires a current task.
    /// </summary>
    public string DefaultColumns                     //the system default column settings, need to add a new column so support backward compatibility.
    { 
        get
        {
            if(_DataService.GetCurrentResearchTask() != null)
                return _DataService.GetCurrentResearchTask().DefaultColumns;
            else
                return "";
        }
        set
        {
            _DataService.GetCurrentResearchTask().DefaultColumns = value;
        }
    }

    public List<ContextMenuItem> CtrlContextMenuItems { get; set; }
    public List<ContextMenuItem> RowContextMenuItems { get; set; }
    /// <summary>
    /// Returns a new empty list rather than null when there is no task, so bindings and the Count
    /// check in CanExecuteNewItem still work.
    /// </summary>
    public List<IndexedNameListItem> ProjectList
    {
        get
        {
            if (TaskData != null)
                return TaskData.ProjectList;
            else
                return new List<IndexedNameListItem>();
                
        }
    }

    public IndexedNameListItem SelectedProject
    {
        get { return _SelectedProject; }
        set
        {
            if (_SelectedProject != value)
            {
                _SelectedProject = value;
                // The task changes only for a project with a positive ID that differs from
                // TaskData.ProjectID. For example, choosing project 7 on a task in project 3
                // stores ID 7 and its title, then calls ResetSelectedObjective(7), which drops an
                // objective from project 3 and reloads the list. Choosing project 3 again, or an
                // item with ID 0, leaves the task alone, but validation below still runs.
                if (_SelectedProject != null && TaskData != null)
                {                    
                    if (_SelectedProject.ID > 0 && TaskData.ProjectID != _SelectedProject.ID)
                    {
                        TaskData.ProjectID = _SelectedProject.ID;
                        TaskData.ProjectTitle = _SelectedProject.Name;
                        RaisePropertiesChanged("ProjectList");
                        // Load the objectives list for changed project id
                        ResetSelectedObjective(_SelectedProject.ID);
                        RaisePropertyChanged("ObjectiveList");
                    }
                }
                else
                {
                    // ignore the issues with multiple saves, will add to observable and only save once.
                    _SelectedProject = null; 
                    // This branch runs for a null value, and also for a non-null value when no
                    // task is loaded; the field is reset to null and any task loses its project,
                    // title and objective.
                    if (TaskData != null)
                    {
                        TaskData.ProjectID = 0; 
                        TaskData.ProjectTitle = string.Empty;
                        TaskData.ResearchObjective = null;
                    }
                }
                // After either branch, the Document-level hidden-field update is broadcast and
                // Validate runs, so the "Project must be selected" error always matches the
                // current choice.
                RaisePropertyChanged("SelectedProject");
                Messenger.Default.Send(new UpdateHiddenFieldMessage() { LevelType = ETemplateLevelType.Document });
                ClearErrors();
                Validate();
                UpdateCommands();
            }
        }
    }

    public List<IndexedNameListItem> ObjectiveList
    {
        get
        {
            if (TaskData != null)
                return TaskData.ObjectiveList;
            else
                return new List<IndexedNameListItem>();
        }
    }

    /// <summary>
    /// There is no equality check here, so every set, including one to the same item, sends the
    /// hidden-field message and runs validation again.
    /// </summary>
    public IndexedNameListItem SelectedObjective
    {
        get { return _SelectedObjective; }
        set
        {
            _SelectedObjective = value;
            if (_SelectedObjective != null && TaskData != null)
            {
                // Setting null only clears the field and leaves the task's objective in place;
                // only an item with ID zero or less clears RESEARCHOBJECTIVEID and
                // ResearchObjective on the task.
                if (_SelectedObjective.ID > 0)
                {
                    if (TaskData.RESEARCHOBJECTIVEID != _SelectedObjective.ID)
                    {
                        // The objective is looked up by the selected project's ID together with
                        // the objective's ID, so SelectedProject has to be set before a positive
                        // objective is chosen.
                        TaskData.RESEARCHOBJECTIVEID = _SelectedObjective.ID;
                        TaskData.ResearchObjective = _DataService.GetResearchObjective(_SelectedProject.ID, _SelectedObjective.ID);
                        if (TaskData.ResearchObjective != null)
                            TaskData.ResearchObjective.TITLE = _SelectedObjective.Name;

                        // Reload all of the Objectives ( for the project newly saved ) and insert the chosen one
                        //   Other wise the chosen one is not in the list and the display will not update properly.
                        RaisePropertiesChanged("ObjectiveList");
                        TaskData.ResearchObjective = _DataService.GetResearchObjective(_SelectedProject.ID, _SelectedObjective.ID);
                    }
                }
                // Can't select an empty objective.
                else
                {
                    _SelectedObjective = null;
                    if (TaskData != null)
                    {
                        TaskData.RESEARCHOBJECTIVEID = null;
                        TaskData.ResearchObjective = null;
                    }
                }
            }
            RaisePropertyChanged("SelectedObjective");
            Messenger.Default.Send(new UpdateHiddenFieldMessage() { LevelType = ETemplateLevelType.Document });
            ClearErrors();
            Validate();
            UpdateCommands();
        }
    }

    #endregion

    #region Constructor

    /// <summary>
    /// The data, dialog and config services are taken as constructor arguments; the commands are
    /// created here, so Initialize, which builds the context menus from them, must come after
    /// construction.
    /// </summary>
    public TaskEditorViewModel(IDataService dataService,
        IFenvalixDialogService dialogService, IConfigService configService)
    {
        _TaskEditVMGuid = Guid.NewGuid();
        LogUtil.Log(String.Format("TaskViewModel: Starting Constructor. {0}", _TaskEditVMGuid.ToString()));
        _DataService = dataService;
        _DialogService = dialogService;
        _ConfigService = configService;
        // Assigning the backing fields directly, not through the setters, keeps DirtyHgtSettings
        // false for layout sizes that were just read from Settings.
        _SidePanelWidth = new GridLength(0);
        _SubItemListHgt = XTools.ConvertSettingsStrToGL(Settings.Default.TaskSubItemsHgt);
        _SidePanelWidth = XTools.ConvertSettingsStrToGL(Settings.Default.TaskSidePanelWidth);
        _ShowDocumentButtons = true;
        NavClass = ENavigation_Class.ncDocument;

        // String tokens go to MsgMonitor, while typed messages go to EditorDataLoaded and
        // AddLinkToExistingDocument. Cleanup unregisters these three message types.
        Messenger.Default.Register<string>(this, MsgMonitor);
        Messenger.Default.Register<EditorDataLoadedMessage>(this, action => EditorDataLoaded(action));
        Messenger.Default.Register<AddLinkDocumentMessage>(this, AddLinkToExistingDocument);

        SaveResearchCommand = new DelegateCommand(ExecuteSaveResearch, CanSaveResearch);
        CancelResearchEditCommand = new DelegateCommand<bool>(ExecuteCancelResearch, CanCancelResearch);
        NewResearchCommand = new DelegateCommand(ExecuteNewResearch, CanNewResearch);
        ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecord, CanExportRecord);
        RunReportCommand = new DelegateCommand(ExecuteResearchReport, CanResearchReport);
        NewItemCommand = new DelegateCommand(ExecuteNewItem, CanExecuteNewItem);
        EditItemCommand = new DelegateCommand(ExecuteEditItem, CanExecuteEditItem);
        DeleteItemCommand = new DelegateCommand(ExecuteDeleteItem, CanExecuteDeleteItem);
        ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumns, CanChooseColumns);
        BestFitColumnsCommand = new DelegateCommand(ExecuteBestFitColumns, CanBestFitColumns);
        DeleteTaskCommand = new DelegateCommand(ExecuteDeleteTask, CanExecuteDeleteTask);
        UnlinkResultCommand = new DelegateCommand(ExecuteUnlinkDocSubj, CanExecuteUnlinkDocSubj);
        LinkResultCommand = new DelegateCommand(ExecuteLinkDocSubj, CanExecuteLinkDocSubj);
        // Stored through GetValue/SetValue in the base class's property store, unlike the other
        // commands, which are plain auto-properties.
        CustomRowFilterCommand = new DelegateCommand<RowFilterArgs>(FilterRecords, CanFilterRecords);


        SupportedViews = new List<ViewVM>();
    }

    /// <summary>
    /// Reacts only to messages for the Task editor context; other editors' load messages are
    /// ignored.
    /// </summary>
    private void EditorDataLoaded(EditorDataLoadedMessage action)
    {
        if (action.EditorContext == EEditorContext.Task)
        {
            RaisePropertyChanged("ResultsListItems");

            // Hides the document buttons while the data service has a current document open, which
            // is the same condition that disables NewItem and EditItem.
            ShowDocumentButtons = _DataService.GetCurrentDocument() == null;
        }
    }
    #endregion

    #region Public methods

    /// <summary>
    /// Builds both context menus from the command instances and clears the busy flag; it must run
    /// after the constructor, because each menu item captures the command object that exists when
    /// the menu is built.
    /// </summary>
    public void Initialize()
    {
        LogUtil.Log("ResearchEditorViewModel: Initialize.");
        _EditorActive = true;
        CtrlContextMenuItems = GetCtrlContextMenuItems();
        RowContextMenuItems = GetContextMenuItems();
        _CommandInProgress = false;
    }
    /// <summary>
    /// Dispatches on exact string tokens; any other string is ignored. The refresh and data-update
    /// tokens fall through and do nothing when the editor is inactive.
    /// </summary>
    internal void MsgMonitor(string msg)
    {
        if (msg == "ACTIVITY WINDOW LOADED")
        {
            UpdateCommands();
            ClearErrors();
            Validate();
            return;
        }
        // The results list is not refreshed here; only the flag is set, and the refresh happens
        // when RefreshChildList is called.
        if (msg == "REFRESH THE DOCUMENTS LIST")
        {
            if (_EditorActive)
            {
                _RefreshChildListNeeded = true;
                return;
            }
        }
        if (msg == "RESEARCH DATA UPDATE")
        {
            if (_EditorActive)
            {
                UpdateCommands();
                return;
            }
        }

        // Order matters: the layout is saved first. The null assignments then run the selection
        // setters, which also blank the project and objective on the task still held by the data
        // service. ClearCurrentTask drops that task last.
        if (msg == "ACTIVITY CLOSING")
        {
            _EditorActive = false;
            SavePropertySettings();
            SelectedProject = null;
            SelectedObjective = null;
            ResultsItemsBinding = null;
            ResultsSelectBinding = null;
            ResultsColumnsBinding = null;
            if (SupportedViews != null && SupportedViews.Count > 0 && SupportedViews[0] != null)
                SupportedViews[0] = null;
            // Emptied so that the next SetupResultsList adds its view at index 0 again.
            SupportedViews.Clear();
            _DataService.ClearCurrentTask();
            return;
        }
        // CanCloseEditor may prompt the user and save. If it returns false, no message is sent and
        // the window stays open; if savedChanges is true, the close token tells listeners that
        // data was written.
        if (msg == "CONFIRMING ACTIVITY CLOSING")
        {
            if (CanCloseEditor(out bool savedChanges))
            {
                if (savedChanges)
                    Messenger.Default.Send("CLOSE SAVED ACTIVITY WINDOW");
                else
                    Messenger.Default.Send("CLOSE ACTIVITY WINDOW");
            }
            return;
        }
    }

    /// <summary>
    /// Every command must be non-null here, so this cannot run after Cleanup has nulled them.
    /// CustomRowFilterCommand is not refreshed, because CanFilterRecords always returns true.
    /// </summary>
    public virtual void UpdateCommands()
    {
        NewResearchCommand.RaiseCanExecuteChanged();
        SaveResearchCommand.RaiseCanExecuteChanged();
        CancelResearchEditCommand.RaiseCanExecuteChanged();
        ExportRecordCommand.RaiseCanExecuteChanged();
        RunReportCommand.RaiseCanExecuteChanged();
        NewItemCommand.RaiseCanExecuteChanged();
        EditItemCommand.RaiseCanExecuteChanged();
        DeleteItemCommand.RaiseCanExecuteChanged();
        ChooseColumnsCommand.RaiseCanExecuteChanged();
        NewResearchCommand.RaiseCanExecuteChanged();
        DeleteTaskCommand.RaiseCanExecuteChanged();
        UnlinkResultCommand.RaiseCanExecuteChanged();
        LinkResultCommand.RaiseCanExecuteChanged();
        BestFitColumnsCommand.RaiseCanExecuteChanged();
    }

    /// <summary>
    /// The setters mark the layout dirty, so the flag is cleared afterwards because these values
    /// came straight from stored settings.
    /// </summary>
    internal void GetPropertySettings()
    {
        SubItemListHgt = XTools.ConvertSettingsStrToGL(Settings.Default.TaskSubItemsHgt);
        SidePanelWidth = XTools.ConvertSettingsStrToGL(Settings.Default.TaskSidePanelWidth);
        DirtyHgtSettings = false;

    }
    /// <summary>
    /// Only assigns the in-memory Settings.Default values; no Save call is made in this class.
    /// </summary>
    public void SavePropertySettings()
    {
        Settings.Default.TaskSubItemsHgt = XTools.ConvertGLToSettingsStr(SubItemListHgt);
        Settings.Default.TaskSidePanelWidth = XTools.ConvertGLToSettingsStr(SidePanelWidth);
        DirtyHgtSettings = false;
    }

    /// <summary>
    /// taskID defaults to 0. A null, zero or negative id creates a new task and sets _OriginalID to
    /// -1; a positive id loads that task and keeps the id. If the data service ends up with no
    /// current task, the method logs a warning and returns before any list or view setup.
    /// </summary>
    public void OpenResearchTask(long projectID, long objectiveID, long? sourceID, 
        long? taskID = 0)
    {
        _EditorActive = true;

        if (taskID == null || taskID <= 0) //new task
        {
            _OriginalID = -1;
            _DataService.CreateNewTask(projectID, objectiveID, sourceID);
        }
        else
        {
            _OriginalID = taskID.GetValueOrDefault(-1);
            _DataService.LoadCurrentResearchTask(projectID, objectiveID, taskID.GetValueOrDefault());
        }
        // The check reads the data service rather than the result of the create or load call, so a
        // failed load leaves the editor with no lists, views or bindings.
        if (_DataService.GetCurrentResearchTask() == null)
        {
            LogUtil.Log("Requested objective was not found in current project.", ELogPriority.Warning);
            return;
        }


        // Select the Current assigned Project
        SelectedProject = null;
        // SelectedProject was just reset to null, so the loop's assignment passes the setter's
        // change check and writes ProjectID onto the task.
        bool bProject = _DataService.GetCurrentProject() != null;
        // The -2 placeholder is never compared, because each comparison is guarded by bProject.
        long intHoldID = -2;
        string strHoldName = "";
        if (bProject)
        {
            intHoldID = _DataService.GetCurrentProject().PROJECTID;
            strHoldName = _DataService.GetCurrentProject().TITLE;
        }

        if (projectID > 0)
        {
            foreach (IndexedNameListItem nli in TaskData.ProjectList)
            {
                // The project that is current in the app is labelled with its id; a title of
                // "Alpha" with ID 12 becomes "Alpha  (12)", with two spaces here and one in the
                // objective labels. The loop does not stop at the match, so every item is checked
                // for the label.
                if (bProject && intHoldID == nli.ID)
                    nli.Name = String.Format("{0}  ({1})", strHoldName, intHoldID.ToString());
                if (nli.ID == projectID) SelectedProject = nli;
            }
        }

        // Exact the same as above for the Objective Id
        bProject = _DataService.GetCurrentResearchObjective() != null;
        // bProject is reused here to mean that a current research objective exists, and intHoldID
        // and strHoldName now carry that objective's id and title.
        if (bProject)
        {
            intHoldID = _DataService.GetCurrentResearchObjective().RESEARCHOBJECTIVEID;
            strHoldName = _DataService.GetCurrentResearchObjective().TITLE;
        }
        if (objectiveID > 0)
        {
            foreach (IndexedNameListItem nli in TaskData.ObjectiveList)
            {
                if (bProject && intHoldID == nli.ID)
                    nli.Name = String.Format("{0} ({1})", strHoldName, intHoldID.ToString());
                if (nli.ID == objectiveID) SelectedObjective = nli;
            }
        }

        // ResetSelectedObjective runs after the loop above and selects the objective again from
        // TaskData.RESEARCHOBJECTIVEID, so the final choice comes from the task, not from the
        // objectiveID argument.
        RaisePropertiesChanged("ObjectiveList");
        RaisePropertiesChanged("ProjectList");
        RaisePropertyChanged("SelectedProject");
        ResetSelectedObjective(projectID);
        // Must run last, because it reads TaskData.CustomDocColumns and adds the view entry that
        // FinishDataSetup and RefreshDisplay rely on.
        SetupResultsList();
    }

    /// <summary>
    /// Requires SupportedViews[0].View to already be an InfoGridView. It subscribes the grid's
    /// action event so that a row action opens the editor for that item, then builds the navigation
    /// data and the columns, and refreshes the lists and commands. UnregisterEvents removes the
    /// same handler.
    /// </summary>
    public void FinishDataSetup()
    {
        (SupportedViews[0].View as InfoGridView).GridActionRequested += OnActionRequest;
        RaisePropertyChanged("ResultsListItems");
        GetNavData();
        RefreshDisplay(false);
        RaisePropertyChanged("ProjectList");
        RaisePropertyChanged("ObjectiveList");
        UpdateCommands();
    }

    /// <summary>
    /// Rebuilds the objective choices for one project. Objectives are sorted by Name, and hidden
    /// ones are included when the task or its current objective is hidden, so a hidden objective
    /// already on the task stays selectable. A projectID of zero or less gives an empty list.
    /// </summary>
    private void ResetObjectiveList(long projectID)
    {
        bool showHidden = TaskData.HIDDEN;
        if (TaskData.ResearchObjective != null)
            showHidden = showHidden || TaskData.ResearchObjective.HIDDEN;
        // Despite its name, this holds the ID of the project that is current in the app, and the
        // check below compares it with projectID.
        long currentSelectedObjective = 0;
        if (_DataService.GetCurrentProject() != null)
            currentSelectedObjective = _DataService.GetCurrentProject().PROJECTID;
        if (projectID > 0)
        {
            TaskData.ObjectiveList = _DataService.ObjectivesListForProject(projectID, showHidden).OrderBy(o => o.Name).ToList();
            if (projectID == currentSelectedObjective)
            {
                // For example, for project 5 while project 5 is current and objective 9 titled
                // "Soil" is current, item 9 is shown as "Soil (9)".
                foreach(IndexedNameListItem nItem in TaskData.ObjectiveList)
                {
                    if (_DataService.GetCurrentResearchObjective().RESEARCHOBJECTIVEID == nItem.ID)
                        nItem.Name = string.Format("{0} ({1})", _DataService.GetCurrentResearchObjective().TITLE, 
                            nItem.ID.ToString());
                }
            }
        }
        else
            TaskData.ObjectiveList = new List<IndexedNameListItem>();
        RaisePropertyChanged("ObjectiveList");
    }

    /// <summary>
    /// Clears the selection, then handles four cases: no project, an objective from another
    /// project, an objective already set on the task, and no objective. In each case the objective
    /// list is reloaded for projectID.
    /// </summary>
    private void ResetSelectedObjective(long projectID)
    {
        SelectedObjective = null;
        // With no project, the task cannot keep an objective, so both the id and the loaded
        // objective are cleared and the list becomes empty.
        if (projectID <= 0)
        {
            TaskData.RESEARCHOBJECTIVEID = null;
            TaskData.ResearchObjective = null;
            ResetObjectiveList(projectID);
        }
        // Load the objective list for this project.
        // This is done so the list only has objectives for the right project.
        else if (TaskData.ResearchObjective != null && projectID != TaskData.ResearchObjective.PROJECTID)
        {
            // The objective belongs to a different project; for example, a task with an objective
            // from project 3 moved to project 7 loses it, and the list is reloaded for project 7.
            TaskData.RESEARCHOBJECTIVEID = null;
            TaskData.ResearchObjective = null;
            ResetObjectiveList(projectID);
        }
        // Select the Current assigned Objective
        else if (TaskData.RESEARCHOBJECTIVEID != null && TaskData.RESEARCHOBJECTIVEID > 0)
        {
            // The task's objective fits this project, so the list is reloaded and the matching
            // item is selected again; because its ID equals RESEARCHOBJECTIVEID, the setter leaves
            // the task unchanged and only revalidates.
            ResetObjectiveList(projectID);
            bool bProject = _DataService.GetCurrentResearchObjective() != null;
            long intHoldID = -2;
            string strHoldName = "";
            if ( bProject )
            { 
                intHoldID = _DataService.GetCurrentResearchObjective().RESEARCHOBJECTIVEID;
                strHoldName = _DataService.GetCurrentResearchObjective().TITLE;
            }

            foreach (IndexedNameListItem nItem in TaskData.ObjectiveList)
            {
                if (nItem.ID == TaskData.RESEARCHOBJECTIVEID)
                { 
                    SelectedObjective = nItem; 
                    // When no objective is current in the app, no label needs to be added, so the
                    // search stops at the selected item; otherwise the loop continues so that the
                    // current objective can be labelled.
                    if (!bProject) break; // no need to check labels if not this project.
                }
                if (bProject && intHoldID == nItem.ID)
                    nItem.Name = String.Format("{0} ({1})", strHoldName, intHoldID.ToString());
            }
        }
        else
        {
            // With no objective on the task, the id and object are cleared so that both stay
            // consistent, and the list is loaded for the chosen project.
            TaskData.RESEARCHOBJECTIVEID = null;
            TaskData.ResearchObjective = null;
            ResetObjectiveList(projectID);
        }
        RaisePropertyChanged("SelectedObjective");
    }

    /// <summary>
    /// Setups the results list.  Always call this after the record is setup.
    /// </summary>
    public void SetupResultsList()
    {
        // Each call appends another view entry, so it should run once per opening of a task;
        // "ACTIVITY CLOSING" clears SupportedViews for the next one.
        CustomColumns = TaskData.CustomDocColumns;  //may be null or empty - no worry since this only matters when there is a current task record setup.
        SupportedViews.Add(new ViewVM()
        {
            ViewDisplay = "TaskListView",
            ViewType = typeof(InfoGridView),
            ViewModelType = typeof(TaskEditorViewModel)
        });
        // Setup bindings
        ResultsItemsBinding = new Binding("ResultsListItems")
        {
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        };
        // The results items binding and this one update on PropertyChanged. This binding is
        // TwoWay, so a row picked in the grid writes SelectedResultItem, and that setter refreshes
        // the commands.
        ResultsSelectBinding = new Binding("SelectedResultItem")
        {
            Mode = BindingMode.TwoWay,
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        };

        // The grid reads its column layout through this binding to ColumnSettings.
        ResultsColumnsBinding = new Binding("ColumnSettings")
        {
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        };
    }

    /// <summary>
    /// Raises the change only when the refresh token has arrived since the flag was set.
    /// </summary>
    public void RefreshChildList()
    {
        if (_RefreshChildListNeeded)
        {
            RaisePropertyChanged("ResultsListItems");
        }
    }

    /// <summary>
    /// Builds the grid columns from CustomColumns and refreshes the list and command state. With
    /// reSerializeViews true, as after the column chooser, CustomColumns is first rebuilt from
    /// _ColSettings, which ExtractColumnDetails fills from the grid if it is still null.
    /// </summary>
    public void RefreshDisplay(bool reSerializeViews)
    {
        try
        {
            Mouse.OverrideCursor = Cursors.Wait;
            if (reSerializeViews)
            {
                if (_ColSettings == null)
                    ExtractColumnDetails();
                MainGridSettings aSettings = new MainGridSettings()
                {
                    Columns = _ColSettings.ToList()
                };
                CustomColumns = Serializer.Serialize(aSettings);
            }

            // Without custom or default column settings there is nothing to build the grid from,
            // so an error is logged and shown and no columns are set up.
            if (string.IsNullOrEmpty(CustomColumns) && string.IsNullOrEmpty(DefaultColumns))
            {
                LogUtil.Log("There are no column settings available for the results list", ELogPriority.Error);
                _DialogService.ShowErrorMessage("There are no column settings available for the results list", "Display Error");
                return;
            }

            // The user needs to be able to see an admin-made change in the results list.
            if (string.IsNullOrEmpty(CustomColumns) || !UpdatedCols)
                UpdateColumnSettings();

            // From here on, later refreshes with a non-empty CustomColumns skip the merge and keep
            // the user's layout.
            UpdatedCols = true;
            SetupGridColumns();

            RaisePropertyChanged("ResultsListItems");
            RaisePropertyChanged("TaskData");
            RaisePropertyChanged("TaskData.ResultInfoRecs");
            RaisePropertyChanged("SelectedResultItem");
            UpdateCommands();
            Mouse.OverrideCursor = null;
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("Error refreshing task editor display.", "Contact Fenvalix Support", ex);
        }
    }

    /// <summary>
    /// Get the Navigation List (for the Template selection when adding new documents)
    /// </summary>
    public void GetNavData()
    {
        // The tree is fetched only once per instance; later calls reuse it and only rebuild the
        // filtered list.
        if (_FullNavTree == null)
            _FullNavTree = _DataService.GetNavTreeModel(false);

        // Needs at least two subgroups before it indexes by NavClass, and keeps only nodes with
        // Show set; otherwise _ViewNavigation keeps its previous value, but the change is still
        // raised.
        if (_FullNavTree != null && _FullNavTree.SubGroups.Count > 1)
        {
            _ViewNavigation = new ObservableCollection<NavTreeModel>();
            foreach (NavTreeModel navTreeModel in _FullNavTree.SubGroups[(int)NavClass].SubGroups)
            {
                if (navTreeModel.Show)
                    _ViewNavigation.Add(navTreeModel);
            }
        }
        RaisePropertyChanged("ViewNavigation");
    }

    /// <summary>
    /// This will setup the main grid based on the custom columns.  Custom columns will not be null
    /// or blank.
    /// Ensure that custom column list is populated before running this (see UpdateColumnSettings()).
    /// </summary>
    private void SetupGridColumns()
    {
        // Returns quietly when the grid view has not been attached yet, so RefreshDisplay can run
        // before the view exists.
        if (SupportedViews != null && SupportedViews.Count > 0 && SupportedViews[0].View == null)
            return;

        if (string.IsNullOrEmpty(CustomColumns))
        {
            LogUtil.Log("Blank custom columns string for Results List");
            return;
        }
        // The grid gets a new collection built from the stored settings, so its changes do not
        // flow back into CustomColumns until ExtractColumnDetails reads the layout again.
        MainGridSettings aSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
        if (aSettings != null)
            (SupportedViews[0].View as InfoGridView).SetupGridColumns(new ObservableCollection<MainGridColumnSettings>(aSettings.Columns), false); //false=not subjects
        
    }

    /// <summary>
    /// This gets the column settings for the list and appends any new available additional fields
    /// to it.
    /// </summary>
    public void UpdateColumnSettings()
    {
        // DefaultColumns must deserialize to settings with a Columns list, because the merge below
        // walks it without a null check.
        MainGridSettings defaultColList = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;
        MainGridSettings customColList;
        // With no custom settings, a second, separate deserialization of the defaults is used, so
        // edits to customColList do not change defaultColList while it is being iterated.
        if (string.IsNullOrEmpty(CustomColumns))
            customColList = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;
        else
            customColList = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;

        // A default column with positive Width is added to the custom list when its FieldName is
        // missing; a Width of zero or less marks it for deletion. For example, defaults [A w80, B
        // w0, C w60] merged with custom [A, B] give [A, C].
        foreach (MainGridColumnSettings defCol in defaultColList.Columns)
        {
            if (defCol.Width > 0)  // true = Visible / not marked for deletion.
            {
                bool bfound = false;
                foreach (MainGridColumnSettings aCol in customColList.Columns)
                {
                    if (aCol.FieldName == defCol.FieldName)
                    {
                        bfound = true;
                        break;
                    }
                }
                if (!bfound)
                {
                    customColList.AddColumn(defCol);
                }
            }
            else // delete any column marked for deletion
            {
                foreach (MainGridColumnSettings aCol in customColList.Columns)
                {
                    if (aCol.FieldName == defCol.FieldName)
                    {
                        // The loop breaks right after Remove, because continuing a foreach over a
                        // List that was just changed would throw InvalidOperationException.
                        customColList.Columns.Remove(aCol);
                        break;
                    }
                }
            }
        }
        // Renumbers the visible positions before the result is serialized back into CustomColumns
        // and copied into _ColSettings for the chooser binding.
        customColList.Columns = CheckPositions(customColList.Columns);
        CustomColumns = Serializer.Serialize(customColList);
        _ColSettings = new ObservableCollection<MainGridColumnSettings>(customColList.Columns);
        RaisePropertiesChanged("ColumnSettings");
    }

    //Used in UpdateColumnSettings.
    private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings> columns)
    {
        //For the common columns between the User column list (columns) and the Default list.
        //   Order the column positions starting at 0 (No gap in visible display).
        List<MainGridColumnSettings> rVal = columns.OrderBy(x => x.PositionIndex).ToList();
        // Visible columns with a non-negative PositionIndex are renumbered from 0 in their current
        // order, and all others keep their index. For example, visible indexes 2, 5 and 9 plus a
        // hidden column at 4 become 0, 1 and 2, while the hidden one stays at 4. The list is then
        // sorted by ColumnID.
        int position = 0;
        foreach (MainGridColumnSettings col in rVal)
        {
            if (col.Visible && col.PositionIndex > -1) // Add a check so Deleted items keep their correct position.
            {
                col.PositionIndex = position;
                position++;
            }
        }
        //Order the columns back to the same order are in the user list.
        return rVal.OrderBy(x => x.ColumnID).ToList();
    }

    /// <summary>
    /// This is called to extract and update the ColumnSettings list.
    ///  It pulls the column settings from CustomColumns (if it is there), then appends the unused
    ///  sub file fields to it.
    ///  Due to implications with subjects and documents sub file columns, this will be sorted to put the
    /// master columns first.
    /// </summary>
    private void ExtractColumnDetails()
    {
        // Starts from the stored custom settings, or from an empty list when deserialization
        // yields null.
        MainGridSettings aSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
        if (aSettings == null)
            _ColSettings = new ObservableCollection<MainGridColumnSettings>();
        else
            _ColSettings = new ObservableCollection<MainGridColumnSettings>(aSettings.Columns);

        // When the first view is the grid, the grid merges its current widths and positions into
        // the list; the flag tells it whether a primary external ID exists.
        if (SupportedViews[0].View as InfoGridView != null && SupportedViews != null && SupportedViews.Count > 0 && SupportedViews[0].View != null)
            _ColSettings = (SupportedViews[0].View as InfoGridView).UpdateColumnSettingsFromCurrent(_ColSettings,
                _DataService.GetPrimaryExternalID() != null);
        // CustomColumns is rewritten only when the merge produced columns; an empty result leaves
        // the previous string in place.
        if (_ColSettings != null && _ColSettings.Count > 0)
        {
            aSettings = new MainGridSettings()
            {
                Columns = _ColSettings.ToList()
            };
            CustomColumns = Serializer.Serialize(aSettings);

        }
    }

    /// <summary>
    /// Does nothing without a task. Otherwise it captures the grid layout, stores it on the task
    /// and persists it under the results-list key; save, cancel, delete, new-task and close all
    /// call it, so the layout survives however the editor is left.
    /// </summary>
    private void SaveColumnDetails()
    {
        if (TaskData == null) return;
        ExtractColumnDetails();
        TaskData.CustomDocColumns = CustomColumns;
        _DataService.SaveCustomColumnSettings(CustomColumns, Constants.PLANNING_SEARCHRESULTS_LIST);  
    }
    
    /// <summary>
    /// The menu for a row. Each item holds the command object that exists when the menu is built,
    /// so Initialize must run after the constructor and before Cleanup replaces the commands with
    /// null.
    /// </summary>
    public List<ContextMenuItem> GetContextMenuItems()
    {
        return new List<ContextMenuItem>
                {
                    new ContextMenuItem()
                    {
                        Caption = "Add New Information Record",
                        Command = NewItemCommand
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Edit Information Record",
                        Command = EditItemCommand
                    },
                    new ContextMenuItem()
                    {
                        IsSeparator = true
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Link to existing Information Record",
                        Command = LinkResultCommand
                    },                    
                    new ContextMenuItem()
                    {
                        Caption = "Unlink record from this task",
                        Command = UnlinkResultCommand
                    },                    
                    new ContextMenuItem()
                    {
                        IsSeparator = true
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Choose columns to display",
                        Command = ChooseColumnsCommand
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Apply Best Fit - All Columns",
                        Command = BestFitColumnsCommand
                    }
                };
    }
    /// <summary>
    /// The menu for the grid background. It leaves out the row-specific edit and unlink entries and
    /// keeps adding, linking and column actions.
    /// </summary>
    public List<ContextMenuItem> GetCtrlContextMenuItems()
    {
        return new List<ContextMenuItem>
                {
                    new ContextMenuItem()
                    {
                        Caption = "Add New Information Record",
                        Command = NewItemCommand
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Link to existing Information Record",
                        Command = LinkResultCommand
                    },
                    new ContextMenuItem()
                    {
                        IsSeparator = true
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Choose columns to display",
                        Command = ChooseColumnsCommand
                    },
                    new ContextMenuItem()
                    {
                        Caption = "Apply Best Fit - All Columns",
                        Command = BestFitColumnsCommand
                    }
                };
    }

    /// <summary>
    /// Handles only messages for the Task context. Each selected grid item becomes a link between a
    /// document and the task, built by the data service. An empty or missing selection shows an
    /// alert instead.
    /// </summary>
    private void AddLinkToExistingDocument(AddLinkDocumentMessage obj)
    {
        if (obj.EditorContext != EEditorContext.Task)
            return;
        DocListItemModel doc;
        SEARCHRESULTLINKVM newLink;
        if (obj.SelectedGridItems != null && obj.SelectedGridItems.Count > 0)
        {
            foreach (object gridItem in obj.SelectedGridItems)
            {
                // An unsaved task has TASKID zero or less, so the link is built with no parent
                // task id; the same applies to a document id of zero or less.
                long? parentTaskId = _DataService.GetCurrentResearchTask().TASKID;
                if (parentTaskId <= 0)
                    parentTaskId = null;
                doc = gridItem as DocListItemModel;
                long? docId = doc.DOCUMENTID;
                if (docId <= 0) docId = null;

                // No link is added, and no message is shown, when the data service returns null
                // for an item.
                newLink = _DataService.BuildSearchResultLinkWithDoc(docId, parentTaskId);
                if (newLink != null)
                {
                    bool doAdd = true;
                    // Duplicates are found by DOCUMENTID among the links already shown. If
                    // document 42 is already linked, it is rejected with an error dialog, and the
                    // other selected items are still processed.
                    foreach (var item in ResultsListItems)
                    {
                        if (item.DOCUMENTID == docId)
                            doAdd = false;
                    }
                    if (doAdd)
                    {
                        // The new link goes into the task's change-tracking results collection,
                        // whose AddedItems the cancel and close paths check to warn about unsaved
                        // links. Each added link becomes the selection, so the last one added ends
                        // up selected.
                        ResultsListItems.Add(newLink);
                        SelectedResultItem = newLink;
                        RaisePropertyChanged("ResultsListItems");
                    }
                    else
                    {
                        _DialogService.ShowErrorMessage(String.Format("Information Record {0} is already in the search-result list.", docId), "Invalid Selection");
                    }
                }
            }           
        }
        else
        {
            // This branch runs only for an empty or missing selection.
            _DialogService.ShowAlertMessage("No Information Record selections were found.", "Link Failed");
        }
    }
    
    
    #endregion

    #region Command implementations
    /// <summary>
    /// Deleting the task is allowed whenever no other command is running.
    /// </summary>
    private bool CanExecuteDeleteTask()
    {
        return ! _CommandInProgress;
    }
    /// <summary>
    /// Only a task with a positive TASKID is deleted in the data service; an unsaved task is simply
    /// closed. The close-saved token is sent in both cases so that listeners refresh.
    /// </summary>
    private void ExecuteDeleteTask()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();

        try
        {
            LogUtil.Log(String.Format("TaskEditorViewModel {0}: Cancel Task.", _TaskEditVMGuid.ToString()));
            SaveColumnDetails();
            Messenger.Default.Send(new UserMessage() { Message = "Deleting the current research task." });
            // The column layout is saved before the deletion, and the user message is shown before
            // the delete call runs.
            if (_DataService.GetCurrentResearchTask().TASKID > 0)
                _DataService.DeleteTask(_DataService.GetCurrentResearchTask().TASKID);
            Messenger.Default.Send("CLOSE SAVED ACTIVITY WINDOW");
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while deleting the current research task. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }

    /// <summary>
    /// Disabled while a document is open in the data service, and also when the project list or the
    /// objective list has no entries.
    /// </summary>
    private bool CanExecuteNewItem()
    {
        return (!_CommandInProgress) && _DataService.GetCurrentDocument() == null
           && ProjectList.Count > 0 && ObjectiveList.Count > 0;
            
    }
    /// <summary>
    /// Asks for a template, settles the task's source, and then requests a new document editor
    /// linked to this task. The source handling runs whether or not the dialog was accepted.
    /// </summary>
    private void ExecuteNewItem()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            long? selectedId = null;
            TemplateSelectorView aView = new TemplateSelectorView();
            aView.Owner = Application.Current.MainWindow;
            ((TemplateSelectorViewModel)aView.DataContext).SetupTemplateSelection(_ViewNavigation,
                _DataService.GetLastInfoRecID());
            // selectedId is set only when the dialog returns true; a cancelled or closed dialog
            // leaves it null, so no editor request is sent below.
            if (aView.ShowDialog() == true)
                selectedId = ((TemplateSelectorViewModel)aView.DataContext).SelectedTargetTemplate.ItemID;
            // The owner is cleared before Close, so the dialog no longer refers to the main window
            // once it is closed.
            aView.Owner = null;
            aView.Close();

            //this should not be possible, since the button is not enabled until both are populated
                if (TaskData != null && TaskData.Source != null)
                {
                    // A source with an id of zero or less has not been saved. A -1 id with no
                    // label and no title means no source, so only the repository is kept; any
                    // other unsaved source is saved first, so the new record can refer to its id.
                    if (TaskData.Source.SOURCEID <= 0)
                    {
                        if (TaskData.Source.SOURCEID == -1 &&
                            string.IsNullOrEmpty(TaskData.Source.SOURCELABEL)
                            && string.IsNullOrEmpty(TaskData.Source.SOURCETITLE))
                        {
                            TaskData.SOURCEID = null;
                            TaskData.REPOSITORYID = TaskData.Source.REPOSITORYID;
                        }
                        else
                        { 
                            _DataService.SaveSourceModel(TaskData.Source, EEditorContext.Task);  // has own error display
                            TaskData.SOURCEID = TaskData.Source.SOURCEID;
                            TaskData.REPOSITORYID = TaskData.Source.REPOSITORYID;
                        }
                    }
                    else if (TaskData.Source.SourceContent.Records.IsChanged)
                        if (_DialogService.ShowYesNoMessage("The source data has been changed. Save it now for the new Information Record?", "Save Source Changes",
                            MessageBoxButtonDefault.Yes))
                        {
                            _DataService.SaveSourceModel(TaskData.Source, EEditorContext.Task); //has own error display
                            if (string.IsNullOrEmpty(TaskData.Source.SOURCELABEL)
                                && string.IsNullOrEmpty(TaskData.Source.SOURCETITLE))
                            {
                                _DataService.SaveSourceModel(TaskData.Source, EEditorContext.Task); //has own error display
                                TaskData.SOURCEID = TaskData.Source.SOURCEID;
                                TaskData.REPOSITORYID = TaskData.Source.REPOSITORYID;
                            }
                            else
                            {
                                TaskData.SOURCEID = null;
                                TaskData.REPOSITORYID = TaskData.Source.REPOSITORYID;
                            }
                        }
                }
            // RecordID -1 together with IsNewItem asks for a new record, RecordType carries the
            // chosen template id, and ParentTask lets the new record link back to this task.
            if (selectedId != null && selectedId > 0)
            {
                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = EOverlayScreenType.Document,
                    RecordID = -1, // new or not?
                    RecordType = selectedId.GetValueOrDefault(),
                    SourceID = TaskData.SOURCEID,
                    RepositoryID = TaskData.REPOSITORYID,
                    ResearchObjectiveID = TaskData.RESEARCHOBJECTIVEID,
                    ParentTask = TaskData,
                    IsNewItem = true
                });
            }
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while linking the information record to the task. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }

    /// <summary>
    /// Needs a selected result and no document already open in the data service.
    /// </summary>
    private bool CanExecuteEditItem()
    {
        return (!_CommandInProgress) && SelectedResultItem != null && _DataService.GetCurrentDocument() == null;
    }
    /// <summary>
    /// Also reached through OnActionRequest from the grid. That path runs only the busy check here,
    /// not the selection and open-document conditions in CanExecuteEditItem.
    /// </summary>
    private void ExecuteEditItem()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            // The column layout is captured first, because the record opens in a separate editor.
            ExtractColumnDetails(); // make sure the column size and position is saved since this is in a separate editor.
            
            if (SelectedResultItem != null)
                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = EOverlayScreenType.Document,
                    RecordID = SelectedResultItem.DOCUMENTID,
                    RecordType = SelectedResultItem.TEMPLATECODE,
                    SourceID = TaskData.SOURCEID,
                    RepositoryID = TaskData.REPOSITORYID,
                    ResearchObjectiveID = TaskData.RESEARCHOBJECTIVEID,
                    ParentTask = TaskData,
                    IsNewItem = false
                });
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while editing the item. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }
    private bool CanExecuteDeleteItem()
    {
        return false;
    }
    private void ExecuteDeleteItem()
    {
    }
    private bool CanChooseColumns()
    {
        return ! _CommandInProgress;
    }
    /// <summary>
    /// Opens the column chooser with this view model as its data context. On OK, each column's
    /// IsChecked becomes its Visible value and RefreshDisplay(true) rebuilds CustomColumns from the
    /// edited list.
    /// </summary>
    private void ExecuteChooseColumns()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            ColumnChooserView aView = new ColumnChooserView();
            aView.Owner = Application.Current.MainWindow;
            aView.DataContext = this;
            // Runs before the dialog is shown, so the list it displays reflects the grid's current
            // widths and positions.
            ExtractColumnDetails(); // make sure the column size and position is saved since the dialog replaces the Columns list.
            var result = aView.ShowDialog();
            if (result == true)
            {
                // The dialog edits IsChecked; visibility changes only on OK, so Cancel leaves the
                // columns as they were.
                foreach (var col in ColumnSettings)
                    col.Visible = col.IsChecked;
                RaisePropertyChanged("ColumnSettings");
                RefreshDisplay(true);
            }
            if (aView != null)
                aView.Close();
            // After OK or Cancel, the selection is cleared and the grid's ItemsSource binding is
            // removed and set again, so the grid reloads the rows.
            SelectedResultItem = null;
            BindingOperations.ClearBinding(((SupportedViews[0].View as InfoGridView).childInfoGrid), DataControlBase.ItemsSourceProperty);
            ((SupportedViews[0].View as InfoGridView).childInfoGrid).SetBinding(DataControlBase.ItemsSourceProperty, ResultsItemsBinding);
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while choosing columns. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }
    /// <summary>
    /// Enabled only when there is at least one result row to measure.
    /// </summary>
    private bool CanBestFitColumns()
    {
        return ResultsListItems != null && ResultsListItems.Count > 0 && ! _CommandInProgress;
    }
    /// <summary>
    /// Only broadcasts a best-fit request for all columns of the results grid; any listener for
    /// BestFitColumnsMessage does the resizing.
    /// </summary>
    private void ExecuteBestFitColumns()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();

        try
        {
            Messenger.Default.Send(new BestFitColumnsMessage()
            {
                ListType = EListControlTypes.Grid,
                ChildListType = EChildListTabType.Results,
                BestFitAllColumns = true                
            });
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while setting best fit for columns. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }

    private bool CanExecuteLinkDocSubj()
    {
        return ! _CommandInProgress;
    }
    /// <summary>
    /// Opens a document selector for the Task context as a modal dialog. The same context is the
    /// only one AddLinkToExistingDocument accepts from an AddLinkDocumentMessage.
    /// </summary>
    private void ExecuteLinkDocSubj()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            // SubjTabType is set to Tasks so that the selector's check against already linked
            // subjects has nothing to match in this editor.
            DocumentSelectorView documentSelectorView = new DocumentSelectorView(
                                            EEditorContext.Task)
            {
                Owner = Application.Current.MainWindow,
                SubjTabType = EChildListTabType.Tasks //used to make sure linking docs to already linked subject not allowed....this case there is none
            };
            // Moves the selector onto a visible screen position before ShowDialog blocks; 0.3 is
            // passed to the helper.
            AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(documentSelectorView, 0.3);
            documentSelectorView.ShowDialog();
            documentSelectorView.Close();
            UpdateCommands();
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while linking the information record to the task. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }
    private bool CanExecuteUnlinkDocSubj()
    {
        return SelectedResultItem != null
            && ! _CommandInProgress;
    }

    /// <summary>
    /// Removes the selected link through the data service, then clears the selection and refreshes
    /// the list.
    /// </summary>
    private void ExecuteUnlinkDocSubj()
    {
        if (_CommandInProgress) return;
        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            Messenger.Default.Send(new UserMessage() { Message = "Unlinking current information record from task." });
            UnlinkSubjDocDataModel(SelectedResultItem);
            SelectedResultItem = null; //has to be after the actual unlinking happens
            RaisePropertyChanged("ResultsListItems");
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while unlinking the item. ", 
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }

    private void UnlinkSubjDocDataModel(SEARCHRESULTLINKVM targetItem)
    {
        // The data service removes the link from the current task.
        _DataService.RemoveResultFromTask(targetItem);
        RaisePropertyChanged("ResultsListItems");
    }
    /// <summary>
    /// The grid's action request is handled as an edit of the selected result.
    /// </summary>
    private void OnActionRequest(object sender, EventParamArgs e)
    {
        ExecuteEditItem();
    }


    /// <summary>
    /// Common to save and new research tasks.
    /// </summary>
    private void SaveResearchTask()
    {
        // Shared by save and cancel-with-save. The caller handles the busy flag. On success it
        // saves, clears the task and sends a close token and a record-change message; an exception
        // is logged and shown, and anything after the failing step is skipped.
        try
        {
            LogUtil.Log("ResearchEditorViewModel: Saving Research Task.");
            Messenger.Default.Send("SAVING CURRENT ACTIVITY");

            // The dirty state is read before saving and clearing, because after ClearCurrentTask
            // there is no task to ask; it chooses between the close-saved and plain close tokens.
            bool dataWasDirty = _DataService.CurrentResearchTaskIsChanged();
            SaveColumnDetails();
            _DataService.SaveCurrentResearchTask();
            // The id is read before ClearCurrentTask for the same reason; for a new task it is the
            // id the save produced.
            long rt_ID = _DataService.GetCurrentResearchTask().TASKID;
            _DataService.ClearCurrentTask();

            UpdateCommands();
            if (dataWasDirty)
                Messenger.Default.Send("CLOSE SAVED ACTIVITY WINDOW");
            else
                Messenger.Default.Send("CLOSE ACTIVITY WINDOW");
            // IsNew comes from _OriginalID, so a task created in this editor is reported as new
            // even after it has been saved.
            Messenger.Default.Send(new RecordChangeMessage()
            {
                ID = rt_ID,
                IsNew = _OriginalID < 0,
                ScreenType = EClzScreenTypes.Planning
            });
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while saving the research task. ",
                            "Contact Fenvalix support for assistance.", ex);
        }
        return;
    }


    /// <summary>
    /// Can Save is True if the entity is valid and changes have occured in one of the panels
    /// or the record has not been saved yet.
    /// </summary>
    /// <returns></returns>
    internal bool CanSaveResearch()
    {
        // Checks the task's own HasErrors, not the errors Validate sets on this view model, and
        // reports false while another command runs; ExecuteCancelResearch clears the busy flag
        // first for this reason.
        if (_DataService.GetCurrentResearchTask() == null || _DataService.GetCurrentResearchTask().HasErrors
            || _CommandInProgress)
            return false;
        else
            return true;
    }

    /// <summary>
    /// Saves the current research task and closes the editor.
    /// </summary>
    internal void ExecuteSaveResearch()
    {
        // Sets the busy flag around SaveResearchTask, so the buttons stay disabled during the save
        // and are refreshed afterwards.
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        SaveResearchTask();
        _CommandInProgress = false;
        UpdateCommands();

    }

    /// <summary>
    /// Can usually always cancel since that is one way to close the editor.
    /// </summary>
    /// <returns></returns>
    internal bool CanCancelResearch(bool verify)
    {
        // The verify argument is not used here; cancel is blocked only while another command runs.
        return ! _CommandInProgress;
    }

    /// <summary>
    /// When we are in the cancel editing for the record being edited.
    /// </summary>
    internal void ExecuteCancelResearch(bool verify)
    {
        // With verify true and unsaved changes, the user confirms first; answering No restores the
        // flag and leaves the editor open.
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        // When verify is false, the confirmation is skipped.
        if (_DataService.CurrentResearchTaskIsChanged() && verify)
            if (!_DialogService.ShowYesNoMessage("Are you sure you want to cancel changes to this Research Task?", "Cancel Requested",
                MessageBoxButtonDefault.No, Application.Current.MainWindow))
            {
                _CommandInProgress = false;
                UpdateCommands();
                return;
            }
        try
        {
            LogUtil.Log("ResearchEditorViewModel {0}: Cancel Research Task.");
            SaveColumnDetails();
            Messenger.Default.Send(new UserMessage() { Message = "Research Task editing cancelled by user." });

            bool doSave = false;
            if (_DataService.GetCurrentResearchTask() != null)
            {
                // A new task is removed from its parent objective's task list, because adding a
                // document to a brand new task can put it there. The user then chooses to save the
                // task or delete it.
                if (_OriginalID < 0)
                {
                    // remove the new task from the backlink list if present.
                    //       this can happen if a document is added to a brand new Task.
                    if (TaskData.ParentResearchObjective != null)
                        TaskData.ParentResearchObjective.Tasks.Remove(_DataService.GetCurrentResearchTask());

                    string question = "This new task will be lost unless you save it.   Save this task?";
                    // The question mentions the added links only when the task has added result
                    // links.
                    if (_DataService.GetCurrentResearchTask().ResultInfoRecs.AddedItems.Count > 0)
                        question = "This new task (and links to related records you added) will be lost unless you save it.   Save this task?";
                    if (_DialogService.ShowYesNoMessage(question, "Data Deletion Warning"))
                        doSave = true;
                    else
                        _DataService.DeleteCurrentResearchTask();
                }
                else if (_DataService.GetCurrentResearchTask().ResultInfoRecs.AddedItems.Count > 0)
                {
                    // For an existing task, only added links lead to a save offer; other edits are
                    // discarded after the verify prompt without a further question.
                    doSave = _DialogService.ShowYesNoMessage(
                        "The links to Information Records you added will be lost unless you save this task.   Save this task?", "Data Deletion Warning");
                }
                if (doSave)
                {
                    // CanSaveResearch returns false while the busy flag is set, so the flag is
                    // cleared for the check and set again for the save. SaveResearchTask sends its
                    // own close token, so this path returns before the plain close below.
                    _CommandInProgress = false;
                    UpdateCommands(); //update the button state.
                    if (CanSaveResearch())
                    {
                        _CommandInProgress = true;
                        UpdateCommands();
                        SaveResearchTask();
                    }
                    else
                    {
                        _DialogService.ShowErrorMessage("Correct any invalid entries before saving.",
                        "Invalid Data Entry");
                    }
                    _CommandInProgress = false;
                    UpdateCommands(); //update the button state.
                    return;
                }

                // Reached when the user declined to save or nothing needed saving; the task is
                // dropped unsaved.
                _DataService.ClearCurrentTask();
            }
            else
            {
                LogUtil.Log("Research Task was already closed????????????", ELogPriority.Error);

            }
            // Sent whether or not a task was loaded, so the window closes either way.
            Messenger.Default.Send("CLOSE ACTIVITY WINDOW");
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while closing the Research Task Editor. ",
                            "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands(); //update the button state.
    }

    /// <summary>
    /// Always true, so the row filter is never disabled.
    /// </summary>
    private bool CanFilterRecords(RowFilterArgs arg)
    {
        return true;
    }

    /// <summary>
    /// While a filter is active, each row's visibility comes from its IsFilterMatch, which requires
    /// every row item to be a BaseListItemModel. Otherwise args.Visible is not changed.
    /// </summary>
    public virtual void FilterRecords(RowFilterArgs args)
    {
        if (_FilterActive)
            args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
    }

    /// <summary>
    /// Uses the same test as CanSaveResearch, because starting a new task first saves the current
    /// one.
    /// </summary>
    private bool CanNewResearch()
    {
        if (_DataService.GetCurrentResearchTask() == null || _DataService.GetCurrentResearchTask().HasErrors
            || _CommandInProgress)
            return false;
        else
            return true;
    }
    
    /// <summary>
    /// Saves and closes the current task, then asks for a new task editor that starts with the same
    /// project, objective and source.
    /// </summary>
    private void ExecuteNewResearch()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();
        LogUtil.Log(String.Format("TaskEditorViewModel {0}: Save / Start new Task.", _TaskEditVMGuid.ToString()));

        // The values are captured before ClearCurrentTask, because TaskData is null afterwards.
        long? startingProject = null;  //want to now save off the project id and objective, since the starting one is now wrong.
        long? startingObjective = null;
        long? startingSource = null;

        try
        {
            SaveColumnDetails();
            startingProject = TaskData.ProjectID;
            startingObjective = TaskData.RESEARCHOBJECTIVEID;
            startingSource = TaskData.SOURCEID;

            _DataService.SaveCurrentResearchTask();
            _DataService.ClearCurrentTask();

            Messenger.Default.Send("CLOSE SAVED ACTIVITY WINDOW");
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while saving the current task. ",
                            "Contact Fenvalix support for assistance.", ex);
        }
        // Runs even when the save block threw. The starting values are then whatever was captured
        // before the failure, possibly null, and RecordID -1 with IsNewItem asks for a new
        // activity.
        try
        {
        Messenger.Default.Send(new EditRecordRequestMessage()
        {
            RecordClass = EOverlayScreenType.Activity,
            RecordID = -1, // new or not?
            ProjectID = startingProject,
            SourceID = startingSource,
            ResearchObjectiveID = startingObjective,
            RecordType = null,
            IsNewItem = true
        });
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while starting a new research task. ",
                            "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }


    /// <summary>
    /// Sends a report request limited to the current task, using the task report group and the
    /// special report type; with no task it resets the busy flag and returns without sending
    /// anything.
    /// </summary>
    internal void ExecuteResearchReport()
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();

        try
        {
            List<long> recs = new List<long>();
            // The cast is safe after the null check, and a one-element array carries the task id
            // as the only record selection.
            if (CurrentResearchTaskId != null)
                recs.Add((long)CurrentResearchTaskId);
            else
            {
                _CommandInProgress = false;
                UpdateCommands();
                return;
            }
            // EnableSelections and ApplyFilter are false, so the report runs for exactly the given
            // record.
            Messenger.Default.Send(new RunReportMessage()
            {
                ForceAllRecords = false,
                RecordSelections = recs.ToArray(),
                ReportID = null,
                EnableSelections = false,
                ReportType = EReportTypes.Special,
                ReportTemplateGroup = Constants.TASK_REPORTS_GROUP,
                SpecialTemplateGroup = 0,
                ApplyFilter = false,
                UseCachedMode = false
            });
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while running research report. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();

    }
    internal bool CanResearchReport()
    {
        return ! _CommandInProgress;
    }

    /// <summary>
    /// Broadcasts an Excel-only export request for the task, with the task title as the item name;
    /// the listener performs the export.
    /// </summary>
    private void ExecuteExportRecord(int param)
    {
        if (_CommandInProgress)
            return;
        _CommandInProgress = true;
        UpdateCommands();

        try
        {
            Messenger.Default.Send(new PrintRecordMessage()
            {
                EditorContext = EEditorContext.Task,
                ItemName = _DataService.GetCurrentResearchTask().TITLE,
                PrintRecord = false,
                ExportToExcel = true,
                ExportToPdf = false
            });

        }
        catch (Exception ex)
        {
            _CommandInProgress = false;
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage("An error occured while exporting record. ",
                "Contact Fenvalix support for assistance.", ex);
        }
        _CommandInProgress = false;
        UpdateCommands();
    }

    /// <summary>
    /// Needs a loaded task and no other command running.
    /// </summary>
    private bool CanExportRecord(int param)
    {
        if (_CommandInProgress)
            return false;

        if (_DataService.GetCurrentResearchTask() != null)
            return true;
        else
            return false;
    }

    /// <summary>
    /// Decides whether the editor may close. It prompts for a new or changed task, saves on Yes,
    /// and clears the task on every path that returns true. It returns false while busy or when a
    /// save is refused because of invalid data; in that case the task stays loaded.
    /// </summary>
    public bool CanCloseEditor(out bool savedChanges)
    {
        savedChanges = false;

        // The editor cannot close while a command runs, because the command still uses the current
        // task.
        if (_CommandInProgress)
        {
            _DialogService.ShowErrorMessage("The last operation is still in progress, try again.", "Editor Busy");
            return false;
        }
        // The layout sizes are stored even when the close is later refused.
        SavePropertySettings();
        // During an unstable shutdown, or with no task, there are no prompts; the task is cleared
        // and true is returned.
        if ((_DataService.GetCurrentResearchTask() != null) && ! ShutdownService.UnstableShutdownInProgress)
        {
            SaveColumnDetails(); // should always be saved even if not dirty since the columns get re-sized to best fit.
            bool saveChange = false;
            // A new task is lost unless it is saved; answering No deletes it from the data
            // service. savedChanges stays false here, so MsgMonitor sends the plain close token
            // even after a save.
            if (_OriginalID < 0)
            {
                string question = "This new task will be lost unless you save it.   Save this task?";
                if (_DataService.GetCurrentResearchTask().ResultInfoRecs.AddedItems.Count > 0)
                    question = "This new task (and links to records you added) will be lost unless you save it.   Save this task?";
                saveChange = _DialogService.ShowYesNoMessage(question, "Data Deletion Warning");
                if (!saveChange)
                    _DataService.DeleteCurrentResearchTask();
            }
            else if (_DataService.CurrentResearchTaskIsChanged())
            {
                // savedChanges is set before the answer is known; it reports that an existing task
                // had changes, whether or not the user saves them.
                savedChanges = true;
                saveChange = _DialogService.ShowYesNoMessage("Do you want to save your changes to this research task?",
                    "Exiting Research Task Editor");
            }
            if (saveChange)
            {
                // A save is blocked while the task has errors; savedChanges is reset and the
                // editor stays open, so the user can correct the entries.
                if (CanSaveResearch())
                {
                    Messenger.Default.Send("SAVING CURRENT ACTIVITY");
                    _DataService.SaveCurrentResearchTask();
                    UpdateCommands();
                }
                else
                {
                    _DialogService.ShowErrorMessage("Correct any invalid entries before saving.",
                    "Invalid Data Entry");
                    savedChanges = false;
                    return false;
                }            
            }
        }
        // Reached after a save, a decline or a skipped prompt, so the data service never keeps the
        // task once this returns true.
        _DataService.ClearCurrentTask();
        return true;
    }

    /// <summary>
    /// Removes the handler that FinishDataSetup added; it requires the same grid view to still be
    /// at index 0.
    /// </summary>
    public void UnregisterEvents()
    {
        (SupportedViews[0].View as InfoGridView).GridActionRequested -= OnActionRequest;
    }

    /// <summary>
    /// Unregisters the three message types and nulls the commands. After this, UpdateCommands and
    /// any menu built from the old commands must not be used.
    /// </summary>
    public void Cleanup()
    {

        //Unregister the messenger events
        Messenger.Default.Unregister<string>(this, MsgMonitor);
        Messenger.Default.Unregister<EditorDataLoadedMessage>(this, action => EditorDataLoaded(action));
        Messenger.Default.Unregister<AddLinkDocumentMessage>(this, AddLinkToExistingDocument);


        // CustomRowFilterCommand is not nulled here, because it lives in the base class's property
        // store rather than in an auto-property.
        SaveResearchCommand = null;
        CancelResearchEditCommand = null;
        ExportRecordCommand = null;
        RunReportCommand = null;

        NewItemCommand = null;
        EditItemCommand = null;
        DeleteItemCommand = null;
        ChooseColumnsCommand = null;
        BestFitColumnsCommand = null;

        NewResearchCommand = null;
        DeleteTaskCommand = null;

        UnlinkResultCommand = null;
        LinkResultCommand = null;



        LogUtil.Log(String.Format("TaskEditorViewModel: Cleanup Done.  {0}", _TaskEditVMGuid.ToString()));
    }

    #endregion

    #region Validation
    public bool IsValid
    {
        get { return !HasErrors; }
    }
    /// <summary>
    /// Rebuilds this view model's own errors. The project and the objective must both be selected
    /// with positive IDs, and the error events fire only when HasErrors flips.
    /// </summary>
    public void Validate()
    {
        bool wasValid = HasErrors;
        ClearErrors();

        // Each missing selection adds one error under the name of its property, so a bound editor
        // can mark the matching control.
        if (SelectedProject == null || SelectedProject.ID <= 0)
            Errors.Add("SelectedProject", new List<string>(new string[] { "A Project must be selected for this task." }));
        if (SelectedObjective == null || SelectedObjective.ID <= 0)
            Errors.Add("SelectedObjective", new List<string>(new string[] { "An Objective must be selected for this task." }));

        // For example, choosing a project while the objective is still empty keeps HasErrors true,
        // so no events are raised; choosing the objective afterwards clears both errors and raises
        // them.
        if (wasValid != HasErrors)
        {
            OnErrorsChanged("SelectedProject");
            OnErrorsChanged("SelectedObjective");
            RaisePropertyChanged("IsValid");
        }
    }

    #endregion
}
