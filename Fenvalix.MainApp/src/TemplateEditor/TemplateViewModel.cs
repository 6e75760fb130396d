/*
 * Runs the template editor panel. It builds a navigation tree of template groups and templates
 * from the data service, tracks the selected node, and switches the edit panel between a blank
 * view, a group editor and a template editor. Selecting another node, adding, duplicating or
 * closing first goes through CloseActiveEdit, which offers to save or discard the current edit. A
 * newly added node is held in _pendingItem until a save gives it a database code, or a cancel
 * removes it from the tree. Column-set commands merge stored grid settings with the defaults for a
 * navigation class and let the user edit them. Messenger messages announce selection and template
 * changes, and the class answers application-closing and shutdown-confirmation requests.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Input;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Mvvm.UI;
using DevExpress.XtraReports.UI;
using DevExpress.Xpf.Gantt;
using DevExpress.Xpf.PivotGrid;
using DevExpress.XtraPrinting;
using DevExpress.Mvvm.UI.Interactivity;

using Fenvalix.Models;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using DevExpress.Xpf.Dialogs;
using System.IO.Compression;
using Fenvalix.ReportService;
using DevExpress.Xpf.Printing;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Both editor entries in TemplateViews name this class as their view model type. The group and
    /// template edit views therefore work with the TemplateGroup and Template properties, the
    /// lookup lists and the commands declared here.
    /// </summary>
    public class TemplateViewModel : FenvalixPanelViewModel
    {
        #region (Data Layer)

        /// <summary>
        /// A tree node added by AddNewModelToTree that has not been saved yet. While it is set,
        /// CloseActiveEdit treats the editor as dirty. ExecuteSaveEdits copies the new code and
        /// caption into it and then clears it. ExecuteCancelEdits removes it from its parent's
        /// SubGroups.
        /// </summary>
        private NavTreeViewModel _pendingItem;

        protected IDataService _DataService;
        protected IFenvalixDialogService _DialogService;
        protected IConfigService _ConfigService;
        protected IMediaService _MediaService;
        protected IReportService _ReportService;
        private TEMPLATEGROUPVM _templateGroup;
        private TEMPLATEVM _template;
        private Guid _guid;
        /// <summary>
        /// When set, the next selection change to a different node skips CloseActiveEdit. That
        /// change goes ahead if a pending node exists and is dropped otherwise; either way the flag
        /// is cleared. The add commands set it because they have already closed the active edit.
        /// The SelectedItem setter sets it when CloseActiveEdit refuses to let the editor be left.
        /// </summary>
        private bool ReentryFlag;

        public List<ViewVM> SupportedViews { get; set; }
        public ENavigation_Class NavClass { get; set; }

        public bool IsContentPrepared { get; set; }

        #endregion
        /// <summary>
        /// Decides what save, cancel and close work on: TemplateGroup, or the data service's
        /// current template. While it is Blank, CanExecuteSaveEdits and CanExecuteCancelEdits
        /// return false and ExecuteSaveEdits makes no change.
        /// </summary>
        private EditorViewPanels CurrentEditorType { get; set; }

        #region Tree Navigation Properties and Commands

        public DelegateCommand AddTemplate { get; set; }
        public DelegateCommand DeleteTemplate { get; set; }
        public DelegateCommand AddTemplateGroup { get; set; }
        public DelegateCommand DuplicateTemplateAsNew { get; set; }
        public DelegateCommand FillTemplate { get; set; }
        public DelegateCommand MoveTemplateUp { get; set; }
        public DelegateCommand MoveTemplateDown { get; set; }
        public DelegateCommand BuildDocC3 { get; set; }
        public DelegateCommand BuildDetailsC3 { get; set; }
        public DelegateCommand BuildColSetCommand { get; set; }
        public DelegateCommand RebuildAllColSetsCommand { get; set; }
        public DelegateCommand GenUniqueID { get; set; }
        public DelegateCommand SaveEdit { get; set; }
        public DelegateCommand CancelEdit { get; set; }
        public DelegateCommand CloseEditors { get; set; }
        public DelegateCommand InsertNewFieldInAll { get; set; }

        /// <summary>
        /// Holds the single root node built in GetData, whose SubGroups are the top-level groups.
        /// Several methods reach that root through index 0.
        /// </summary>
        public ObservableCollection<NavTreeViewModel> NavItemsCollection { get; set;}

        /// <summary>
        /// Set to true when nodes are added or reordered, and cleared to false when GetData
        /// rebuilds the tree.
        /// </summary>
        public bool NavItemsChanged { get; set; }

        public TEMPLATEGROUPVM TemplateGroup
        {
            get { return _templateGroup; }
            // The setter raises the change notification, so the group edit view rebinds whenever a
            // fresh TEMPLATEGROUPVM replaces the old one.
            private set { _templateGroup = value; RaisePropertyChanged("TemplateGroup"); }
        }
        public TEMPLATEVM Template
        {
            get { return _template; }
            // Holds the object returned by the data service's GetCurrentTemplate. Change tests
            // elsewhere ask the data service (CurrentTemplateIsChanged), not this object.
            private set { _template = value; RaisePropertyChanged("Template"); }
        }

        public IFenvalixDialogService DialogService
        {
            get { return _DialogService; }
        }
        #endregion

        #region Routed Forms View Properties and Commands

        private string _NavTreeTitle;
        public string NavTreeTitle
        {
            get { return _NavTreeTitle; }
            set { SetValue(ref _NavTreeTitle, value, "NavTreeTitle"); }
        }
        private NavTreeViewModel _currentItem;
        public NavTreeViewModel CurrentItem
        {
            get { return _currentItem; }
            set { SetValue(ref _currentItem, value, "CurrentItem"); }
        }
        private NavTreeViewModel _selectedItem;

        public NavTreeViewModel SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                // Keeps the previous selection so it can be sent as OldNavViewModel. The message
                // is sent before the field is overwritten.
                NavTreeViewModel current = _selectedItem;
                if (value != null)
                {
                    if (_selectedItem!=null)
                    {
                        // Reselecting the node that is already selected does nothing: there is no
                        // save prompt and the editor is not reloaded.
                        if (_selectedItem == value)
                        {
                            return;
                        }
                        else
                        {
                            // This path handles a change right after an add command or after a
                            // refused change. A pending node lets the selection through. Without
                            // one, the change is ignored and the old node stays selected.
                            if (ReentryFlag)
                            {
                                LogUtil.Log("Reentered the template navigation tree.", ELogPriority.Information);
                                if (_pendingItem!=null)
                                {
                                    ReentryFlag = false;
                                }
                                else
                                {
                                    ReentryFlag = false;
                                    return;
                                }
                            }
                            else
                            {
                                // Leaving a node whose edit cannot be closed keeps the current
                                // selection. The flag is then armed, so the next different
                                // selection is ignored unless a pending node exists.
                                if (CloseActiveEdit() == false)
                                {
                                    ReentryFlag = true;
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        // There was no previous selection, so there is no edit to close. The
                        // editor type goes back to Blank before the new node opens its editor.
                        ReentryFlag = false;
                        this.CurrentEditorType = EditorViewPanels.Blank;
                    }
                    // Only values whose runtime type is exactly NavTreeViewModel are stored.
                    // Values of any other type are logged and not assigned.
                    if (value.GetType() == typeof(NavTreeViewModel))
                    {
                        if (_selectedItem!=null)
                        {
                            LogUtil.Log(string.Format("Template NavTree Changing Selection {0} sel: {1}", _selectedItem.Caption, value.Caption), ELogPriority.Information);
                            // The change message is sent only when there was a previous node, and
                            // it is sent before the backing field changes.
                            Messenger.Default.Send<TemplateNavChangeMessage>(new TemplateNavChangeMessage()
                            {
                                NewNavViewModel = value,
                                OldNavViewModel = current,
                            });
                        }
                        SetValue(ref _selectedItem, value, "SelectedItem");
                    }
                    else
                    {
                        LogUtil.Log("Template Navigation Tree... attempted to select item of " + value.GetType().ToString(), ELogPriority.Information);
                    }
                    // Group nodes reload the group editor, and saved templates (ItemID > 0) reload
                    // the template editor. An unsaved template node (ItemID 0) leaves the editor
                    // alone, because ExecuteAddTemplate has already loaded a blank template
                    // through ResetTemplateEditor(parentID).
                    if (_selectedItem.NavTreeItem.IsGroupItem)
                    {
                        this.ResetTemplateGroupEditor();
                    }
                    else if (_selectedItem.NavTreeItem.ItemID > 0)
                    {
                        this.ResetTemplateEditor();
                    }

                }
                else
                {
                    // Clearing the selection shows the blank panel at TemplateViews index 0.
                    SetValue(ref _selectedItem, value, "SelectedItem");
                    this.TemplateViews[0].NavigateExecute();
                }
            }
        }

        /// <summary>
        /// Index 0 is the blank panel, 1 the group editor and 2 the template editor. Navigation
        /// uses these literal positions, so the order set in the constructor must be kept.
        /// </summary>
        public ObservableCollection<ViewVM> TemplateViews { get; set; }

        #endregion
        #region Navigation Tree Support Methods

        /// <summary>
        /// Model-level tree built by GetData. Its root has no ID, and its SubGroups hold the
        /// level-1 groups. FindItemByID and FindNavTreeModel search this tree, so both need GetData
        /// to have run first.
        /// </summary>
        private NavTreeModel _FullNavTree = null;
        private NavTreeViewModel _RootViewModel = null;
        private ObservableCollection<NavTreeModel> _ViewNavigation;

        private EListControlTypes _CurrentListType;
        private bool _IsTreeItemSelected = false;
        private bool _HasDirtyData = false;
        private bool _maintainScrollbarPosition = false;
        private EClzScreenTypes _ThisViewDataType;
        private bool _navItemDragable = true;

        /// <summary>
        /// CanExecuteSaveEdits turns this off whenever a save is possible, so nodes cannot be
        /// dragged while there are unsaved edits.
        /// </summary>
        public bool NavItemsDragable
        {
            get { return _navItemDragable; }
            set { _navItemDragable = value; RaisePropertyChanged("NavItemsDragable"); }
        }
        private NavTreeModel _RootTemplateNavTree = null;
        #endregion
        #region Initialization

        bool _InitialDisplay = true;
        public TemplateViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
            _ReportService = reportService;
            // When report editing is not allowed, only the services are stored. The commands,
            // message subscriptions, lookup lists and TemplateViews stay null.
            if (_ConfigService.CanEditReports(true) == false)
            {
                return;
            }
            _ThisViewDataType = EClzScreenTypes.TemplateEditor;
            NavClass = ENavigation_Class.ncHome;
            NavTreeTitle = "Full Navigation Tree";
            // Clears the data service's current template and loads an empty group with codes 0 and
            // 0. TemplateGroup is therefore set before anything is selected.
            _DataService.ResetCurrentTemplate(0, 0, true);
            TemplateGroup = new TEMPLATEGROUPVM(_DataService.GetTemplateGroup(0,0));

            LogUtil.Log("TemplateViewModel: DataService Loaded.  " + Guid.NewGuid().ToString(), ELogPriority.Information);
            AddTemplate = new DelegateCommand(
                ExecuteAddTemplate, CanExecuteAddTemplate);
            DeleteTemplate = new DelegateCommand(
                ExecuteDeleteTemplate, CanExecuteDeleteTemplate);
            AddTemplateGroup = new DelegateCommand(
                ExecuteAddTemplateGroup, CanExecuteAddTemplateGroup);
            DuplicateTemplateAsNew = new DelegateCommand(
                ExecuteDuplicateTemplateAsNew, CanExecuteDuplicateTemplateAsNew);
            FillTemplate = new DelegateCommand(
                ExecuteFillTemplate, CanExecuteFillTemplate);
            MoveTemplateUp = new DelegateCommand(
                ExecuteMoveTemplateUp, CanExecuteMoveTemplateUp);
            MoveTemplateDown = new DelegateCommand(
                ExecuteMoveTemplateDown, CanExecuteMoveTemplateDown);
            BuildColSetCommand = new DelegateCommand(
                ExecuteBuildColSetCommand, () => true);
            RebuildAllColSetsCommand = new DelegateCommand(
                ExecuteRebuildAllColSetsCommand, () => true);
            GenUniqueID = new DelegateCommand(
                ExecuteGenUniqueID, CanExecuteGenUniqueID);

            SaveEdit = new DelegateCommand(
                ExecuteSaveEdits, CanExecuteSaveEdits);
            CancelEdit = new DelegateCommand(
                ExecuteCancelEdits, CanExecuteCancelEdits);
            CloseEditors = new DelegateCommand(
                ExecuteCloseEditors, CanExecuteCloseEditors);

            InsertNewFieldInAll = new DelegateCommand(
                ExecuteInsertNewField, CanExecuteInsertNewField);

            // Three subscriptions: plain string messages (MsgMonitor reacts only to application
            // closing), fill requests, and Action<bool> callbacks sent under the "CONFIRMING
            // SHUTDOWN" token.
            Messenger.Default.Register<string>(this, nMsg => MsgMonitor(nMsg));
            Messenger.Default.Register<FillTemplateFieldsMessage>(this, msg => FillTemplateFields(msg));
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, nMsg => ShutdownActionMessageMonitor(nMsg));
            this.NavItemsChanged = false;
            this.RefreshData();
            FillComboLists();
            FillPlaceFormatList();
            FillEventTypesList();
            Fillc3DocTypesList();
            FillSourceTemplatesList();
            // The entries are kept in the index order that the navigation code depends on. The
            // blank panel is shown first.
            TemplateViews = new ObservableCollection<ViewVM>()
                        {
                            new ViewVM()
                            { ViewDisplay = "BlankPanel", ViewType = typeof(BlankEditView), ViewModelType = typeof(BlankEditViewModel) },
                            new ViewVM()
                            { ViewDisplay = "TemplateGroupProps", ViewType = typeof(TemplateGroupEditView), ViewModelType = typeof(TemplateViewModel) },
                            new ViewVM()
                            { ViewDisplay = "TemplatesProps", ViewType = typeof(TemplateEditView), ViewModelType = typeof(TemplateViewModel) },
                        };
            RaisePropertyChanged("TemplateViews");
            TemplateViews[0].NavigateExecute();
            LogUtil.Log("TemplateViewModel: Done with Constructor.", ELogPriority.Information);

        }

        private bool CanExecuteInsertNewField()
        {
            return true;
        }

        /// <summary>
        /// Passes the two document user-field info type codes from Constants to the data service so
        /// they are added in every template. The value 1 is passed through unchanged.
        /// </summary>
        private void ExecuteInsertNewField()
        {
            _DataService.InsertUserFieldsinALLTemplates(Constants.DOC_USERFLD1_INFOTYPECODE, Constants.DOC_USERFLD2_INFOTYPECODE, 1);
            return;
        }
        #endregion

        #region Command Definitions

        private void ExecuteGenUniqueID()
        {
            // The new ID is only displayed. It is not stored or assigned to anything.
            long W = UniqueID.NewID();
            DialogService.ShowInfoMessage( string.Format("New Unique ID: {0}", W.ToString()), "Unique ID Generator", null);
        }

        private bool CanExecuteGenUniqueID()
        {
            return true;
        }

        /// <summary>
        /// Searches two levels only. It finds the top-level group with Level1ID, then that group's
        /// direct child with Level2ID. It returns null when either one is missing.
        /// </summary>
        protected NavTreeModel FindNavTreeModel(long Level1ID, long Level2ID)
        {
            NavTreeModel rval = null;
            NavTreeModel level1 = _FullNavTree.SubGroups.Where(i => i.ItemID == Level1ID).FirstOrDefault();
            if (level1!=null)
            {
                rval = level1.SubGroups.Where(i2 => i2.ItemID == Level2ID).FirstOrDefault();
            }
            return rval;
        }

        /// <summary>
        /// Walks the tree depth-first and copies the parent's CustomGridColumns into both
        /// DefaultGridColumns and CustomGridColumns of every descendant, saving each through
        /// UpdateCustomColumns. The parent node itself is not saved here.
        /// </summary>
        private void ApplyToSubItems(NavTreeViewModel parentitem)
        {
            string customcolumns = parentitem.NavTreeItem.CustomGridColumns;
            
            if (parentitem.SubGroups.Count > 0)
            {
                foreach (NavTreeViewModel child in parentitem.SubGroups)
                {
                    child.NavTreeItem.DefaultGridColumns = customcolumns;
                    child.NavTreeItem.CustomGridColumns = customcolumns;
                    _DataService.UpdateCustomColumns(child.NavTreeItem);
                    ApplyToSubItems(child);
                }
            }

        }

        /// <summary>
        /// There are three paths. A group of class SpecialColumns works with a pivot layout. Any
        /// other group, and any template, edit MainGridSettings in the column builder dialog. The
        /// results go to TemplateGroup.DEFAULTCOLUMNS or Template.DEFAULTCOLUMNS, and this method
        /// does not save the group or template itself. Only ApplyToSubItems writes through the data
        /// service.
        /// </summary>
        private void ExecuteBuildColSetCommand()
        {
            // This starts from the selected node's own class. For a template, the template branch
            // replaces it with the parent group's class.
            ENavigation_Class NavClass = (_selectedItem != null) ? _selectedItem.NavTreeItem.NavClass : ENavigation_Class.ncHome;
            if (_selectedItem!=null && _selectedItem.IsGroupItem == true)
            {
                if (SelectedItem.NavTreeItem.NavClass == ENavigation_Class.SpecialColumns)
                {
                    // The column set is looked up with the group's ItemID used as its code.
                    Fenvalix.DataAccess.CUSTOMCOLUMNSET target = _DataService.GetDataAccess().GetColumnSetByCode(SelectedItem.NavTreeItem.ItemID);
                    string StartingContent = "";
                    // When there is no stored column set, the only option is to edit the group's
                    // existing default layout in PivotUpdater. If there is no default either, an
                    // alert asks for a layout to be displayed and saved first.
                    if (target == null || string.IsNullOrEmpty(target.GRIDCOLUMNS))
                    {
                        if (string.IsNullOrEmpty(TemplateGroup.DEFAULTCOLUMNS) == false)
                        {
                            if (_DialogService.ShowYesNoMessage("Update current default layout?", "Update Default Layout", MessageBoxButtonDefault.Button2))
                            {
                                PivotUpdater pivotUpdater = new PivotUpdater();
                                // The layout text is written as UTF-8 into a memory stream and
                                // rewound, so RestoreLayoutFromStream reads from the start.
                                var ms = new MemoryStream();
                                StreamWriter writer = new StreamWriter(ms, Encoding.UTF8);
                                writer.Write(TemplateGroup.DEFAULTCOLUMNS);
                                writer.Flush();

                                if (ms == null)
                                {
                                    return;
                                }
                                ms.Seek(0, SeekOrigin.Begin);
                                pivotUpdater.PivotControl.RestoreLayoutFromStream(ms);
                                ms = null;

                                // The field list comes from AnalysisViewModel for the group's
                                // class. GROUPCLASS is cast to ETemplateGroupClass.
                                List<PivotGridField> FullFieldList = AnalysisViewModel.GetFields((ETemplateGroupClass)TemplateGroup.GROUPCLASS).ToList();
                                pivotUpdater.FieldsSource = FullFieldList;
                                if (pivotUpdater.ShowDialog() == true)
                                {
                                    MemoryStream fs = new MemoryStream();
                                    pivotUpdater.PivotControl.SaveLayoutToStream(fs);
                                    // An empty saved stream leaves both defaults as they were.
                                    // Otherwise the layout is read back as UTF-8 and stored on the
                                    // group and on the node.
                                    if (fs.Length > 0)
                                    {
                                        fs.Seek(0, SeekOrigin.Begin);
                                        using (StreamReader reader = new StreamReader(fs, Encoding.UTF8))
                                        {
                                            string xmlLayout = reader.ReadToEnd();
                                            TemplateGroup.DEFAULTCOLUMNS = xmlLayout;
                                            _selectedItem.NavTreeItem.DefaultGridColumns = xmlLayout;
                                        }
                                    }
                                    fs = null;

                                }
                                pivotUpdater.Close();
                                pivotUpdater = null;
                                // This path returns before InvalidateCommands runs at the end of
                                // the method.
                                return;
                            }
                            return;
                        }
                        else
                        {
                            _DialogService.ShowAlertMessage("Current layout not yet established. Display and save first.", "Unable to Complete Action");
                            return;
                        }
                    }

                    // With a stored column set, the user can make it the default or, after
                    // declining, clear the default. Either way, the user is then offered
                    // propagation. ApplyToSubItems copies the node's CustomGridColumns, which this
                    // branch does not change.
                    StartingContent = target.GRIDCOLUMNS;

                    if (_DialogService.ShowYesNoMessage("Save current layout as Default?", "Saving Default Layout", MessageBoxButtonDefault.Button2))
                    {
                        _selectedItem.NavTreeItem.DefaultGridColumns = StartingContent;
                        TemplateGroup.DEFAULTCOLUMNS = StartingContent;

                    }
                    else if (_DialogService.ShowYesNoMessage("Clear Default?", "Clear Default Layout", MessageBoxButtonDefault.Button2))
                    {
                        _selectedItem.NavTreeItem.DefaultGridColumns = null;
                        TemplateGroup.DEFAULTCOLUMNS = null;

                    }
                    if (_DialogService.ShowYesNoMessage("Apply to all sub-groups or templates?", "Apply Same Column Settings", MessageBoxButtonDefault.Button2) == true)
                    {
                        ApplyToSubItems(_selectedItem);
                    }
                }
                else
                {
                    // Stored custom columns are deserialized. newsettings starts from the defaults
                    // for NavClass, and the stored columns are merged in through UpdateSettings
                    // only when there is at least one.
                    MainGridSettings tempsettings = Serializer.Deserialize<MainGridSettings>(this._selectedItem.NavTreeItem.CustomGridColumns) as MainGridSettings;

                    MainGridSettings newsettings = new MainGridSettings()
                    {
                        Columns = new List<MainGridColumnSettings>(),
                        SortDescriptions = new List<GridSortSettings>()
                    };
                    newsettings.FillNewSettings(NavClass);
                    if (tempsettings != null && tempsettings.Columns != null && tempsettings.Columns.Count>0)
                    {
                        newsettings.UpdateSettings(tempsettings, this._DialogService);
                    }

                    // The builder receives the newsettings.Columns list itself. If the dialog
                    // returns true, position indexes are renumbered and the serialized settings go
                    // to both the node and the group's default columns.
                    TemplateGroupColumnBldr Bld = new TemplateGroupColumnBldr(newsettings.Columns, this._selectedItem.Caption);
                    Bld.Owner = Application.Current.MainWindow;
                    if (Bld.ShowDialog() == true)
                    {
                        newsettings.ResetPositionIndex();
                        _selectedItem.NavTreeItem.CustomGridColumns = Serializer.Serialize( newsettings);
                        this.TemplateGroup.DEFAULTCOLUMNS = _selectedItem.NavTreeItem.CustomGridColumns;
                        if (_DialogService.ShowYesNoMessage("Apply to all sub-groups or templates?", "Apply Same Column Settings", MessageBoxButtonDefault.Button2) == true)
                        {
                            ApplyToSubItems(_selectedItem);
                        }

                    }
                    Bld.Close();
                }
            }
            else if (_selectedItem!=null)
            {
                // A template takes its column defaults from its parent group's navigation class,
                // so Parent must not be null here.
                NavClass = _selectedItem.Parent.NavTreeItem.NavClass;
                MainGridSettings tempsettings = Serializer.Deserialize<MainGridSettings>(this._selectedItem.NavTreeItem.CustomGridColumns) as MainGridSettings;

                MainGridSettings newsettings = new MainGridSettings()
                {
                    Columns = new List<MainGridColumnSettings>(),
                    SortDescriptions = new List<GridSortSettings>()
                };
                newsettings.FillNewSettings(NavClass);
                if (tempsettings != null && tempsettings.Columns != null && tempsettings.Columns.Count>0)
                {
                    newsettings.UpdateSettings(tempsettings, this._DialogService);
                }

                TemplateGroupColumnBldr Bld = new TemplateGroupColumnBldr(newsettings.Columns, this._selectedItem.Caption);
                Bld.Owner = Application.Current.MainWindow;
                if (Bld.ShowDialog() == true)
                {
                    newsettings.ResetPositionIndex();
                    _selectedItem.NavTreeItem.CustomGridColumns = Serializer.Serialize( newsettings);
                    this.Template.DEFAULTCOLUMNS = Serializer.Serialize(newsettings);
                }
                Bld.Close();
            }
            // Refreshes Save and Cancel, because the group or template may now differ from its
            // saved state.
            InvalidateCommands();
        }

        /// <summary>
        /// Regenerates DEFAULTCOLUMNS for every template and then every template group, working
        /// directly on data-access records rather than on the editor. Each record is rebuilt from
        /// its class defaults, merged with its stored columns, given fresh header text, and written
        /// only if the serialized result differs. For example, 40 templates with 3 changes report
        /// "3 grid templates of 40 (40 total)".
        /// </summary>
        private void ExecuteRebuildAllColSetsCommand()
        {
            Mouse.OverrideCursor = (Cursors.Wait);
            IEnumerable<Fenvalix.DataAccess.TEMPLATE> allTemplates = _DataService.GetDataAccess().GetTemplates();
            int updated = 0;
            int totalRecs = allTemplates.Count();
            int counted = 0;
            // A null service is passed to UpdateSettings when the user declines approvals.
            // Otherwise UpdateSettings receives the dialog service so it can ask about each header
            // change.
            IFenvalixDialogService confirmGridUpdates = null;
            if (_DialogService.ShowYesNoMessage("Ask to approve all header text changes in templates?", "Header change approvals", MessageBoxButtonDefault.Button2))
            {
                confirmGridUpdates = _DialogService;
            }
            foreach (var t in allTemplates)
            {
                counted++;
                var startContent = t.DEFAULTCOLUMNS;
                // The navigation class is read from the template's group. A template without a
                // group code asks for group code 0.
                ENavigation_Class navclass = (ENavigation_Class)_DataService.GetDataAccess().GetTemplateGroupByCode(t.TEMPLATEGROUPCODE.GetValueOrDefault()).NAVIGATIONCLASS;
                MainGridSettings tempsettings = Serializer.Deserialize<MainGridSettings>(startContent) as MainGridSettings;
                MainGridSettings newsettings = new MainGridSettings()
                {
                    Columns = new List<MainGridColumnSettings>(),
                    SortDescriptions = new List<GridSortSettings>()
                };
                newsettings.FillNewSettings(navclass);
                if (tempsettings != null && tempsettings.Columns != null && tempsettings.Columns.Count > 0)
                {
                    newsettings.UpdateSettings(tempsettings, confirmGridUpdates);
                }
                // Header text is always recomputed, but a tooltip is filled in only when it is
                // empty, so existing tooltips are kept.
                foreach (var col in newsettings.Columns)
                {
                    col.HeaderText = col.GetHeaderText();
                    if (string.IsNullOrEmpty(col.HeaderToolTip))
                    {
                        col.HeaderToolTip = col.GetHeaderToolTip();
                    }
                }
                newsettings.ResetPositionIndex();
                t.DEFAULTCOLUMNS = Serializer.Serialize(newsettings);
                // Case-sensitive comparison with the text before the rebuild. Unchanged records
                // are not written, and their UPDATEDDATE stays as it was.
                if (string.Compare(startContent, t.DEFAULTCOLUMNS, false) != 0)
                {
                    // The update timestamp is stored in UTC.
                    t.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                    _DataService.GetDataAccess().UpdateRecord(t);
                    updated++;
                }
            }
            Mouse.OverrideCursor = (null);
            _DialogService.ShowInfoMessage(string.Format("{0} grid templates of {1} ({2} total) were updated.",
                    updated.ToString(), counted.ToString(), totalRecs.ToString())
                    , "Operation Completed", null);

            // Now all templategroups - repeat above with all template groups....
            Mouse.OverrideCursor = (Cursors.Wait);
            IEnumerable<Fenvalix.DataAccess.TEMPLATEGROUP> allGroups = _DataService.GetDataAccess().GetTemplateGroups();
            updated = 0;
            totalRecs = allGroups.Count();
            counted = 0;
            // The approval choice is asked again for groups, and it replaces the choice made for
            // templates.
            if (_DialogService.ShowYesNoMessage("Ask to approve all header text changes in template groups?", "Header change approvals", MessageBoxButtonDefault.Button2))
            {
                confirmGridUpdates = _DialogService;
            }
            else
            {
                confirmGridUpdates = null;
            }
            foreach (var t in allGroups)
            {
                counted++;
                var startContent = t.DEFAULTCOLUMNS;
                ENavigation_Class navclass = (ENavigation_Class)t.NAVIGATIONCLASS;
                // SpecialColumns groups hold pivot layouts, not MainGridSettings, so they are
                // skipped. They are still included in counted.
                if (navclass != ENavigation_Class.SpecialColumns)
                {
                    MainGridSettings tempsettings = Serializer.Deserialize<MainGridSettings>(startContent) as MainGridSettings;
                    MainGridSettings newsettings = new MainGridSettings()
                    {
                        Columns = new List<MainGridColumnSettings>(),
                        SortDescriptions = new List<GridSortSettings>()
                    };
                    newsettings.FillNewSettings(navclass);
                    if (tempsettings != null && tempsettings.Columns != null && tempsettings.Columns.Count > 0)
                    {
                        newsettings.UpdateSettings(tempsettings, confirmGridUpdates);
                    }
                    foreach (var col in newsettings.Columns)
                    {
                        col.HeaderText = col.GetHeaderText();
                        if (string.IsNullOrEmpty(col.HeaderToolTip))
                        {
                            col.HeaderToolTip = col.GetHeaderToolTip();
                        }
                    }

                    newsettings.ResetPositionIndex();
                    t.DEFAULTCOLUMNS = Serializer.Serialize(newsettings);
                    if (string.Compare(startContent, t.DEFAULTCOLUMNS, false) != 0)
                    {
                        t.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        _DataService.GetDataAccess().UpdateRecord(t);
                        updated++;
                    }
                }
            }
            Mouse.OverrideCursor = (null);
            _DialogService.ShowInfoMessage(string.Format("{0} grid template groups of {1} ({2} total) were updated.",
                    updated.ToString(), counted.ToString(), totalRecs.ToString())
                    , "Operation Completed", null);

        }

        private bool CanExecuteCloseEditors()
        {
            return true;
        }

        private void ExecuteCloseEditors()
        {
            
            // Nothing changes if the active edit cannot be closed. Otherwise the current template
            // is cleared, the selection is set to null (the setter then shows the blank panel),
            // the root becomes CurrentItem, and listeners get the status of the now-empty
            // template.
            if (CloseActiveEdit() == true)
            {
                _DataService.ClearCurrentTemplate();
                SelectedItem = null;
                CurrentItem = NavItemsCollection[0];
                LogUtil.Log("Closed active edit.  Null selection.", ELogPriority.Information);
                TemplateStatusChangeMessage msg = new TemplateStatusChangeMessage()
                {
                    TemplateCode = _DataService.CurrentTemplateCode(),
                    TemplateFormatType = _DataService.CurrentTemplateFormat(),
                };
                Messenger.Default.Send(msg);
            }
        }

         #endregion
        #region Utilities
        /// <summary>
        /// A non-null newParentID loads a blank group (code 0) under that parent for an add. A null
        /// newParentID reloads the selected group by its code and parent. With no selection and no
        /// parent, the blank panel is shown and false is returned.
        /// </summary>
        private bool ResetTemplateGroupEditor(long? newParentID = null)
        {
            if (_selectedItem==null && newParentID==null)
            {
                this.TemplateViews[0].NavigateExecute();
                TemplateGroup = new TEMPLATEGROUPVM( _DataService.GetTemplateGroup(0, 0));
                return false;
            }
            NavTreeViewModel ntm = _selectedItem;
            LogUtil.Log(string.Format("Main Template VM: Reset Group Editor to {0}", ntm.NavTreeItem.ItemID.ToString()), ELogPriority.Information);
            if (newParentID == null)
            {
                TemplateGroup = new TEMPLATEGROUPVM( _DataService.GetTemplateGroup(ntm.NavTreeItem.ItemID, ntm.NavTreeItem.ParentItemID));
            }
            else
            {
                TemplateGroup = new TEMPLATEGROUPVM(_DataService.GetTemplateGroup(0, (long)newParentID));
            }
            // The handler is attached to the newly created TEMPLATEGROUPVM each time, so Save and
            // Cancel follow edits in the group now being shown.
            this.TemplateGroup.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == "IsChanged" || e.PropertyName == "IsValid")
                {
                    this.InvalidateCommands();
                }
                // Need to always update save & cancel commands ...
                this.InvalidateCommands(); 
            };
            CurrentEditorType = EditorViewPanels.TemplateGroup;
            this.TemplateViews[1].NavigateExecute();
            // A group is being edited, so the data service's current template is cleared, and the
            // broadcast lets template-dependent views show nothing.
            _DataService.ClearCurrentTemplate();
            TemplateStatusChangeMessage msg = new TemplateStatusChangeMessage()
            {
                TemplateCode = _DataService.CurrentTemplateCode(),
                TemplateFormatType = _DataService.CurrentTemplateFormat(),
            };
            Messenger.Default.Send(msg);
            return true;
        }

        /// <summary>
        /// Works like ResetTemplateGroupEditor, but the template is loaded into the data service,
        /// and Template mirrors GetCurrentTemplate. A non-null newParentID loads a blank template
        /// (code 0) into that group.
        /// </summary>
        private bool ResetTemplateEditor(long? newParentID = null)
        {
            if (_selectedItem == null && newParentID == null)
            {
                this.TemplateViews[0].NavigateExecute();
                _DataService.ResetCurrentTemplate(0, 0, true);
                return false;
            }
            NavTreeViewModel ntm = _selectedItem;
            LogUtil.Log(string.Format("Main Template VM: Reset data editor to {0}", ntm.NavTreeItem.ItemID.ToString()), ELogPriority.Information);
            if (newParentID == null)
            {
                _DataService.ResetCurrentTemplate(ntm.NavTreeItem.ItemID, ntm.NavTreeItem.ParentItemID, true);
            }
            else
            {
                _DataService.ResetCurrentTemplate(0, (long)newParentID, true);
            }

            // The handler is attached to this newly loaded object, so Save and Cancel follow edits
            // in the template now being shown.
            Template = _DataService.GetCurrentTemplate();
            this.Template.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == "IsChanged" || e.PropertyName == "IsValid")
                {
                    this.InvalidateCommands();
                }
                // Need to always update save & cancel commands ...
                this.InvalidateCommands();
            };

            CurrentEditorType = EditorViewPanels.Template;
            this.TemplateViews[2].NavigateExecute();            
            TemplateStatusChangeMessage msg = new TemplateStatusChangeMessage()
            {
                TemplateCode = Template.TEMPLATECODE,
                TemplateFormatType = _DataService.CurrentTemplateFormat(),
            };
            Messenger.Default.Send(msg);
            ((TEMPLATEVM)Template).AcceptChanges();
            LogUtil.Log("Main Template VM: Reset of editor completed.", ELogPriority.Information);
            return true;
        }

        private void MsgMonitor(string nMsg)
        {
            // Only the application-closing string is handled. The active edit is offered for
            // saving (the result is ignored), and the database is closed if it is ready.
            if (nMsg =="APPLICATION CLOSING")
            {
                CloseActiveEdit();
                if (_DataService.FenvalixDBReady())
                {
                    _DataService.CloseFenvalixDatabase();
                }
            }
        }
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            // During an unstable shutdown the callback is never called.
            if (ShutdownService.UnstableShutdownInProgress==true)
            {
                return;
            }
            // The callback gets false when the edit closed (saved, discarded or nothing pending)
            // and true when it stayed open.
            if (this.CloseActiveEdit() == true)
            {
                nMsg(false);
            }
            else
            {
                nMsg(true);
            }
        }
        /// <summary>
        /// Only Save and Cancel are refreshed here. The tree commands are refreshed separately by
        /// InvalidateTreeCommands.
        /// </summary>
        private void InvalidateCommands()
        {
            SaveEdit.RaiseCanExecuteChanged();
            CancelEdit.RaiseCanExecuteChanged();
        }

        private void InvalidateTreeCommands()
        {
            AddTemplate.RaiseCanExecuteChanged();
            DeleteTemplate.RaiseCanExecuteChanged();
            AddTemplateGroup.RaiseCanExecuteChanged();
            DuplicateTemplateAsNew.RaiseCanExecuteChanged();
            FillTemplate.RaiseCanExecuteChanged();
            MoveTemplateUp.RaiseCanExecuteChanged();
            MoveTemplateDown.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Gives the children sort orders 0 to n-1 in their current collection order and persists
        /// them. For example, [A, C, B] after a move becomes A=0, C=1, B=2.
        /// </summary>
        public void ReorderSubGroups(NavTreeViewModel parentItem)
        {
            int sortorder = 0;
            foreach (var child in parentItem.SubGroups)
            {
                child.SortOrder = sortorder;
                sortorder++;
            }
            this._DataService.UpdateTPNavTreeOrder(parentItem.SubGroups);            
        }
        /// <summary>
        /// This returns true when the editor may be left. If the user saved, it returns the result
        /// of the post-save check, which is true only when the group or template is no longer
        /// changed and no item is still pending. A save that succeeded and cleared _pendingItem
        /// therefore returns true.
        /// </summary>
        private bool CloseActiveEdit()
        {
            bool rval = true;
            // During an unstable shutdown the edit counts as closable, with no prompt and no save.
            if (ShutdownService.UnstableShutdownInProgress==true)
            {
                return true;
            }
            if (CurrentEditorType == EditorViewPanels.TemplateGroup)
            {
                if (TemplateGroup != null)
                {
                    // A pending node counts as dirty even without field edits, so leaving a
                    // freshly added group always prompts.
                    if (TemplateGroup.IsChanged || (this._pendingItem!=null))
                    {
                        if (_DialogService.ShowYesNoMessage("Do you want to save your changes?", "Exiting Template Group Editor", MessageBoxButtonDefault.Button2))
                        {
                            if (CanExecuteSaveEdits())
                            {
                                ExecuteSaveEdits();
                                return !(TemplateGroup.IsChanged || (this._pendingItem != null));
                            }
                            else
                            {
                                _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                                rval = false;
                            }
                        }
                        else
                        {
                            // Answering No discards the edits through ExecuteCancelEdits, which
                            // also removes any pending node, and rval stays true.
                            ExecuteCancelEdits();
                        }
                    }
                }
            }
            else if (CurrentEditorType == EditorViewPanels.Template)
            {

                if (Template != null)
                {
                    // Template changes are checked through the data service, which holds the
                    // current template.
                    if (_DataService.CurrentTemplateIsChanged() || (this._pendingItem != null))
                    {
                        if (_DialogService.ShowYesNoMessage("Do you want to save your changes?", "Exiting Template Editor", MessageBoxButtonDefault.Button2))
                        {
                            if (CanExecuteSaveEdits())
                            {
                                ExecuteSaveEdits();
                                return !(_DataService.CurrentTemplateIsChanged() || (this._pendingItem != null));
                            }
                            else
                            {
                                _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                                rval = false;
                            }
                        }
                        else
                        {
                            ExecuteCancelEdits();
                        }
                    }
                }
            }
            InvalidateCommands();
            return rval;
        }

        private void ExecuteAddTemplate()
        {
            // Closes or saves the current edit before the editor is replaced with a blank
            // template.
            if (CloseActiveEdit() == false)
            {
                return;
            }
            NavTreeViewModel nm = _selectedItem;
            NavTreeViewModel parent;
            long? parentID;
            // The new template goes into the selected group, or into the parent group of the
            // selected template.
            if (nm.NavTreeItem.IsGroupItem)
            {
                parentID = nm.NavTreeItem.ItemID;
                parent = nm;
            }
            else
            {
                parentID = nm.NavTreeItem.ParentItemID;
                parent = nm.Parent;
            }

            if (ResetTemplateEditor(parentID) == false)
            {
                return;
            }
            // The node is built from the blank template's title and group code, with ItemID 0
            // until the save. SortOrder places it after its existing siblings.
            NavTreeModel newitem = new NavTreeModel()
            {
                IsGroupItem = false,
                Caption = Template.TITLE,
                Level = -1,
                SortOrder = parent.SubGroups.Count,
                ImageFilename = "",
                ItemID = 0,
                ParentItemID = Template.TEMPLATEGROUPCODE.GetValueOrDefault(),
            };
            // The setter will skip CloseActiveEdit. When the parent has a positive ID,
            // AddNewModelToTree sets _pendingItem and the selection goes through; when it does
            // not, the selection is dropped.
            this.ReentryFlag = true;
            this.SelectedItem = AddNewModelToTree(newitem, parent);
            
        }

        /// <summary>
        /// Enabled for a selected group, or for a template whose ParentItemID is positive.
        /// </summary>
        private bool CanExecuteAddTemplate()
        {
            if (_selectedItem == null)
            {
                return false;
            }
            if (_selectedItem.NavTreeItem.IsGroupItem)
            {
                return true;
            }
            else if (_selectedItem.NavTreeItem.ParentItemID > 0)
            {
                return true;
            }
            return false;
        }

        private void ExecuteDeleteTemplate()
        {
            if (_DialogService.ShowYesNoMessage("Do you really want to delete the selected item?", "Delete Selected Item", MessageBoxButtonDefault.Button2))
            {
                // A node with ItemID 0 was never saved, so it is only removed from the tree. Saved
                // groups and templates are first deleted through the data service.
                if (_selectedItem.NavTreeItem.ItemID > 0)
                {
                    if (_selectedItem.NavTreeItem.IsGroupItem)
                    {
                        LogUtil.Log(string.Format("Executing Delete action on group {0}", _selectedItem.NavTreeItem.ItemID.ToString()), ELogPriority.Information);
                        _DataService.DeleteTemplateGroup(_selectedItem.NavTreeItem.ItemID);
                    }
                    else
                    {
                        LogUtil.Log(string.Format("Executing Delete action on template {0}", _selectedItem.NavTreeItem.ItemID.ToString()), ELogPriority.Information);
                        _DataService.DeleteCurrentTemplate(_selectedItem.NavTreeItem.ItemID);
                        _DataService.ClearCurrentTemplate();
                    }

                }

                this._pendingItem = null;
                NavTreeViewModel parent = _selectedItem.Parent;
                // With both flags false, UpdateGroupOrder removes the node from its parent and
                // renumbers the remaining siblings.
                this.UpdateGroupOrder(_selectedItem, parent, false, false, -1);
                // The field is cleared directly, so the setter's prompt, message and blank-panel
                // navigation do not run.
                _selectedItem = null;
                InvalidateCommands();
                InvalidateTreeCommands();
                LogUtil.Log("Delete action completed, no selection made (null)", ELogPriority.Information);
            }
        }
        /// <summary>
        /// The root and unsaved nodes (ItemID 0) cannot be deleted. Neither can a group that still
        /// has children.
        /// </summary>
        private bool CanExecuteDeleteTemplate()
        {
            if (_selectedItem == null)
            {
                return false;
            }
            if (_selectedItem.NavTreeItem.ItemID == 0)
            {
                return false;
            }
            if ((_selectedItem.NavTreeItem.IsGroupItem)
                && (_selectedItem.SubGroups.Count > 0))
            {
                return false;
            }
            return true;

        }

        /// <summary>
        /// Adds a group under the selected group, or beside the selected template. If the computed
        /// parent is null, the group is created at level 1 after the existing top-level groups,
        /// which makes AddNewModelToTree use its top-level branch.
        /// </summary>
        private void ExecuteAddTemplateGroup()
        {
            if (CloseActiveEdit() == false)
            {
                return;
            }

            NavTreeModel nm = _selectedItem.NavTreeItem;
            NavTreeViewModel parent;
            long? parentID;
            if (nm.IsGroupItem)
            {
                parentID = nm.ItemID;
                parent = _selectedItem;
            }
            else
            {
                parentID = nm.ParentItemID;
                parent = _selectedItem.Parent;
            }

            if (ResetTemplateGroupEditor(parentID) == false)
            {
                return;
            }

            int itemLevel;
            int itemSortOrder;
            if (parent==null)
            {
                itemLevel = 1;
                itemSortOrder = NavItemsCollection[0].SubGroups.Count;
            }
            else
            {
                itemLevel = parent.Level + 1;
                itemSortOrder = parent.SubGroups.Count;
            }

            NavTreeModel newitem = new NavTreeModel()
            {
                IsGroupItem = true,
                Caption = TemplateGroup.GROUPTITLE,
                Level = itemLevel,
                SortOrder = itemSortOrder,
                ImageFilename = TemplateGroup.IMAGENAME,
                ItemID = 0,
                ParentItemID = TemplateGroup.PARENTGROUPCODE.GetValueOrDefault(),
            };
            // Same reason as in ExecuteAddTemplate: the edit is already closed, so the setter must
            // not prompt again.
            this.ReentryFlag = true;
            this.SelectedItem = AddNewModelToTree(newitem, parent);
        }
        /// <summary>
        /// Enabled for any group, for a level-0 node, or for a template with a positive
        /// ParentItemID.
        /// </summary>
        private bool CanExecuteAddTemplateGroup()
        {
            if (_selectedItem == null)
            {
                return false;
            }
            if ((_selectedItem.NavTreeItem.IsGroupItem)
                ||(_selectedItem.NavTreeItem.Level == 0))
            {
                return true;
            }
            else if (_selectedItem.NavTreeItem.ParentItemID > 0)
            {
                return true;
            }
            return false;
        }

        private void ExecuteDuplicateTemplateAsNew()
        {
            LogUtil.Log(string.Format("Execute Duplication of selected item: {0}", _selectedItem.NavTreeItem.ItemID.ToString()), ELogPriority.Information);
            
            // this will validate and save any changes if anything is dirty....
            if (CloseActiveEdit() == false)
            {
                return;
            }
            // Reloads the selected template so that the copy starts from its saved state.
            ResetTemplateEditor();
            long source = Template.TEMPLATECODE;
            // The loaded record becomes the copy: it gets a new code and its model ID is set to 0.
            // The source code is kept so that its layouts can be cloned.
            Template.TEMPLATECODE = UniqueID.NewID();
            ((TEMPLATEVM)Template).Model.ID = 0;
            // For example, "Census" becomes "Census (Copy)", and copying that again gives "Census
            // (Copy).".
            if (Template.TITLE.Contains("(Copy)"))
            {
                Template.TITLE = Template.TITLE + ".";
            }
            else
            {
               Template.TITLE = Template.TITLE + " (Copy)";
            }
            
            // Current layouts are cleared before the source's layouts are cloned under the new
            // code.
            _DataService.ClearCurrentLayouts(true, true, true);
            _DataService.CloneLayout(source, Template.TEMPLATECODE, true, true);
            // Unlike the add commands, the node already carries the new code as its ItemID. It
            // still becomes _pendingItem when its parent has a positive ID, so it counts as
            // unsaved.
            NavTreeModel newitem = new NavTreeModel()
            {
                IsGroupItem = false,
                Caption = Template.TITLE,
                Level = -1,
                SortOrder = 0,
                ImageFilename = "",
                ItemID = (long)Template.TEMPLATECODE,
                ParentItemID = Template.TEMPLATEGROUPCODE.GetValueOrDefault(),
            };
            NavTreeViewModel parent;
            if (_selectedItem.IsGroupItem)
            {
                parent = _selectedItem;
            }
            else
            {
                parent = _selectedItem.Parent;
            }
            // The field is assigned directly and only a change notification is raised, so the
            // setter's prompt and editor reset are skipped.
            _selectedItem = AddNewModelToTree(newitem, parent);
            RaisePropertyChanged("SelectedItem");

            LogUtil.Log(string.Format("TemplateVM: Duplication action completed for {0}", Template.TEMPLATECODE.ToString()), ELogPriority.Information);
            LogUtil.Log(string.Format("TemplateVM: Selected item: {0}", _selectedItem.NavTreeItem.ItemID.ToString()), ELogPriority.Information);

            // IsCloning tells listeners that the current template's layouts were just copied.
            TemplateStatusChangeMessage msg = new TemplateStatusChangeMessage()
            {
                TemplateCode = this._DataService.CurrentTemplateCode(),
                TemplateFormatType = this._DataService.CurrentTemplateFormat(),
                IsCloning = true,
            };
            Messenger.Default.Send(msg);
        }

        private bool CanExecuteDuplicateTemplateAsNew()
        {
            if ((_selectedItem != null) 
                && (_selectedItem.NavTreeItem.IsGroupItem == false))
            {
                return true;
            }
            return false;
        }

        private void ExecuteFillTemplate()
        {
            LogUtil.Log(string.Format("Execute Fill of selected item: {0}", _selectedItem.NavTreeItem.ItemID.ToString()), ELogPriority.Information);
            // The dialog is opened modally and nothing is read back from it here. Fill requests
            // arrive as FillTemplateFieldsMessage and are handled by FillTemplateFields.
            TemplateFillList FillListdlg = new TemplateFillList();
            FillListdlg.ShowDialog();
            FillListdlg.Close();
        }

        private bool CanExecuteFillTemplate()
        {
            if ((_selectedItem != null)
                && (_selectedItem.NavTreeItem.IsGroupItem == false))
            {
                return true;
            }
            return false;
        }

        private void ExecuteMoveTemplateUp()
        {
            NavTreeViewModel parentModel = _selectedItem.Parent;
            if (parentModel.SubGroups.Count > 1)
            {

                // The node swaps places with its previous sibling. ReorderSubGroups renumbers and
                // saves the new order, and UpdateGroupOrder renumbers again through RedoSortOrder
                // and expands the parent.
                int i = parentModel.SubGroups.IndexOf(_selectedItem);
                if (i>0)
                {
                    parentModel.SubGroups.Move(i, i- 1);
                    ReorderSubGroups(parentModel);
                    this.UpdateGroupOrder(_selectedItem, parentModel, false, true, -1);
                }
            }
        }

        private bool CanExecuteMoveTemplateUp()
        {
            if (_selectedItem == null)
            {
                return false;
            }
            // Relies on SortOrder matching the node's index among its siblings, which
            // ReorderSubGroups and RedoSortOrder keep true.
            return (_selectedItem.SortOrder > 0);
        }

        /// <summary>
        /// Mirror of ExecuteMoveTemplateUp: the node swaps places with its next sibling, unless it
        /// is already last.
        /// </summary>
        private void ExecuteMoveTemplateDown()
        {
            NavTreeViewModel parentModel = _selectedItem.Parent;
            if (parentModel.SubGroups.Count > 1)
            {

                int i = parentModel.SubGroups.IndexOf(_selectedItem);
                if (i < parentModel.SubGroups.Count - 1)
                {
                    parentModel.SubGroups.Move(i, i + 1);
                    ReorderSubGroups(parentModel);
                    this.UpdateGroupOrder(_selectedItem, parentModel, false, true, -1);
                }
            }
        }
        /// <summary>
        /// For example, with three siblings the node with SortOrder 2 is last, and 2 &lt; 2 is
        /// false, so the command is disabled.
        /// </summary>
        private bool CanExecuteMoveTemplateDown()
        {
            return (_selectedItem != null
                && (_selectedItem.Parent != null)
                && (_selectedItem.SortOrder < _selectedItem.Parent.SubGroups.Count - 1));
        }

        private void ExecuteSaveEdits()
        {
            if (CurrentEditorType == EditorViewPanels.TemplateGroup)
            {
                // A new group takes its level and sort order from its tree node before the save.
                // Afterwards the node receives the caption, code, image and parent assigned by
                // SaveTemplateGroup, and _pendingItem is cleared.
                if (_pendingItem != null)
                {
                    TemplateGroup.Model.LEVEL = _pendingItem.NavTreeItem.Level;
                    TemplateGroup.Model.SORTORDER = _pendingItem.NavTreeItem.SortOrder;
                    this._DataService.SaveTemplateGroup(TemplateGroup);
                    TemplateGroup.AcceptChanges();


                    _pendingItem.Caption = TemplateGroup.Model.GROUPTITLE;
                    _pendingItem.NavTreeItem.ItemID = TemplateGroup.Model.TEMPLATEGROUPCODE;
                    _pendingItem.NavTreeItem.IsGroupItem = true;
                    _pendingItem.NavTreeItem.ImageFilename = TemplateGroup.Model.IMAGENAME;
                    _pendingItem.NavTreeItem.ParentItemID = TemplateGroup.Model.PARENTGROUPCODE.GetValueOrDefault();
                    _pendingItem.IsChanged = false;
                    _pendingItem = null;
                }
                else
                {
                    // An existing group is saved, and the selected node is refreshed from the
                    // saved model.
                    this._DataService.SaveTemplateGroup(TemplateGroup);
                    TemplateGroup.AcceptChanges();


                    _selectedItem.Caption = TemplateGroup.Model.GROUPTITLE;
                    _selectedItem.NavTreeItem.ItemID = TemplateGroup.Model.TEMPLATEGROUPCODE;
                    _selectedItem.NavTreeItem.IsGroupItem = true;
                    _selectedItem.NavTreeItem.ImageFilename = TemplateGroup.Model.IMAGENAME;
                    _selectedItem.NavTreeItem.ParentItemID = TemplateGroup.Model.PARENTGROUPCODE.GetValueOrDefault();
                    _selectedItem.IsChanged = false;
                }
            }
            else if (CurrentEditorType == EditorViewPanels.Template)
            {
                // If the place format check fails, nothing is saved and _pendingItem stays set, so
                // CloseActiveEdit then returns false.
                if (_DataService.CheckPlaceFormat() == false)
                {
                    return;
                }

                // A new template takes only its sort order from the node. The node then takes the
                // title, code, group and sort order from the saved template.
                if (_pendingItem != null)
                {
                    Template.SORTORDER = _pendingItem.NavTreeItem.SortOrder;

                    this._DataService.SaveCurrentTemplate();
                    Template.AcceptChanges();

                    _pendingItem.Caption = Template.Model.TITLE;
                    _pendingItem.NavTreeItem.ItemID = Template.Model.TEMPLATECODE;
                    _pendingItem.NavTreeItem.IsGroupItem = false;
                    _pendingItem.NavTreeItem.ImageFilename = "";
                    _pendingItem.NavTreeItem.Level = -1;
                    _pendingItem.NavTreeItem.ParentItemID = Template.Model.TEMPLATEGROUPCODE.GetValueOrDefault();
                    _pendingItem.NavTreeItem.SortOrder = Template.Model.SORTORDER;
                    _pendingItem.IsChanged = false;
                    _pendingItem = null;
                }
                else
                {
                    this._DataService.SaveCurrentTemplate();
                    Template.AcceptChanges();

                    if (_selectedItem != null)
                    {
                        _selectedItem.Caption = Template.Model.TITLE;
                        _selectedItem.NavTreeItem.ItemID = Template.Model.TEMPLATECODE;
                        _selectedItem.NavTreeItem.IsGroupItem = false;
                        _selectedItem.NavTreeItem.ImageFilename = "";
                        _selectedItem.NavTreeItem.Level = -1;
                        _selectedItem.NavTreeItem.ParentItemID = Template.Model.TEMPLATEGROUPCODE.GetValueOrDefault();
                        _selectedItem.NavTreeItem.SortOrder = Template.Model.SORTORDER;
                        _selectedItem.IsChanged = false;
                    }
                }
            }
        }

        /// <summary>
        /// Besides reporting whether a save is possible, this turns tree dragging off whenever it
        /// is. The side effect happens each time the command state is queried.
        /// </summary>
        private bool CanExecuteSaveEdits()
        {
            bool rval = false;
            if (CurrentEditorType == EditorViewPanels.TemplateGroup)
            {
                rval = TemplateGroup.IsChanged && TemplateGroup.IsValid;
            }
            else if (CurrentEditorType == EditorViewPanels.Template)
            {
                rval = _DataService.CurrentTemplateIsChanged() && Template.IsValid;
            }
            NavItemsDragable = (rval == false);
            return rval;
        }

        private void ExecuteCancelEdits()
        {
            if (CurrentEditorType == EditorViewPanels.TemplateGroup)
            {
                TemplateGroup.RejectChanges();
            }
            else if (CurrentEditorType == EditorViewPanels.Template)
            {
                // Template edits are reverted inside the data service, which holds the current
                // template.
                _DataService.CancelCurrentTemplateChanges();
            }
            // A pending node is dropped. The group editor is reloaded for the current selection,
            // and the node is removed from its parent. A new node was added last, so removing it
            // leaves no gap in the sort orders.
            if (_pendingItem != null)
            {
                ResetTemplateGroupEditor();
                _pendingItem.Parent.SubGroups.Remove(_pendingItem);
                _pendingItem = null;
            }
        }

        /// <summary>
        /// Also enabled for a record with code 0 that has no edits, so a new item can be abandoned.
        /// </summary>
        private bool CanExecuteCancelEdits()
        {
            bool rval = false;
            if (CurrentEditorType == EditorViewPanels.TemplateGroup)
            {
                rval = TemplateGroup.IsChanged || TemplateGroup.TEMPLATEGROUPCODE == 0;
            }
            else if (CurrentEditorType == EditorViewPanels.Template)
            {
                rval = _DataService.CurrentTemplateIsChanged( ) || Template.TEMPLATECODE == 0;
            }
            return rval;
        }

        /// <summary>
        /// Sets IsChanged only for values that actually differ. The node is moved to the new parent
        /// when the parent IDs differ. itemModel.Parent must not be null.
        /// </summary>
        private void UpdateModel(NavTreeViewModel itemModel, int sortOrder, int level, NavTreeViewModel parent)
        {
            if (itemModel.SortOrder != sortOrder)
            {
                itemModel.SortOrder = sortOrder;
                itemModel.IsChanged = true;
            }
            if (itemModel.Level != level)
            {
                itemModel.Level = level;
                itemModel.IsChanged = true;
            }
            if (itemModel.Parent.NavTreeItem.ItemID != parent.NavTreeItem.ItemID)
            {
                itemModel.Parent = parent;
                itemModel.NavTreeItem.ParentItemID = parent.NavTreeItem.ItemID;
                itemModel.IsChanged = true;
            }
            this.NavItemsChanged = true;
        }

        /// <summary>
        /// Sets each child's sort order to its index. Groups get the group's level plus one, and
        /// templates get -1. For example, a level-2 group holding [template, group] gives the
        /// template (0, -1) and the group (1, 3). Failures are logged and shown instead of
        /// rethrown.
        /// </summary>
        public void RedoSortOrder(NavTreeViewModel GroupNode)
        {
            try
            {
                for (int i = 0; i < GroupNode.SubGroups.Count; i++)
                {
                    NavTreeViewModel itemModel = GroupNode.SubGroups[i];
                    int levelUpdate = -1;
                    if (itemModel.IsGroupItem)
                    {
                        levelUpdate = GroupNode.Level + 1;
                    }
                    UpdateModel(itemModel, i, levelUpdate, GroupNode);
                }
                LogUtil.Log(string.Format("Info Item  Drop Event. {0} Model items updated in {1}",
                    GroupNode.SubGroups.Count.ToString(),
                    GroupNode.Caption), ELogPriority.Information);
                //commit updates to collection
                _DataService.UpdateTPNavTreeOrder(GroupNode.SubGroups);
            }
            catch (Exception ex)
            {
                LogUtil.Log("Error: TemplateViewModel.UpdateGroupOrder", ELogPriority.Error);
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Attempted update of navigation tree positioning failed.", "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// ReorderOnly leaves the collection as it is. IsNewParent inserts at DropIndex when 0
        /// &lt;= DropIndex &lt; Count and otherwise appends: with 3 children, DropIndex 5 or -1
        /// appends. With both flags false, the child is removed. Siblings are then renumbered, and
        /// the group expands unless this was a removal.
        /// </summary>
        public void UpdateGroupOrder(NavTreeViewModel ChildNode, NavTreeViewModel GroupNode, bool IsNewParent, bool ReorderOnly, int DropIndex)
        {
            if (ReorderOnly == false)
            {
                if (IsNewParent)
                {
                    if (DropIndex > -1 && DropIndex < GroupNode.SubGroups.Count)
                    {
                        GroupNode.SubGroups.Insert(DropIndex, ChildNode);
                    }
                    else
                    {
                        GroupNode.SubGroups.Add(ChildNode);
                    }
                }
                else
                {
                    GroupNode.SubGroups.Remove(ChildNode);
                }
            }
            if (GroupNode.SubGroups != null)
            {
                RedoSortOrder(GroupNode);
            }
            if (IsNewParent | ReorderOnly)
            {
                GroupNode.IsExpanded = true;
            }
        }

        /// <summary>
        /// Logs the node, then the sort order and caption of each direct child, then recurses into
        /// the child groups.
        /// </summary>
        private void DumpTree(NavTreeViewModel parent)
        {
            LogUtil.Log(string.Format("Level {0} Sort# {1} - {2}", parent.Level.ToString(), parent.SortOrder.ToString(), parent.Caption), ELogPriority.Information);
            foreach (var child in parent.SubGroups)
            {
                LogUtil.Log(string.Format("{0} - {1}", child.SortOrder.ToString(), child.Caption), ELogPriority.Information);

            }
            foreach (var child in parent.SubGroups)
            {
                if (child.IsGroupItem)
                {
                    DumpTree(child);
                }
            }

        }

        /// <summary>
        /// Depth-first search that stops at the first node with a matching ItemID and returns it
        /// through itemModel. itemModel is set to null on a miss.
        /// </summary>
        private bool TestItemForMatch(NavTreeModel item, long ID, ref NavTreeModel itemModel)
        {
            if (item.ItemID == ID)
            {
                itemModel = item;
                return true;
            }
            NavTreeModel testItem = null;
            foreach (var child in item.SubGroups)
            {
                if (TestItemForMatch(child, ID, ref testItem))
                {
                    itemModel = testItem;
                    return true;
                }
            }
            itemModel = null;
            return false;

        }

        /// <summary>
        /// Returns a new empty NavTreeModel, not null, for IDs &lt;= 0 and for misses, so callers
        /// test ItemID &gt; 0. The root itself is not tested, only its descendants.
        /// </summary>
        protected NavTreeModel FindItemByID(long itemID)
        {
            if (itemID > 0)
            {
                foreach (var child in _FullNavTree.SubGroups)
                {
                    NavTreeModel testItem = null;
                    if (TestItemForMatch(child, itemID, ref testItem))
                    {
                        return testItem;
                    }
                }
            }
            return (new NavTreeModel());
        }

        private bool TestTreeItemForMatch(NavTreeViewModel item, long ID, ref NavTreeViewModel itemModel)
        {
            if (item.NavTreeItem.ItemID == ID)
            {
                itemModel = item;
                return true;
            }
            NavTreeViewModel testItem = null;
            foreach (var child in item.SubGroups)
            {
                if (TestTreeItemForMatch(child, ID, ref testItem))
                {
                    itemModel = testItem;
                    return true;
                }
            }
            itemModel = null;
            return false;
        }

        /// <summary>
        /// Same search over the view-model tree, starting from NavItemsCollection, so the root is
        /// tested too. Returns null on a miss.
        /// </summary>
        protected NavTreeViewModel FindTreeItemByID(long itemID)
        {
            if (itemID > 0)
            {
                foreach (var child in NavItemsCollection)
                {
                    NavTreeViewModel testItem = null;
                    if (TestTreeItemForMatch(child, itemID, ref testItem))
                    {
                        return testItem;
                    }
                }
            }
            return null;
        }

        private void FillTemplateFields(FillTemplateFieldsMessage msg)
        {
            if (FindTreeItemByID(msg.SourceItemID) == null)
            {
                LogUtil.Log("Templates Page: Source item for Fill operation not found; ID: ", (float)msg.SourceItemID,
                    ELogPriority.Information);
                _DialogService.ShowWarningMessage("The source record could not be found.  Fill aborted.", 
                    "Internal Data Error");
            }

            // Only acts when the selected node is the template currently loaded in the data
            // service.
            if (_selectedItem.NavTreeItem.ItemID != this._DataService.GetCurrentTemplate().TEMPLATECODE)
            {
                return;
            }
            // Copies the source template's layout into the current template, including documents
            // and details only when the message asks for them.
            _DataService.CloneLayout(msg.SourceItemID, this._DataService.GetCurrentTemplate().TEMPLATECODE,msg.IncludeDocuments, msg.IncludeDetails);
            
            LogUtil.Log(string.Format("TemplateVM: Copy action completed for {0}", Template.TEMPLATECODE.ToString()), ELogPriority.Information);
            LogUtil.Log(string.Format("TemplateVM: Selected item: {0}", _selectedItem.NavTreeItem.ItemID.ToString()), ELogPriority.Information);

            TemplateStatusChangeMessage statusMsg = new TemplateStatusChangeMessage()
            {
                TemplateCode = this._DataService.CurrentTemplateCode(),
                TemplateFormatType = this._DataService.CurrentTemplateFormat(),
                IsCloning = true,

            };
            Messenger.Default.Send(statusMsg);
            return;
        }
        /// <summary>
        /// Level-1 groups are added to the root. Any other node is added only when its parent has a
        /// positive ID. It is then appended with SortOrder equal to the parent's child count, given
        /// a level (parent level + 1 for groups, -1 for templates), and made _pendingItem. An empty
        /// caption gets a placeholder. Under a parent without an ID, the node is returned but not
        /// added.
        /// </summary>
        protected NavTreeViewModel AddNewModelToTree(NavTreeModel newNavTreeItem, NavTreeViewModel parentModel = null)
        {
            NavTreeViewModel newModel = null;
            if (newNavTreeItem.IsGroupItem && newNavTreeItem.Level == 1)
            {
                // This branch IS for top level groups.....
                NavTreeViewModel newItem = new NavTreeViewModel(newNavTreeItem);
                if (newNavTreeItem.Caption == "")
                {
                    newItem.Caption = "New Template Group";
                }
                NavItemsCollection[0].SubGroups.Add(newItem);
                _pendingItem = newItem;
                newModel = newItem;
            }
            else
            {
                NavTreeViewModel newItem = new NavTreeViewModel(newNavTreeItem, parentModel);
                if (parentModel.NavTreeItem.ItemID > 0)
                {
                    newItem.IsChanged = true;
                    newItem.SortOrder = parentModel.SubGroups.Count;
                    if (newNavTreeItem.IsGroupItem)
                    {
                        if (newNavTreeItem.Caption == "")
                        {
                            newItem.Caption = "New Template Group";
                        }
                        newItem.Level = parentModel.Level + 1;
                    }
                    else
                    {
                        if (newNavTreeItem.Caption == "")
                        {
                            newItem.Caption = "New Template";
                        }
                        newItem.Level = -1;
                    }
                    newItem.NavTreeItem.SortOrder = newItem.SortOrder;
                    newItem.NavTreeItem.Level = newItem.Level;
                    parentModel.IsExpanded = true;
                    parentModel.SubGroups.Add(newItem);
                    this.NavItemsChanged = true;
                    _pendingItem = newItem;
                }
                newModel = newItem;
            }
            return newModel;
        }
        public override void GetData()
        {

            if (_DataService.FenvalixDBReady())
            {
                // Rebuilds the model tree from the flat list. A child is placed only if its parent
                // was placed earlier in the list, and items whose parent is not found are dropped.
                _FullNavTree = new NavTreeModel();
                foreach (NavTreeModel item in _DataService.GetTemplateNavTreeItems(true))
                {
                    if (item.IsGroupItem && item.Level == 1)
                    {
                        _FullNavTree.SubGroups.Add(item);
                    }
                    else
                    {
                        NavTreeModel parent = FindItemByID(item.ParentItemID);
                        if (parent.ItemID > 0)
                        {
                            if (item.IsGroupItem)
                            {
                                // Group levels are recomputed from the parent, and groups are
                                // appended in the order they appear in the list.
                                item.Level = parent.Level + 1;
                                parent.SubGroups.Add(item);
                            }
                            else
                            {
                                item.Level = -1;
                                // Templates are placed by sort order. The loop scans siblings from
                                // the end and inserts after the last one whose SortOrder is <= the
                                // item's. For example, with sibling orders [0, 2, 5] an item with
                                // 3 goes at position 2; an item smaller than all of them goes at
                                // position 0.
                                int pos = 0;
                                if (parent.SubGroups.Count > 0)
                                {
                                    for (int i = parent.SubGroups.Count; i > 0; i--)
                                    {
                                        if (item.SortOrder >= parent.SubGroups[i - 1].SortOrder)
                                        {
                                            pos = (i);
                                            break;
                                        }
                                    }
                                }
                                parent.SubGroups.Insert(pos, item);
                            }

                        }
                    }
                }

                _FullNavTree.Caption = "Full Navigation Tree";
                _RootViewModel = new NavTreeViewModel(_FullNavTree);
                // The collection is replaced rather than refilled, so the change notification
                // below is needed for the tree view to rebind.
                NavItemsCollection = new ObservableCollection<NavTreeViewModel>(new[] { _RootViewModel });
                this.NavItemsChanged = false;
                this.RaisePropertiesChanged(new string[] { "NavItemsCollection" });
                if (NavItemsCollection.Count > 0)
                {
                    // Listeners receive the root view model of the rebuilt tree.
                    Messenger.Default.Send<TemplateNavLoadedMessage>(new TemplateNavLoadedMessage() { RootItem = NavItemsCollection[0] });
                }
            }

        }
        #endregion
        #region Combo Lists Properties & Methods

        /// <summary>
        /// These lookup properties call the data service on every read.
        /// </summary>
        public List<Fenvalix.Common.EnumLabelBinder> LanguageTypes
        {
            get { return _DataService.GetLanguageTypes(); }
        }
        public List<Fenvalix.Common.EnumLabelBinder> SubjectTypes
        {
            get { return _DataService.GetSubjectTypes(true); }
        }
        public List<Fenvalix.Common.EnumLabelBinder> DocDetailFormats
        {
            get { return _DataService.GetDocDetailFormats(); }
        }
        public List<Fenvalix.Common.EnumLabelBinder> NavigationClasses
        {
            get { return _DataService.GetNavigationClasses(); }
        }
        public List<Fenvalix.Common.EnumLabelBinder> FlagImages
        {
            get { return _DataService.GetFlagImages(); }
        }

        public List<Fenvalix.Common.EnumLabelBinder> GroupClasses
        {
            get { return _DataService.GetGroupClasses(); }
        }

        public List<Fenvalix.Common.EnumLabelBinder> UserStartups { get; set; }
        public List<Fenvalix.Common.EnumLabelBinder> InfoValueTypes { get; set; }
        public List<Fenvalix.Common.EnumLabelBinder> InfoControlTypes { get; set; }

        public void FillComboLists()
        {
            _DataService.GetLanguageTypes();
            _DataService.GetSubjectTypes(true);
            _DataService.GetDocDetailFormats();
            _DataService.GetNavigationClasses();
            _DataService.GetFlagImages();
            _DataService.GetGroupClasses();
        }

        public ObservableCollection<IndexedNameListItem> SourceTemplates { get; set; }
        /// <summary>
        /// This list and the ones below are filled once in the constructor; after that they are
        /// replaced only if these Fill methods are called again.
        /// </summary>
        public void FillSourceTemplatesList()
        {
            SourceTemplates = new ObservableCollection<IndexedNameListItem>(_DataService.GetSourceTemplatesList());
        }

        public ObservableCollection<PLACEFORMATLOOKUP> PlaceFormatTypes { get; set; }
        public void FillPlaceFormatList()
        {
            PlaceFormatTypes = new ObservableCollection<PLACEFORMATLOOKUP>(_DataService.GetPlaceFormatList());
        }

        public ChangeTrackingCollection<EVENTTYPELOOKUPVM> EventTypes { get; set; }
        public void FillEventTypesList()
        {
            // EventTypes is wrapped in a ChangeTrackingCollection, unlike the other lists, which
            // are plain ObservableCollections.
            EventTypes = new ChangeTrackingCollection<EVENTTYPELOOKUPVM>(_DataService.GetEventTypes().EventTypes);
        }

        public ObservableCollection<C3DOCTYPE> C3DocTypes { get; set; }
        public void Fillc3DocTypesList()
        {
            C3DocTypes = new ObservableCollection<C3DOCTYPE>(_DataService.GetC3DocTypes());
        }
        #endregion
        #region Cleanup
        /// <summary>
        /// Cleanup the ViewModel as the view is shutting down.
        /// </summary>
        public void Cleanup()
        {
        }
        #endregion

        public void ExecuteCopyCommand()
        {
        }

        /// <summary>
        /// The numbers match the TemplateViews indexes that the editors navigate to: 0 blank, 1
        /// group, 2 template.
        /// </summary>
        private enum EditorViewPanels
        {
            Blank = 0,
            TemplateGroup = 1,
            Template = 2,
        }
    }
}
