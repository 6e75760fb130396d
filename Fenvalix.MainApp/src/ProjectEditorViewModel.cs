/*
 * Drives the project editor panel: it loads or creates the current project through the data
 * service, shows its research objectives in a grid view, keeps that grid's column layout and the
 * panel sizes, and runs the editor's commands, most of which hand their work off as Messenger
 * messages. Every Execute method shares the _CommandInProgress flag, so only one command runs at a
 * time, and calls UpdateCommands so buttons follow that flag. The expected order is constructor,
 * Initialize, OpenProject, then FinishDataSetup once SupportedViews[0].View holds an InfoGridView.
 * Closing runs "CONFIRMING PROJECT CLOSING" (CanCloseEditor prompts and saves), then "PROJECT
 * CLOSING" (settings saved, view disposed, project cleared). Column layout lives as a serialized
 * MainGridSettings string in CustomColumns, merged with the project's DefaultColumns and read back
 * from the live grid before each save.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Grid;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;


namespace Fenvalix.MainApp
{
    public class ProjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        #region Private Parameters
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        /// <summary>
        /// Per-instance id used only in log lines, so constructor and Cleanup entries for one
        /// instance can be matched.
        /// </summary>
        private Guid _ProjectEditVMGuid;
        /// <summary>
        /// After the first RefreshDisplay this is true, and from then on UpdateColumnSettings runs
        /// only if CustomColumns is empty.
        /// </summary>
        private bool UpdatedCols = false; // force flag, to update _ColSettings only once per run

        private bool _maintainScrollbarPosition;
        private bool _ShowHidden;
        private string _CustomColumns;
        /// <summary>
        /// Stays 0 until OpenProject runs; then it holds the loaded project's id, or -1 for a new
        /// project. A negative value selects the "new project will be lost" prompts and sets
        /// RecordChangeMessage.IsNew.
        /// </summary>
        private long _OriginalID = 0;
        /// <summary>
        /// Set by Initialize and OpenProject and cleared on "PROJECT CLOSING"; MsgMonitor ignores
        /// data-update and refresh messages while it is false.
        /// </summary>
        private bool _EditorActive = false;
        /// <summary>
        /// Set when "REFRESH THE OBJECTIVES LIST" arrives; RefreshChildList reloads objectives only
        /// while it is true.
        /// </summary>
        private bool _RefreshChildListNeeded = false;
        private ObservableCollection<MainGridColumnSettings> _ColSettings;
        private RESEARCHOBJECTIVEVM _SelectedResearchObjective;
        private ObservableCollection<ObservableCollection<IndexedNameListItem>> _indexedListCollection;
        /// <summary>
        /// Re-entry guard shared by every Execute method and most Can methods; while true, commands
        /// return early and report as disabled.
        /// </summary>
        private bool _CommandInProgress = false;
        /// <summary>
        /// Read by FilterRecords; while false, rows keep whatever visibility the grid gave them.
        /// </summary>
        protected bool _FilterActive = false;
        private GridLength _SidePanelWidth;
        private GridLength _SubItemListHgt;

        /// <summary>
        /// The three bindings are built in OpenProject and nulled on "PROJECT CLOSING";
        /// RefreshChildItems re-applies ObjectiveItemsBinding to the child grid.
        /// </summary>
        public Binding ObjectiveItemsBinding { get; set; }
        public Binding ObjectiveSelectBinding { get; set; }
        public Binding ObjectiveColumnsBinding { get; set; }

        #endregion

        #region Commands
        public DelegateCommand SaveResearchCommand { get; set; }
        public DelegateCommand<bool> CancelResearchEditCommand { get; set; }
        public DelegateCommand<int> ExportRecordCommand { get; set; }
        public DelegateCommand RunReportCommand { get; set; }
        public DelegateCommand NewItemCommand { get; set; }
        public DelegateCommand EditItemCommand { get; set; }
        public DelegateCommand DeleteItemCommand { get; set; }
        public DelegateCommand ChooseColumnsCommand { get; set; }
        public DelegateCommand BestFitColumnsCommand { get; set; }


        /// <summary>
        /// Kept in the base class's GetValue/SetValue storage instead of a field; the grid calls
        /// FilterRecords through it for each row it checks.
        /// </summary>
        public ICommand<RowFilterArgs> CustomRowFilterCommand
        {
            get { return GetValue<ICommand<RowFilterArgs>>(); }
            set { SetValue(value); }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Only index 0 is used. FinishDataSetup, SetupGridColumns, RefreshChildItems and
        /// UnregisterEvents assume that entry exists and that its View is an InfoGridView.
        /// </summary>
        public List<ViewVM> SupportedViews { get; set; }

        /// <summary>
        /// Every set marks the sizes dirty, including the sets made by GetPropertySettings, which
        /// then clears the flag.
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

        /// <summary>
        /// True after any size change through the two setters; GetPropertySettings and
        /// SavePropertySettings reset it.
        /// </summary>
        public bool DirtyHgtSettings { get; set; }

        /// <summary>
        /// Each set broadcasts SetShowHiddenMessage for the objectives child list in project
        /// context, even when the value does not change, and then raises the change.
        /// </summary>
        public bool ShowHidden
        {
            get { return _ShowHidden; }
            set
            {
                _ShowHidden = value;
                Messenger.Default.Send(new SetShowHiddenMessage()
                {
                    ChildListType = EChildListTabType.Objectives,
                    EditorContext = EEditorContext.Project,
                    ShowHidden = _ShowHidden,
                });
                RaisePropertyChanged("ShowHidden");
            }
        }

        /// <summary>
        /// Serialized MainGridSettings for the objectives grid. Sets raise no change notification.
        /// OpenProject fills it from the project, and SaveColumnDetails writes it back.
        /// </summary>
        public string CustomColumns
        {
            get { return _CustomColumns; }
            set { _CustomColumns = value; }
        }

        /// <summary>
        /// Reads and writes the current project directly, so it needs a loaded project; a null
        /// project fails with NullReferenceException.
        /// </summary>
        public string DefaultColumns
        {
            get { return _DataService.GetCurrentProject().DefaultColumns; }
            set { _DataService.GetCurrentProject().DefaultColumns = value; }
        }

        /// <summary>
        /// Nothing in this class fills it; Cleanup empties each inner list and then the outer one.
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
        /// Computed on each read with no backing field, so after a project loads,
        /// RaisePropertyChanged("ProjectData") is the only way bindings learn of it.
        /// </summary>
        public PROJECTVM ProjectData => _DataService.GetCurrentProject();


        /// <summary>
        /// Proxies the project's ResearchObjectives; the collection's AddedItems holds the
        /// objectives added but not yet saved, which the delete and close prompts check.
        /// </summary>
        public ChangeTrackingCollection<RESEARCHOBJECTIVEVM> ObjectiveListItems
        {
            get { return ProjectData.ResearchObjectives; }

            set
            {
                ProjectData.ResearchObjectives = value;
                RaisePropertyChanged("ObjectiveListItems");
            }
        }

        /// <summary>
        /// Bound two-way through ObjectiveSelectBinding. The setter calls UpdateCommands because
        /// Edit and Delete are enabled only while something is selected.
        /// </summary>
        public RESEARCHOBJECTIVEVM SelectedResearchObjective
        {
            get { return _SelectedResearchObjective; }
            set
            {
                _SelectedResearchObjective = value;
                RaisePropertyChanged("SelectedResearchObjective");
                UpdateCommands();
            }
        }


        /// <summary>
        /// Null when no project is loaded; ExecuteResearchReport uses this to abort.
        /// </summary>
        public long? CurrentProjectId
        {
            get
            {
                if (_DataService.GetCurrentProject() == null)
                {
                    return null;
                }
                return _DataService.GetCurrentProject().PROJECTID;
            }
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
        /// Column list edited by ColumnChooserView, whose DataContext is this view model. Several
        /// methods assign _ColSettings directly and raise "ColumnSettings" themselves.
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

        /// <summary>
        /// Both lists are built in Initialize. The control-level menu leaves out edit and delete,
        /// which need a selected row.
        /// </summary>
        public List<ContextMenuItem> CtrlContextMenuItems { get; set; }
        public List<ContextMenuItem> RowContextMenuItems { get; set; }
        #endregion

        // Constructor 

        public ProjectEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _ProjectEditVMGuid = Guid.NewGuid();
            LogUtil.Log($"ProjectEditorViewModel {_ProjectEditVMGuid.ToString()}: Starting Constructor.");
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _SidePanelWidth = new GridLength(0);
            // The fields are written directly, not through the setters, so no change is raised;
            // DirtyHgtSettings is then cleared explicitly.
            _SubItemListHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ProjSubItemsHgt);
            _SidePanelWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ProjSidePanelWidth);
            DirtyHgtSettings = false;

            // Plain string messages are dispatched by exact text in MsgMonitor.
            Messenger.Default.Register<string>(this, MsgMonitor);

            //Initialize commands
            SaveResearchCommand = new DelegateCommand(ExecuteSaveResearch, CanSaveResearch);
            // Each command pairs with a Can method. UpdateCommands re-queries all of them except
            // ChooseColumnsCommand, which InvalidateCommands refreshes.
            CancelResearchEditCommand = new DelegateCommand<bool>(ExecuteCancelResearch, CanCancelResearch);
            ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecord, CanExportRecord);
            RunReportCommand = new DelegateCommand(ExecuteResearchReport, CanResearchReport);
            NewItemCommand = new DelegateCommand(ExecuteNewItemCommand, CanExecuteNewItem);
            EditItemCommand = new DelegateCommand(ExecuteEditItemCommand, CanExecuteEditItem);
            DeleteItemCommand = new DelegateCommand(ExecuteDeleteItemCommand, CanExecuteDeleteItem);
            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumnsCmd, CanChooseColumnns);
            BestFitColumnsCommand = new DelegateCommand(ExecuteBestFitColumns, CanBestFitColumns);
            // Assigned through the property, so it lands in the base-class value store.
            CustomRowFilterCommand = new DelegateCommand<RowFilterArgs>(FilterRecords, CanFilterRecords);

            // Stays empty until OpenProject adds the objectives grid entry.
            SupportedViews = new List<ViewVM>();
        }

        /// <summary>
        /// Must run after the constructor, because the menu items capture the command instances
        /// that exist at that moment. It also releases the command guard and marks the editor
        /// active.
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
        /// Matches messages by exact, case-sensitive text; any other string is ignored.
        /// </summary>
        internal void MsgMonitor(string msg)
        {
            // Only re-evaluates command enablement, and only while the editor is active.
            if (msg == "RESEARCH DATA UPDATE")
            {
                if (_EditorActive)
                {
                    UpdateCommands();
                }
            }
            else if (msg == "REFRESH THE OBJECTIVES LIST")
            {
                // Only raises the flag; the reload happens when RefreshChildList is called.
                if (_EditorActive)
                {
                    _RefreshChildListNeeded = true;
                }
            }
            else if (msg == "PROJECT WINDOW LOADED")
            {
            }
            else if (msg == "PROJECT CLOSING")
            {
                // Order matters: SaveColumnDetails needs both the current project and the live
                // grid view, so it runs before the view is disposed and before
                // ClearCurrentProject.
                SavePropertySettings();  //record sidepanel and datagrid heights
                _EditorActive = false;
                SaveColumnDetails();

                ObjectiveItemsBinding = null;
                ObjectiveSelectBinding = null;
                ObjectiveColumnsBinding = null;


                // Disposes the grid view at index 0 and drops the references before the list is
                // emptied.
                if (SupportedViews != null && SupportedViews.Count > 0)
                {
                    if (SupportedViews[0] != null)
                    {
                        (SupportedViews[0].View as InfoGridView).Dispose();
                        SupportedViews[0].View = null;
                        SupportedViews[0] = null;
                    }
                }
                SupportedViews.Clear();

                // Cleared last, because SaveColumnDetails returns early once no project is loaded.
                _DataService.ClearCurrentProject();
            }
            else if (msg == "CONFIRMING PROJECT CLOSING")
            {
                // The out value is true when an existing project had changes. For example, an
                // edited project where the user answers either way sends "CLOSE SAVED PROJECT
                // WINDOW". If CanCloseEditor returns false (busy, or invalid data on save), no
                // message goes out and the window stays open.
                bool unsaved;
                if (CanCloseEditor(out unsaved))
                {
                    if (unsaved)
                    {
                        Messenger.Default.Send("CLOSE SAVED PROJECT WINDOW");
                    }
                    else
                    {
                        Messenger.Default.Send("CLOSE PROJECT WINDOW");
                    }

                }
            }
        }
        /// <summary>
        /// Re-queries CanExecute for eight commands so bound buttons and menu items follow
        /// _CommandInProgress, the selection and the project state.
        /// </summary>
        public void UpdateCommands()
        {
            SaveResearchCommand.RaiseCanExecuteChanged();
            CancelResearchEditCommand.RaiseCanExecuteChanged();
            ExportRecordCommand.RaiseCanExecuteChanged();
            RunReportCommand.RaiseCanExecuteChanged();
            NewItemCommand.RaiseCanExecuteChanged();
            EditItemCommand.RaiseCanExecuteChanged();
            DeleteItemCommand.RaiseCanExecuteChanged();
            BestFitColumnsCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Goes through the setters, which raise change notifications and mark the sizes dirty, and
        /// then clears the dirty flag because freshly loaded values are not changes.
        /// </summary>
        internal void GetPropertySettings()
        {
            SubItemListHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ProjSubItemsHgt);
            SidePanelWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.ProjSidePanelWidth);
            DirtyHgtSettings = false;
        }
        /// <summary>
        /// Writes only to Settings.Default in memory; persisting to disk needs a separate
        /// Settings.Default.Save call, which this method does not make.
        /// </summary>
        public void SavePropertySettings()
        {
            Properties.Settings.Default.ProjSubItemsHgt = XTools.ConvertGLToSettingsStr(SubItemListHgt);
            Properties.Settings.Default.ProjSidePanelWidth = XTools.ConvertGLToSettingsStr(SidePanelWidth);
            DirtyHgtSettings = false;
        }

        //this controls what is done each time this view is opened (via OpenView method)
        public virtual void OpenProject(long projectID = 0)
        {
            LogUtil.Log($"Opening Project  ID: {projectID.ToString()}");

            _EditorActive = true;
            if (projectID > 0)
            {
                _OriginalID = projectID;
                _DataService.LoadCurrentProject(projectID);
            }
            else
            {
                _OriginalID = -1;
                _DataService.CreateNewProject(true);
            }

            // Raised before the null check, so bindings see the new or failed state either way.
            RaisePropertyChanged("ProjectData");

            var project = _DataService.GetCurrentProject();
            // On a failed load this returns before SupportedViews gets an entry and before the
            // bindings are built, so FinishDataSetup and the other index-0 users must not run
            // afterwards.
            if (project == null)
            {
                LogUtil.Log($"Opening Project Data...   ABorted due to project load error.");
                return;
            }

            // Initialize bindings etc. 
            CustomColumns = project.CustomObjectiveColumns;
            // Adds one entry per call with View unset. That View must hold an InfoGridView before
            // FinishDataSetup runs.
            SupportedViews.Add(new ViewVM() { ViewDisplay = "ObjectiveListView", ViewType = typeof(InfoGridView), ViewModelType = typeof(ProjectEditorViewModel) });

            //set item bindings
            ObjectiveItemsBinding = new Binding(nameof(ObjectiveListItems));
            ObjectiveItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            ObjectiveSelectBinding = new Binding("SelectedResearchObjective");
            ObjectiveSelectBinding.Mode = BindingMode.TwoWay;
            ObjectiveSelectBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            ObjectiveColumnsBinding = new Binding("ColumnSettings");
            ObjectiveColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            LogUtil.Log($"Opening Project...  Completed");
        }

        /// <summary>
        /// Hooks the grid's action event to editing, builds the columns with RefreshDisplay(false),
        /// then copies the project's HIDDEN flag into ShowHidden, which broadcasts it.
        /// </summary>
        public void FinishDataSetup()
        {
            (SupportedViews[0].View as InfoGridView).GridActionRequested += OnActionRequest;

            RefreshDisplay(false);
            // Both branches go through the ShowHidden setter, so the SetShowHiddenMessage is
            // always sent once here.
            if (_DataService.GetCurrentProject().HIDDEN)
            {
                ShowHidden = true;
            }
            else
            {
                ShowHidden = false;
            }

            UpdateCommands();
        }

        /// <summary>
        /// Reloads objectives from the data service and rebinds the list only after the refresh
        /// message set the flag.
        /// </summary>
        public void RefreshChildList()
        {
            //$refresh the list $//
            if (_RefreshChildListNeeded)
            {
                _DataService.ReloadCurrentProjectObjectives();
                RaisePropertyChanged("ObjectiveListItems");
            }
        }
        /// <summary>
        /// With reSerializeViews true, the in-memory _ColSettings (as the column chooser leaves
        /// them) is first captured into CustomColumns. For example, on the first call with
        /// CustomColumns set, UpdatedCols is false, so defaults are merged in. On the chooser's
        /// later call with true, UpdatedCols is already true, so the freshly serialized layout is
        /// applied unchanged.
        /// </summary>
        public void RefreshDisplay(bool reSerializeViews)
        {
            try
            {
                // Every exit path resets the wait cursor: the early return, the normal end and the
                // catch.
                Mouse.OverrideCursor = Cursors.Wait;
                if (reSerializeViews)
                {
                    // >>>>  Adjust CustomColumns for current column layout <<<<

                    var colSet = new MainGridSettings()
                    {
                        Columns = _ColSettings.ToList()
                    };
                    CustomColumns = Serializer.Serialize(colSet);
                }

                // With neither a custom nor a default layout there is nothing to build; the cursor
                // is reset first so the error dialog shows a normal pointer.
                if ((string.IsNullOrEmpty(CustomColumns)) && (string.IsNullOrEmpty(DefaultColumns)))
                {
                    LogUtil.Log($"Project Editor: There are no column settings available for objectives list.", ELogPriority.Warning);
                    Mouse.OverrideCursor = null;
                    _DialogService.ShowErrorMessage("There are no column settings available for the objectives in this editor.",
                                                    $"Display Error");
                    return;
                }

                //only update columns if never updated before
                if ((string.IsNullOrEmpty(CustomColumns))  || (!UpdatedCols))
                {
                    UpdateColumnSettings();
                }
                UpdatedCols = true;

                SetupGridColumns();
                RaisePropertyChanged("ColumnSettings");
                RaisePropertyChanged("ProjectData");
                RaisePropertyChanged("ObjectiveListItems");
                RaisePropertyChanged("ProjectData.ResearchObjectives");
                RaisePropertyChanged("SelectedResearchObjective");

                // Refreshes the commands that depend on the list and the selection, including
                // ChooseColumnsCommand.
                InvalidateCommands();
                Mouse.OverrideCursor = null;
            }
            catch (Exception exc)
            {
                Mouse.OverrideCursor = null;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage($"Project Editor: Error refreshing display.", "Contact Fenvalix Support", exc);
            }
        }

        /// <summary>
        /// Returns silently when the grid view is missing or CustomColumns is blank. Otherwise it
        /// applies a new copy of the deserialized columns to the grid.
        /// </summary>
        private void SetupGridColumns()
        {
            if (SupportedViews[0].View == null)
            {
                return;
            }
            if (string.IsNullOrEmpty(CustomColumns))
            {
                LogUtil.Log("Blank custom columns string in view for objectives list");
                return;
            }

            var colset = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
            if (colset != null)
            {
                (SupportedViews[0].View as InfoGridView).SetupGridColumns(new ObservableCollection<MainGridColumnSettings>(colset.Columns), false);
                return;
            }
            LogUtil.Log("Project Editor: Failed column deserialization in SetupGridColumns. ");
        }

        /// <summary>
        /// Row menu: add, edit and delete a research objective, then column choice and best fit,
        /// with separators between groups.
        /// </summary>
        public List<ContextMenuItem> GetContextMenuItems()
        {
            return new List<ContextMenuItem>()
             {
                new ContextMenuItem(){ Caption = "Add New Research Objective", Command = NewItemCommand },
                new ContextMenuItem(){ Caption = "Edit Research Objective", Command = EditItemCommand },
                new ContextMenuItem(){ IsSeparator = true },
                new ContextMenuItem(){ Caption = "Delete Research Objective", Command = DeleteItemCommand },
                new ContextMenuItem(){ IsSeparator = true },
                new ContextMenuItem(){ Caption = "Choose columns to display", Command = ChooseColumnsCommand },
                new ContextMenuItem(){ Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand },
            };
        }


        /// <summary>
        /// Menu for the control background, without the row-dependent edit and delete entries.
        /// </summary>
        public List<ContextMenuItem> GetCtrlContextMenuItems()
        {
            return new List<ContextMenuItem>()
             {
                new ContextMenuItem(){ Caption = "Add New Research Objective", Command = NewItemCommand },
                new ContextMenuItem(){ IsSeparator = true },
                new ContextMenuItem(){ Caption = "Choose columns to display", Command = ChooseColumnsCommand },
                new ContextMenuItem(){ Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand },
            };
        }

        /// <summary>
        /// Returns true once the project is cleared and the window may close. Returns false when a
        /// command is running, or when the user asked to save but the project has errors; in that
        /// case the project stays loaded so the entries can be fixed.
        /// </summary>
        public bool CanCloseEditor(out bool savedChanges)
        {
            savedChanges = false;
            //check for unsaved changes based upon passed request 
            if (_CommandInProgress)
            {
                _DialogService.ShowErrorMessage("The last operation is still in progress, try again.", "Editor Busy");
                return false;
            }

            // Sizes are recorded as soon as the editor is not busy, before any prompt.
            SavePropertySettings();  //record sidepanel and datagrid heights

            if (_DataService.GetCurrentProject() != null)
            {
                // During an unstable shutdown the column save and every prompt are skipped, and
                // the project is just cleared.
                if (!ShutdownService.UnstableShutdownInProgress)
                {
                    SaveColumnDetails();

                    bool saveRecord = false;

                    // New project: the user chooses to save; answering No deletes the project that
                    // CreateNewProject made.
                    if (_OriginalID < 0)
                    {
                        string msg1 = "This new project will be lost unless you save it.   Save this project?";
                        // The wording changes only when objectives were added under the new
                        // project.
                        if (_DataService.GetCurrentProject().ResearchObjectives.AddedItems.Count > 0)
                        {
                            msg1 = "This new project (and related objectives you added) will be lost unless you save it.   Save this project?";
                        }
                        //caught during attempt to start new project but not save, or adding objectives on new source file initiation
                        saveRecord = _DialogService.ShowYesNoMessage(msg1,
                                                                     "Data Deletion Warning", MessageBoxButtonDefault.No);
                        if (!saveRecord)
                        {
                            _DataService.DeleteCurrentProject(); //deletes recently created project
                        }
                    }


                    else if (_DataService.CurrentProjectIsChanged())
                    {
                        // Set before the question, so it stays true whether the user answers Yes
                        // or No.
                        savedChanges = true;
                        saveRecord = _DialogService.ShowYesNoMessage("Do you want to save your changes to this research project?",
                                                                     "Exiting Project Editor", MessageBoxButtonDefault.No);

                    }

                    // Saving still has to pass CanSaveResearch, which rejects a project with
                    // errors or a command in progress.
                    if (saveRecord)
                    {
                        if (CanSaveResearch())
                        {
                            Messenger.Default.Send("SAVING CURRENT PROJECT");
                            _DataService.SaveCurrentProject();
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
            }
            // Reached on every path that returns true, so a successful close always leaves no
            // current project.
            _DataService.ClearCurrentProject();
            UpdateCommands();
            return true;
        }


        /// <summary>
        /// Saves the project with its column layout, clears it, asks the window to close and
        /// reports the change. Any exception is shown as a dialog, and the guard is released at the
        /// end.
        /// </summary>
        internal void ExecuteSaveResearch()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                LogUtil.Log("ResearchEditorViewModel: Saving Research Project.");


                Messenger.Default.Send("SAVING CURRENT PROJECT");

                // Read before SaveCurrentProject, because it decides which close message is sent.
                bool wasChanges = _DataService.CurrentProjectIsChanged();

                //$ Save previous column changes to edited item $$//
                SaveColumnDetails();

                _DataService.SaveCurrentProject();

                // The id is taken before ClearCurrentProject so RecordChangeMessage can carry it;
                // IsNew is true when the project was created rather than loaded.
                long ID = _DataService.GetCurrentProject().PROJECTID;
                _DataService.ClearCurrentProject();
                UpdateCommands();
                if (wasChanges)
                {
                    Messenger.Default.Send("CLOSE SAVED PROJECT WINDOW");
                }
                else
                {
                    Messenger.Default.Send("CLOSE PROJECT WINDOW");
                }

                Messenger.Default.Send(new RecordChangeMessage() { ID = ID, IsNew = (_OriginalID < 0), ScreenType = EClzScreenTypes.Planning });

            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while saving the document. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();

        }

        /// <summary>
        /// Enabled only with a loaded project that has no validation errors and no command running.
        /// </summary>
        internal bool CanSaveResearch()
        {
            if ((_DataService.GetCurrentProject() == null) ||
               (_DataService.GetCurrentProject().HasErrors) || (_CommandInProgress))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// verify true prompts before dropping changes. An existing project is cleared and its
        /// window closed with no save offer. A new project offers a save; if the user accepts, the
        /// window stays open with the project still current.
        /// </summary>
        internal void ExecuteCancelResearch(bool verify)
        {
            if (_CommandInProgress)
                return;

            try
            {
                _CommandInProgress = true;
                UpdateCommands();

                //check for unsaved changes based upon passed request
                if (_DataService.CurrentProjectIsChanged() && verify)
                {
                    // Answering No releases the guard and leaves everything as it was.
                    if (!_DialogService.ShowYesNoMessage($"Are you sure you want to cancel changes to this Project Record?",
                                                          "Cancel Requested", MessageBoxButtonDefault.No, Application.Current.MainWindow))
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;
                    }
                }

                LogUtil.Log("ResearchEditorViewModel {0}: Cancel Research.");

                //clear current message and send cancell message
                SaveColumnDetails();
                // Column layout is stored before the user notice, while the project is still
                // loaded.
                Messenger.Default.Send(new UserMessage() { Message = "Research editing cancelled by user." });

                bool saveRecord = false;

                if (_OriginalID < 0)
                {
                    string msg1 = "This new project will be lost unless you save it.   Save this project?";
                    if ((_DataService.GetCurrentProject() != null) &&
                    (_DataService.GetCurrentProject().ResearchObjectives.AddedItems.Count>0))
                    {
                        msg1 = "This new project (and related objectives you added) will be lost unless you save it.   Save this project?";
                    }
                    //caught during attempt to start new project but not save, or adding objectives on new source file initiation
                    if (_DialogService.ShowYesNoMessage(msg1,
                                                                 "Data Deletion Warning", MessageBoxButtonDefault.No))
                    {
                        saveRecord = true;
                    }
                    else
                    {
                        _DataService.DeleteCurrentProject(); //deletes recently created project
                    }
                }

                //enable for next command
                if (saveRecord)
                {
                    // Whether or not validation passes, this branch releases the guard and returns
                    // without closing the window.
                    if (CanSaveResearch())
                    {
                        Messenger.Default.Send("SAVING CURRENT PROJECT");
                        _DataService.SaveCurrentProject();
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

                // Reached for existing projects and for new ones the user chose not to save.
                _DataService.ClearCurrentProject();
                UpdateCommands();
                Messenger.Default.Send("CLOSE PROJECT WINDOW");

            }
            catch (Exception exc)
            {
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while closing the Research Editor. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// The verify argument plays no part; a loaded project and an idle editor are enough.
        /// </summary>
        internal bool CanCancelResearch(bool verify)
        {
            if (_CommandInProgress)
                return false;

            if (_DataService.GetCurrentProject() != null)
            {
                return true;
            }

            return false;
        }

        private bool CanFilterRecords(RowFilterArgs arg)
        {
            return true; 
        }

        /// <summary>
        /// Only while _FilterActive is set does each row's visibility come from its IsFilterMatch.
        /// The item must be a BaseListItemModel, or the cast throws InvalidCastException.
        /// </summary>
        public virtual void FilterRecords(RowFilterArgs args)
        {
            if (_FilterActive)
            {
                args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
            }
        }

        /// <summary>
        /// Requests a single-record report for the current project; with no project it releases the
        /// guard and returns.
        /// </summary>
        internal void ExecuteResearchReport()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                List<long> IDList = new List<long>();
                if (CurrentProjectId != null)
                {
                    IDList.Add((long)CurrentProjectId);
                }
                else
                {
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;
                }

                // ReportID is null with the project report template group, so the report handler
                // picks the template; filters and cached mode are off.
                Messenger.Default.Send(new RunReportMessage()
                {
                    ForceAllRecords = false,
                    RecordSelections = IDList.ToArray(),
                    ReportID = null,
                    EnableSelections = false,
                    ReportType = EReportTypes.Special,
                    ReportTemplateGroup = Constants.PROJECT_REPORTS_GROUP,
                    SpecialTemplateGroup = 0L,
                    ApplyFilter = false,
                    UseCachedMode = false
                });

            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while running research report. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        internal bool CanResearchReport()
        {
            return (!_CommandInProgress);
        }

        /// <summary>
        /// The int parameter plays no part. The message asks for an Excel export only, titled with
        /// the project's TITLE.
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
                    EditorContext = EEditorContext.Project,
                    ItemName = _DataService.GetCurrentProject().TITLE,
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

        private bool CanExportRecord(int param)
        {
            if (_CommandInProgress)
                return false;

            if (_DataService.GetCurrentProject() != null)
            {
                return true;
            }
            return false;
        }

        private bool CanChooseColumnns()
        {
            return !_CommandInProgress;
        }

        // choose which columns to display  or calculated fields for list.  
        // This is being handled from the view model.
        private void ExecuteChooseColumnsCmd()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                ColumnChooserView view = new ColumnChooserView();
                view.Owner = System.Windows.Application.Current.MainWindow;
                view.DataContext = this;

                ExtractColumnDetails();
                if (view.ShowDialog() == true)
                {
                    // update column setting view model collection
                    foreach (MainGridColumnSettings item in ColumnSettings)
                    {
                        item.Visible = item.IsChecked;
                    }
                    RaisePropertyChanged("ColumnSettings");
                    RefreshDisplay(true);
                }
                if (view != null) view.Close();

                //force resetting of autofilter row
                SelectedResearchObjective = null;
                //forces reset of view to show rows 
                RefreshChildItems();

            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while choosing columns. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Best fit needs at least one objective in the list.
        /// </summary>
        private bool CanBestFitColumns()
        {
            return (ObjectiveListItems != null) && ObjectiveListItems.Count > 0 && !_CommandInProgress;
        }
        private void ExecuteBestFitColumns()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // Asks the grid holding the objectives child list to fit all of its columns.
                Messenger.Default.Send(new BestFitColumnsMessage() { ListType = EListControlTypes.Grid, ChildListType = EChildListTabType.Objectives, BestFitAllColumns = true });
            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while setting best column fit. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();

        }

        /// <summary>
        /// Requires a selection; ExecuteDeleteItemCommand reads SelectedResearchObjective without
        /// checking it.
        /// </summary>
        private bool CanExecuteDeleteItem()
        {
            return (SelectedResearchObjective != null) && (!_CommandInProgress);
        }

        private void ExecuteDeleteItemCommand()
        {
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                //need to delete any non checked-in objectives (referred to as AddedItems in the view vm)
                var objectives = ProjectData.ResearchObjectives.AddedItems;
                foreach (RESEARCHOBJECTIVEVM ro in objectives)
                {
                    if (ro.RESEARCHOBJECTIVEID == SelectedResearchObjective.RESEARCHOBJECTIVEID)
                    {
                        _DataService.DeleteResearchObjective(SelectedResearchObjective.RESEARCHOBJECTIVEID);
                    }
                }

                // Removed from the collection in every case, whether or not it was a newly added
                // item.
                ProjectData.ResearchObjectives.Remove(SelectedResearchObjective);
            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while deleting item. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanExecuteEditItem()
        {
            return (SelectedResearchObjective != null) && (!_CommandInProgress);
        }

        /// <summary>
        /// Opens the objective editor by message, passing the selected id both as RecordID and as
        /// ResearchObjectiveID. The guard is released right after sending, so it blocks only while
        /// the message is being dispatched.
        /// </summary>
        private void ExecuteEditItemCommand()
        {

            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                //make call to open the single RO screen.  Editing action is open SingleROView (from main menu) in Editor mode 
                var roType = EListModelType.researchobj;
                var type = EOverlayScreenType.Objective;

                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = type,
                    RecordID = SelectedResearchObjective.RESEARCHOBJECTIVEID,
                    ProjectID = ProjectData.PROJECTID,
                    ParentProject = ProjectData,
                    ResearchObjectiveID = SelectedResearchObjective.RESEARCHOBJECTIVEID,
                    RecordType = (long)roType,
                    IsNewItem = false
                });

            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while editing. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanExecuteNewItem()
        {
            return (!_CommandInProgress);
        }

        /// <summary>
        /// Same request as editing but with no record ids and IsNewItem true, so the receiver
        /// creates the objective under this project.
        /// </summary>
        private void ExecuteNewItemCommand()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                //make call to open the single RO screen.  If item is new, must set isnew flag.
                var roType = EListModelType.researchobj;
                var type = EOverlayScreenType.Objective;

                Messenger.Default.Send(new EditRecordRequestMessage()
                {
                    RecordClass = type,
                    ProjectID = ProjectData.PROJECTID,
                    ParentProject = ProjectData,
                    RecordType = (long)roType,
                    IsNewItem = true
                });

            }
            catch (Exception exc)
            {
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                _DialogService.ShowExceptionMessage("An error occured while creating new item. ",
                                                    "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Merges DefaultColumns into the user layout. For example, defaults A (width 100), B
        /// (width 0), C (width 80) and custom A, B give A, C: B is dropped because its default
        /// width is 0, and C is appended. The result is renumbered, serialized into CustomColumns
        /// and loaded into _ColSettings.
        /// </summary>
        public void UpdateColumnSettings()
        {
            var defColSet = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;
            MainGridSettings actColSet;

            // if no custom columns exist, use the defaults
            if (string.IsNullOrEmpty(CustomColumns))
            {
                // Deserialized again instead of reusing defColSet, so columns added to or removed
                // from actColSet never change the list being enumerated below.
                actColSet = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;
            }
            else
            {
                actColSet = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
            }

            //When new columns added programatically, include in user columns list
            foreach (var defCol in defColSet.Columns)
            {
                // A width of 0 in the defaults marks a column as withdrawn; any other width marks
                // it as required in the user's list.
                if (defCol.Width > 0) //only add when default is visible
                {
                    bool hasCol = false;
                    foreach (var actCol in actColSet.Columns)
                    {
                        if (actCol.FieldName == defCol.FieldName)
                        {
                            hasCol = true;
                            break; //iterate to next column display item
                        }
                    }
                    if (!hasCol)
                    {
                        actColSet.AddColumn(defCol);
                    }
                }
                else // when removed from default, remove from custom as well
                {
                    foreach (var actCol in actColSet.Columns)
                    {
                        if (actCol.FieldName == defCol.FieldName)
                        {
                            // Removing from the List invalidates the running enumerator, so the
                            // loop breaks at once; at most one match per field name is removed.
                            actColSet.Columns.Remove(actCol);
                            break;
                        }
                    }
                }
            }

            // fix column ordering in case changes were made;
            actColSet.Columns = CheckPositions(actColSet.Columns);

            //CONVERT the settings to text, and add to the column settings object
            CustomColumns = Serializer.Serialize(actColSet);

            // Assigned to the field, with the change raised by hand right after.
            _ColSettings = new ObservableCollection<MainGridColumnSettings>(actColSet.Columns);

            RaisePropertiesChanged(new[] { "ColumnSettings" });
        }


        /// <summary>
        /// Example: PositionIndex 5 (visible), 2 (visible), -1 (visible), 3 (hidden) sort to -1, 2,
        /// 3, 5. Then -1 stays -1, 2 becomes 0, the hidden 3 keeps 3, and 5 becomes 1. The list is
        /// then re-sorted by ColumnID.
        /// </summary>
        private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings> columns)
        {
            //order by position index first
            List<MainGridColumnSettings> newCols = columns.OrderBy(x => x.PositionIndex).ToList();

            // ensure no positioning gaps exist if columns were deleted/hidden anywhere. 
            int i = 0;
            foreach (MainGridColumnSettings col in newCols)
            {
                // Only visible columns with a non-negative position are renumbered; hidden ones
                // and -1 entries keep their values.
                if (col.Visible && col.PositionIndex > -1)
                {
                    col.PositionIndex = i;
                    i += 1;
                }
            }
            //order by column id for efficiency in expander 
            newCols = newCols.OrderBy(x => x.ColumnID).ToList();
            return newCols;
        }

        /// <summary>
        /// Starts from the stored CustomColumns. If the grid view exists, the grid updates that
        /// list from its current on-screen layout. The result is serialized back only when
        /// non-empty, so an empty list never overwrites CustomColumns.
        /// </summary>
        private void ExtractColumnDetails()
        {
            MainGridSettings activeColSet = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;

            //now update the current settings.
            if (activeColSet == null)
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>();
                LogUtil.Log("Project Editor.ExtractColumnDetails:  activeColSet was null.");
            }
            else
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>(activeColSet.Columns);
                if (_ColSettings.Count == 0)
                {
                    LogUtil.Log("Project Editor.ExtractColumnDetails:  _ColSettings count = 0.", ELogPriority.Warning);
                }
            }

            if ((SupportedViews != null) && (SupportedViews.Count > 0) && (SupportedViews[0].View != null))
            {
                // The second argument tells the grid whether a primary external ID is set.
                _ColSettings = (SupportedViews[0].View as InfoGridView).UpdateColumnSettingsFromCurrent(_ColSettings, _DataService.GetPrimaryExternalID().HasValue);
                if (_ColSettings.Count == 0)
                {
                    LogUtil.Log("Project Editor.ExtractColumnDetails:  No columns in colSettings.", ELogPriority.Warning);
                    if (activeColSet != null)
                    {
                        LogUtil.Log($"Project Editor.ExtractColumnDetails:  activeColSet columns count: {activeColSet.Columns.Count.ToString()}.", ELogPriority.Warning);
                    }
                }
            }
            else
            {
                LogUtil.Log("Project Editor.ExtractColumnDetails:  SupportedViews not available to Update column settings from current.", ELogPriority.Warning);
            }

            if (_ColSettings != null && _ColSettings.Count > 0)
            {
                activeColSet = new MainGridSettings() { Columns = _ColSettings.ToList() };
                CustomColumns = Serializer.Serialize(activeColSet);
            }
        }

        /// <summary>
        /// With no project, nothing is saved. Otherwise the live layout is written into the project
        /// and passed to the data service under the planning objectives list key.
        /// </summary>
        private void SaveColumnDetails()
        {
            if (_DataService.GetCurrentProject() == null) return;

            ExtractColumnDetails();
            ProjectData.CustomObjectiveColumns = _CustomColumns;
            _DataService.SaveCustomColumnSettings(_DataService.GetCurrentProject().CustomObjectiveColumns, Constants.PLANNING_OBJECTIVES_LIST);
        }

        /// <summary>
        /// Clearing and re-applying the ItemsSource binding forces the child grid to rebuild its
        /// rows. ObjectiveItemsBinding must already be set by OpenProject.
        /// </summary>
        private void RefreshChildItems()
        {
            BindingOperations.ClearBinding((SupportedViews[0].View as InfoGridView).childInfoGrid, DataControlBase.ItemsSourceProperty);
            (SupportedViews[0].View as InfoGridView).childInfoGrid.SetBinding(DataControlBase.ItemsSourceProperty, ObjectiveItemsBinding);
        }

        /// <summary>
        /// Refreshes the list-related commands; ChooseColumnsCommand is refreshed only here.
        /// </summary>
        public void InvalidateCommands()
        {
            EditItemCommand.RaiseCanExecuteChanged();
            NewItemCommand.RaiseCanExecuteChanged();
            DeleteItemCommand.RaiseCanExecuteChanged();
            ChooseColumnsCommand.RaiseCanExecuteChanged();
        }
        /// <summary>
        /// Every grid action request becomes an edit. It calls ExecuteEditItemCommand directly, so
        /// only that method's _CommandInProgress check applies, not CanExecuteEditItem.
        /// </summary>
        private void OnActionRequest(object sender, EventParamArgs e)
        {
            ExecuteEditItemCommand();
        }

        /// <summary>
        /// Counterpart of the subscription in FinishDataSetup. It indexes SupportedViews[0], so it
        /// must run before "PROJECT CLOSING" empties the list.
        /// </summary>
        public void UnregisterEvents()
        {
            //unregister events 
           (SupportedViews[0].View as InfoGridView).GridActionRequested -= OnActionRequest;
        }

        public void Cleanup()
        {
            // Nulls every command property, so anything still holding these properties no longer
            // reaches the commands.
            SaveResearchCommand = null;
            CancelResearchEditCommand = null;
            ExportRecordCommand = null;
            RunReportCommand = null;
            EditItemCommand = null;
            NewItemCommand = null;
            DeleteItemCommand = null;
            ChooseColumnsCommand = null;
            BestFitColumnsCommand = null;

            if (_indexedListCollection != null)
            {
                foreach (ObservableCollection<IndexedNameListItem> itemList in _indexedListCollection)
                {
                    itemList.Clear();
                }
                _indexedListCollection.Clear();
            }
            // Goes through the setter, so bindings see the collection disappear.
            IndexedListCollection = null;

            LogUtil.Log($"ProjectEditorViewModel {_ProjectEditVMGuid.ToString()}: Done Cleanup.");
        }
    }

}
