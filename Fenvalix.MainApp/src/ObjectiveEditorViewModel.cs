/*
 * Backs the editor for one research objective. It shows the objective's task grid, its
 * research-target side panel with per-target notes, and the project it belongs to. All objective
 * data comes from IDataService's current research objective, which the properties re-read on every
 * access. Callers first run OpenResearchObjective and then FinishDataSetup, and they must call
 * Cleanup when they are done. String and typed Messenger messages drive loading, refresh and
 * closing. Each command runs under the shared _CommandInProgress guard, and every change to that
 * guard or to the selection calls UpdateCommands so the bound buttons re-query their Can… methods.
 * Task-grid column layout moves between default and custom serialized MainGridSettings strings and
 * is saved back to the objective.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.ComponentModel;
using System.Windows.Input;

using DevExpress.Mvvm.Xpf;
using DevExpress.Mvvm;
using System.IO;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Fenvalix.MainApp.Properties;
using DevExpress.Xpf.Printing;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Derives from NotifyDataErrorInfoBase, so Validate reports the project-selection error
    /// through the Errors, HasErrors and OnErrorsChanged members that base provides.
    /// </summary>
    public class ObjectiveEditorViewModel : NotifyDataErrorInfoBase, IInfoGridViewModel
    {
        #region Fields

        /// <summary>
        /// The data service owns the current research objective and project. This view model holds
        /// no copy of the objective, so what it shows always follows whatever the service currently
        /// has loaded.
        /// </summary>
        readonly IDataService _DataService;
        readonly IFenvalixDialogService _DialogService;
        readonly IConfigService _ConfigService;
        /// <summary>
        /// A fresh value per instance, written into log lines at construction, in
        /// ExecuteNewResearch and at Cleanup, so one editor instance can be told apart from another
        /// in the logs.
        /// </summary>
        private Guid _ObjectiveEditVMGuid;

        /// <summary>
        /// RefreshDisplay sets this to true after its first pass. While it is false, or whenever
        /// CustomColumns is empty, RefreshDisplay runs UpdateColumnSettings to merge the default
        /// columns in.
        /// </summary>
        bool UpdatedCols;  // this needs to be true before we can "about" the changes to the column settings 

        private bool _maintainScrollbarPosition;

        private bool _ShowHidden;

        /// <summary>
        /// Set to -1 when OpenResearchObjective creates a new objective, otherwise set to the
        /// loaded objective's ID. A negative value makes the close and cancel paths offer to save
        /// or delete the new objective, and sets IsNew on the record-change message.
        /// </summary>
        private long _OriginalID;
        /// <summary>
        /// True from OpenResearchObjective or Initialize until the "OBJECTIVE CLOSING" message
        /// arrives. While it is false, MsgMonitor ignores task-refresh and research-data-update
        /// messages.
        /// </summary>
        private bool _EditorActive;
        /// <summary>
        /// Raised by the "REFRESH THE TASKS LIST" message while the editor is active, and read by
        /// RefreshChildList to decide whether the tasks must be reloaded from the data service.
        /// </summary>
        private bool _RefreshChildListNeeded;
        private ObservableCollection<MainGridColumnSettings> _ColSettings;

        private RESEARCHTASKVM _SelectedResearchTask;

        private ObservableCollection<ObservableCollection<IndexedNameListItem>> _indexedListCollection;

        /// <summary>
        /// Guard shared by every Execute method: each one returns at once if it is set, and each
        /// Can method that checks it disables its command while another command is running.
        /// </summary>
        bool _CommandInProgress;

        // internal field to handle custom filter

        protected bool _FilterActive;

        // properties to support the split pane control

        private System.Windows.GridLength _SidePanelWidth;
        private System.Windows.GridLength _SubItemListHgt;

        #endregion

        #region Databinding Definitions

        public Binding TaskItemsBinding { get; set; }
        public Binding TaskSelectBinding { get; set; }
        public Binding TaskColumnsBinding { get; set; }
        public DelegateCommand SaveResearchCommand { get; set; }
        public DelegateCommand<bool> CancelResearchEditCommand { get; set; }
        public DelegateCommand<int> ExportRecordCommand { get; set; }
        public DelegateCommand NewResearchCommand { get; set; }
        public DelegateCommand RunReportCommand { get; set; }

        public DelegateCommand NewItemCommand { get; set; }
        public DelegateCommand EditItemCommand { get; set; }
        public DelegateCommand DeleteItemCommand { get; set; }
        public DelegateCommand ChooseColumnsCommand { get; set; }
        public DelegateCommand BestFitColumnsCommand { get; set; }

        // new target commands
        public DelegateCommand<EResearchTargetType> AddTargetCommand { get; set; }
        public DelegateCommand EditTargetCommand { get; set; }
        public DelegateCommand RemoveTargetCommand { get; set; }

        // support for filtering the child list
        public ICommand<DevExpress.Mvvm.Xpf.RowFilterArgs> CustomRowFilterCommand
        {
            get { return this.GetValue<ICommand<RowFilterArgs>>(); }
            set { this.SetValue(value); }
        }


        public List<ViewVM> SupportedViews { get; set; }
        public System.Windows.Media.Typeface Typeface2 { get; set; }
        public double TypeFontSize2 { get; set; }
        public double DpiScale { get; set; }

        // split pane properties

        public System.Windows.GridLength SidePanelWidth
        {
            get { return _SidePanelWidth; }
            // Writing either pane size marks DirtyHgtSettings. SavePropertySettings and
            // GetPropertySettings clear it again, so the flag means the layout changed since it
            // was last stored or loaded.
            set { _SidePanelWidth = value;
                DirtyHgtSettings = true;
                RaisePropertyChanged("SidePanelWidth");
            }
        }
        public System.Windows.GridLength SubItemListHgt
        {
            get { return _SubItemListHgt; }
            set { _SubItemListHgt = value;
                DirtyHgtSettings = true;
                RaisePropertyChanged("SubItemListHgt"); 
            }
        }

        private bool _ShowDocumentButtons = true;
        public bool ShowDocumentButtons
        {
            get { return _ShowDocumentButtons; }
            set { _ShowDocumentButtons = value; RaisePropertyChanged("ShowDocumentButtons"); }
        }

        public bool ShowHidden
        {
            get { return _ShowHidden; }
            set
            {
                _ShowHidden = value;
                // The new value is broadcast, scoped to the objective editor's task child list, so
                // the grid listening for SetShowHiddenMessage can include or drop hidden rows.
                // FinishDataSetup sets it from the project's HIDDEN flag.
                Messenger.Default.Send(new SetShowHiddenMessage()
                {
                    ChildListType = EChildListTabType.Tasks,
                    EditorContext = EEditorContext.Objective,
                    ShowHidden = _ShowHidden
                });

                RaisePropertyChanged("ShowHidden");
            }
        }

        public ObservableCollection<ObservableCollection<IndexedNameListItem>> IndexedListCollection
        {
            get { return _indexedListCollection; }
            set { _indexedListCollection = value; RaisePropertyChanged("IndexedListCollection"); }
        }

        /// <summary>
        /// Set by the pane-size setters and cleared when the settings are stored or reloaded. The
        /// constructor assigns the backing fields directly, so a freshly built instance starts with
        /// this flag false.
        /// </summary>
        public bool DirtyHgtSettings { get; set; }

        public RESEARCHOBJECTIVEVM ObjectiveData  // retrieve the currently selected research objective
        {
            // There is no backing field: each read calls the data service. The value becomes null
            // as soon as the service clears its current objective, and every property below built
            // on it then takes its null branch.
            get { return _DataService.GetCurrentResearchObjective(); }
        }

        public long? CurrentResearchObjectiveId
        {
            get
            {
                // Returns null when no objective is loaded. ExecuteResearchReport relies on this
                // to stop before sending a report request.
                if (_DataService.GetCurrentResearchObjective() == null)
                    return null;
                return _DataService.GetCurrentResearchObjective().RESEARCHOBJECTIVEID;
            }
        }

        public ChangeTrackingCollection<RESEARCHTASKVM> TaskListItems
        { // data grid item list -- tasks from the objective

            get
            {
                if (ObjectiveData == null)
                    return null;
                else
                    return ObjectiveData.Tasks;
            }
            set
            {
                // Writes straight through to the objective's task collection, so ObjectiveData
                // must be non-null when this is assigned.
                ObjectiveData.Tasks = value;
                RaisePropertyChanged("TaskListItems");
            }
        }

        public RESEARCHTASKVM SelectedResearchTask
        {
            get { return _SelectedResearchTask; }
            set
            {
                // Changing the selected task re-queries the Edit and Delete task commands, which
                // need a selection.
                _SelectedResearchTask = value;
                RaisePropertyChanged("SelectedResearchTask");
                UpdateCommands();
            }
        }

        // research targets
        public ChangeTrackingCollection<RESEARCHTARGETLINKVM> ResearchTargets
        {
            get
            {
                if (_DataService.GetCurrentResearchObjective() != null)
                    return _DataService.GetCurrentResearchObjective().ResearchTargets;
                // With no current objective, each read returns a new, empty collection, so a bound
                // list shows nothing instead of failing on null.
                return new ChangeTrackingCollection<RESEARCHTARGETLINKVM>(new List<RESEARCHTARGETLINKVM>()); 
            }
        }

        /// <summary>
        /// True when the editor opens fresh and after closing or Cleanup; ExecuteAddTargetCmd
        /// passes it to the subject selector and then sets it false, so only the first selector
        /// opened in an editing session starts reset.
        /// </summary>
        private bool _resetSelector = true;

        // Properties 

        private RESEARCHTARGETLINKVM _SelectedTarget;
        public RESEARCHTARGETLINKVM SelectedTarget
        {
            get { return _SelectedTarget; }
            set
            {
                // The field is assigned before UpdateTargetDetails runs. The DetailsText write
                // made inside that call therefore goes back into the newly selected target, and it
                // carries that target's own notes. With null, the panel is cleared and nothing is
                // written back.
                _SelectedTarget = value;
                UpdateCommands();
                RaisePropertyChanged("SelectedTarget");
                UpdateTargetDetails(_SelectedTarget);
            }
        }

        // details window & subject window variables

        private string _detailsHeaderText;

        public string DetailsHeaderText
        {
            get { return _detailsHeaderText; }
            set { _detailsHeaderText = value; RaisePropertyChanged("DetailsHeaderText"); }
        }

        private string _detailsText;

        public string DetailsText
        {
            get { return _detailsText; }
            set
            {
                _detailsText = value;

                // Keeps the notes editor and the selected target in step: text typed into the
                // panel is stored straight into the target's DETAILNOTES.
                if (SelectedTarget != null)
                {
                    SelectedTarget.DETAILNOTES = value ;
                }

                RaisePropertyChanged("DetailsText"); 
            }
        }

        private bool _detailsEnabled;

        public bool DetailsEnabled
        {
            get { return _detailsEnabled; }
            set { _detailsEnabled = value; RaisePropertyChanged("DetailsEnabled"); }
        }

        // maintain scrollbar position logic 

        public bool MaintainScrollbarPosition
        {
            get { return _maintainScrollbarPosition; }
            set
            {
                _maintainScrollbarPosition = value;
                RaisePropertyChanged("MaintainScrollbarPosition");
            }
        }

        public ObservableCollection<MainGridColumnSettings> ColumnSettings
        {
            get { return _ColSettings; }
            set
            {
                _ColSettings = value;
                RaisePropertyChanged("ColumnSettings");
            }
        }

        public string CustomColumns { get; set; }

        /// <summary>
        /// The default column layout belongs to the current objective. Reading it with no objective
        /// loaded yields an empty string, which RefreshDisplay treats as no default being
        /// available.
        /// </summary>
        public string DefaultColumns {
            get
            {
                if (_DataService.GetCurrentResearchObjective() == null)
                    return "";
                return _DataService.GetCurrentResearchObjective().DefaultColumns;
            }
            set { _DataService.GetCurrentResearchObjective().DefaultColumns = value;  }
        }

        public List<ContextMenuItem> CtrlContextMenuItems { get; set; }
        public List<ContextMenuItem> RowContextMenuItems { get; set; }

        public List<IndexedNameListItem> ProjectList
        {
            get
            {
                // An empty list stands in when no objective is loaded. This lets CanExecuteNewItem
                // test the count without first checking ObjectiveData.
                if (ObjectiveData == null)
                    return new List<IndexedNameListItem>();
                return ObjectiveData.ProjectList;
            }       
        }


        private IndexedNameListItem _SelectedProject;

        public IndexedNameListItem SelectedProject
        {
            get { return _SelectedProject; }

            set
            {
                // A project with an ID of 0 or less is stored here, but the objective is left
                // untouched, and Validate then reports the selection as missing. When either the
                // value or ObjectiveData is null, the else branch forces both this field and the
                // objective's project to null.
                _SelectedProject = value;

                if (_SelectedProject != null && ObjectiveData != null)
                {
                    if (_SelectedProject.ID > 0)
                    {
                        // The project is reloaded only when the ID really changes. Its TITLE is
                        // then overwritten with the list entry's Name, so the objective shows the
                        // same text as the combo box. PROJECTID is set last, after the project
                        // object is in place.
                        if (ObjectiveData.PROJECTID != _SelectedProject.ID)
                        {
                            // load the required project and update the object
                            ObjectiveData.Project =_DataService.GetProject(_SelectedProject.ID);  // select a new project
                            if (ObjectiveData.Project != null)
                                ObjectiveData.Project.TITLE = _SelectedProject.Name;
                            RaisePropertiesChanged("ProjectList"); 
                           ObjectiveData.PROJECTID = _SelectedProject.ID; 
                        }
                    }
                }
                else
                {
                    _SelectedProject = null;
                    if (ObjectiveData != null)
                    {
                        ObjectiveData.PROJECTID = null ;
                        // This is to cover when you are using the objective data editor from within the external fenvalix data editor
                        ObjectiveData.Project = null;
                    }
                }

                // After every assignment the setter notifies the view, broadcasts
                // UpdateHiddenFieldMessage at project level, re-validates and refreshes the
                // commands. Re-validation matters because CanExecuteNewItem depends on PROJECTID.
                RaisePropertyChanged("SelectedProject");
                     // notify to restore !mandatoryflag -- this tells non-connected fields that have been set to not visible to become mandatory
                Messenger.Default.Send(new UpdateHiddenFieldMessage()
                {
                    LevelType = ETemplateLevelType.Project
                });

                // Validate only raises ErrorsChanged when HasErrors flips. Clearing here first
                // makes sure the error for a project that was selected before is gone before the
                // check runs again.
                ClearErrors();  // refresh IDataError
                Validate();

                UpdateCommands();
            }
        }

        public string UserField1HdrText
        {
            get { return _ConfigService.GetOptions().UserField1Header; }
        }

        public string UserField2HdrText
        {
            get { return _ConfigService.GetOptions().UserField2Header; }
        }
        #endregion

        #region Constructor

        /// <summary>
        /// Only sets up services, pane sizes, message subscriptions and commands. No objective is
        /// loaded yet, so the caller must run OpenResearchObjective and then FinishDataSetup.
        /// </summary>
        public ObjectiveEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
            : base()
        {
            _ObjectiveEditVMGuid = Guid.NewGuid();
            LogUtil.Log(string.Format("ObjectiveEditorViewModel {0}: Starting Constructor.", _ObjectiveEditVMGuid.ToString()));

            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            // Set up Split Pane properties for Objectives, which has two stacked Data Grids
            _SidePanelWidth = new System.Windows.GridLength(0);
            // The backing fields are assigned directly rather than through the setters, so loading
            // the stored sizes does not mark DirtyHgtSettings.
            _SubItemListHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ObjSubItemsHgt);
            _SidePanelWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ObjSidePanelWidth);


            // Initialize collections and set up nested views
            SupportedViews = new List<ViewVM>();


            // Subscribe to Messages
            Messenger.Default.Register<string>(this, MsgMonitor);
            // Both subscriptions hold this instance until Cleanup unregisters them. A view model
            // that is discarded without Cleanup keeps receiving editor messages.
            Messenger.Default.Register<AddLinkSubjectMessage>(this, AddLinkSubject);

            // Setup Commands
            SaveResearchCommand = new DelegateCommand(ExecuteSaveResearch, CanSaveResearch);

            // The bool parameter is the verify flag. When true, canceling an objective with
            // changes asks the user to confirm first.
            CancelResearchEditCommand = new DelegateCommand<bool>(ExecuteCancelResearch, CanCancelResearch);

            NewResearchCommand = new DelegateCommand(ExecuteNewResearch, CanNewResearch);

            ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecord, CanExportRecord);

            RunReportCommand = new DelegateCommand(ExecuteResearchReport, CanResearchReport);

            NewItemCommand = new DelegateCommand(ExecuteNewItemCommand, CanExecuteNewItem);
            EditItemCommand = new DelegateCommand(ExecuteEditItemCommand, CanExecuteEditItem);
            DeleteItemCommand = new DelegateCommand(ExecuteDeleteItemCommand, CanExecuteDeleteItem);
            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumnsCmd, CanChooseColumnns);
            BestFitColumnsCommand = new DelegateCommand(ExecuteBestFitColumns, CanBestFitColumns);

            // research target list items
            AddTargetCommand = new DelegateCommand<EResearchTargetType>(ExecuteAddTargetCmd, CanAddTarget);
            EditTargetCommand = new DelegateCommand(ExecuteEditTargetCmd, CanEditTargetCommand);
            // All commands must exist before anything calls UpdateCommands, which assumes that if
            // SaveResearchCommand is set, the others are too.
            RemoveTargetCommand = new DelegateCommand(ExecuteRemoveTargetCmd, CanRemoveTargetCommand);

            // custom filter for the child/task list
            CustomRowFilterCommand = new DevExpress.Mvvm.DelegateCommand<DevExpress.Mvvm.Xpf.RowFilterArgs>(FilterRecords, CanFilterRecords);
        }

        #endregion

        #region Supporting Methods

        /// <summary>
        /// used only when stand-alone
        /// </summary>
        public void Initialize()
        {
            // Marks the editor active, clears the busy guard and builds both context menus. The
            // menus wrap the command instances that exist at this moment, so they must be rebuilt
            // if the commands are replaced.
            LogUtil.Log("ObjectiveEditorViewModel: Initialize.");
            _EditorActive = true;
            _CommandInProgress = false;

            // Two menus are built: the row menu, used when the pointer is over a task row, and the
            // control menu, used anywhere else on the grid.
            CtrlContextMenuItems = GetCtrlContextMenuItems();
            RowContextMenuItems = GetContextMenuItems();

            // to always cover the case when data is loaded before this document is activated (like the standalone tests this)
            ShowDocumentButtons = _DataService.GetCurrentSubject() == null;
        }

        // Message Monitoring

        internal void MsgMonitor(string msg)
        {
            // Plain string messages drive the editor's life cycle. Each branch matches one exact
            // string; any other string is ignored.
            if (msg == "OBJECTIVE WINDOW LOADED")
            {
                UpdateCommands();   // update commands when we get this message
                ClearErrors();  // refresh IDataError
                Validate();
            }
            else if (msg == "REFRESH THE TASKS LIST")
            {
                // Only a flag is set here. The reload itself waits until someone calls
                // RefreshChildList.
                if (_EditorActive)
                    _RefreshChildListNeeded = true;
            }
            else if (msg == "RESEARCH DATA UPDATE")
            {
                // this message is sent when the ProjectID property of a Research Objective is updated other than via this editor
                if (_EditorActive)
                    UpdateCommands();


            }
            else if (msg == "OBJECTIVE CLOSING")
            {   // we've closed the editor, whether via cancel or after a save -- just ensure supporting hook-ups are cleaned up

                // saves the scrollbar and other settings
                SavePropertySettings();

                // save column details, if any were modified
                SaveColumnDetails();

                // Closing tears down the session in this order: save pane and column settings
                // while the objective still exists, clear the target selection and bindings, mark
                // the editor inactive, and finally clear the current objective in the data
                // service.
                SelectedTarget = null;
                _EditorActive = false;
                TaskItemsBinding = null;
                TaskSelectBinding = null;
                TaskColumnsBinding = null;
                _resetSelector = true;

                // find any filter expression on the view and make sure it's cleared out
                if (SupportedViews != null && SupportedViews.Count > 0)
                {
                    if (SupportedViews[0] != null)
                        SupportedViews[0] = null;
                }

                // Emptying the view list means SetupTaskList adds exactly one ViewVM the next time
                // an objective is opened, so SupportedViews[0] always refers to the current task
                // grid.
                SupportedViews.Clear();
                _DataService.ClearCurrentObjective();

            }
            else if (msg == "CONFIRMING OBJECTIVE CLOSING")
            {
                // an attempt to exit the editor before closing

                bool saveAndClose;

                // When the editor is busy, or the user chooses to save but the data is invalid, no
                // close message is sent and the editor stays open.
                if (!CanCloseEditor(out saveAndClose))
                    return;

                _resetSelector = true;

                // CanCloseEditor sets saveAndClose for an existing objective that had changes,
                // whatever the user answered, so those closes go out as "CLOSE SAVED OBJECTIVE
                // WINDOW".
                if (saveAndClose)
                    Messenger.Default.Send("CLOSE SAVED OBJECTIVE WINDOW");
                else
                     Messenger.Default.Send("CLOSE OBJECTIVE WINDOW");  // this will trigger ObjectiveListViewModel to close us

            }
        }

        /// <summary>
        /// depending on error state of the data, the different commands can be enabled / disabled, so we refresh it here
        ///  to be explicit, re-run all the Can... methods.
        /// </summary>
        public void UpdateCommands()
        {
            // Cleanup sets the commands to null, and this guard makes any later call do nothing
            // instead of failing.
            if (SaveResearchCommand == null)
                return;
            NewResearchCommand.RaiseCanExecuteChanged();
            SaveResearchCommand.RaiseCanExecuteChanged();
            CancelResearchEditCommand.RaiseCanExecuteChanged();
            ExportRecordCommand.RaiseCanExecuteChanged();
            RunReportCommand.RaiseCanExecuteChanged();
                // data grid command updates
            NewItemCommand.RaiseCanExecuteChanged();
            EditItemCommand.RaiseCanExecuteChanged();
            DeleteItemCommand.RaiseCanExecuteChanged();

            AddTargetCommand.RaiseCanExecuteChanged();
            EditTargetCommand.RaiseCanExecuteChanged();
            RemoveTargetCommand.RaiseCanExecuteChanged();

            BestFitColumnsCommand.RaiseCanExecuteChanged();
        }

        internal void GetPropertySettings()
        {

            // Reloading through the property setters raises change notifications for the view, but
            // it also sets DirtyHgtSettings, so the flag is cleared last.
            SubItemListHgt = XTools.ConvertSettingsStrToGL(Settings.Default.ObjSubItemsHgt);
            SidePanelWidth = XTools.ConvertSettingsStrToGL(Settings.Default.ObjSidePanelWidth);
            DirtyHgtSettings = false;
        }

        public void SavePropertySettings()
        {

            // Writes to the in-memory Settings.Default only. Whether and when those settings are
            // persisted is left to other code.
            Settings.Default.ObjSubItemsHgt = XTools.ConvertGLToSettingsStr(SubItemListHgt);
            Settings.Default.ObjSidePanelWidth = XTools.ConvertGLToSettingsStr(SidePanelWidth);
            DirtyHgtSettings = false;

        }

        // call this when the editor was opened in an existing project, from the ObjectiveListView.  
        
        public void OpenResearchObjective(long projectID, long? objectiveID = 0)  // passing in 0 triggers a new object, < 0 loads/cancels last object if new
        {
            // An objectiveID of null or 0 or less creates a new objective, which the service saves
            // immediately. Any positive ID loads that objective within projectID.
            _EditorActive = true;

            if (objectiveID == null || objectiveID <= 0)
            { // Nulls and zeros are new objectives.

                _OriginalID = -1;  // flag that this is a new object
                _DataService.CreateNewResearchObjective(projectID: projectID, immediateSave: true);
            }
            else
            {  // if we we are cancelling a new object, it should still be defined at this point
                _OriginalID = (long)objectiveID;
                _DataService.LoadCurrentResearchObjective(projectID, (long)objectiveID);
            }

            // Init the editing process
            if (ObjectiveData == null)
            {
                LogUtil.Log("Requested objective was not found in current project.", ELogPriority.Warning);
                return;
            }
            // Setting SelectedProject to null also sets the objective's PROJECTID and Project to
            // null. The loop below then selects the list entry that matches projectID. If
            // projectID is 0 or less, or no entry matches, the objective is left with no project
            // and Validate flags it.
            SelectedProject = null;
            // -2 and an empty title are placeholders used when the service has no current project.
            // In that case no list entry is renamed.
            var savedProject = _DataService.GetCurrentProject() != null;   // have to check here as we're saving editing state information on this objective
            long savedProjectID = -2;
            string savedProjectTitle = "";
            if (savedProject)
            {
                savedProjectID = _DataService.GetCurrentProject().PROJECTID;
                savedProjectTitle = _DataService.GetCurrentProject().TITLE;
            }

            if (projectID > 0)
            {
                foreach (IndexedNameListItem projectItem in ObjectiveData.ProjectList)
                {
                    // The entry for the service's current project is renamed, for example to
                    // "Survey (42)" for project 42 titled Survey. This happens before the ID match
                    // just below, so if that entry is also the one selected, its new name is what
                    // gets copied into the project's TITLE.
                    if (savedProject && (savedProjectID == projectItem.ID))   // since connected data not saved in this editor, we need to refresh it here... 
                        projectItem.Name = String.Format("{0} ({1})", savedProjectTitle, savedProjectID.ToString());

                    if (projectItem.ID == projectID)
                        this.SelectedProject = projectItem;
                }
            }
            RaisePropertyChanged("ProjectList");
            RaisePropertyChanged("SelectedProject");

            // SetupTaskList appends the task-grid ViewVM and creates the three bindings. The view
            // must be built from these before FinishDataSetup can reach SupportedViews[0].View.
            SetupTaskList(ObjectiveData);
        }

        // final setup, event linkages, etc.
        public void FinishDataSetup()
        {
            ((InfoGridView)SupportedViews[0].View).GridActionRequested += OnActionRequest;
            // Requires SupportedViews[0].View to be an InfoGridView already. The event hooked on
            // the line above is removed only by UnregisterEvents, so calls to the two must be
            // paired.
            RefreshDisplay(false);

            RaisePropertyChanged("ObjectiveData");

            Initialize();
            UpdateCommands();

            // The ShowHidden setter broadcasts to the task grid, so tasks of a hidden project
            // start out with hidden rows visible.
            if (ObjectiveData != null && ObjectiveData.Project != null && ObjectiveData.Project.HIDDEN)
                this.ShowHidden = true;

            else this.ShowHidden = false;
        }

        #endregion

        #region helpers

        /// <summary>
        /// Takes the objective's saved custom task columns as the starting layout, so
        /// RefreshDisplay can merge them with the defaults.
        /// </summary>
        private void SetupTaskList(RESEARCHOBJECTIVEVM objectiveModelVM)
        {

            // Get custom column info from the ObjectiveModel Record -- set internal and external settings as needed
            this.CustomColumns = objectiveModelVM.CustomTaskColumns;

            // The view model type named here is this class, so the nested task grid binds against
            // this same instance.
            SupportedViews.Add(new ViewVM
            {
                ViewDisplay = "TaskListView",
                ViewType = typeof(InfoGridView),
                ViewModelType = typeof(ObjectiveEditorViewModel)
            });

            // The Path values are names of properties on this class and resolve against the grid's
            // DataContext. Renaming TaskListItems, SelectedResearchTask or ColumnSettings would
            // break these bindings silently.
            TaskItemsBinding = new Binding
            {
                Path = new PropertyPath("TaskListItems"),
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
            };

            TaskSelectBinding = new Binding
            {
                Path = new PropertyPath("SelectedResearchTask"),
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
            };

            TaskColumnsBinding = new Binding
            {
                Path = new PropertyPath("ColumnSettings"),
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
            };
        }

        public void RefreshTargetSubjects()
        {
            if (ObjectiveData != null)
            {

                // Accepting the changes on the targets collection first marks the current links as
                // settled. The service then recalculates the objective's subject targets, and the
                // selection is dropped because it may point at a link that has been replaced.
                ObjectiveData.ResearchTargets.AcceptChanges();

                _DataService.UpdateSubjectTargetsForObjective(ObjectiveData);
                SelectedTarget = null;
                RaisePropertyChanged("SelectedTarget");
                RaisePropertyChanged("ResearchTargets");
            }
        }



        public void RefreshSidePanel()
        { // this may be a bit of a hack, in order to get the UI updated without a property change handler guaranteed in all views

            // Only targets with a positive TARGETID are passed back to the service to refresh
            // their link data. Entries without a positive ID are left untouched, and the
            // notifications are raised whether or not an objective is loaded.
            if (ObjectiveData != null && ObjectiveData.ResearchTargets != null)
            {
                foreach (var item in ObjectiveData.ResearchTargets)
                {
                    if (item.TARGETID > 0)
                    {
                        _DataService.UpdateTargetLink(item);
                    }
                }
               
            }
            RaisePropertyChanged("SelectedTarget");
            RaisePropertyChanged("ResearchTargets");
        }

        /// <summary>
        /// Does nothing unless a "REFRESH THE TASKS LIST" message arrived while the editor was
        /// active. Otherwise it reloads the objective's tasks in the service and tells the grid to
        /// re-read TaskListItems.
        /// </summary>
        public void RefreshChildList()
        {
            if (_RefreshChildListNeeded)
            {
                _DataService.ReloadCurrentObjectiveTasks();
                RaisePropertyChanged("TaskListItems");
            }
        }

        /// <summary>
        /// With reSerializeViews true, CustomColumns is first rebuilt from ColumnSettings as the
        /// user just chose them. Without it, the stored CustomColumns string is used as it is.
        /// </summary>
        public void RefreshDisplay(bool reSerializeViews)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;

                if (reSerializeViews)
                {
                    MainGridSettings curr = new MainGridSettings
                    {
                        Columns = ColumnSettings.ToList()
                    };

                    CustomColumns = Serializer.Serialize(curr);
                }

                // At least one of the two layouts must exist. Once the wait cursor is cleared, the
                // user gets an error and the grid is left as it was.
                if (String.IsNullOrEmpty(CustomColumns) && String.IsNullOrEmpty(DefaultColumns))
                {
                    Mouse.OverrideCursor = null;
                    LogUtil.Log("Objective Editor: There are no column settings available for tasks list.", ELogPriority.Error);
                    _DialogService.ShowErrorMessage("There are no column settings available for the tasks in this editor.", "Display Error", null);
                    return;
                }

                // Columns are merged only on the first refresh, or when no custom layout exists.
                // Later refreshes keep the user's custom columns as they are.
                if (String.IsNullOrEmpty(CustomColumns) || !UpdatedCols)
                {
                    UpdateColumnSettings();
                }
                UpdatedCols = true;

                SetupGridColumns();

                RaisePropertyChanged("ObjectiveData");
                RaisePropertyChanged("TaskListItems");
                RaisePropertyChanged("ObjectiveData.Tasks");
                RaisePropertyChanged("SelectedResearchTask");
                RaisePropertyChanged("ResearchTargets");
                RaisePropertyChanged("SelectedTarget");

                // Assigning null through the property also clears and disables the notes panel,
                // through UpdateTargetDetails.
                SelectedTarget = null;

                UpdateCommands();

                Mouse.OverrideCursor = null;
            }
            catch (Exception e)
            {
                Mouse.OverrideCursor = null;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Objective Editor: Error refreshing display.", "Contact Fenvalix Support", e, true, null);
            }

        }

        /// <summary>
        /// Starts at 0 and takes the lowest RESEARCHTARGETID found, then returns its absolute value
        /// minus one. Example: with no targets, or only positive IDs, the result is 1. If the
        /// lowest ID is -2, then -2 - 1 = -3, which gives 3.
        /// </summary>
        private long GetNewTargetID()
        {
            long tmpID = 0;
            foreach (var item in ObjectiveData.ResearchTargets)
            {
                tmpID = Math.Min(item.RESEARCHTARGETID.GetValueOrDefault(), tmpID);
            }

            return Math.Abs(tmpID - 1);
        }

        /// <summary>
        /// Acts only on messages in DocumentSubject mode, the mode ExecuteAddTargetCmd opens the
        /// subject selector in. Messages in any other link mode are meant for other editors.
        /// </summary>
        private void AddLinkSubject(AddLinkSubjectMessage msg)
        {
            if (msg.LinkMode != ELinkMode.DocumentSubject)
                return;

            foreach (SubjListItemModel subj in msg.SelectedGridItems)
            {
                var listItem = (BaseListItemModel)subj;

                // Computed again for each subject, after the previous link has been added, so
                // every pass reads the updated target list.
                long newid = GetNewTargetID();
                var target = listItem.SUBJECTID;
                EResearchTargetType targetType = EResearchTargetType.Subject ;
                // Maps the subject's type to a target type. Person maps to Subject, Organization
                // to Organization, Building to EventTrip, Service to OutcomeRole and Outcome to
                // ServiceOutcome. Any other subject type keeps the Subject default.
                switch (listItem.SUBJECTTYPE)
                {
                    case (long)ESubjectType.Person:
                        targetType = EResearchTargetType.Subject;
                        break;

                    case (long)ESubjectType.Organization:
                        targetType = EResearchTargetType.Organization;
                        break;

                    case (long)ESubjectType.Building:
                        targetType = EResearchTargetType.EventTrip;
                        break;

                    case (long)ESubjectType.Service:
                        targetType = EResearchTargetType.OutcomeRole;
                        break;

                    case (long)ESubjectType.Outcome:
                        targetType = EResearchTargetType.ServiceOutcome;
                        break;
                }

                // A null from the service means no link is added for that subject, and the loop
                // moves on to the next one.
                RESEARCHTARGETLINKVM newLink = _DataService.GetNewResearchTargetLink(newid, ObjectiveData, target, targetType);
                if (newLink != null)
                {
                    ObjectiveData.ResearchTargets.Add(newLink);
                }

            }
            RaisePropertyChanged("ResearchTargets");    
        }

        /// <summary>
        /// Returns without changes when there is no view or no custom layout. The grid receives a
        /// fresh collection built from the deserialized columns, not the ColumnSettings instance.
        /// </summary>
        private void SetupGridColumns()
        {
            if (SupportedViews == null || SupportedViews[0] == null)
            {
                return;
            }
            if (String.IsNullOrEmpty(CustomColumns))
            {
                LogUtil.Log("Blank custom columns string in view for objectives list", ELogPriority.Information);
                return;
            }

            MainGridSettings curr = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
            if (curr != null)
            {
                // since we want to keep using our column info to set up/save for this list, send along
                ((InfoGridView)SupportedViews[0].View).SetupGridColumns(new ObservableCollection<MainGridColumnSettings>(curr.Columns), false);
            }
            else
                LogUtil.Log("Objective Editor: Failed column deserialization in SetupGridColumns. ", ELogPriority.Information);
        }

        /// <summary>
        /// Every item wraps a command field, so the menu items enable and disable along with
        /// UpdateCommands. Initialize must run after the constructor has created the commands.
        /// </summary>
        public List<ContextMenuItem> GetContextMenuItems()
        {
            return new List<ContextMenuItem>()
            {
                { new ContextMenuItem(){ Caption = "Add New Task", Command = NewItemCommand}},
                { new ContextMenuItem(){ Caption = "Edit Task", Command = EditItemCommand}},
                { new ContextMenuItem(){ IsSeparator = true}},
                { new ContextMenuItem(){ Caption = "Delete Task", Command = DeleteItemCommand}},
                { new ContextMenuItem(){ IsSeparator = true}},
                { new ContextMenuItem(){ Caption = "Choose columns to display", Command = ChooseColumnsCommand}},
                { new ContextMenuItem(){ Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand}},
            };

        }

        /// <summary>
        /// This menu is meant for grid areas with no task row, so it has no Edit or Delete entries.
        /// Both of those need SelectedResearchTask.
        /// </summary>
        public List<ContextMenuItem> GetCtrlContextMenuItems()
        { // can have columns hidden from previous searches while working
            return new List<ContextMenuItem>()
            {
                { new ContextMenuItem(){ Caption = "Add New Task", Command = NewItemCommand}},
                { new ContextMenuItem(){ IsSeparator = true}},
                { new ContextMenuItem(){ Caption = "Choose columns to display", Command = ChooseColumnsCommand}},
                { new ContextMenuItem(){ Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand}},
            };

        }

        /// <summary>
        /// Returns false to keep the editor open, either because another command is running or
        /// because a requested save fails validation. After a true return, the data service's
        /// current objective has been cleared. savedChanges reports whether an existing objective
        /// had changes when the editor was closed.
        /// </summary>
        public bool CanCloseEditor(out bool savedChanges)
        {
            savedChanges = false;
            if (_CommandInProgress) 
            {
                _DialogService.ShowErrorMessage("The last operation is still in progress, try again.", "Editor Busy");
                return false;
            }

            // march any changes to local property sttings to the current user settings
            SavePropertySettings();

            // check that the research editor is there to be cleaned up
            if (_DataService.GetCurrentResearchObjective() != null && !ShutdownService.UnstableShutdownInProgress)
            {

                // save column detials, if any were modified
                SaveColumnDetails();

                bool doChanges = false;

                // A new objective was already saved once on creation, so declining here deletes it
                // from the data service rather than just discarding edits.
                if (_OriginalID < 0)
                {
                    string savePromptMessage = "This new objective will be lost unless you save it.   Save this objective?";

                    if (_DataService.GetCurrentResearchObjective().Tasks.AddedItems.Count > 0)
                    {
                        savePromptMessage = "This new objective (and related tasks you added) will be lost unless you save it.   Save this objective?";
                    }

                    doChanges = _DialogService.ShowYesNoMessage(savePromptMessage, "Data Deletion Warning", Fenvalix.Common.MessageBoxButtonDefault.Button2);
                    if (!doChanges)
                        _DataService.DeleteCurrentResearchObjective();

                }
                else if (_DataService.CurrentResearchObjectiveIsChanged())
                { // restarting an object goes through 'cancel', so we need to just return true here
                    // savedChanges is set before the question is asked, so it is true for a
                    // changed objective even when the user answers no.
                    savedChanges = true;
                    doChanges = _DialogService.ShowYesNoMessage("Do you want to save your changes to this research objective?", "Exiting Research Objective Editor", Fenvalix.Common.MessageBoxButtonDefault.Button2);
                }

                // A save request that fails CanSaveResearch returns false before the objective is
                // cleared, so the user can correct the entries and try again.
                if (doChanges)
                {
                    if (CanSaveResearch()){
                        Messenger.Default.Send("SAVING CURRENT OBJECTIVE");
                        _DataService.SaveCurrentResearchObjective();
                        UpdateCommands();
                    }
                    else
                    {
                        _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                        savedChanges = false;
                        return false;
                    }

                }
            }
            // Now clear out the research editor
            _DataService.ClearCurrentObjective();
            UpdateCommands();
            return true;

        }

        // internal Commands

        internal bool CanSaveResearch()
        {
            // False when no objective is loaded, when the objective has validation errors, or
            // while another command is running.
            if (_DataService.GetCurrentResearchObjective() == null)
                return false;

            if (_DataService.GetCurrentResearchObjective().HasErrors || _CommandInProgress)
                return false;
            return true;
        }

        /// <summary>
        /// Finishes the edit. The column layout is stored, the objective is saved, and the
        /// service's current objective is cleared. Then a close message goes to the window, and a
        /// RecordChangeMessage with the saved ID goes out to the other screens.
        /// </summary>
        internal void ExecuteSaveResearch()
        {
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();
            try
            {

                LogUtil.Log("ObjectiveEditorViewModel: Saving Research Objective.");
   
                Messenger.Default.Send("SAVING CURRENT OBJECTIVE");
                // Read before SaveCurrentResearchObjective runs. It decides which close message is
                // sent.
                bool objectiveChanged = _DataService.CurrentResearchObjectiveIsChanged();

                //save custom column info here.
                SaveColumnDetails();

                _DataService.SaveCurrentResearchObjective();
                // The ID is read before ClearCurrentObjective, because after that call this editor
                // no longer reaches the objective through the service.
                var objID = _DataService.GetCurrentResearchObjective().RESEARCHOBJECTIVEID;

                _DataService.ClearCurrentObjective();
                UpdateCommands();

                if (objectiveChanged)
                    Messenger.Default.Send("CLOSE SAVED OBJECTIVE WINDOW");
                else
                    Messenger.Default.Send("CLOSE OBJECTIVE WINDOW");

                // return the ID of the saved record
                Messenger.Default.Send(new RecordChangeMessage()
                {
                    ID = objID,
                    IsNew = (_OriginalID < 0),
                    ScreenType = EClzScreenTypes.Planning
                });
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while saving the objective. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// The verify argument is not used here. Cancel is allowed whenever an objective is loaded
        /// and no other command is running.
        /// </summary>
        internal bool CanCancelResearch(bool verify)
        {
            if (_CommandInProgress)
                return false;
            if (_DataService.GetCurrentResearchObjective() == null)
                return false;
            return true;
        }

        internal void ExecuteCancelResearch(bool verify)
        {
            if (_CommandInProgress)
                return;
            try
            {
                _CommandInProgress = true;
                UpdateCommands();

                // The confirmation is shown only when verify is true and the objective has
                // changes. Declining it resets the guard and leaves the editor untouched.
                if (_DataService.CurrentResearchObjectiveIsChanged() && verify)
                {
                    if (!_DialogService.ShowYesNoMessage("Are you sure you want to cancel changes to this Research Objective?", "Cancel Requested", Fenvalix.Common.MessageBoxButtonDefault.Button2, Application.Current.MainWindow))
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;
                    }
                }

                LogUtil.Log("ObjectiveEditorViewModel {0}: Cancel Research.");

                // we need to still accomodate saving columns in case it was you were going to do, so we preserve cancel behavior for now.
                SaveColumnDetails();

                Messenger.Default.Send(new UserMessage()
                {
                    Message = "Objective editing cancelled by user."
                });

                // If this was a new objective, not yet saved... if there was data - need to ask before we save
                bool doSave = false;
                // A new objective is first taken out of its parent project's objective list. The
                // user then either saves it or has it deleted through the service.
                if (_OriginalID < 0)
                {
                    // ObjectiveData is read here without a null check, so a current objective must
                    // exist when this branch runs.
                    if (ObjectiveData.ParentProject != null)
                        ObjectiveData.ParentProject.ResearchObjectives.Remove(_DataService.GetCurrentResearchObjective());

                    string savePromptMessage = "This new objective will be lost unless you save it.   Save this objective?";

                    if (_DataService.GetCurrentResearchObjective() != null && _DataService.GetCurrentResearchObjective().Tasks.AddedItems.Count > 0)
                    {
                        savePromptMessage = "This new objective (and related tasks you added) will be lost unless you save it.   Save this objective?";
                    }


                    if (_DialogService.ShowYesNoMessage(savePromptMessage, "Data Deletion Warning", Fenvalix.Common.MessageBoxButtonDefault.Button2))
                        doSave = true;
                    else 
                        _DataService.DeleteCurrentResearchObjective();
                }
                // Choosing to save returns here without clearing the objective or sending a close
                // message. If validation failed, the error is shown and the editor stays open.
                if (doSave)
                {
                    if (CanSaveResearch())
                    {
                        Messenger.Default.Send("SAVING CURRENT OBJECTIVE");
                        _DataService.SaveCurrentResearchObjective();
                        UpdateCommands();
                    }
                    else
                    {
                        _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                    }
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;
                }
                // The objective is cleared before the close message is sent, so the closing side
                // sees no current objective.
                _DataService.ClearCurrentObjective();

                Messenger.Default.Send("CLOSE OBJECTIVE WINDOW");
            }

            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while closing the Objective Editor. ", "Contact Fenvalix support for assistance.", e, true);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Despite the name, this enables "save and start new": an objective must be loaded, have
        /// no errors and no command may be running.
        /// </summary>
        private bool CanNewResearch()
        {
            if (_DataService.GetCurrentResearchObjective() == null)  // can't make new until a research object is selected
                return false;
            if (_DataService.GetCurrentResearchObjective().HasErrors || _CommandInProgress)
                return false;
            return true;
        }

        /// <summary>
        /// Saves and closes the current objective, then asks for a new objective editor in the same
        /// project. The second step runs even if the save threw, and then saveProjectID may still
        /// be null.
        /// </summary>
        private void ExecuteNewResearch()
        {

            LogUtil.Log(string.Format("TaskEditorViewModel {0}: Save / Start new Task.", _ObjectiveEditVMGuid.ToString()));

            long? saveProjectID = null;

            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // save column details , if any were modified
                SaveColumnDetails();

                // The project ID is taken before the save and clear, because the current objective
                // cannot be reached through the service once it is cleared.
                saveProjectID = ObjectiveData.PROJECTID;  // this gets reset after a save and we need link for editor immediately
                _DataService.SaveCurrentResearchObjective();
                _DataService.ClearCurrentObjective();
                Messenger.Default.Send("CLOSE SAVED OBJECTIVE WINDOW");
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while saving the current objective. ", "Contact Fenvalix support for assistance.", e, true);
            }

            try
            {
                // RecordID -1 together with IsNewItem asks for a brand new objective record in the
                // saved project.
                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = EOverlayScreenType.Objective,
                    RecordID = -1,
                    ProjectID = saveProjectID,
                    RecordType = null,
                    IsNewItem = true
                });

            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while starting a new task. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// The row filter is always allowed. FilterRecords itself checks _FilterActive and changes
        /// args.Visible only when it is set, using the item's IsFilterMatch, so every row it sees
        /// must be a BaseListItemModel. When the filter is off, rows keep the visibility the grid
        /// gave them.
        /// </summary>
        private bool CanFilterRecords(DevExpress.Mvvm.Xpf.RowFilterArgs arg)
        {
            return true;
        }

        /// <summary>
        /// This is set for each grid, but the way to turn it on / off is via _FilterActive flag.
        /// </summary>
        /// <param name="args"></param>
        public virtual void FilterRecords(DevExpress.Mvvm.Xpf.RowFilterArgs args)
        {
            //check that the filter is active before applying it...
            if (this._FilterActive)
                args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
        }

        /// <summary>
        /// Sends a table-report request restricted to the one current objective, using the
        /// objective report group. With no objective loaded, it resets the guard and returns
        /// without sending anything.
        /// </summary>
        internal void ExecuteResearchReport()
        {
            // For parameterized reports
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                List<long> selections = new List<long>();
                if (CurrentResearchObjectiveId != null)
                    selections.Add((long)CurrentResearchObjectiveId);
                else
                {
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;
                }

                    Messenger.Default.Send(new RunReportMessage()
                    {
                        ForceAllRecords = false,
                        RecordSelections = selections.ToArray(),
                        ReportID = null,
                        EnableSelections = false,
                        ReportType = EReportTypes.Table,
                        ReportTemplateGroup = Constants.OBJECTIVE_REPORTS_GROUP,
                        SpecialTemplateGroup = 0,
                        ApplyFilter = false,
                        UseCachedMode = false

                    });
    
            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while running research report. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        internal bool CanResearchReport()
        {
            if (_CommandInProgress)
                return false;
            return true;
        }

        /// <summary>
        /// The int parameter is not used. The request always asks for an Excel export named after
        /// the objective's title, with no print and no PDF.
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
                    EditorContext = EEditorContext.Objective,
                    ItemName = _DataService.GetCurrentResearchObjective().TITLE,
                    PrintRecord = false,
                    ExportToExcel = true,
                    ExportToPdf = false,
                });
            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while exporting record. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// The command is enabled only while an objective is loaded and no other command is
        /// running.
        /// </summary>
        private bool CanExportRecord(int param)
        {
            if (_CommandInProgress)
                return false;
            if (_DataService.GetCurrentResearchObjective() != null)
            {
                return true;
            }
            return false;
        }

        // data grid commands

        private bool CanChooseColumnns()
        {
            // The choice of columns is limited only by the busy guard. The current layout is
            // prepared inside the command itself.
            return !_CommandInProgress;
        }

        /// <summary>
        /// Opens a modal column chooser bound to this instance. It first syncs ColumnSettings with
        /// the live grid through ExtractColumnDetails. If the dialog returns true, each column's
        /// IsChecked becomes its Visible flag and the grid is rebuilt. The task binding is reset
        /// whether or not the dialog was confirmed.
        /// </summary>
        private void ExecuteChooseColumnsCmd()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // open the columnn chooser selection window 
                var ColumnChooser = new ColumnChooserView
                {
                    Owner = Application.Current.MainWindow,
                    DataContext = this
                };

                // make columns display ColumnSettings and Custom Columns aligned, preparing no update triggering...
                ExtractColumnDetails();

                // then show the user dialog box to select the columns...
                if (ColumnChooser.ShowDialog() == true)
                {
                    // The checkboxes are edited in the dialog, and Visible is copied from
                    // IsChecked only after the dialog has been confirmed.
                    foreach (var col in ColumnSettings)
                    {
                        col.Visible = col.IsChecked;
                    }

                    RaisePropertyChanged("ColumnSettings");
                    // Passing true re-serializes CustomColumns from the new ColumnSettings before
                    // the grid columns are set up again.
                    RefreshDisplay(true);

                }
                if (ColumnChooser != null)
                    ColumnChooser.Close();

                // The selection is cleared before the binding is rebuilt, so no stale task stays
                // selected against the new columns.
                SelectedResearchTask = null;
                RefreshChildItems();
            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while choosing columns. ", "Contact Fenvalix support for assistance.", e, true);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanBestFitColumns()
        {
            // Best fit needs at least one task row. TaskListItems is null when no objective is
            // loaded.
            return TaskListItems != null && TaskListItems.Count > 0 && !_CommandInProgress;
        }

        private void ExecuteBestFitColumns()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {

                // Only broadcasts the request, aimed at the task child list of a parent list
                // control; the grid that receives BestFitColumnsMessage does the resizing.
                Messenger.Default.Send(new BestFitColumnsMessage()
                {
                    ListType = EListControlTypes.Parent,
                    ChildListType = EChildListTabType.Tasks,
                    BestFitAllColumns = true
                });

            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while setting best column fit. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Delete and edit both need a selected task and no running command.
        /// </summary>
        private bool CanExecuteDeleteItem()
        {
            return SelectedResearchTask != null && !_CommandInProgress;
            
        }

        /// <summary>
        /// TaskEditorViewModel instance accesses this command directly
        /// </summary>
        private void ExecuteDeleteItemCommand()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // need to do this cause its a parent/child relationship
                foreach (var item in ObjectiveData.Tasks.AddedItems)
                {
                    // Tasks added in this session are also deleted through the service by TASKID,
                    // before they leave the collection. Tasks that already existed are only
                    // removed from the change-tracking collection.
                    if (item.TASKID == this.SelectedResearchTask.TASKID)
                    {
                        _DataService.DeleteTask(SelectedResearchTask.TASKID);
                    }
                }

                // Removing the task from the change-tracking collection records the deletion with
                // the objective's other changes, so it is saved or discarded with them.
                ObjectiveData.Tasks.Remove(SelectedResearchTask);
            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while deleting item. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// TaskEditorViewModel instance accesses this command
        /// </summary>
        private bool CanExecuteEditItem()
        {
            // The task grid's action request, through OnActionRequest, and the Edit menu item both
            // lead to ExecuteEditItemCommand, which this method gates.
            return SelectedResearchTask != null && !_CommandInProgress;

        }

        /// <summary>
        /// Sends a task edit request with the objective and its parent project attached, so the
        /// task editor works against the same in-memory objective.
        /// </summary>
        private void ExecuteEditItemCommand()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                EListModelType itemType = EListModelType.task;

                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = EOverlayScreenType.Task,   // not doing anything at callback, but lop downloads the object, which we need
                    RecordID = SelectedResearchTask.TASKID,
                    ProjectID = ObjectiveData.PROJECTID,
                    ParentResearchObjective = ObjectiveData,
                    ParentProject = ObjectiveData.ParentProject,  // for editors basied on research objective
                    ResearchObjectiveID = SelectedResearchTask.RESEARCHOBJECTIVEID,
                    RecordType = (long)itemType,
                    IsNewItem = false
                });

            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while editing item. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// ProjectList is empty when ObjectiveData is null, so the PROJECTID check below only runs
        /// when an objective exists. New tasks also need the objective to have a project.
        /// </summary>
        private bool CanExecuteNewItem()
        {

            // for some reason we need need to make sure there's an entry in the combo box and its selected
            // disallowing this for unsaved objectives

            if (ProjectList.Count > 0)
            {

                // A null PROJECTID means no valid project is selected, so new tasks stay disabled
                // until one is.
                if (ObjectiveData.PROJECTID != null)
                    return !_CommandInProgress;
            }
            return false;
        }

        private void ExecuteNewItemCommand()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                EListModelType itemType = EListModelType.task;

                // If the project was changed and not yet saved, the objective is saved first, so
                // the new task is created against a stored project link.
                if (ObjectiveData.PROJECTIDIsChanged)  // don't allow creating new item until object is saved
                {
                    _DataService.SaveCurrentResearchObjective();
                }

                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = EOverlayScreenType.Task,   // not doing anything at callback, but lop downloads the object, which we need
                    RecordID = null,
                    ProjectID = ObjectiveData.PROJECTID,
                    ParentResearchObjective = ObjectiveData,
                    ParentProject = ObjectiveData.ParentProject,
                    ResearchObjectiveID = null,  // passed through parent
                    RecordType = (long)itemType,
                    IsNewItem = true
                });

            }
            catch (Exception e)
            {
                _CommandInProgress = false;
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while creating new item. ", "Contact Fenvalix support for assistance.", e, true);
            }
            _CommandInProgress = false;
            UpdateCommands();

        }

        // update target details on when the grid's selectecTarget changes
        public void UpdateTargetDetails(RESEARCHTARGETLINKVM selectedTarget)
        {
            // A null target disables the notes panel and blanks it. SelectedTarget is already null
            // at that point, so the DetailsText setter writes nothing back.
            if (selectedTarget == null)
            {
                DetailsEnabled = false;
                DetailsHeaderText = "";
                DetailsText = "";
                return;
            }

            // The header uses the target's LinkTitle, for example "Notes for: X:" for a title X.
            // The text shows that target's stored DETAILNOTES.
            DetailsEnabled = true;
            DetailsHeaderText = string.Format("Notes for: {0}:", selectedTarget.LinkTitle);
            DetailsText = selectedTarget.DETAILNOTES;

            
        }

        /// <summary>
        /// Merges the two layouts into CustomColumns and ColumnSettings. Any default column with a
        /// positive Width that is not already there is added. Any column whose default Width is 0
        /// or less is removed from the custom layout.
        /// </summary>
        public void UpdateColumnSettings()
        {   // make sure we get all the data columns, but we keep the position settings we already had in this editor

            // If DefaultColumns is empty or fails to deserialize, defSettings is null and the loop
            // below is skipped. RefreshDisplay only calls this when at least one of the two strings is
            // non-empty.
            MainGridSettings defSettings = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;

            // the fields and properties we currently have visible in the grid
            MainGridSettings custSettings ;
            // Without a custom layout, the merge starts from a second copy of the defaults, so the
            // defaults never end up changed.
            if (String.IsNullOrEmpty(CustomColumns)) {
                //default settings aren;t null, but custom settings is
                custSettings = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;

            }
            else {
                custSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
            }

            if (defSettings != null)
            foreach (MainGridColumnSettings col in defSettings.Columns)
            {
                // In the defaults, a positive Width means the column is offered. A zero or
                // negative Width marks one that must be taken out of the custom layout.
                if (col.Width > 0)
                {
                    bool match = false;
                    foreach (var currSetting in custSettings.Columns)
                    {
                        if (currSetting.FieldName == col.FieldName)
                        {
                            match = true;
                            break;
                        }
                    }
                    if (!match)
                    {
                        custSettings.AddColumn(col);  // add the missing column, retaining original position information
                    }
                }
                else
                {   // cleanup any columns that appear in our private custom columns, where the default columns have it removed (per release configuration)
                    // The loop exits as soon as one match is removed, so the collection being
                    // enumerated is never touched again after the change.
                    foreach (MainGridColumnSettings custCol in custSettings.Columns)
                    {
                        if (custCol.FieldName == col.FieldName)
                        {
                            custSettings.Columns.Remove(custCol);
                            break;
                        }
                    }
                }
            }

            // Positions are renumbered before the layout is stored, so there are no gaps once
            // columns have been added or removed.
            custSettings.Columns = CheckPositions(custSettings.Columns);

            // Both the serialized string and the bound collection are replaced. The field is set
            // directly, and its change is announced through RaisePropertiesChanged.
            CustomColumns = Serializer.Serialize(custSettings);
            _ColSettings = new ObservableCollection<MainGridColumnSettings>(custSettings.Columns);
            RaisePropertiesChanged("ColumnSettings");
        }

        /// <summary>
        /// this is taking the column positions from ColumnSetting, which is the default, and updating thesettings in custom config
        /// </summary>
        /// <param name="columns"></param>
        /// <returns></returns>
        private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings> columns)
        {

            // Example: positions 0 and 3 on visible columns, -1 on a hidden one, and 5 on a column
            // with Visible false. After sorting, 0 becomes 0 and 3 becomes 1. The -1 and the 5 are
            // left as they are because they are hidden.
            List<MainGridColumnSettings> sortByPosition = columns.OrderBy(x => x.PositionIndex).ToList();

            // re-number the positional indicies so we don't have gaps
            int i = 0;
            foreach (MainGridColumnSettings col in sortByPosition)
            {
                // previously hidden columns have position = -1, so we need to exclude these from check
                if ((col.Visible) && (col.PositionIndex > -1))
                {
                    col.PositionIndex = i;
                    i++;
                }
            }

            // Renumbering follows display order, but the list is returned sorted by ColumnID, so
            // stored layouts keep a stable column order.
            return sortByPosition.OrderBy(x => x.ColumnID).ToList();

        }

        // used to capture available data, if any from the external grid

        private void ExtractColumnDetails()
        {

            // Starts from the stored custom layout, or from an empty set if it is missing or
            // cannot be read. Then takes in any changes made directly in the live grid.
            MainGridSettings objectiveGridColumns = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;

            if (objectiveGridColumns == null)
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>();
            }
            else
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>(objectiveGridColumns.Columns);
            }

            // The grid is told whether the data service has a primary external ID, which it uses
            // to handle columns that depend on that mode.
            if (SupportedViews != null && SupportedViews.Count > 0)
            {
                if (SupportedViews[0].View != null)
                {
                    // keep our grid settings up to date with changes that may have come in...
                    _ColSettings = ((InfoGridView)SupportedViews[0].View).UpdateColumnSettingsFromCurrent(_ColSettings, _DataService.GetPrimaryExternalID() != null);  // send 'isExternal' to control any column(s)
                }
            }

            // CustomColumns is overwritten only when the result has at least one column. An empty
            // result leaves the previous string in place.
            if ((_ColSettings != null) && (_ColSettings.Count > 0))
            {
                objectiveGridColumns = new MainGridSettings()
                {
                    Columns = _ColSettings.ToList()
                };
                CustomColumns = Serializer.Serialize(objectiveGridColumns);

            }
        }

        /// <summary>
        /// Does nothing when no objective is loaded. Otherwise it syncs the layout from the grid,
        /// stores it on the objective's model so it is saved with the objective, and passes it to
        /// the service's column settings under the planning-tasks list key.
        /// </summary>
        private void SaveColumnDetails()
        {

            if (_DataService.GetCurrentResearchObjective() == null)
                return;

            // if changes were made, save our grid column settings to the objective - it will be aved when user chooses 'save'
            ExtractColumnDetails();
            _DataService.GetCurrentResearchObjective().Model.CustomTaskColumns = CustomColumns;
            _DataService.SaveCustomColumnSettings(_DataService.GetCurrentResearchObjective().CustomTaskColumns, Constants.PLANNING_TASKS_LIST);

            return;
        }

        /// <summary>
        /// The task grid's ItemsSource binding is cleared and set again from TaskItemsBinding, so
        /// the grid re-reads the current TaskListItems after its columns have been replaced.
        /// </summary>
        private void RefreshChildItems()
        {

            // ugly, but we need to make sure the ChildItemsSource is cleared 
            // before we go to update this after column settings over-write refreshes
            //   i.e. if we apply a filter, then change columns, the new columns aren't searchable w/o this.

            BindingOperations.ClearBinding( ((InfoGridView)SupportedViews[0].View).childInfoGrid, DevExpress.Xpf.Grid.TreeListControl.ItemsSourceProperty);

            ((InfoGridView)SupportedViews[0].View).childInfoGrid.SetBinding(DevExpress.Xpf.Grid.TreeListControl.ItemsSourceProperty, this.TaskItemsBinding);  // reset the source on the child grid to be the current object in case we are opening one that doesn't have any data
        }

        /// <summary>
        /// Any grid action request opens the selected task for editing. The event is hooked in
        /// FinishDataSetup and unhooked in UnregisterEvents.
        /// </summary>
        private void OnActionRequest(object sender, EventParamArgs e)
        {
            this.ExecuteEditItemCommand();
        }

        // target commands

        private bool CanRemoveTargetCommand()
        {
            // Remove and edit are both enabled only while a target is selected.
            if (SelectedTarget != null)
                return true;
            return false;
        }

        /// <summary>
        /// Removes the selected target from the current objective's targets collection. With no
        /// objective loaded, it removes from a new empty list, so nothing changes.
        /// </summary>
        private void ExecuteRemoveTargetCmd()
        {
            ResearchTargets.Remove(SelectedTarget);

        }

        private bool CanEditTargetCommand()
        {
            if (SelectedTarget != null)
                return true;
            return false;
        }

        private void ExecuteEditTargetCmd()
        {
            long? recordType;
            // Each target type maps to the record type value the link editor expects. A type
            // without a mapping, such as All, returns without sending a request.
            switch (SelectedTarget.TARGETTYPE)
            {
                case EResearchTargetType.Subject:
                    recordType = 1;
                    break;

                case EResearchTargetType.Organization:
                    recordType = 2;
                    break;

                case EResearchTargetType.EventTrip:
                    recordType = 4;
                    break;

                case EResearchTargetType.ServiceOutcome:
                    recordType = 8;
                    break;

                case EResearchTargetType.OutcomeRole:
                    recordType = 16;
                    break;
                default: // couldn't find target type!!!
                    return;

            }

            // The link editor receives the target's own TARGETID and the current objective, so it
            // can edit the link in place.
            Messenger.Default.Send(new EditRecordRequestMessage
            {
                RecordClass = EOverlayScreenType.Links,
                RecordID = SelectedTarget.TARGETID,
                RecordType = recordType,
                ResearchObjectiveID = ObjectiveData.RESEARCHOBJECTIVEID,
                ParentResearchObjective = ObjectiveData,
                IsNewItem = false

            });

        }

        private bool CanAddTarget(EResearchTargetType arg)
        {
            return true;
        }

        /// <summary>
        /// Converts the requested target type to the subject type the selector shows: Organization
        /// to Organization, EventTrip to Building, OutcomeRole to Service and ServiceOutcome to
        /// Outcome. All and Subject stay Person. The chosen subjects reach this editor through
        /// AddLinkSubject, not through a return value.
        /// </summary>
        private void ExecuteAddTargetCmd(EResearchTargetType targetType)
        {
            try
            {
                ESubjectType subjType = ESubjectType.Person;
                switch (targetType)
                {

                    case EResearchTargetType.Organization:
                        subjType = ESubjectType.Organization;
                        break;
                    case EResearchTargetType.EventTrip:
                        subjType = ESubjectType.Building;
                        break;
                    case EResearchTargetType.OutcomeRole:
                        subjType = ESubjectType.Service;
                        break;
                    case EResearchTargetType.ServiceOutcome:
                        subjType = ESubjectType.Outcome;
                        break;
                    case EResearchTargetType.All:
                        break;
                    case EResearchTargetType.Subject:
                        break;
                }
                // Opened in DocumentSubject mode, the only mode AddLinkSubject accepts.
                // _resetSelector decides whether the selector starts fresh.
                SubjectSelectorView subjectSelector = new SubjectSelectorView(ELinkMode.DocumentSubject, _resetSelector, null)
                {
                    Owner = Application.Current.MainWindow,
                    SubjectType = subjType  // Sets the view-port size of the selector
                };

                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(subjectSelector, 0.3);
                subjectSelector.ShowDialog();

                subjectSelector.Close();
                // After the first use in a session, later selectors keep their previous state,
                // until closing the editor or Cleanup sets the flag back to true.
                _resetSelector = false;
                UpdateCommands();

            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occured while linking the subject to the research objective. ", "Contact Fenvalix support for assistance.", e, true);
            }
        }

        /// <summary>
        /// Removes the handler FinishDataSetup attached. SupportedViews[0].View must still hold the
        /// same InfoGridView.
        /// </summary>
        public void UnregisterEvents()
        {
            ((InfoGridView)SupportedViews[0].View).GridActionRequested -= OnActionRequest;
        }
        #endregion

        #region cleanup
        public void Cleanup()
        {
            // Once the commands are null, UpdateCommands returns right away. Any property setter
            // that calls it after Cleanup therefore does nothing instead of failing.
            SaveResearchCommand = null;
            CancelResearchEditCommand = null;
            ExportRecordCommand = null;
            RunReportCommand = null;
            EditItemCommand = null;
            NewItemCommand = null;
            DeleteItemCommand = null;
            ChooseColumnsCommand = null;
            BestFitColumnsCommand = null;

            // target commands
            AddTargetCommand = null;
            EditTargetCommand = null;
            RemoveTargetCommand = null;

            // get ready to open from scratch
            _resetSelector = true;

            // The inner collections are emptied before the outer one, and then the property is set
            // to null, so no bound list keeps its items.
            if (_indexedListCollection != null)
            {
                foreach (var item in _indexedListCollection)
                    item.Clear();

                _indexedListCollection.Clear();
            }

            IndexedListCollection = null;

            // Unregisters both handlers registered in the constructor, so a closed editor no
            // longer reacts to editor messages.
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<AddLinkSubjectMessage>(this, AddLinkSubject);

            LogUtil.Log(string.Format("ObjectiveEditorViewModel {0}: Done Cleanup.", _ObjectiveEditVMGuid.ToString()));

        }
        #endregion

        #region IDataError
        /// <summary>
        /// The inverse of HasErrors, raised by Validate whenever the error state flips, so callers
        /// can bind to it.
        /// </summary>
        public bool IsValid

        {
            get
            {
                return !this.HasErrors;
            }
        }

        public void Validate()
        {
            // The state before clearing is kept so notifications go out only when the result
            // changes. For example, if an error existed and a valid project is now selected,
            // HasErrors goes from true to false and both events fire.
            bool origState = this.HasErrors;
            ClearErrors();  // sets this.HasErrors to false
            // A missing project, or one whose ID is 0 or less, is recorded as an error on
            // SelectedProject. This is the only rule Validate checks.
            if ((this.SelectedProject == null) || (this.SelectedProject.ID <= 0))
            {
                this.Errors.Add("SelectedProject", new List<string> { "A Project must be selected for this objective." });
            } 
            // call this to update settings in the IDataError itnerface
            if (origState != this.HasErrors)
            {
                // ErrorsChanged is raised only for SelectedProject, because that is the only
                // property Validate checks.
                OnErrorsChanged("SelectedProject");
                RaisePropertyChanged("IsValid");  // requestor should be listening to this for "IsValid"
            }

        }

        #endregion

    }


}
