/*
 * Shows the research tasks linked to whichever record an editor has open (document, source,
 * repository or subject) in a configurable grid, and sends edit and create requests for projects,
 * objectives and tasks to other parts of the app through the Messenger. An EditorDataLoadedMessage
 * for this panel's EditorContext starts the flow: InitializeTaskList takes the task collection
 * from the data service's current record, column layouts are loaded under a key chosen by context,
 * and RefreshDisplay merges them with built-in defaults and has the View build the grid. Column
 * settings move between objects and the CustomColumns string through Serializer, so CustomColumns
 * is the shared state every column step reads or rewrites. Closing messages for the matching
 * context save the live grid layout back through the data service. Cleanup must run when the panel
 * goes away, because the constructor registers this instance with Messenger.Default.
 */
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Input;

using Fenvalix;
using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using DevExpress.XtraPrinting;
using DevExpress.Mvvm.Xpf;
using DevExpress.Mvvm;
using DevExpress.Xpf.Dialogs;
using TextAlignment = System.Windows.TextAlignment;

namespace Fenvalix.MainApp
{
    public class PlanningPanelViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        #region Fields

        /// <summary>
        /// Supplies the current record for each context, its task collection, task reloads, and
        /// saved column-layout strings.
        /// </summary>
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IMediaService _MediaService;
        /// <summary>
        /// Chooses both the record whose tasks are shown and the storage key under which column
        /// layouts are loaded and saved.
        /// </summary>
        private EEditorContext _EditorContext;
        #endregion

        #region Properties

        /// <summary>
        /// Starts true, so completed tasks are shown until a user or InitializeTaskList changes it.
        /// </summary>
        private bool _ShowCompleted = true;

        public DevExpress.Mvvm.DelegateCommand NewObjectiveCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand NewTaskCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand EditItemCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand ChooseColumnsCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand BestFitColumnsCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand<EResearchTargetType> AddTargetCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand EditTargetCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand RemoveTargetCommand { get; set; }
        /// <summary>
        /// Kept in the base class's property store through GetValue/SetValue, unlike the other
        /// commands, which are plain auto-properties.
        /// </summary>
        public DevExpress.Mvvm.ICommand<DevExpress.Mvvm.Xpf.RowFilterArgs> CustomRowFilterCommand { get { return GetValue<DevExpress.Mvvm.ICommand<DevExpress.Mvvm.Xpf.RowFilterArgs>>(); } set { SetValue(value); } }
        /// <summary>
        /// Working column list edited by the column chooser; ExtractColumnDetails refills it from
        /// CustomColumns and the live grid before the chooser opens.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> ColumnSettings { get { return _ColSettings; } set { _ColSettings = value; RaisePropertyChanged("ColumnSettings"); } }
        /// <summary>
        /// Column list last handed to View.SetupGridColumns, rebuilt from CustomColumns each time
        /// the grid is set up.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> PlanningColumnSettings { get { return _PlanningColSettings; } set { _PlanningColSettings = value; RaisePropertyChanged("PlanningColumnSettings"); } }
        public PlanningPanelView View { get; set; }
        /// <summary>
        /// Serialized MainGridSettings for this panel; loaded per context, rewritten by
        /// RefreshDisplay, UpdateColumnSettings and ExtractColumnDetails, and saved by
        /// SaveColumnDetails.
        /// </summary>
        public string CustomColumns { get; set; }
        public MainGridSettings CustomColumnSet { get; set; }
        /// <summary>
        /// Serialized form of GetDefaultCompositeColumnSettings, used as the fallback and merge
        /// source when CustomColumns lacks columns.
        /// </summary>
        public string DefaultColumns { get; set; }

        private bool _ShowHidden;
        private bool _ShowOverlay;
        string _DetailOverlayText = "";

        /// <summary>
        /// When false, the RowFilterArgs overload of FilterRecords leaves every row's visibility as
        /// the grid supplied it.
        /// </summary>
        protected bool _FilterActive;

        public ChangeTrackingCollection<TaskPanelRecordVM> TaskList
        {
            get { return _TaskList; }
            set { _TaskList = value; RaisePropertyChanged("TaskList"); }

        }
        /// <summary>
        /// The PlanningObjectiveChangeMessage is sent only when the selection actually changes,
        /// with null when the selection is cleared, while command states and the change
        /// notification are refreshed on every assignment.
        /// </summary>
        public TaskPanelRecordVM SelectedPlanningItem
        {
            get { return _selectedPlanningItem; }
            set
            {
                if(_selectedPlanningItem != value)
                {
                    _selectedPlanningItem = value;
                    if(_selectedPlanningItem != null)
                        Messenger.Default.Send<PlanningObjectiveChangeMessage>(new PlanningObjectiveChangeMessage { ObjectiveItem = _selectedPlanningItem });
                    else
                        Messenger.Default.Send<PlanningObjectiveChangeMessage>(new PlanningObjectiveChangeMessage { ObjectiveItem = null });
                }
                UpdateCommands();
                RaisePropertyChanged("SelectedPlanningItem");
            }
        }

