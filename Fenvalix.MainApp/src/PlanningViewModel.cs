/*
 * Runs the planning screen that lists projects, research objectives and tasks. A selection in the
 * navigation tree decides which of the three kinds is shown. That choice then drives list reloads,
 * column headers, the default search field and which report template group is used. New, edit and
 * report requests are not handled here: they are broadcast as messages through the shared
 * messenger. Deletes go straight to the data service once the user confirms them. Cached counts of
 * projects and objectives gate the creation of objectives and tasks, and they are cleared when a
 * database opens or a project or objective is deleted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Threading.Tasks;

using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Bars;
using DevExpress.XtraPrinting;
using DevExpress.Xpf.Grid;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The generic argument fixes the row model for the grid list. Several overrides below cast
    /// selected objects to PlanningListItemModel or BaseListItemModel, so rows of any other type
    /// make those casts throw.
    /// </summary>
    public class PlanningViewModel : NavigatedViewModel<PlanningListItemModel>, INavigatedViewModel
    {
        /// <summary>
        /// Backing field for CheckedItems. It stays null until the getter first reads it.
        /// </summary>
        private IList<object> checkedItems;

        /// <summary>
        /// Holds which kind of planning record the list shows. The constructor starts it at
        /// PlanProject and ProcessViewNavigation changes it from the selected tree group. Column
        /// headers, report template groups, filter messages and the default search option are all
        /// chosen from it.
        /// </summary>
        public EListModelType ListModelType { get; set; }

        /// <summary>
        /// Cached number of project records, where null means unknown. AddNewItem fills it from the
        /// data service. It is cleared on "DB OPEN" and when a project is deleted, so the next add
        /// request counts again.
        /// </summary>
        int? _NumProjects;
        /// <summary>
        /// Cached number of research objectives, with the same null-means-unknown rule. It is
        /// cleared on "DB OPEN" and when a project or an objective is deleted.
        /// </summary>
        int? _NumObjectives;

        /// <summary>
        /// The getter creates an empty ObservableCollection on first read, so bindings never get
        /// null. Assigning null through the setter raises the change notice, and the next read then
        /// builds a fresh empty collection.
        /// </summary>
        public IList<object> CheckedItems
        {
            get
            {
                if (checkedItems == null)
                {
                    checkedItems = new ObservableCollection<object>();
                }

                return checkedItems;
            }
            set
            {
                checkedItems = value;
                RaisePropertyChanged("CheckedItems");
            }
        }

        private bool _sortChecklist;
        /// <summary>
        /// Bindable flag that raises its change notice on every assignment, even when the value
        /// does not change.
        /// </summary>
        public bool Sort_CheckList
        {
            get
            {
                return _sortChecklist;
            }
            set
            {
                _sortChecklist = value;
                RaisePropertyChanged("Sort_CheckList");
            }
        }

        /// <summary>
        /// Passes the services to the base, then sets the screen identity, navigation class and
        /// tree title. The list starts on projects with both counts unknown.
        /// </summary>
        public PlanningViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService)
            :
            base(dataService, dialogService, configService, mediaService, reportService)
        {
            _ThisViewDataType = EClzScreenTypes.Planning; 
            NavClass = ENavigation_Class.ncResearch; 
            NavTreeTitle = "Planning Tools";
            
            ListModelType = EListModelType.PlanProject;

            _NumObjectives = null;
            _NumProjects = null;
            // The hidden-items checkbox is visible from the start. SetupGridColumns only ever sets
            // this to true and never back to false.
            IsHiddenChkBoxVisible = true;
        }

        /// <summary>
        /// Adds nothing to the base behaviour. RefreshDataList calls it after every reload.
        /// </summary>
        public override void InvalidateCommands()
        {
            base.InvalidateCommands();
        }

        /// <summary>
        /// The base handles the message first, then this class reacts to its own message strings.
        /// Any other string falls through without effect.
        /// </summary>
        protected override void MsgMonitor(string msg)
        {
            base.MsgMonitor(msg);

            switch (msg)
            {
                // Any of the three planning refresh messages reloads the current list, whichever
                // kind is being shown.
                case "REFRESH THE PROJECTS LIST":
                case "REFRESH THE OBJECTIVES LIST":
                case "REFRESH THE TASKS LIST":
                    {
                        RefreshDisplay(false);
                    }
                    break;
                case "APPLICATION CLOSING":
                    {
                        _DataService.ShutDownResearchLibs();
                    }
                    break;
                // A newly opened database may hold different records, so both counts are made
                // unknown and the next add request counts them again.
                case "DB OPEN":
                    {
                        _NumObjectives = null;
                        _NumProjects = null;
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Order matters here. Index 0 must be the grid view and index 1 the composite view,
        /// because SetContextMenuItems and SetupGridColumns cast SupportedViews[0] and
        /// SupportedViews[1] to those types.
        /// </summary>
        protected override void SetupSupportedViews()
        {
            SupportedViews.Add(new ViewVM { View = new MainGridView(), ViewDisplay = "ProjectGridView", ViewType = typeof(MainGridView), ViewModelType = typeof(PlanningViewModel) });
            SupportedViews.Add(new ViewVM { View = new CompositeView(), ViewDisplay = "ProjectCompositeView", ViewType = typeof(CompositeView), ViewModelType = typeof(PlanningViewModel) });
        }

        /// <summary>
        /// Adding is allowed only when a tree group is selected and the list is a grid or a tree.
        /// Any other list control type disables the command.
        /// </summary>
        protected override bool CanExecuteNewItem()
        {
            bool bExec = false;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid: if (_SelectedTreeItem != null) bExec = true; break;
                case EListControlTypes.Tree: if (_SelectedTreeItem != null) bExec = true; break;
                default: break;
            }
            return bExec;
        }

        /// <summary>
        /// Maps the selected tree group ID to ListModelType before the base navigation runs, so
        /// everything the base does afterwards sees the new kind. An unknown group ID keeps the
        /// previous kind. _SelectedTreeItem must not be null here.
        /// </summary>
        protected override void ProcessViewNavigation()
        {
            switch (_SelectedTreeItem.ItemID)
            {
                case Constants.PROJECTS_GROUP: //Planning projects
                    ListModelType = EListModelType.PlanProject;
                    break;
                case Constants.RESEARCH_OBJECTIVES_GROUP: //Research Objectives
                    ListModelType = EListModelType.researchobj;
                    break;
                case Constants.RESEARCH_TASKS_GROUP: //Research Tasks
                    ListModelType = EListModelType.PlanTask;
                    break;
                default:
                    break;
            }

            base.ProcessViewNavigation();
        }

        /// <summary>
        /// Collects the IDs of the selected rows and asks for a table report through a
        /// RunReportMessage, with the current filter state attached.
        /// </summary>
        protected override void RunReportItem()
        {
            List<long> raiseIDs = new List<long>();

            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    // In the grid, the template group comes from ListModelType. If ListModelType
                    // is none of the three planning kinds, IDs are collected but no message is
                    // sent.
                    if (SelectedGridItems != null)
                    {
                        foreach (object o in SelectedGridItems)
                        {
                            // Every selected object must be a BaseListItemModel, or the cast
                            // throws.
                            raiseIDs.Add(((BaseListItemModel)o).ID);
                        }
                        switch (ListModelType)
                        {
                            case EListModelType.PlanProject:
                                Messenger.Default.Send(new RunReportMessage { ForceAllRecords = false, RecordSelections = raiseIDs.ToArray(), ReportID = null, EnableSelections = true, ReportType = EReportTypes.Table, ReportTemplateGroup = Constants.PROJECT_REPORTS_GROUP, ApplyFilter = _FilterActive });
                                break;
                            case EListModelType.researchobj:
                                Messenger.Default.Send(new RunReportMessage { ForceAllRecords = false, RecordSelections = raiseIDs.ToArray(), ReportID = null, EnableSelections = true, ReportType = EReportTypes.Table, ReportTemplateGroup = Constants.OBJECTIVE_REPORTS_GROUP, ApplyFilter = _FilterActive });
                                break;
                            case EListModelType.PlanTask:
                                Messenger.Default.Send(new RunReportMessage { ForceAllRecords = false, RecordSelections = raiseIDs.ToArray(), ReportID = null, EnableSelections = true, ReportType = EReportTypes.Table, ReportTemplateGroup = Constants.TASK_REPORTS_GROUP, ApplyFilter = _FilterActive });
                                break;
                        }
                    }
                    break;
                case EListControlTypes.Tree:
                    {
                        // In the tree, the first selected item alone decides the template group.
                        // For example, if the first item is a document, the INFOREC group is used
                        // even when later items are tasks. The none, srchresult and CheckList
                        // kinds leave the group at 0.
                        if (SelectedCompItems != null)
                        {
                            EListModelType type = (EListModelType)((BaseListItemModel)SelectedCompItems[0]).ModelType;
                            long templateGroup = 0;
                            int level = 0;

                            switch (type)
                            {
                                case EListModelType.repos:
                                    templateGroup = Constants.REPOS_REPORTS_GROUP;
                                    break;
                                case EListModelType.source:
                                    templateGroup = Constants.SOURCE_REPORTS_GROUP;
                                    break;
                                case EListModelType.document:
                                    templateGroup = Constants.INFOREC_REPORTS_GROUP;
                                    break;
                                case EListModelType.subject:
                                    templateGroup = Constants.SUBJECT_REPORTS_GROUP;
                                    break;
                                case EListModelType.PlanProject:
                                    templateGroup = Constants.PROJECT_REPORTS_GROUP;
                                    break;
                                case EListModelType.researchobj:
                                    templateGroup = Constants.OBJECTIVE_REPORTS_GROUP;
                                    break;
                                case EListModelType.PlanTask:
                                    templateGroup = Constants.TASK_REPORTS_GROUP;
                                    break;
                                case EListModelType.none:
                                case EListModelType.srchresult:
                                case EListModelType.CheckList:
                                    break;
                            }

                            // Gathers every selected ID in selection order for RecordSelections.
                            foreach (object o in SelectedCompItems)
                            {
                                raiseIDs.Add(((BaseListItemModel)o).ID);
                                level = Math.Max(((BaseListItemModel)o).Level, level);
                            }

                            // The message is sent even when templateGroup is still 0.
                            Messenger.Default.Send(new RunReportMessage { ForceAllRecords = false, RecordSelections = raiseIDs.ToArray(), ReportID = null, EnableSelections = true, ReportType = EReportTypes.Table, ReportTemplateGroup = templateGroup, ApplyFilter = _FilterActive }); 
                        }
                    }
                    break;
                default:
                    break;
                    
            }
        }

        /// <summary>
        /// Tells listeners whether a filter is active, tagged with the report group of the current
        /// kind. Any other kind sends nothing.
        /// </summary>
        protected override void SendFilterActivityMessage(bool filterActive)
        {
            switch (ListModelType)
            {
                case EListModelType.PlanProject:
                    Messenger.Default.Send(new FilterActivityMessage { FilterActive = filterActive, ReportTemplateGroupCode = Constants.PROJECT_REPORTS_GROUP, SpecialTemplateGroup = 0}); 
                    break;
                case EListModelType.researchobj:
                    Messenger.Default.Send(new FilterActivityMessage { FilterActive = filterActive, ReportTemplateGroupCode = Constants.OBJECTIVE_REPORTS_GROUP, SpecialTemplateGroup = 0 }); 
                    break;
                case EListModelType.PlanTask:
                    Messenger.Default.Send(new FilterActivityMessage { FilterActive = filterActive, ReportTemplateGroupCode = Constants.TASK_REPORTS_GROUP, SpecialTemplateGroup = 0 }); 
                    break;

            }
        }

        /// <summary>
        /// The grid view gets a short WPF menu, and ContextMenuItems is rebuilt from scratch on
        /// every call. The composite view gets only the short WPF menu. Entries with IsSeparator
        /// set to true act as dividers.
        /// </summary>
        protected override void SetContextMenuItems()
        {
            if (SupportedViews.Count > 0)
            {
                // The cast throws if index 0 holds anything other than a MainGridView.
                // SetupSupportedViews guarantees that order.
                MainGridView view = (MainGridView)SupportedViews[0].View;
                view.ContextMenu = GetCtrlContextMenuItems();

                ContextMenuItems = new List<ContextMenuItem>();
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Edit Item", Command = EditItemCommand, Gesture = "Ctrl+E", GestureKey = Key.E, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Delete Item(s)", Command = DeleteItemCommand, Gesture = "Delete", GestureKey = Key.Delete, GestureModifiers = ModifierKeys.None, IsSeparator = false, IsCheckable = false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable=false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Generate Report", Command = RunReportCommand, Gesture = "Ctrl+R", GestureKey = Key.R, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export All Items to Excel", Command = RunAllExcelCommand, Gesture = "Ctrl+A", GestureKey = Key.A, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Export Selected Item(s) to Excel", Command = RunSelectedExcelCommand, Gesture = "Ctrl+S", GestureKey = Key.S, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Open Media Explorer", AltCaption = "Open Media Explorer", Command = MediaUseViewerCommand, IsSeparator = false, IsCheckable = false, Gesture = "Ctrl+U", GestureKey = Key.U, GestureModifiers = ModifierKeys.Control });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "", Command = null, IsSeparator = true, IsCheckable=false });
                // These two checkable entries take their captions from base fields and bind their
                // check state by property name: ShowToolBar and ShowGroupBy.
                ContextMenuItems.Add(new ContextMenuItem() { Caption = _toolBarCaption, AltCaption = _toolBarAltCaption, Command = ShowToolbarCommand, IsSeparator = false, IsCheckable=true, CheckProperty="ShowToolBar" });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = _groupByCaption, AltCaption = _groupByAltCaption, Command = ShowGroupByCommand, IsSeparator = false, IsCheckable=true, CheckProperty="ShowGroupBy" });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Choose Columns to display", Command = ChooseColumnsCommand, Gesture = "Ctrl+L", GestureKey = Key.L, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
                ContextMenuItems.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All columns", Command = BestFitColumnsCommand, Gesture = "Ctrl+F", GestureKey = Key.F, GestureModifiers = ModifierKeys.Control, IsSeparator = false, IsCheckable = false });
            }

            if (SupportedViews.Count > 1)
            {
                CompositeView view = (CompositeView)SupportedViews[1].View;
                view.ContextMenu = GetCtrlContextMenuItems();
            }
        }

        /// <summary>
        /// Builds a new ContextMenu on each call, so the grid and composite views never share one
        /// menu object.
        /// </summary>
        public ContextMenu GetCtrlContextMenuItems()
        {
            var ctrlMenu = new ContextMenu();
            ctrlMenu.Items.Add(new MenuItem { Header = "Open Media Explorer", Command = this.MediaUseViewerCommand });
            ctrlMenu.Items.Add(new MenuItem { Header = "Choose Columns to display", Command = this.ChooseColumnsCommand });
            ctrlMenu.Items.Add(new MenuItem { Header = "Apply Best Fit - All columns", Command = this.BestFitColumnsCommand });
            return ctrlMenu;
        }

        /// <summary>
        /// The grid rows come from the data service's planning list.
        /// </summary>
        protected override ObservableCollection<PlanningListItemModel> GetGridList()
        {
            return _DataService.GetPlanningListItems();
        }

        /// <summary>
        /// Asks the data service to reload, scoped to the current list control type and the
        /// selected tree group. Commands are then re-evaluated, since what they can act on may have
        /// changed. _SelectedTreeItem must not be null.
        /// </summary>
        protected override void RefreshDataList()
        {
            _DataService.RefreshPlanningList(_CurrentListType, _SelectedTreeItem.ItemID);
            InvalidateCommands();
        }

        /// <summary>
        /// Checks that parent records exist, works out parent IDs from the current selection, and
        /// sends a new-record request with a null RecordID and IsNewItem set to true.
        /// </summary>
        protected override void AddNewItem()
        {
            EListModelType newItemType = EListModelType.none;
            EOverlayScreenType screenType = EOverlayScreenType.Project;
            int count = GridItemsSet.Count;
            String rMessage = String.Empty;
            long? raiseProjectID;
            long? raiseObjectiveID;
            long? raiseTaskID;

            // An unknown tree group skips all checks and sends a request with record type none and
            // the project screen.
            switch (_SelectedTreeItem.ItemID)
            {
                case Constants.PROJECTS_GROUP: //Project
                    newItemType = EListModelType.PlanProject;
                    screenType = EOverlayScreenType.Project;
                    break;
                case Constants.RESEARCH_OBJECTIVES_GROUP: //Objective
                    // The count is queried again when it is null or zero, so a cached zero never
                    // blocks the user once a project exists. A cached positive count is trusted.
                    // For example, a first attempt with no projects counts 0 and warns; after a
                    // project is added, the next attempt counts again and gets 1.
                    if (_NumProjects == null || _NumProjects == 0)
                    {
                        _NumProjects = _DataService.GetPlanningListCount(Constants.PROJECTS_GROUP);
                    }
                    if (_NumProjects == 0)
                    {
                        rMessage = "A project must exist before adding an objective or task."; 
                    }
                    newItemType = EListModelType.researchobj;
                    screenType = EOverlayScreenType.Objective;
                    break;
                case Constants.RESEARCH_TASKS_GROUP: //Task
                    if (_NumProjects == null || _NumProjects == 0)
                    {
                        _NumProjects = _DataService.GetPlanningListCount(Constants.PROJECTS_GROUP);
                    }
                    if (_NumObjectives == null || _NumObjectives == 0)
                    {
                        _NumObjectives = _DataService.GetPlanningListCount(Constants.RESEARCH_OBJECTIVES_GROUP);
                    }

                    // A task needs both a project and an objective. If either count is zero, the
                    // warning is shown.
                    if (_NumProjects == 0 || _NumObjectives == 0)
                    {
                        rMessage = "A project and an objective must both exist before adding a task."; 
                    }
                    newItemType = EListModelType.PlanTask;
                    screenType = EOverlayScreenType.Task;
                    break;
            }

            // On a failed check, a warning is shown, _EditorInUse is cleared so another editor
            // request can start, and nothing is sent.
            if (!String.IsNullOrEmpty(rMessage))
            {
                _DialogService.ShowWarningMessage(rMessage, "New Item Request Failed");
                _EditorInUse = false;
                return;
            }

            raiseProjectID = null; 
            raiseObjectiveID = null;
            raiseTaskID = null;
            // The parent IDs come from the current selection so the editor can prefill them. With
            // no selection, they all stay null.
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItem != null)
                    {
                        raiseProjectID = SelectedGridItem.PROJECTID;
                        raiseObjectiveID = SelectedGridItem.RESEARCHOBJECTIVEID;
                        // The grid row's SOURCEID is passed on as the task ID, in the message's
                        // SourceID field.
                        raiseTaskID = SelectedGridItem.SOURCEID;
                    }

                    break;
                case EListControlTypes.Tree:
                    // The exact type is compared, so document or subject rows in the composite
                    // tree supply no parent IDs.
                    if (SelectedCompItem != null && SelectedCompItem.GetType() == typeof(PlanningListItemModel))
                    { 
                        PlanningListItemModel selItem = SelectedCompItem as PlanningListItemModel;

                        // A selected project gives its own ID as the project. A selected objective
                        // gives its project and itself. A selected task gives its project, its
                        // objective and its SOURCEID. For example, selecting objective 42 under
                        // project 7 yields ProjectID 7 and ResearchObjectiveID 42.
                        switch ((EListModelType)selItem.ModelType)
                        {
                            case EListModelType.PlanProject:
                                raiseProjectID = selItem.ID;
                                raiseObjectiveID = null;
                                break;
                            case EListModelType.researchobj:
                                raiseProjectID = selItem.PROJECTID;
                                raiseObjectiveID = selItem.ID;
                                break;
                            case EListModelType.PlanTask:
                                raiseProjectID = selItem.PROJECTID;
                                raiseObjectiveID = selItem.RESEARCHOBJECTIVEID;
                                raiseTaskID = selItem.SOURCEID;
                                break;
                        }
                    }
                    break;
            }

            Messenger.Default.Send(new EditRecordRequestMessage { RecordClass = screenType, RecordID = null, ProjectID = raiseProjectID, SourceID = raiseTaskID, ResearchObjectiveID = raiseObjectiveID, RecordType = (long)newItemType, IsNewItem = true }); 
        }


        /// <summary>
        /// Opens the editor for the selected record by sending an EditRecordRequestMessage with
        /// IsNewItem set to false.
        /// </summary>
        protected override void EditExistingItem()
        {
            EOverlayScreenType eType;

            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItem != null)
                    { 
                        // In the grid, the screen type comes from the selected tree group, not
                        // from the row's own model type. An unknown group returns without sending
                        // anything.
                        switch (_SelectedTreeItem.ItemID)
                        {
                            case Constants.PROJECTS_GROUP: //Project
                                eType = EOverlayScreenType.Project;
                                break;
                            case Constants.RESEARCH_OBJECTIVES_GROUP: //Objective
                                eType = EOverlayScreenType.Objective;
                                break;
                            case Constants.RESEARCH_TASKS_GROUP: //Task
                                eType = EOverlayScreenType.Task;
                                break;
                            default:
                                return;

                        }

                        Messenger.Default.Send(new EditRecordRequestMessage { RecordClass = eType, RecordID = SelectedGridItem.ID, ProjectID = SelectedGridItem.PROJECTID, ResearchObjectiveID = SelectedGridItem.RESEARCHOBJECTIVEID, RecordType = SelectedGridItem.ModelType, IsNewItem = false }); 
                    }
                    break;
                case EListControlTypes.Tree:
                    if (SelectedCompItem != null)
                    {
                        if (SelectedCompItem.GetType() == typeof(PlanningListItemModel))
                        {
                            // Starts from Project so that eType is always assigned, even when the
                            // model type is none of the three planning kinds.
                            eType = EOverlayScreenType.Project; 
                            switch ((EListModelType)((PlanningListItemModel)SelectedCompItem).ModelType)
                            {
                                case EListModelType.PlanProject: eType = EOverlayScreenType.Project; break;
                                case EListModelType.researchobj: eType = EOverlayScreenType.Objective; break;
                                case EListModelType.PlanTask: eType = EOverlayScreenType.Task; break;
                            }
                            Messenger.Default.Send(new EditRecordRequestMessage { RecordClass = eType, RecordID = SelectedCompItem.ID, ProjectID = ((PlanningListItemModel)SelectedCompItem).PROJECTID, ResearchObjectiveID = ((PlanningListItemModel)SelectedCompItem).RESEARCHOBJECTIVEID, RecordType = SelectedCompItem.ModelType, IsNewItem = false }); 
                        }
                        else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
                        {
                            // Document rows pass their template code as the record type, and
                            // subject rows pass their subject type. Neither sends parent IDs.
                            Messenger.Default.Send(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Document, RecordID = SelectedCompItem.ID, RecordType = ((DocListItemModel)SelectedCompItem).TEMPLATECODE, IsNewItem = false }); 
                        }
                        else if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
                        {
                            Messenger.Default.Send(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Subject, RecordID = SelectedCompItem.ID, RecordType = ((SubjListItemModel)SelectedCompItem).SUBJECTTYPE, IsNewItem = false }); 
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Deletes one item after the user confirms. totalCount is the size of the whole batch,
        /// which decides which dialog is shown. A null item, or one that is not a
        /// PlanningListItemModel, is ignored.
        /// </summary>
        protected override void DeleteItem(Object item, int totalCount)
        {
            string rMessage = "";
            bool perform = false;

            if (item == null)
            {
                return;
            }

            PlanningListItemModel raiseItem = null;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid: raiseItem = item as PlanningListItemModel; break;
                case EListControlTypes.Tree: raiseItem = item as PlanningListItemModel; break;
            }
            if (raiseItem == null) { return; }

            // The counts are cleared before the user answers, so even a declined delete makes the
            // next add count again. Deleting a project clears both counts, deleting an objective
            // clears only the objective count, and deleting a task leaves both counts alone.
            switch ((EListModelType)raiseItem.ModelType)
            {
                case EListModelType.PlanProject:
                    rMessage = "Are you sure you want to delete this project?";
                    _NumProjects = null;
                    _NumObjectives = null;
                    break;
                case EListModelType.researchobj:
                    rMessage = "Are you sure you want to delete this research objective?";
                    _NumObjectives = null;
                    break;
                case EListModelType.PlanTask:
                    rMessage = "Are you sure you want to delete this research task?";
                    break;
                case EListModelType.srchresult:
                    rMessage = "Are you sure you want to delete this search result?";
                    break;
                default:
                    break;
            }

            // When deleting several items, the dialog also offers a checkbox. Its text is set on
            // msgCheckBoxData, a field from the base class, before each prompt.
            if (totalCount > 1)
            {
                msgCheckBoxData.CheckBoxText = "Use same answer for all other remaining items to be deleted";
                if (_DialogService.ShowYesNoChkBoxMessage(rMessage, "Warning Message", msgCheckBoxData))
                {
                    perform = true;
                }
            }
            else
            {
                // A single delete uses a plain Yes/No prompt with the second button as the
                // default.
                if (_DialogService.ShowYesNoMessage(rMessage, "Warning Message", MessageBoxButtonDefault.Button2))
                {
                    perform = true;
                }
            }

            if (perform == true)
            {
                // The same data service call is made for every model type, including objectives,
                // tasks and search results.
                _DataService.DeleteProject(raiseItem);
            }
        }

        public override void DisplayOverviewGroup()
        {
        }

        /// <summary>
        /// After the base sets up the columns, the hidden-items checkbox is made visible if the
        /// HIDDEN column is visible in either the grid settings or the tree settings. The current
        /// ShowHidden value is then broadcast with no child list type.
        /// </summary>
        protected override void SetupGridColumns()
        {
            base.SetupGridColumns();
            if (SupportedViews.Count > 0)
            { 
                if ((MainGridView)SupportedViews[0].View != null)
                {
                    // Stops at the first visible HIDDEN column. A HIDDEN column that is not
                    // visible leaves the flag as it was.
                    foreach (MainGridColumnSettings oCol in _GridColSettings)
                    {
                        if (oCol.MappingName == "HIDDEN")
                        {
                            if (oCol.Visible == true)
                            {
                                this.IsHiddenChkBoxVisible = true;
                                break;
                            }
                        }
                    }
                }

                //Show Hidden visible for the tree list control as well
                if (SupportedViews.Count > 1)
                {
                    if ((CompositeView)SupportedViews[1].View != null)
                    {
                        foreach (MainGridColumnSettings oCol in _TreeColSettings)
                        {
                            if (oCol.MappingName == "HIDDEN")
                            {
                                if (oCol.Visible == true)
                                {
                                    this.IsHiddenChkBoxVisible = true;
                                    break;
                                }
                            }
                        }
                    }
                }
            }

            Messenger.Default.Send(new SetShowHiddenMessage { ChildListType = EChildListTabType.None, ShowHidden = this.ShowHidden }); 
        }

        /// <summary>
        /// Runs the base filter first, then hides any row whose HIDDEN cell reads "true", ignoring
        /// case, while ShowHidden is off. For example, "True" hides the row but "1" does not. If
        /// the cell value is null, the base filter's decision stands.
        /// </summary>
        public override void FilterRecords(RowFilterArgs args)
        {
            base.FilterRecords(args);
            object oVal = GetCellValue(args.Item, "HIDDEN");
            if (oVal != null)
            {
                if (ShowHidden == false)
                {
                    if (string.Equals(oVal.ToString(), "true", StringComparison.OrdinalIgnoreCase))
                    {
                        args.Visible = false;
                    }
                }
            }
        }

        /// <summary>
        /// Searches GridItemsSet in order for the first row with the same ID and returns its index,
        /// or -1 if there is none. o must be a PlanningListItemModel, or the cast throws.
        /// </summary>
        public override int GetListIndex(object o)
        {
            for (int i=0; i<GridItemsSet.Count; i++)
            {
                if (((BaseListItemModel)GridItemsSet[i]).ID == ((BaseListItemModel)((PlanningListItemModel)o)).ID)
                {
                    return i;
                }
            }
            return -1;
        }


        /// <summary>
        /// Turns the configured default search field for the current kind into a column mapping
        /// name, then stores the index of the matching search option in DefaultOptionID.
        /// </summary>
        protected override void SetupDefaultOptionID()
        {
            string sOption = string.Empty;
            switch (ListModelType)
            {
                case EListModelType.PlanProject:
                    // Upper-casing makes the switch match regardless of case. Known names are
                    // replaced with mapping names, and any other option is used as its upper-cased
                    // text. The final comparison below also ignores case.
                    sOption = _ConfigService.GetOptions().ProjectSearchDefault.ToString().ToUpper();
                    switch (sOption)
                    {
                        case "PROJECTTITLE": sOption = "ProjectTitle"; break;
                        default:
                            break;
                    }
                    break;
                case EListModelType.researchobj:
                    sOption = _ConfigService.GetOptions().ObjectiveSearchDefault.ToString().ToUpper();
                    switch (sOption)
                    {
                        // Example: an objective default whose text upper-cases to "OBJECTIVEID"
                        // becomes "RESEARCHOBJECTIVEID", which is then matched against each
                        // option's MappingName, ignoring case.
                        case "OBJECTIVEID": sOption = "RESEARCHOBJECTIVEID"; break;
                        case "RESEARCHOBJECTIVETITLE": sOption = "ObjectiveTitle"; break;
                        default:
                            break;
                    }
                    break;
                case EListModelType.PlanTask:
                    sOption = _ConfigService.GetOptions().TaskSearchDefault.ToString().ToUpper();
                    switch (sOption)
                    {
                        case "TASKTITLE": sOption = "TaskTitle"; break;
                        default:
                            break;
                    }
                    break;
                default:
                    break;
            }

            // The first matching option wins. A null or empty option list, or no match at all,
            // falls through to index 0.
            if (_OptionItemList != null)
            {
                if (_OptionItemList.Count > 0)
                {
                    for (int i = 0; i < _OptionItemList.Count; i++)
                    {
                        if (string.Compare(_OptionItemList[i].MappingName, sOption, StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            DefaultOptionID = i;
                            return;
                        }
                    }
                }
            }
            DefaultOptionID = 0;
        }

        /// <summary>
        /// Returns -1 for null, and otherwise the ID of the planning row.
        /// </summary>
        protected override long GetIDNumber(object o)
        {
            if (o==null)
            {
                return -1;
            }
            return (o as PlanningListItemModel).ID;
        }

        /// <summary>
        /// Builds the default column layout for the composite tree. The first three columns,
        /// COLUMN0 to COLUMN2, carry two-line headers: the kind of row at the top level, and in
        /// parentheses the child rows shown beneath it. The remaining columns are the same for
        /// every kind.
        /// </summary>
        protected override MainGridSettings GetDefaultCompositeColumnSettings()
        {
            List<MainGridColumnSettings> gridCols = new List<MainGridColumnSettings>();
            List<GridSortSettings> gridSorts = new List<GridSortSettings>();

            MainGridSettings newSet = new MainGridSettings() { Columns = gridCols, SortDescriptions = gridSorts };

            // The selected tree item ID is only written to the console; the layout depends on
            // ListModelType.
            long TreeInfoTypeID = _SelectedTreeItem.ItemID;
            Console.WriteLine(string.Format("Selected Tree Item InfoTypeCode: {0}", TreeInfoTypeID));

            String headerA00 = "";
            switch (ListModelType)
            {
                // Example: when viewing objectives, the COLUMN0 header reads "Research Objective
                // ID" over "(Task ID)". A kind other than the three planning kinds gets empty
                // headers, but the columns are still added.
                case EListModelType.PlanProject: headerA00 = "Project ID" + Environment.NewLine + "(Objective/Tasks)"; break;
                case EListModelType.researchobj: headerA00 = "Research Objective ID" + Environment.NewLine + "(Task ID)"; break;
                case EListModelType.PlanTask: headerA00 = "Task ID" + Environment.NewLine + "(Search Result)"; break;
                default:
                    break;
            }


            gridCols.Add(new MainGridColumnSettings() { HeaderText = headerA00, FieldName = "COLUMN0", Width = 115, TextAlignment = System.Windows.TextAlignment.Left, TextTrimming=System.Windows.TextTrimming.CharacterEllipsis, ToolPanelConditionType=(int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true });

            String headerA01 = "";
            switch (ListModelType)
            {
                case EListModelType.PlanProject: headerA01 = "Project Title" + Environment.NewLine + "(Objective/Task/Results)"; break;
                case EListModelType.researchobj: headerA01 = "Objective Title" + Environment.NewLine + "(Task/Results)"; break;
                case EListModelType.PlanTask: headerA01 = "Task Title" + Environment.NewLine + "(Search Results)"; break;
                default:
                    break;
            }

            gridCols.Add(new MainGridColumnSettings() { HeaderText = headerA01, FieldName = "COLUMN1", Width = 175, TextAlignment = System.Windows.TextAlignment.Left, TextTrimming = System.Windows.TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true });

            String headerA02 = "";
            switch (ListModelType)
            {
                case EListModelType.PlanProject: headerA02 = "Description" + Environment.NewLine + "(Objective)"; break;
                case EListModelType.researchobj: headerA02 = "Objective" + Environment.NewLine + "(Description)"; break;
                case EListModelType.PlanTask: headerA02 = "Description"; break;
                default:
                    break;
            }
             gridCols.Add(new MainGridColumnSettings() { HeaderText = headerA02, FieldName = "COLUMN2", Width = 300, TextAlignment = System.Windows.TextAlignment.Left, TextTrimming = System.Windows.TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true });

            switch (ListModelType)
            {
                case EListModelType.PlanProject:
                case EListModelType.researchobj:
                case EListModelType.PlanTask:
                    // The alternate ID column is added only for the three planning kinds, hidden
                    // by default, and sorted with the numeric-string comparer. Search results get
                    // no such column.
                    gridCols.Add(new MainGridColumnSettings() { HeaderText = "Alternate ID", FieldName = "ALTERNATEID", Width = 130, TextAlignment = System.Windows.TextAlignment.Left, TextTrimming = System.Windows.TextTrimming.CharacterEllipsis, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.NumericString, Visible = false });
                    break;
                case EListModelType.srchresult:
                    break;
                default:
                    break;
            }

            // Priority and User Rating use the checkbox control type, are read-only and can be
            // sorted.
            gridCols.Add(new MainGridColumnSettings() { HeaderText = "Priority", FieldName = "PRIORITYRATING", Width = 100, TextAlignment = System.Windows.TextAlignment.Center, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.Normal, Visible = true, CtrlType = EInfoControlType.Checkbox, AllowEditing = false, AllowSorting = true, ColumnID = 11 , PositionIndex = 6, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
            gridCols.Add(new MainGridColumnSettings() { HeaderText = "Completed", FieldName = "COMPLETED", Width = 100, TextAlignment = System.Windows.TextAlignment.Center, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true });
            // The HIDDEN column is hidden by default. SetupGridColumns checks this column's
            // Visible setting to show the hidden-items checkbox, and FilterRecords reads its cell
            // values.
            gridCols.Add(new MainGridColumnSettings() { HeaderText = "Hidden", FieldName = "HIDDEN", Width = 80, TextAlignment = System.Windows.TextAlignment.Center, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = false });
            gridCols.Add(new MainGridColumnSettings() { HeaderText = "Status Notes", FieldName = "STATUSNOTE", Width = 200, TextAlignment = System.Windows.TextAlignment.Left, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true });
            gridCols.Add(new MainGridColumnSettings() { HeaderText = "User Rating", FieldName = "USERRATING", Width = 100, TextAlignment = System.Windows.TextAlignment.Center, ToolPanelConditionType = (int)EToolPanelConditionTypes.Numeric, SortComparerType = (int)ESortComparerType.Normal, Visible = true, CtrlType = EInfoControlType.Checkbox, AllowEditing = false, AllowSorting = true, ColumnID = 11, PositionIndex = 6, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left });
            gridCols.Add(new MainGridColumnSettings() { HeaderText = "Comments", FieldName = "COMMENTS", Width = 100, TextAlignment = System.Windows.TextAlignment.Left, ToolPanelConditionType = (int)EToolPanelConditionTypes.String, SortComparerType = (int)ESortComparerType.Normal, Visible = true });

            // The columns appear in the order they were added.
            return newSet;
        }
    }

}
