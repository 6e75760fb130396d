/*
 * Shows a grid of subjects of one type in a dialog and sends the rows the user picks to be linked
 * elsewhere. The SubjectType setter selects the matching navigation node and rebuilds the search
 * controls. GetGridList loads the full subject list on every call, and builds a targeted list only
 * once: research-objective targets first, or recent link targets when there are none.
 * RefreshDataList and ResetGridDataSet then choose which of the two lists the grid shows.
 * Initialize must run to create the commands and subscribe to record changes, and LimitedClear or
 * Cleanup undo that; linking goes out as an AddLinkSubjectMessage over the DevExpress messenger.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using Kjs.AppLife.Update.Wpf;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using System.Windows;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Overrides of the base class supply the subject-specific pieces for rows of
    /// SubjListItemModel: the list itself, column setup, context menus, search option checks, list
    /// index and id lookups, and the action request that links and closes.
    /// </summary>
    public class SubjectSelectorViewModel : NavigatedViewModel<SubjListItemModel>, INavigatedViewModel
    {
        /// <summary>
        /// Copied into every AddLinkSubjectMessage that ExecuteLinkSubjects sends, so the receiver
        /// gets the mode set by whoever opened the selector.
        /// </summary>
        private ELinkMode _LinkMode;
        private Guid _SSModelGuid;
        /// <summary>
        /// Complete subject list, replaced on every RefreshDataList; ResetGridDataSet points the
        /// grid back at it whenever targeted display is off.
        /// </summary>
        private ObservableCollection<SubjListItemModel> _fullListItems;
        /// <summary>
        /// Built by GetGridList only while it is null and reused after that, so targets are worked
        /// out once until Cleanup nulls it. Its item count also decides TargetedMode when
        /// ResearchObjectiveID is set to null.
        /// </summary>
        private ObservableCollection<SubjListItemModel> _targetedListItems;
        /// <summary>
        /// Guards the add and link handlers against re-entry, and keeps OnActionRequest from
        /// starting a link while one is already running.
        /// </summary>
        private bool _opInProgress = false;
        private Window _dialogOwnerWindow= null;
        /// <summary>
        /// Makes OnActionRequest act only once, so a second request neither links again nor sets
        /// DialogResult a second time.
        /// </summary>
        private bool _closed = false;

        /// <summary>
        /// Null when there is no research objective. A value of 0 skips the target lookup in
        /// GetGridList; larger ids load that objective's targets.
        /// </summary>
        private long? _ResearchObjectiveID;
        private bool _TargetedMode;
        private bool _ResearchMode;
        /// <summary>
        /// Chooses the targeted list over the full list for display, but only takes effect together
        /// with _TargetedMode.
        /// </summary>
        private bool _ShowTargetedSubjects;
        /// <summary>
        /// Label for the targeted list. GetGridList sets it to research targets, then switches it
        /// back to this text when recent targets are used instead.
        /// </summary>
        private string _TargetText = "Recent Targets";
        private string _BirthText;
        private string _DeathText;
        private string _ParentsText;
        private string _SpousesText;
        private string _ChildrenText;
        private string _NameText;

        /// <summary>
        /// Both commands are null until Initialize creates them, and LimitedClear and Cleanup set
        /// them back to null.
        /// </summary>
        public DevExpress.Mvvm.DelegateCommand AddSubjectCommand { get; set; }
        public DevExpress.Mvvm.DelegateCommand LinkSubjectsCommand { get; set; }
        public string KeyName { get; set; }
        public Window DialogOwnerWindow
        {
            get => _dialogOwnerWindow;
            // Besides storing the window, passes it to the dialog service, so later dialogs raised
            // through _DialogService get this owner.
            set
            {
                _dialogOwnerWindow = value;
                _DialogService.SetOwnerWindow(_dialogOwnerWindow);
            }
        }
        // dictionaries used to build the hint about what is being linked
        Dictionary<long, string> _ParentDict = new Dictionary<long, string>();
        /// <summary>
        /// Keys are subject ids, so a relative reached through more than one family group appears
        /// only once; the values are the names shown in the hint.
        /// </summary>
        Dictionary<long, string> _ChildDict = new Dictionary<long, string>();
        Dictionary<long, string> _SpouseDict = new Dictionary<long, string>();

        //************************************************************************************** Properties *********************************************************************
        public ESubjectType SubjectType
        {
            get { return _SubjectType; }
            set
            {
                // Only a real change reloads anything, so assigning the same type again keeps the
                // current node, columns and search controls.
                if (_SubjectType != value)
                {
                    _SubjectType = value;
                    // Each type picks its node under the Subjects category, with Ship mapped to
                    // the Group node. Any other value, such as ALL, leaves no node selected.
                    switch (_SubjectType)
                    {
                        case ESubjectType.Person:
                            _SelectedTreeItem = FindNavTreeModel((long)ENavCategory.Subjects, (long)ENavGroup.Individual);
                            break;
                        case ESubjectType.Organization:
                            _SelectedTreeItem = FindNavTreeModel((long)ENavCategory.Subjects, (long)ENavGroup.Organization);
                            break;
                        case ESubjectType.Location:
                            _SelectedTreeItem = FindNavTreeModel((long)ENavCategory.Subjects, (long)ENavGroup.Location);
                            break;
                        case ESubjectType.Ship:
                            _SelectedTreeItem = FindNavTreeModel((long)ENavCategory.Subjects, (long)ENavGroup.Group);
                            break;
                        case ESubjectType.Incident:
                            _SelectedTreeItem = FindNavTreeModel((long)ENavCategory.Subjects, (long)ENavGroup.Incident);
                            break;
                        default:
                            _SelectedTreeItem = null;
                            break;
                    }
                    // _IsTreeItemSelected records whether a node was found. Navigation then runs
                    // with that node before the search controls are rebuilt from the current
                    // search text, option and condition.
                    _IsTreeItemSelected = _SelectedTreeItem != null;
                    ProcessViewNavigation();
                    ResetControlsList(_SearchText, _SelectedOptionID, _SelectedConditionID);  // this is necessary for adding and searching so that the settings control fields are populated
                }
            }
        }
        public ELinkMode LinkMode
        {
            get { return _LinkMode; }
            set
            {
                _LinkMode = value;
                switch (_LinkMode)
                {
                    case ELinkMode.Single:
                        break;
                    case ELinkMode.Multi:
                        break;
                    case ELinkMode.External:
                        break;
                }
            }
        }
        public long? ResearchObjectiveID   // is set if the window is opened from within a research objective control
        {
            get { return _ResearchObjectiveID; }
            set
            {
                _ResearchObjectiveID = value;
                // With no objective, targeted mode stays on only if a targeted list already holds
                // items, and the full list is shown by default. With an objective, all three flags
                // are turned on. TargetedMode is assigned before ShowTargetedSubjects because that
                // setter may call ResetGridDataSet, which reads _TargetedMode to choose the list.
                if (!_ResearchObjectiveID.HasValue)
                {
                    ResearchMode = false;
                    TargetedMode = _targetedListItems != null && _targetedListItems.Count > 0;
                    ShowTargetedSubjects = false;
                }
                else
                {
                    ResearchMode = true;
                    TargetedMode = true;
                    ShowTargetedSubjects = true;
                }
            }
        }
        public bool TargetedMode
        {
            get { return _TargetedMode; }
            set
            {
                _TargetedMode = value;
                RaisePropertyChanged("TargetedMode");
            }
        }
        public bool ResearchMode
        {
            get { return _ResearchMode; }
            set
            {
                _ResearchMode = value;
                RaisePropertyChanged("ResearchMode");
            }
        }
        public bool ShowTargetedSubjects
        {
            get { return _ShowTargetedSubjects; }
            set
            {
                // Only a real change marks the search parameters dirty and swaps the grid's item
                // set through ResetGridDataSet. Both change notifications are raised even when the
                // value is unchanged.
                bool Changed = _ShowTargetedSubjects != value;
                _ShowTargetedSubjects = value;
                if (Changed)
                {
                    _SearchParamsChanged = true;
                    ResetGridDataSet();
                }
                RaisePropertiesChanged("GridItemsSet");
                RaisePropertyChanged("ShowTargetedSubjects");
            }
        }
        public string TargetText
        {
            get { return _TargetText; }
            set
            {
                _TargetText = value;
                RaisePropertyChanged("TargetText");
            }
        }

        // these properties are utilized in the hint display
        public string BirthText
        {
            get { return _BirthText; }
            set
            {
                _BirthText = value;
                RaisePropertyChanged("BirthText");
            }
        }
        public string DeathText
        {
            get { return _DeathText; }
            set
            {
                _DeathText = value;
                RaisePropertyChanged("DeathText");
            }
        }
        public string ParentsText
        {
            get { return _ParentsText; }
            set
            {
                _ParentsText = value;
                RaisePropertyChanged("ParentsText");
            }
        }
        public string SpousesText
        {
            get { return _SpousesText; }
            set
            {
                _SpousesText = value;
                RaisePropertyChanged("SpousesText");
            }
        }
        public string ChildrenText
        {
            get { return _ChildrenText; }
            set
            {
                _ChildrenText = value;
                RaisePropertyChanged("ChildrenText");
            }
        }
        public string NameText
        {
            get { return _NameText; }
            set
            {
                _NameText = value;
                RaisePropertyChanged("NameText");
            }
        }

        // ******************************************************************************* Constructor **************************************************************************

        public SubjectSelectorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService,
                                    IReportService reportService)
            : base(dataService, dialogService, configService, mediaService, reportService)
        {
            // NewMessageAdded compares the screen type of each incoming record-change message
            // against this value and ignores any other screen type.
            _ThisViewDataType = EClzScreenTypes.Subjects;
            NavClass = ENavigation_Class.ncSubject;
            NavTreeTitle = "Subject Types";
            _SSModelGuid = Guid.NewGuid();
            _CurrentListType = EListControlTypes.FullList;
            _TreeColSettings = null;
            // Subscribes under the shutdown confirmation token; the false argument means messages
            // of derived types are not delivered. ShutdownActionMessageMonitor then cleans up this
            // view model and answers the callback.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
            GetNavData(true);
            // Runs during construction, so the _SubjectType comparison inside
            // GetPrevSearchToolSettings sees whatever value the field holds before any caller
            // assigns SubjectType.
            GetPrevSearchToolSettings();
        }

        //************************************************************************************** Methods *********************************************************************

        private void NewMessageAdded(RecordChangeMessage obj)
        {
            // add the item to the list
            // Return if the message screen type is not this screen type
            if (obj.ScreenType != _ThisViewDataType) return;
            // For a subject record, the new row is fetched by id, appended to the current grid set
            // and made the current item. Other listeners are then told to refresh their subject
            // lists.
            SubjListItemModel item = _DataService.GetSubjListItem(obj.ID);
            GridItemsSet.Add(item);
            CurrentGridItem = item;
            Messenger.Default.Send<String>("REFRESH THE SUBJECTS LIST");
            // Queued at Input priority, which is below DataBind and Render, so pending binding and
            // layout work for the added row runs before BringNewInfoView selects it.
            Application.Current.Dispatcher.InvokeAsync(() =>
            {
                BringNewInfoView(item);
            }, System.Windows.Threading.DispatcherPriority.Input);

        }
        private void BringNewInfoView(SubjListItemModel item)
        {
            // If rows are already selected, the new row joins that selection; otherwise it becomes
            // the single selected row. Either way the navigation tree is then asked to select the
            // same subject.
            if (SelectedGridItems.Count > 0)
            {
                SelectedGridItems.Add(item);
            }
            else
            {
                SelectedGridItem = item;
            }
            Messenger.Default.Send(new SelectNavTreeItemMessage() { ScreenType = EClzScreenTypes.Subjects, SelectItem = item });
        }
        // Verifies that all of the search options passed in to the search tool are valid grid options manually when the options list has been modified
        protected override bool SearchOptionListValid()
        {
            List<string> GridListHeaders = new List<string>();
            if (_SubjectType == ESubjectType.Person) // add or remove the Other Surname option based on context
            {
                GridListHeaders.Add("Surname, Given Name");
                GridListHeaders.Add("Other Surname, Given Name");
            }
            // Each column header is compared only up to its first pipe; for example, a header
            // "Born|Date" counts as "Born".
            foreach (MainGridColumnSettings col in _GridColSettings)
            {
                var colHeader = col.HeaderText;
                int Pipe = colHeader.IndexOf("|");
                if (Pipe > -1)
                {
                    colHeader = col.HeaderText.Substring(0, Pipe);
                }
                GridListHeaders.Add(colHeader);
            }
            bool IsValid = true;
            // Separator entries are skipped. Any other option whose text matches neither a column
            // header nor one of the two Person names makes the result false, and an empty options
            // list is valid.
            foreach (IndexedStringItem item in _SearchOptionsList)
            {
                if (!item.IsSeparator && !GridListHeaders.Contains(item.Value))
                {
                    IsValid = false;
                }
            }
            return IsValid;
        }
        protected override void AddCustomSearchOptions()   // the custom columns need to be added to the search options list -- they are not available in the display columns
        {
            // Each ID is taken from the list count just before its add, so numbering continues the
            // list; with 5 existing options the two new entries get IDs 5 and 6. These two names
            // must match the ones SearchOptionListValid adds, or the options list would be judged
            // invalid.
            if (_SubjectType == ESubjectType.Person)
            {
                var OptionName = "Surname, Given Name";
                _SearchOptionsList.Add(new IndexedStringItem() { ID = _SearchOptionsList.Count, Value = OptionName });
                _OptionItemList.Add(new OptionListItem()   // add placeholders to match to the options list for processing searches to columns that are not displayed
                {
                    Header = OptionName,
                    MappingName = "<advanced 1>", 
                    ConditionType = EToolPanelConditionTypes.String, 
                    DefaultCondition = 0
                });
                OptionName = "Other Surname, Given Name";
                _SearchOptionsList.Add(new IndexedStringItem() { ID = _SearchOptionsList.Count, Value = OptionName });
                _OptionItemList.Add(new OptionListItem()   // add placeholders to match to the options list for processing searches to columns that are not displayed
                {
                    Header = OptionName,
                    MappingName = "<advanced 2>",
                    ConditionType = EToolPanelConditionTypes.String,
                    DefaultCondition = 0
                });
            }
        }
        /// <summary>
        /// Must run before the view is used, because until then both commands are null and new
        /// subject records are not picked up. Cleanup unregisters the record-change handler only
        /// when AddSubjectCommand is non-null, which ties that step to this method having run.
        /// </summary>
        public void Initialize()
        {
            AddSubjectCommand = new DevExpress.Mvvm.DelegateCommand(ExecuteAddSubject, CanExecuteAddSubject, null);
            LinkSubjectsCommand = new DevExpress.Mvvm.DelegateCommand(ExecuteLinkSubjects, CanExecuteLinkSubjects, null);
            Messenger.Default.Register<RecordChangeMessage>(this, NewMessageAdded);
        }
        /// <summary>
        /// Undoes Initialize and saves the column layout, but keeps the grid, the lists and the
        /// shutdown subscription. After this, Cleanup skips the record-change unregistration
        /// because AddSubjectCommand is already null.
        /// </summary>
        public void LimitedClear()
        {
            Messenger.Default.Unregister<RecordChangeMessage>(this, NewMessageAdded);
            SaveColumnDetails();
            AddSubjectCommand = null;
            LinkSubjectsCommand = null;
        }
        /// <summary>
        /// Linking needs at least one selected row, while adding a subject has no precondition.
        /// </summary>
        private bool CanExecuteLinkSubjects()
        {
            return SelectedGridItems.Count > 0;
        }
        private void ExecuteLinkSubjects()
        {
            if (!_opInProgress)
            {
                _opInProgress = true;
                // Search tool settings are stored first. Then only the id and type of each
                // selected row are copied into new SubjListItemModel objects, so the message
                // carries fresh objects rather than the grid's row instances.
                SetSearchToolSettings();
                List<SubjListItemModel> items = new List<SubjListItemModel>();
                foreach (object item in SelectedGridItems)
                {
                    items.Add(new SubjListItemModel() { SUBJECTID = (item as SubjListItemModel).SUBJECTID, SUBJECTTYPE = (item as SubjListItemModel).SUBJECTTYPE });
                }
                AddLinkSubjectMessage message = new AddLinkSubjectMessage() { SelectedGridItems = items, SubjectType = _SubjectType, LinkMode = LinkMode };
                Messenger.Default.Send<AddLinkSubjectMessage>(message);
                _opInProgress = false;
            }
        }
        private bool CanExecuteAddSubject()
        {
            return true;
        }

        private void ExecuteAddSubject()
        {
            if (!_opInProgress)
            {
                _opInProgress = true;
                // Shows a modal NewSubjectView for the current SubjectType, owned by the
                // application's main window and placed on screen by the helper. ShowDialog blocks
                // until the window closes; after that the owner is cleared and Close is called.
                NewSubjectView AddSubjectView = new NewSubjectView(SubjectType);
                AddSubjectView.Owner = Application.Current.MainWindow;
                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(AddSubjectView, 0.3);
                AddSubjectView.ShowDialog();
                AddSubjectView.Owner = null;
                AddSubjectView.Close();
            }
            _opInProgress = false;
        }
        public override void InvalidateCommands()
        {
            base.InvalidateCommands();
        }
        public override bool CanDoToggleCompositeCommand()  // always return false since this viewmodel is not intended to be used to display composite columns
        {
            return false;
        }

        protected override void RefreshDataList()
        {
            SetBusyIndicator(true, false, "Loading Data...");
            // Requires GetGridView to have created the view, since SupportedViews[0] is read
            // directly. Inside BeginInit and EndInit the full list is always reloaded, while the
            // targeted list is built only on the first call. The grid is bound to the targeted
            // list only when targeted mode and targeted display are both on and that list exists.
            SupportedViews[0].View.BeginInit();
            {
                _fullListItems = GetGridList();
                if (_TargetedMode && _ShowTargetedSubjects && _targetedListItems != null)
                {
                    _listItems = _targetedListItems;
                }
                else
                {
                    _listItems = _fullListItems;
                }
            }
            SupportedViews[0].View.EndInit();
            RaisePropertyChanged("GridItemsSet");
            SetBusyIndicator(false, false, "Loading Data...");
        }
        /// <summary>
        /// Returns the grid view, creating it when none exists yet.
        /// </summary>
        /// <returns></returns>
        public MainGridView GetGridView()
        {
            // Only the first call adds a ViewVM, and later calls return the same MainGridView.
            // Several members read SupportedViews[0] without a check, so this must run first.
            if (SupportedViews.Count == 0)
            {
                SupportedViews.Add(new ViewVM() { View = new MainGridView(), ViewDisplay = "SubjSelectorView", ViewType = typeof(MainGridView),
                                          ViewModelType = typeof(SubjectSelectorViewModel)});
            }
            return SupportedViews[0].View as MainGridView;
        }
        public void ClearGridView()
        {
            // Also clears the selected tree node. The first slot is set to null before Clear, and
            // the null checks let this run even when no view was ever created.
            _SelectedTreeItem = null;
            _IsTreeItemSelected = false;
            if (SupportedViews != null && SupportedViews.Count > 0)
            {
                SupportedViews[0] = null;
            }
            SupportedViews?.Clear();
        }
        protected override void SetContextMenuItems()   // Individual Event screens & subject search 
        {
            (SupportedViews[0].View as MainGridView).MainGrid.ContextMenu = GetCtrlContextMenuItems();
            // Two menus are built here. The grid's own WPF ContextMenu comes from
            // GetCtrlContextMenuItems and holds only the two column commands. ContextMenuItems
            // adds the toolbar and group-by toggles in front of those same two commands.
            ContextMenuItems = new List<ContextMenuItem>();

            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = _toolBarCaption,               /*Show|Hide Toolbar*/
                AltCaption = _toolBarAltCaption,
                Command = ShowToolbarCommand,
                IsSeparator = false,
                IsCheckable = true,
                CheckProperty = "ShowToolBar"
            });
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = _groupByCaption,              /* Show Group By | Hide Group By */
                AltCaption = _groupByAltCaption,
                Command = ShowGroupByCommand,
                IsSeparator = false,
                IsCheckable = true,
                CheckProperty = "ShowGroupBy"
            });
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = "Choose Columns to display",
                Command = ChooseColumnsCommand,
                IsSeparator = false
            });
            ContextMenuItems.Add(new ContextMenuItem()
            {
                Caption = "Apply Best Fit - All columns",
                Command = BestFitColumnsCommand,
                IsSeparator = false,
                IsCheckable = false
            });
        }
        public System.Windows.Controls.ContextMenu GetCtrlContextMenuItems()
        {
            // A new menu is built on every call, so each assignment gets its own instance, bound
            // to the same shared commands.
            System.Windows.Controls.ContextMenu contextMenu = new System.Windows.Controls.ContextMenu()
            {
                Items = {
                          new System.Windows.Controls.MenuItem
                          {
                              Header = "Choose Columns to display",
                              Command = ChooseColumnsCommand
                          },
                          new System.Windows.Controls.MenuItem
                          {
                              Header = "Apply Best Fit - All columns",
                              Command = BestFitColumnsCommand
                          },
                          }
            };

            return contextMenu;
        }
        protected override void SetupGridColumns()
        {
            // Does nothing until a view exists. Once one does, _SelectedTreeItem is read without a
            // null check, so a node must already be selected; the SubjectType setter does that for
            // the five named types.
            if (SupportedViews.Count > 0)
            {
                // With neither custom nor default column definitions on the node, the problem is
                // logged and shown to the user, and the grid is left unchanged.
                if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) && string.IsNullOrEmpty(_SelectedTreeItem.DefaultGridColumns))
                {
                    LogUtil.Log($"There are no column settings available for template or group type: {_SelectedTreeItem.Caption}.", ELogPriority.Warning);
                    _DialogService.ShowErrorMessage($"There are no column settings available for this template or group type.", "Display Error");
                    return;
                }
                // Custom columns are regenerated when the node has none yet or no column settings
                // are loaded, and the result is stored back on the node.
                if (string.IsNullOrEmpty(_SelectedTreeItem.CustomGridColumns) || _GridColSettings.Count == 0)
                {
                    _SelectedTreeItem.CustomGridColumns = UpdateGridColumnSettings();
                }
                MainGridView gridView = (MainGridView)SupportedViews[0].View;
                if (gridView != null)
                {
                    // Passes whether the data service reports a primary external id. Sorting is
                    // applied only when saved sort settings exist, and the grid is then tagged
                    // with this screen type.
                    gridView.SetupGridColumns(_GridColSettings, _DataService.GetPrimaryExternalID().HasValue, true);
                    RaisePropertiesChanged("GridColumnSettings");
                    if (_GridSortSettings != null)
                    {
                        gridView.SetupGridSorting(_GridSortSettings);
                    }
                    gridView.MyScreenType = _ThisViewDataType;

                }
            }
        }
        protected override ObservableCollection<SubjListItemModel> GetGridList()
        {
            // The targeted list is filled only while it is null, so target lookup happens once
            // until Cleanup, while the full list returned at the end is rebuilt on every call.
            if(_targetedListItems == null)
            {
                _targetedListItems = new ObservableCollection<SubjListItemModel>();
                // Research targets are read only in targeted mode with an objective id;
                // ResearchObjectiveID's setter turns targeted mode on whenever an id is given.
                if (_TargetedMode && _ResearchObjectiveID.HasValue)
                { 
                    if(_ResearchObjectiveID > 0)  // 0 would be a new Research Objective with no saved research targets
                    { 
                        ChangeTrackingCollection<RESEARCHTARGETLINKVM> ResearchTargetLinks = null;
                        // When no objective is current, the saved target links are read by id.
                        // When the current objective has this id, its in-memory ResearchTargets
                        // are used instead. A different current objective yields no targets.
                        if (_DataService.GetCurrentResearchObjective() == null)
                        {
                            ResearchTargetLinks = _DataService.GetSubjectTargetsForObjective(_ResearchObjectiveID.GetValueOrDefault());
                        }
                        else if (_DataService.GetCurrentResearchObjective() != null && _DataService.GetCurrentResearchObjective().RESEARCHOBJECTIVEID == _ResearchObjectiveID.GetValueOrDefault())
                        {
                            ResearchTargetLinks = _DataService.GetCurrentResearchObjective().ResearchTargets;
                        }
                        if (ResearchTargetLinks != null)
                        {
                            foreach (RESEARCHTARGETLINKVM link in ResearchTargetLinks)
                            {
                                // Each subject type keeps links of one research target type only:
                                // Person to Person, Organization to Business, Ship to Ship,
                                // Location to Building, and Incident to Artifact. ALL keeps none.
                                switch (_SubjectType)
                                {
                                    case ESubjectType.Person:
                                        if (link.TARGETTYPE == EResearchTargetType.Person)
                                        {
                                            _targetedListItems.Add(_DataService.GetSubjListItem(link.TARGETID.GetValueOrDefault()));
                                        }
                                        break;
                                    case ESubjectType.Organization:
                                        if (link.TARGETTYPE == EResearchTargetType.Business)
                                        {
                                            _targetedListItems.Add(_DataService.GetSubjListItem(link.TARGETID.GetValueOrDefault()));
                                        }
                                        break;
                                    case ESubjectType.Ship:
                                        if (link.TARGETTYPE == EResearchTargetType.Ship)
                                        {
                                            _targetedListItems.Add(_DataService.GetSubjListItem(link.TARGETID.GetValueOrDefault()));
                                        }
                                        break;
                                    case ESubjectType.Location:
                                        if (link.TARGETTYPE == EResearchTargetType.Building)
                                        {
                                            _targetedListItems.Add(_DataService.GetSubjListItem(link.TARGETID.GetValueOrDefault()));
                                        }
                                        break;
                                    case ESubjectType.Incident:
                                        if (link.TARGETTYPE == EResearchTargetType.Artifact)
                                        {
                                            _targetedListItems.Add(_DataService.GetSubjListItem(link.TARGETID.GetValueOrDefault()));
                                        }
                                        break;
                                    case ESubjectType.ALL:
                                        break;
                                }
                            }
                        }
                    }
                }
                // The label is set to research targets even when none were found, and changes only
                // if recent targets end up being used.
                TargetText = "Research Targets";
                if (_targetedListItems.Count == 0 && _ConfigService.GetOptions().NumberRecentEditsToTrackSubjLinks > 0)   // no research targets were found so get recents if enabled
                {
                    List<ALTERNATETARGETLINK> targets = null;
                    targets = _DataService.GetAlternateTargetLinks();
                    if (targets != null)
                    {
                        // Recent links are matched on the numeric value of the subject type
                        // itself, unlike research links, which go through EResearchTargetType. For
                        // example, a Person selector keeps links whose TARGETTYPE equals
                        // (long)ESubjectType.Person.
                        foreach (ALTERNATETARGETLINK link in targets)
                        {
                            switch (_SubjectType)
                            {
                                case ESubjectType.Person:
                                    if (link.TARGETTYPE == ((long)ESubjectType.Person))
                                    {
                                        _targetedListItems.Add(_DataService.GetSubjListItem((long)link.TARGETID));
                                    }
                                    break;
                                case ESubjectType.Organization:
                                    if (link.TARGETTYPE == ((long)ESubjectType.Organization))
                                    {
                                        _targetedListItems.Add(_DataService.GetSubjListItem((long)link.TARGETID));
                                    }
                                    break;
                                case ESubjectType.Ship:
                                    if (link.TARGETTYPE == ((long)ESubjectType.Ship))
                                    {
                                        _targetedListItems.Add(_DataService.GetSubjListItem((long)link.TARGETID));
                                    }
                                    break;
                                case ESubjectType.Location:
                                    if (link.TARGETTYPE == ((long)ESubjectType.Location))
                                    {
                                        _targetedListItems.Add(_DataService.GetSubjListItem((long)link.TARGETID));
                                    }
                                    break;
                                case ESubjectType.Incident:
                                    if (link.TARGETTYPE == ((long)ESubjectType.Incident))
                                    {
                                        _targetedListItems.Add(_DataService.GetSubjListItem((long)link.TARGETID));
                                    }
                                    break;
                                case ESubjectType.ALL:
                                    break;
                            }
                        }
                    }
                    // Finding recent targets turns targeted mode on through the property, so its
                    // change notification fires.
                    if (_targetedListItems.Count > 0)
                    {
                        TargetedMode = true;
                        TargetText = "Recent Targets";
                    }
                }
                if (_targetedListItems.Count == 0)  //Set the list mode to GLOBAL
                {
                    // Backing fields are set directly here, so no notifications fire and
                    // ShowTargetedSubjects' setter does not reset the grid in the middle of
                    // loading.
                    _TargetedMode = false;
                    _ShowTargetedSubjects = false;
                }
                else
                {
                    // if targets are selected based on context, set it into target mode
                    if (ResearchMode)
                    {
                        _ShowTargetedSubjects = true;
                    }
                    else
                    {
                        // Outside research mode, whether targets are shown first comes from the
                        // InitiallySelectTargets option.
                        _ShowTargetedSubjects = _ConfigService.GetOptions().InitiallySelectTargets;
                    }
                }
            }
            // Built from the subject type as an int, the current list type and the current
            // external file id; RefreshDataList stores the result in _fullListItems.
            return _DataService.BuildSubjectsList((int)_SubjectType, _CurrentListType, _DataService.GetCurrentExtFileID());
        }

        /// <summary>
        /// Searches linearly by SUBJECTID rather than by reference, so a copy with the same id is
        /// found. With ids [4, 9, 12], a row with id 9 gives 1, and an absent id gives -1.
        /// </summary>
        public override int GetListIndex(Object o)
        {
            for (var i = 0; i < GridItemsSet.Count; i++)
            {
                if (GridItemsSet[i].SUBJECTID == (o as SubjListItemModel).SUBJECTID)
                {
                    return i;
                }
            }
            return -1;
        }

        protected override long GetIDNumber(Object o)
        {
            // Null maps to -1, the same value GetListIndex returns when it finds no match.
            if (o == null) return -1;
            return (o as SubjListItemModel).SUBJECTID;
        }

        protected override MainGridSettings GetDefaultCompositeColumnSettings()
        {
            // Composite columns are not offered in this view, as CanDoToggleCompositeCommand
            // shows, so the defaults are empty lists rather than null.
            List<MainGridColumnSettings> DefaultMainColumns = new List<MainGridColumnSettings>();
            List<GridSortSettings> DefaultSortColumns = new List<GridSortSettings>();

            // returns empty column and sort settings
            return new MainGridSettings() { Columns = DefaultMainColumns, SortDescriptions = DefaultSortColumns };
        }
        private void ResetGridDataSet()
        {
            try
            {
                // The wait cursor is cleared on both the normal and the exception path. Old
                // matches are cleared before the grid is pointed at the other list.
                Mouse.OverrideCursor = Cursors.Wait;
                ClearMatches();
                if (_TargetedMode && _ShowTargetedSubjects)
                {
                    GridItemsSet = _targetedListItems;
                }
                else
                {
                    GridItemsSet = _fullListItems;
                }
                // The filter flag is saved first because the block below clears both flags. As a
                // result, an earlier search is dropped, while an earlier filter is applied again
                // to the new set.
                bool savefilter = _FilterActive;
                if (_FilterActive || _SearchActive)    // a filter or search is active so need to apply to to the new set
                {
                    _FilterActive = false;
                    _SearchActive = false;
                    _CurrentMatchPsn = -1;
                    _SearchParamsChanged = true;
                    _SearchParametersList.Clear();
                }

                if (savefilter)   // filter results
                {
                    FilterActive = true; //BuildMatchedRows requires the FilterActive or _SearchActive flags be set
                    (SupportedViews[0].View as MainGridView).MainGrid.BeginDataUpdate();
                    // Matches are rebuilt between BeginDataUpdate and EndDataUpdate so the grid
                    // takes the changes in one batch, and then the filter action runs.
                    BuildMatchedRows(true, _SearchActive);
                    (SupportedViews[0].View as MainGridView).MainGrid.EndDataUpdate();
                    PerformFilterAction(true);
                }
                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                // The error is logged and shown, and the cursor is reset; nothing is rethrown.
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while resetting the filter results.", "Contact Fenvalix support", ex, true);
                Mouse.OverrideCursor = null;
            }
        }
        protected override void OnActionRequest(object sender, EventParamArgs e)
        {
            // Acts once per view model. Selected rows are linked unless an operation is under way,
            // and the window hosting the grid then gets DialogResult true, which closes a modal
            // dialog even when no rows were selected.
            if (!_closed)
            {
                _closed = true;
                if (SelectedGridItems.Count > 0 && !_opInProgress)
                {
                    ExecuteLinkSubjects();
                }
                Window.GetWindow(SupportedViews[0].View).DialogResult = true;
            }
        }
        protected void GetPrevSearchToolSettings()
        {
            LastLinkSearchSettings linkSettings = null;
            // Sends a callback under the request token. Whoever answers must call it during Send,
            // because linkSettings is read right after; with no responder it stays null and
            // nothing is restored.
            Messenger.Default.Send<Action<LastLinkSearchSettings>>((LastSearchSettings) =>
            {
                linkSettings = LastSearchSettings;
            }, "REQUEST FOR LAST LINK SETTINGS");
            if(linkSettings != null)
            {
                PrevSettingsSubjectType = linkSettings.PrevSubjectType;
                SelectedOptionID = linkSettings.OptionID;
                SelectedConditionID = linkSettings.ConditionID;
                SearchText = linkSettings.SearchText;
                // The text, option and condition are restored in every case. They become the
                // defaults only when the previous search was for the same subject type, or when
                // this selector covers ALL.
                if (_SubjectType == ESubjectType.ALL || PrevSettingsSubjectType == _SubjectType)
                {
                    DefaultOptionID = SelectedOptionID;
                    DefaultConditionID = SelectedConditionID;
                }
            }
        }
        public void UpdateHintData(object rowData)
        {
            // The dictionaries are cleared first so that relatives of a previous row do not carry
            // over.
            _ParentDict.Clear();
            _SpouseDict.Clear();
            _ChildDict.Clear();
            // rowData must be a SubjListItemModel. An id of 0 or below skips the family lookup, so
            // the hint shows only name and event text.
            SubjListItemModel row = rowData as SubjListItemModel;
            long id = row.SUBJECTID;
            if (id > 0)
            {
                List<AssertedTargetModel> Grps = _DataService.GetSubjectFamilies(id);
                if (Grps != null)
                    foreach (AssertedTargetModel grp in Grps)
                    {
                        if (grp.PARENTCHILD == EParentChild.Other)  // Parent/Child node above id are the spouses
                        {
                            if (grp?.SubGroups != null)
                            {
                                foreach (var spouse in grp.SubGroups)   // parents of the marriage node
                                {
                                    if (!(spouse.SUBJECT1ID == id))  // don't add id to the list of spouses
                                    {
                                        // In a marriage group, Other members besides this subject
                                        // are spouses and Parent members are the couple's
                                        // children. Children are listed by GivenName only, spouses
                                        // by full SubjectName.
                                        if (spouse.PARENTCHILD == EParentChild.Other)
                                        {
                                            if (!_SpouseDict.ContainsKey(spouse.SUBJECT1ID.GetValueOrDefault()))
                                            {
                                                _SpouseDict.Add(spouse.SUBJECT1ID.GetValueOrDefault(), spouse.SubjectName);
                                            }
                                        }
                                        else if (spouse.PARENTCHILD == EParentChild.Parent) // children nodes
                                        {
                                            if (!_ChildDict.ContainsKey(spouse.SUBJECT1ID.GetValueOrDefault()))
                                            {
                                                _ChildDict.Add(spouse.SUBJECT1ID.GetValueOrDefault(), spouse.GivenName);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        else if (grp.PARENTCHILD == EParentChild.Parent)
                        {
                            if (grp?.SubGroups != null)
                            {
                                foreach (var child in grp.SubGroups)
                                {
                                    if (!(child.SUBJECT1ID == id) && (child.SUBJECT1ID != grp.SUBJECT1ID))   // don't add id or parent row spouse as a parent 
                                    {
                                        // In a Parent group, Other members that are neither this
                                        // subject nor the group's own SUBJECT1ID are taken as
                                        // parents; members with other roles are ignored.
                                        if (child.PARENTCHILD == EParentChild.Other)
                                        {
                                            if (!_ParentDict.ContainsKey(child.SUBJECT1ID.GetValueOrDefault()))
                                            {
                                                _ParentDict.Add(child.SUBJECT1ID.GetValueOrDefault(), child.SubjectName);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
            }
            // build hint display
            ParentsText = string.Empty;
            SpousesText = string.Empty;
            ChildrenText = string.Empty;
            // Placeholders are set first and replaced only when the row has a date or location for
            // that event.
            BirthText = "[No birth information available.]";
            DeathText = "[No death information available.]";
            // Parts join as Name3, Name2, Name1, then ", Name4" if present. For example, "John",
            // an empty Name2, "Smith" and "Jr" give "John  Smith , Jr"; Trim removes only outer
            // spaces.
            NameText = $"{row.Name3} {row.Name2} {row.Name1} ";
            if (!String.IsNullOrEmpty(row.Name4)) NameText = NameText + ", " + row.Name4;
            NameText = NameText.Trim();
            bool IsFamilyData = false;
            if (!String.IsNullOrEmpty(row.EVENT1DATE) || !String.IsNullOrEmpty(row.EVENT1LOCATION))
            {
                // The comma appears only when both date and location exist. Date "1850" alone
                // gives "Birth: 1850", and location "Springfield" alone gives "Birth:
                // Springfield"; the death line follows the same rule.
                StringBuilder BirthLine = new StringBuilder("Birth: ");
                BirthLine.Append(row.EVENT1DATE);
                if (!String.IsNullOrEmpty(row.EVENT1DATE) && !String.IsNullOrEmpty(row.EVENT1LOCATION))
                {
                    BirthLine.Append(", ");
                }
                BirthLine.Append(row.EVENT1LOCATION);
                BirthText = BirthLine.ToString().Trim();
            }
            if (!String.IsNullOrEmpty(row.EVENT3DATE) || !String.IsNullOrEmpty(row.EVENT3LOCATION))
            {
                StringBuilder DeathLine = new StringBuilder("Death: ");
                DeathLine.Append(row.EVENT3DATE);
                if (!String.IsNullOrEmpty(row.EVENT3DATE) && !String.IsNullOrEmpty(row.EVENT3LOCATION))
                {
                    DeathLine.Append(", ");
                }
                DeathLine.Append(row.EVENT3LOCATION);
                DeathText = DeathLine.ToString().Trim();
            }
            // Each list is comma-joined in the dictionary's enumeration order, with the separator
            // only between entries, so parents "A" and "B" give "Parent(s): A, B". An empty
            // dictionary leaves its text empty.
            StringBuilder Names = new StringBuilder("Parent(s): ");
            int cnt = 0;
            if (_ParentDict.Count > 0)
            {
                IsFamilyData = true;
                foreach (KeyValuePair<Int64, string> kvp in _ParentDict)
                {
                    Names.Append(kvp.Value);
                    cnt = cnt + 1;
                    if (cnt < _ParentDict.Count)
                    {
                        Names.Append(", ");
                    }
                }
                ParentsText = Names.ToString().Trim();
            }
            Names = new StringBuilder("Spouse(s): ");
            cnt = 0;
            if (_SpouseDict.Count > 0)
            {
                IsFamilyData = true;
                foreach (KeyValuePair<Int64, string> kvp in _SpouseDict)
                {
                    Names.Append(kvp.Value);
                    cnt = cnt + 1;
                    if (cnt < _SpouseDict.Count)
                    {
                        Names.Append(", ");
                    }
                }
                SpousesText = Names.ToString().Trim();
            }
            Names = new StringBuilder("Children: ");
            cnt = 0;
            if (_ChildDict.Count > 0)
            {
                IsFamilyData = true;
                foreach (KeyValuePair<Int64, string> kvp in _ChildDict)
                {
                    Names.Append(kvp.Value);
                    cnt = cnt + 1;
                    if (cnt < _ChildDict.Count)
                    {
                        Names.Append(", ");
                    }
                }
                ChildrenText = Names.ToString().Trim();
            }
            // When no relatives were found at all, the placeholder goes into SpousesText, while
            // ParentsText and ChildrenText stay empty.
            if (!IsFamilyData)
            {
                SpousesText = "[No family data available.]";
            }
        }
        public override void Cleanup()
        {
            // The shutdown subscription is always removed, but the record-change one only if
            // Initialize's commands are still set. After the base cleanup, the view and all three
            // lists are dropped, so a later GetGridList would rebuild the targeted list.
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            if (AddSubjectCommand != null)
            {
                Messenger.Default.Unregister<RecordChangeMessage>(this, NewMessageAdded);
                AddSubjectCommand = null;
                LinkSubjectsCommand = null;
            }
            base.Cleanup();
            UnregisterEvents();
            ClearGridView();
            if (_listItems != null)
            {
                _listItems = null;
            }
            if (_fullListItems != null)
            {
                _fullListItems.Clear();
                _fullListItems = null;
            }
            if (_targetedListItems != null)
            {
                _targetedListItems.Clear();
                _targetedListItems = null;
            }
        }
        protected override void ShutdownActionMessageMonitor(Action<bool> action)
        {
            // On shutdown confirmation this view model cleans itself up before replying false
            // through the callback it was given.
            Cleanup();
            action(false);
        }
    }
}