        /// <summary>
        /// Maps each editor context to the breadcrumb caption shown above the grid; any other
        /// context gives an empty caption.
        /// </summary>
        public EEditorContext EditorContext
        {
            get { return _EditorContext; }
            set
            {
                _EditorContext = value;
                switch(_EditorContext)
                {
                    case EEditorContext.Source:
                        _PanelCaption = "Projects > Objectives > Tasks related to this record.";
                        break;
                    case EEditorContext.Document:
                        _PanelCaption = "Projects > Objectives > Tasks related to this source.";
                        break;
                    case EEditorContext.Repository:
                        _PanelCaption= "Projects > Objectives > Tasks related to this repository.";
                        break;
                    case EEditorContext.Subject :
                        _PanelCaption = "Projects > Objectives > Tasks related to this subject.";
                        break;

                    default:
                        _PanelCaption = "";
                        break;

                }
            }
        }

        public string PanelCaption
        {
            get { return _PanelCaption; }
            set { ; _PanelCaption = value; RaisePropertyChanged("PanelCaption"); }
        }

        /// <summary>
        /// Turning the overlay on also re-raises DetailOverlayText so its binding picks up the text
        /// set for the empty-list case.
        /// </summary>
        public bool ShowOverlay
        {
            get { return _ShowOverlay; }
            set
            {
                _ShowOverlay = value;
                if(_ShowOverlay)
                    RaisePropertyChanged("DetailOverlayText");
                RaisePropertyChanged("ShowOverlay");
            }
        }

        public string DetailOverlayText
        {
            get { return _DetailOverlayText; }
            set
            {
                _DetailOverlayText = value;
                RaisePropertyChanged("DetailOverlayText");
            }
        }

        /// <summary>
        /// Every assignment, even of the same value, broadcasts both flags together in one
        /// SetShowHiddenMessage tagged with the Planning tab and this panel's context, so receivers
        /// always get the full filter pair.
        /// </summary>
        public bool ShowCompleted
        {
            get { return _ShowCompleted; }
            set
            {
                _ShowCompleted = value;
                Messenger.Default.Send<SetShowHiddenMessage>(new SetShowHiddenMessage { ChildListType = EChildListTabType.Planning, EditorContext = EditorContext, ShowHidden = _ShowHidden, ShowCompleted = _ShowCompleted });
                RaisePropertyChanged("ShowCompleted");
            }
        }

        /// <summary>
        /// Works like ShowCompleted: the message carries both flags, so changing one still resends
        /// the other's current value.
        /// </summary>
        public bool ShowHidden
        {
            get { return _ShowHidden; }
            set
            {
                _ShowHidden = value;
                Messenger.Default.Send<SetShowHiddenMessage>(new SetShowHiddenMessage { ChildListType = EChildListTabType.Planning, EditorContext = EditorContext, ShowHidden = _ShowHidden, ShowCompleted = _ShowCompleted });
                RaisePropertyChanged("ShowHidden");
            }
        }

        /// <summary>
        /// Menu for the grid control as a whole; unlike the row menu it has no Edit Item entry.
        /// </summary>
        public List<ContextMenuItem> CtrlContextMenuItems { get; set; }

        public List<ContextMenuItem> RowContextMenuItems { get; set; }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// The commands must be created before the menu lists, because each ContextMenuItem holds
        /// the command reference it receives when the list is built; building the menus first would
        /// store nulls.
        /// </summary>
        public PlanningPanelViewModel(IDataService dataService, IFenvalixDialogService dialogService, IMediaService mediaService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _MediaService = mediaService;

            // Handlers stay registered until Cleanup unregisters them, so this instance keeps
            // receiving editor-load and string broadcasts for its lifetime.
            Messenger.Default.Register<EditorDataLoadedMessage>(this, PlanningDataLoaded);
            Messenger.Default.Register<string>(this, MsgMonitor);

            NewObjectiveCommand = new DevExpress.Mvvm.DelegateCommand(() => ExecuteNewObjective(), CanExecuteNewObjective, null);
            NewTaskCommand = new DevExpress.Mvvm.DelegateCommand(() => ExecuteNewTask(), CanExecuteNewTask, null);
            EditItemCommand = new DevExpress.Mvvm.DelegateCommand(() => ExecuteEditItem(), CanExecuteEditItem, null);
            BestFitColumnsCommand = new DevExpress.Mvvm.DelegateCommand(() => ExecuteBestFitColumns(), CanBestFitColumns, null);
            ChooseColumnsCommand = new DevExpress.Mvvm.DelegateCommand(() => ExecuteChooseColumns(), CanChooseColumns, null);
            CustomRowFilterCommand = new DevExpress.Mvvm.DelegateCommand<DevExpress.Mvvm.Xpf.RowFilterArgs>(FilterRecords, CanFilterRecords, null);

            CtrlContextMenuItems = GetCtrlContextMenuItems();
            RowContextMenuItems = new List<ContextMenuItem>(GetContextMenuItems());
            LogUtil.Log("PlanningPanel VM created with registered messaging", ELogPriority.Information);


        }



        #endregion

        #region Commands

        private bool CanExecuteNewObjective()
        {
            return true;
        }

        /// <summary>
        /// Requests a new objective, preselecting the project of the highlighted row if there is
        /// one; with no selection the ProjectID in the request is null.
        /// </summary>
        private void ExecuteNewObjective()
        {
            EListModelType childListType = EListModelType.researchobj;
            EOverlayScreenType recordClass = EOverlayScreenType.Objective;
            long? projectid = null;

            if (SelectedPlanningItem != null)
                projectid = SelectedPlanningItem.ProjectID;

            Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage { RecordClass = recordClass, RecordID = null, ProjectID = projectid, ParentProject = null, ResearchObjectiveID = null, RecordType = (long)childListType, IsNewItem = true });
        }

        private bool CanExecuteNewTask()
        {
            return true;
        }

        /// <summary>
        /// Requests a new task placed under the selected row's project and objective, when a row is
        /// selected; failures while sending are logged and shown to the user instead of
        /// propagating.
        /// </summary>
        private void ExecuteNewTask()
        {
            try
            {
                long? prjid = null, objid=null;

                if (SelectedPlanningItem != null)
                {
                    prjid = SelectedPlanningItem.ProjectID;
                    objid = SelectedPlanningItem.ObjectiveID;
                }

                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Task, RecordID = -1, ProjectID = prjid, ResearchObjectiveID = objid, RecordType = null, IsNewItem = true });
            }
            catch(System.Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while starting a new research task. ", "Contact Fenvalix support for assistance.", ex, true);
            }

        }

        private bool CanChooseColumns()
        {
            return true;
        }

        /// <summary>
        /// ExtractColumnDetails runs before the dialog opens so that ColumnSettings holds the
        /// grid's current widths, positions and sorting rather than the last saved string.
        /// </summary>
        private void ExecuteChooseColumns()
        {
            Window Editor = new ColumnChooserView();
            Editor.Owner = Application.Current.MainWindow;
            Editor.DataContext = this;
            ExtractColumnDetails();

            // Only on OK are the chooser's checkbox states copied into Visible;
            // RefreshDisplay(true) then reserializes _ColSettings into CustomColumns and rebuilds
            // the grid.
            if(Editor.ShowDialog() == true)
            {
                foreach(MainGridColumnSettings col in ColumnSettings)
                {
                    col.Visible = col.IsChecked;
                }
                RaisePropertyChanged("ColumnSettings");
                RefreshDisplay(true);
            }

            if(Editor != null)
                Editor.Close();
        }

        /// <summary>
        /// Best fit is disabled while there is no task list or it has no rows.
        /// </summary>
        private bool CanBestFitColumns()
        {
            return TaskList != null && TaskList.Count > 0;
        }

        private void ExecuteBestFitColumns()
        {
            BestFitColumnsMessage message = new BestFitColumnsMessage();
            message.ListType = EListControlTypes.EResultList;
            message.ChildListType = EChildListTabType.Planning;
            message.BestFitAllColumns = true;

            Messenger.Default.Send<BestFitColumnsMessage>(message);
        }

        //Result Filter
        private bool CanFilterRecords(DevExpress.Mvvm.Xpf.RowFilterArgs arg)
        {
            return true;
        }

        /// <summary>
        /// Grid row-filter hook: when _FilterActive is set, each row's visibility follows the
        /// IsFilterMatch flag of its item, which must be a BaseListItemModel.
        /// </summary>
        public virtual void FilterRecords(DevExpress.Mvvm.Xpf.RowFilterArgs args)
        {
            if(_FilterActive)
            {
                args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
            }
        }

        #endregion Commands

        /// <summary>
        /// Guards ExecuteEditItem, which reads SelectedPlanningItem.LevelType without a null check.
        /// </summary>
        private bool CanExecuteEditItem()
        {
            return SelectedPlanningItem != null;
        }

        /// <summary>
        /// Picks the editor from the row's level: projects send no objective ID, while objectives
        /// and tasks send both project and objective IDs; a LevelType other than these three sends
        /// nothing.
        /// </summary>
        private void ExecuteEditItem()
        {

            switch(SelectedPlanningItem.LevelType)
            {

                case ETemplateLevelType.Project:
                    try
                    {
                        Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Project, RecordID = SelectedPlanningItem.ID, ProjectID = SelectedPlanningItem.ProjectID, ResearchObjectiveID = null, RecordType = (long)EListModelType.project, IsNewItem = false });
                    }
                    catch(System.Exception ex)
                    {
                        LogUtil.LogException(ex);
                        _DialogService.ShowExceptionMessage("An error occured while starting the Project Editor. ", "Contact Fenvalix support for assistance.", ex, true);
                    }
                    break;
                case ETemplateLevelType.Objective:
                    try
                    {
                        Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Objective, RecordID = SelectedPlanningItem.ID, ProjectID = SelectedPlanningItem.ProjectID, ResearchObjectiveID = SelectedPlanningItem.ObjectiveID, RecordType = (long)EListModelType.researchobj, IsNewItem = false });
                    }
                    catch(System.Exception ex)
                    {
                        LogUtil.LogException(ex);
                        _DialogService.ShowExceptionMessage("An error occured while starting the Research Objective Editor. ", "Contact Fenvalix support for assistance.", ex, true);
                    }
                    break;
                case ETemplateLevelType.Task:
                    try
                    {
                        Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Task, RecordID = SelectedPlanningItem.ID, ProjectID = SelectedPlanningItem.ProjectID, ResearchObjectiveID = SelectedPlanningItem.ObjectiveID, RecordType = (long)EListModelType.task, IsNewItem = false });
                    }
                    catch(System.Exception ex)
                    {
                        LogUtil.LogException(ex);
                        _DialogService.ShowExceptionMessage("An error occured while starting a new research task. ", "Contact Fenvalix support for assistance.", ex, true);
                    }
                    break;

            }
        }

        #region Private Methods

        /// <summary>
        /// Reads the task collection from the current record of the context; a null current record
        /// leaves tasks null, so TaskList becomes null, while an unknown context returns without
        /// touching TaskList.
        /// </summary>
        private void InitializeTaskList()
        {
            ChangeTrackingCollection<TaskPanelRecordVM> tasks = null;

            // Resets the completed filter on every load, which also broadcasts the
            // SetShowHiddenMessage.
            ShowCompleted = true;

            switch(_EditorContext)
            {
                case EEditorContext.Source:
                    if(_DataService.GetCurrentDocument() != null)
                        tasks = _DataService.GetCurrentDocument().Tasks;

                    if(tasks != null)
                    {
                        // For example, a record with 0 tasks turns the overlay on with the "No
                        // tasks" text, while 3 tasks turn it off and clear the text.
                        ShowOverlay = (tasks.Count == 0);
                        if(ShowOverlay)
                            DetailOverlayText = "No tasks involving this document.";
                        else
                            DetailOverlayText = "";
                    }
                    break;
                case EEditorContext.Document:
                    if(_DataService.GetCurrentSource() != null)
                        tasks = _DataService.GetCurrentSource().Tasks;

                    if(tasks != null)
                    {
                        ShowOverlay = (tasks.Count == 0);
                        if(ShowOverlay)
                            DetailOverlayText = "No tasks involving this source.";
                        else
                            DetailOverlayText = "";
                    }
                    break;

                case EEditorContext.Repository:
                    if(_DataService.GetCurrentRepository() != null)
                        tasks = _DataService.GetCurrentRepository().Tasks;

                    if(tasks != null)
                    {
                        ShowOverlay = (tasks.Count == 0);
                        if(ShowOverlay)
                            DetailOverlayText = "No tasks involving this repository.";
                        else
                            DetailOverlayText = "";
                    }
                    break;
                case EEditorContext.Subject:
                    if(_DataService.GetCurrentSubject() != null)
                        tasks = _DataService.GetCurrentSubject().Tasks;
                    break;

                default:
                    return;

            }

            TaskList = tasks;
        }

        /// <summary>
        /// Asks the data service to reload the current record's tasks and then re-reads the
        /// collection through InitializeTaskList; an unknown context returns early and skips that
        /// re-read.
        /// </summary>
        private void UpdateTaskList()
        {
            switch(_EditorContext)
            {
                case EEditorContext.Source:
                    if(_DataService.GetCurrentDocument() != null)
                    {
                        _DataService.ReloadCurrentDocumentTasks();
                    }
                    break;
                case EEditorContext.Document:
                    if(_DataService.GetCurrentSource() != null)
                    {
                        _DataService.ReloadCurrentSourceTasks();
                    }
                    break;
                case EEditorContext.Repository:
                    if(_DataService.GetCurrentRepository() != null)
                    {
                        _DataService.ReloadCurrentRepositoryTasks();
                    }
                    break;
                case EEditorContext.Subject:
                    if(_DataService.GetCurrentSubject() != null)
                    {
                        _DataService.ReloadCurrentSubjectTasks();
                    }
                    break;

                default:
                    return;

            }

            InitializeTaskList();
        }


        #endregion

        #region Messaging

        /// <summary>
        /// Every panel receives each load broadcast, so the context check keeps a panel from
        /// reacting to loads meant for another editor.
        /// </summary>
        private void PlanningDataLoaded(EditorDataLoadedMessage obj)
        {
            if(obj.EditorContext != EditorContext)
                return;

            // The task list is set before the columns because the early return below depends on
            // _TaskList.
            InitializeTaskList();

            switch(EditorContext)
            {
                case EEditorContext.Source:
                    // Each context keeps its own saved layout under its own storage key;
                    // SaveColumnDetails writes with the same key for each context.
                    CustomColumns = _DataService.GetCustomColumns(134929273774849531L);
                    break;
                case EEditorContext.Document:
                    CustomColumns = _DataService.GetCustomColumns(134929309812365058L);
                    break;
                case EEditorContext.Repository:
                    CustomColumns = _DataService.GetCustomColumns(Constants.REPOS_TASKS_LIST);
                    break;
                case EEditorContext.Subject:
                    CustomColumns = _DataService.GetCustomColumns(Constants.SUBJECT_TASKS_LIST);
                    break;
                default:
                    CustomColumns = _DataService.GetCustomColumns(Constants.SUBJECT_TASKS_LIST);
                    break;

            }

            // The defaults are reserialized on each load so RefreshDisplay and
            // UpdateColumnSettings always have a fallback, even when no custom layout was saved.
            DefaultColumns = Serializer.Serialize(GetDefaultCompositeColumnSettings());
            ShowHidden = false;
            ShowCompleted = true;

            // With no task list there is no grid to refresh, so the selection reset and refresh
            // below are skipped.
            if(_TaskList == null)
                return;

            RaisePropertyChanged("TaskList");

            // Clearing through the backing field avoids the setter, so no
            // PlanningObjectiveChangeMessage is sent for this reset.
            _selectedPlanningItem = null;
            RaisePropertyChanged("SelectedPlanningItem");


            // Queued on the UI dispatcher at Input priority, so the grid is rebuilt after this
            // handler returns and the TaskList change above has been processed.
            Application.Current.Dispatcher.InvokeAsync(() => RefreshDisplay(false), System.Windows.Threading.DispatcherPriority.Input);

            UpdateCommands();

        }

        /// <summary>
        /// TaskList is cleared first, so if InitializeTaskList returns early for an unknown context
        /// the grid is left empty instead of keeping the old rows.
        /// </summary>
        public void ReloadData()
        {

            TaskList = null;

            InitializeTaskList();


            Application.Current.Dispatcher.InvokeAsync(() => RefreshDisplay(false), System.Windows.Threading.DispatcherPriority.Input);

            UpdateCommands();
        }

        /// <summary>
        /// Refresh messages for projects, objectives or tasks reload this panel's tasks whatever
        /// its context; a closing message saves the grid layout only when it matches this panel's
        /// context, and a subject closing only refreshes command states.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if(msg == "REFRESH THE PROJECTS LIST" ||
                msg == "REFRESH THE OBJECTIVES LIST" ||
                msg == "REFRESH THE TASKS LIST")
            {
                UpdateTaskList();
            }
            else if(msg == "DOCUMENT CLOSING" && _EditorContext == EEditorContext.Source)
            {
                SaveColumnDetails();
                UpdateCommands();

            }
            else if(msg == "SOURCE CLOSING" && _EditorContext == EEditorContext.Document)
            {
                SaveColumnDetails();
                UpdateCommands();
            }
            else if(msg == "REPOSITORY CLOSING" && _EditorContext == EEditorContext.Repository)
            {
                SaveColumnDetails();
                UpdateCommands();
            }
            else if(msg == "SUBJECT CLOSING" && _EditorContext == EEditorContext.Subject)
                UpdateCommands();

        }

        /// <summary>
        /// Filter predicate that reads the HIDDEN and COMPLETED properties by reflection; a value
        /// whose text equals "true" in any casing hides the row when the matching Show flag is
        /// false, e.g. a bool true gives "True", which is dropped while ShowCompleted is false.
        /// </summary>
        public bool FilterRecords(object data)
        {
            object hiddenObj = GetCellValue(data, "HIDDEN");
            object completedObj = GetCellValue(data, "COMPLETED");

            if(completedObj != null && _ShowCompleted == false && String.Compare(completedObj.ToString(), "true", true) == 0)
                return false;

            if(hiddenObj != null && _ShowHidden == false && String.Compare(hiddenObj.ToString(), "true", true) == 0)
                return false;


            return true;
        }

        /// <summary>
        /// Returns null when the object has no public property with that exact name, so rows
        /// lacking HIDDEN or COMPLETED always pass the filter; data itself must not be null.
        /// </summary>
        private object GetCellValue(object data, string colname)
        {
            var prop = data.GetType().GetProperty(colname);

            if(prop != null)
                return prop.GetValue(data, null);

            return null;
        }

        /// <summary>
        /// With reSerializeViews true, the chooser's edited _ColSettings become the new
        /// CustomColumns and the rows are detached and reattached around the column rebuild; with
        /// false the existing CustomColumns string is applied as it is.
        /// </summary>
        public void RefreshDisplay(bool reSerializeViews)
        {
            try
            {

                //return default an the end of execution
                Mouse.OverrideCursor = Cursors.Wait;


                if(reSerializeViews)
                {
                    //serialize the column settings
                    MainGridSettings mgSettings = new MainGridSettings();

                    mgSettings.Columns = _ColSettings.ToList(); ;

                    CustomColumns = Serializer.Serialize(mgSettings);
                }

                // Without either layout string there is nothing to build columns from, so the user
                // is told and the grid is left unchanged.
                if(string.IsNullOrEmpty(CustomColumns) && string.IsNullOrEmpty(DefaultColumns))
                {
                    LogUtil.Log("There are no column settings available for the results list", ELogPriority.Warning);
                    _DialogService.ShowErrorMessage("There are no column settings available for the results list", "Display Error");
                    return;
                }

                // The merge with the defaults runs when no custom layout exists, and once on the
                // first refresh, so columns added to the defaults appear in older saved layouts.
                if(string.IsNullOrEmpty(CustomColumns) || UpdatedCols == false)
                    UpdateColumnSettings();
                UpdatedCols = true;

                //clear the grid by setting the ItemsSource to null
                ChangeTrackingCollection<TaskPanelRecordVM> tmpList = null;
                // Clearing the selection and ItemsSource before SetupGridColumns means the grid
                // rebuilds its columns with no rows bound; tmpList holds the rows so they can be
                // restored afterwards.
                if(reSerializeViews && _TaskList != null)
                {
                    _selectedPlanningItem = null;
                    RaisePropertyChanged("SelectedPlanningItem");

                    tmpList = new ChangeTrackingCollection<TaskPanelRecordVM>(_TaskList);
                    TaskList = null;
                }

                SetupGridColumns();

                //restore
                if(reSerializeViews)
                    TaskList = tmpList;

                UpdateCommands();

                //return to default
                Mouse.OverrideCursor = null;
            }
            catch(Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error refreshing task editor display.", "Contact Fenvalix Support", ex, true);
            }

        }

        /// <summary>
        /// Needs both the View and a non-empty CustomColumns; otherwise it returns without changing
        /// the grid.
        /// </summary>
        private void SetupGridColumns()
        {
            if(View == null)
                return;

            if(String.IsNullOrEmpty(CustomColumns))
            {
                LogUtil.Log("Blank custom columns string for Results List", ELogPriority.Information);
                return;
            }


            //deserialize the column settings
            MainGridSettings mgSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;

            if(mgSettings != null)
            {

                LogUtil.Log(string.Format("Setting up Grid Columns, Planning  GUID  {0}", View.PlanningPanelViewGUID.ToString()), ELogPriority.Information);

                PlanningColumnSettings = new ObservableCollection<MainGridColumnSettings>(mgSettings.Columns);


                if(PlanningColumnSettings != null)
                {
                    View.SetupGridColumns(PlanningColumnSettings, false);
                    View.SetupGridSorting(mgSettings.SortDescriptions);
                }

                // Assigning the flags to themselves rebroadcasts the current filter pair through
                // their setters after the columns have been rebuilt.
                ShowHidden = _ShowHidden;
                ShowCompleted = _ShowCompleted;
            }

        }

        /// <summary>
        /// Merges the built-in defaults into the custom layout by FieldName: a default with
        /// positive width is appended if the custom layout lacks it, while a default with zero or
        /// negative width removes any custom column of that name. For example, a custom layout
        /// holding only ID and TITLE gains TypeStr, DescStr and the other defaults.
        /// </summary>
        public void UpdateColumnSettings()
        {

            MainGridSettings defMgSettings = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;

            MainGridSettings mgSettings;

            // With no custom layout the defaults are deserialized a second time, so mgSettings is
            // a separate object from defMgSettings being iterated below.
            if(string.IsNullOrEmpty(CustomColumns))
                mgSettings = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;
            else
                mgSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;

            foreach(var entry in defMgSettings.Columns)
            {
                if(entry.Width > 0)
                {
                    bool found = false;
                    foreach(MainGridColumnSettings savedSetting in mgSettings.Columns)
                    {
                        if(savedSetting.FieldName == entry.FieldName)
                        {
                            found = true;
                            break;
                        }
                    }

                    if(found == false)
                    {
                        mgSettings.AddColumn(entry);
                    }
                }
                else
                {
                    //setting width to zero removes it from the collection of visible columns
                    //this may affect custom settings
                    foreach(MainGridColumnSettings savedSetting in mgSettings.Columns)
                    {
                        if(savedSetting.FieldName == entry.FieldName)
                        {
                            //query on name and remove the column
                            mgSettings.Columns.Remove(savedSetting);
                            // Breaking right after Remove stops the foreach before its enumerator
                            // moves on, since moving on after the list has changed would throw
                            // InvalidOperationException.
                            break;
                        }
                    }
                }

            }

            //check the sort comparer and set the sort mode accordingly
            CheckSortMode(mgSettings.Columns);

            //confirm the position indexes are consecutive
            mgSettings.Columns = CheckPositions(mgSettings.Columns);

            // The merged result replaces CustomColumns, so later SetupGridColumns calls use the
            // merged layout.
            CustomColumns = Serializer.Serialize(mgSettings);
        }

        /// <summary>
        /// Columns with the Normal comparer use the grid's default sorting and all others use
        /// custom sorting; for example, the ID column's NumericString comparer gives Custom.
        /// </summary>
        private void CheckSortMode(List<MainGridColumnSettings> columns)
        {
            foreach(MainGridColumnSettings colsetting in columns)
            {

                if(colsetting.SortComparerType == (int)ESortComparerType.Normal)
                    colsetting.SortMode = DevExpress.XtraGrid.ColumnSortMode.Default;
                else
                    colsetting.SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
            }
        }

        /// <summary>
        /// Renumbers the visible, positioned columns to 0, 1, 2 in their current order and returns
        /// the list ordered by ColumnID. For example, PositionIndex values -1, 1, 3 and an
        /// invisible 5 become -1, 0, 1 and 5, since -1 and invisible columns keep their values.
        /// </summary>
        private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings> columns)
        {
            List<MainGridColumnSettings> sortedcolumns = columns.OrderBy(x => x.PositionIndex).ToList();

            int NewPositionIndex = 0;
            foreach(MainGridColumnSettings colsetting in sortedcolumns)
            {

                if(colsetting.Visible && colsetting.PositionIndex > -1)
                {
                    colsetting.PositionIndex = NewPositionIndex;
                    NewPositionIndex++;
                }
            }

            return sortedcolumns.OrderBy(x => x.ColumnID).ToList();
        }

        /// <summary>
        /// Builds _ColSettings from CustomColumns, falling back to an empty list when it does not
        /// deserialize, then lets the View overwrite widths, positions and sort order from the live
        /// grid.
        /// </summary>
        private void ExtractColumnDetails()
        {
            MainGridSettings mgSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;


            List<GridSortSettings> newSortSettings = new List<GridSortSettings>();
            if(mgSettings == null)
                _ColSettings = new ObservableCollection<MainGridColumnSettings>();
            else
                _ColSettings = new ObservableCollection<MainGridColumnSettings>(mgSettings.Columns);

            //extract the column widths and positions
            if(View != null)
            {
                // Whether the data service has a primary external ID is passed to the View along
                // with the columns.
                _ColSettings = View.UpdateColumnSettingsFromCurrent(_ColSettings, _DataService.GetPrimaryExternalID() != null);
                newSortSettings = View.UpdateCurrentSortSettings();
            }

            // CustomColumns is rewritten only when at least one column came back, so an empty
            // result keeps the previous string.
            if(_ColSettings != null && _ColSettings.Count > 0)
            {
                mgSettings = new MainGridSettings();

                mgSettings.Columns = _ColSettings.ToList();
                mgSettings.SortDescriptions = newSortSettings;

                CustomColumns = Serializer.Serialize(mgSettings);
            }
        }

        /// <summary>
        /// The live layout is captured first, so the string saved is what the user currently sees,
        /// not the last loaded one.
        /// </summary>
        public void SaveColumnDetails()
        {
            ExtractColumnDetails();

            switch(EditorContext)
            {
                case EEditorContext.Source:
                    _DataService.SaveCustomColumnSettings(CustomColumns, 134929273774849531L);
                    break;
                case EEditorContext.Document:
                    _DataService.SaveCustomColumnSettings(CustomColumns, 134929309812365058L);
                    break;
                case EEditorContext.Repository:
                    _DataService.SaveCustomColumnSettings(CustomColumns, Constants.REPOS_TASKS_LIST);
                    break;
                case EEditorContext.Subject:
                    _DataService.SaveCustomColumnSettings(CustomColumns, Constants.SUBJECT_TASKS_LIST);
                    break;

                // Any other context saves under the subject key, matching the key
                // PlanningDataLoaded loads for such contexts.
                default:
                    _DataService.SaveCustomColumnSettings(CustomColumns, Constants.SUBJECT_TASKS_LIST);
                    break;
            }
        }



        /// <summary>
        /// Row-level menu built from the current command instances, with Edit Item between the
        /// create entries and the column tools.
        /// </summary>
        public List<ContextMenuItem> GetContextMenuItems()
        {
            return new List<ContextMenuItem>
            {
                new ContextMenuItem { Caption = "Add New Research Objective", Command = NewObjectiveCommand },
                new ContextMenuItem { Caption = "Add New Task", Command = NewTaskCommand },
                new ContextMenuItem { Caption = "Edit Item", Command = EditItemCommand },
                new ContextMenuItem { IsSeparator = true},
                new ContextMenuItem { Caption = "Choose columns to display", Command = ChooseColumnsCommand },
                new ContextMenuItem { Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand },

            };
        }

        public List<ContextMenuItem> GetCtrlContextMenuItems()
        {
            return new List<ContextMenuItem>
            {
                new ContextMenuItem { Caption = "Add New Research Objective", Command = NewObjectiveCommand },
                new ContextMenuItem { Caption = "Add New Task", Command = NewTaskCommand },
                new ContextMenuItem { IsSeparator = true},
                new ContextMenuItem { Caption = "Choose columns to display", Command = ChooseColumnsCommand },
                new ContextMenuItem { Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand },

            };
        }

        /// <summary>
        /// Built-in layout of eleven columns; the ones with Visible false are still defined so the
        /// chooser can offer them. HIDDEN and COMPLETED are the same property names that
        /// FilterRecords reads by reflection.
        /// </summary>
        internal MainGridSettings GetDefaultCompositeColumnSettings()
        {

            List<MainGridColumnSettings> mgColumns = new List<MainGridColumnSettings>();
            List<GridSortSettings> sortSettings = new List<GridSortSettings>();
            MainGridSettings defSettings = new MainGridSettings();
            defSettings.Columns = mgColumns;
            defSettings.SortDescriptions = sortSettings;

            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "ID",
                FieldName = "ID",
                Width = 45,
                TextAlignment = TextAlignment.Left,
                TextTrimming = TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.NumericString,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                AllowSorting = true,
                ShowHeaderToolTip = true,
                Visible = true
            });

            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Type",
                FieldName = "TypeStr",
                Width = 65,
                TextAlignment = TextAlignment.Left,
                TextTrimming = TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = true
            });
            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Title",
                FieldName = "TITLE",
                Width = 160,
                TextAlignment = TextAlignment.Left,
                TextTrimming = TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = true
            });

            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Description or Objective",
                FieldName = "DescStr",
                Width = 200,
                TextAlignment = TextAlignment.Left,
                TextTrimming = TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = false,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Alternate ID",
                FieldName = "ALTERNATEID",
                Width = 120,
                TextAlignment = TextAlignment.Center,
                TextTrimming = TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.NUMERICTEXT,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                AllowSorting = true,
                Visible = false,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Priority",
                FieldName = "PRIORITYRATING",
                Width = 90,
                CtrlType = EInfoControlType.RatingStars,
                TextAlignment = TextAlignment.Center,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = true,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Completed",
                FieldName = "COMPLETED",
                Width = 85,
                TextAlignment = TextAlignment.Center,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = true,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Hidden",
                FieldName = "HIDDEN",
                Width = 80,
                TextAlignment = TextAlignment.Center,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = false,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Status Notes",
                FieldName = "STATUSNOTE",
                Width = 150,
                TextAlignment = TextAlignment.Left,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = false,
            });
            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "User Rating",
                FieldName = "USERRATING",
                Width = 95,
                CtrlType = EInfoControlType.RatingStars,
                TextAlignment = TextAlignment.Center,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = true,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });
            mgColumns.Add(new MainGridColumnSettings
            {
                HeaderText = "Comments",
                FieldName = "COMMENTS",
                Width = 100,
                TextAlignment = TextAlignment.Left,
                ToolPanelConditionType = (int)EToolPanelConditionTypes.String,
                SortComparerType = (int)ESortComparerType.Normal,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                AllowSorting = true,
                Visible = false,

            });
            return defSettings;
        }

        /// <summary>
        /// The null check stops command refreshes after Cleanup, which sets all five commands to
        /// null together.
        /// </summary>
        private void UpdateCommands()
        {
            if(BestFitColumnsCommand != null)
            {
                EditItemCommand.RaiseCanExecuteChanged();
                ChooseColumnsCommand.RaiseCanExecuteChanged();
                NewObjectiveCommand.RaiseCanExecuteChanged();
                NewTaskCommand.RaiseCanExecuteChanged();
                BestFitColumnsCommand.RaiseCanExecuteChanged();
            }
        }


        #endregion Private Methods

        /// <summary>
        /// Must be called when the panel is discarded: it unregisters both Messenger handlers
        /// registered in the constructor and drops the commands and the task list.
        /// </summary>
        public void Cleanup()
        {
            EditItemCommand = null;
            ChooseColumnsCommand = null;
            NewObjectiveCommand = null;
            NewTaskCommand = null;
            BestFitColumnsCommand = null;

            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, PlanningDataLoaded);
            Messenger.Default.Unregister<string>(this, MsgMonitor);

            TaskList = null;

            LogUtil.Log("Planning Panel VM  Cleanup-   messaging unregistered", ELogPriority.Information);
        }


        private ChangeTrackingCollection<TaskPanelRecordVM> _TaskList;
        private TaskPanelRecordVM _selectedPlanningItem;
        private ObservableCollection<MainGridColumnSettings> _ColSettings;
        private ObservableCollection<MainGridColumnSettings> _PlanningColSettings;
        private string _PanelCaption;

        /// <summary>
        /// False until the first RefreshDisplay, forcing one merge with the default columns per
        /// instance.
        /// </summary>
        bool UpdatedCols;
    }

}
