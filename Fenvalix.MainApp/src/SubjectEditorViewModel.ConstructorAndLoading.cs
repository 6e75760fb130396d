/*
 * Holds the subject editor's bindable state and its setup: column settings for each document tab,
 * context menus, the media viewer mode and a parent-child relationship lookup. The constructor
 * stores the injected services, reads saved layout sizes from user settings, builds the
 * relationship lookup and registers messenger handlers. It then pairs each command created here
 * with its can-execute check. Initialize sets _EditorActive, which UpdateSubjectFields requires
 * before it flags a subject as changed elsewhere. ReLoadData reads and clears that flag: it either
 * reloads link lists or reloads the whole subject, then re-raises every list property and
 * refreshes the planning view and media viewer.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp.Properties;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using SUBJECT = Fenvalix.Models.SUBJECT;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        #region Public properties

        /// <summary>
        /// Each column-settings setter replaces the whole collection and raises a change
        /// notification, so bound grids rebuild their columns. Changing items inside an existing
        /// collection does not pass through the setter and raises nothing here.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> GenericColumnSettings
        {
            get { return _GenericColumnSettings; }
            set
            {
                _GenericColumnSettings = value;
                RaisePropertyChanged("GenericColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> CommsColumnSettings
        {
            get { return _CommsColumnSettings; }
            set
            {
                _CommsColumnSettings = value;
                RaisePropertyChanged("CommsColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> ReligiousColumnSettings
        {
            get { return _ReligiousColumnSettings; }
            set
            {
                _ReligiousColumnSettings = value;
                RaisePropertyChanged("ReligiousColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> LandColumnSettings
        {
            get { return _LandColumnSettings; }
            set
            {
                _LandColumnSettings = value;
                RaisePropertyChanged("LandColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> NewsColumnSettings
        {
            get { return _NewsColumnSettings; }
            set
            {
                _NewsColumnSettings = value;
                RaisePropertyChanged("NewsColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> BusinessColumnSettings
        {
            get { return _BusinessColumnSettings; }
            set
            {
                _BusinessColumnSettings = value;
                RaisePropertyChanged("BusinessColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> HistColumnSettings
        {
            get { return _HistColumnSettings; }
            set
            {
                _HistColumnSettings = value;
                RaisePropertyChanged("HistColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> OtherColumnSettings
        {
            get { return _OtherColumnSettings; }
            set
            {
                _OtherColumnSettings = value;
                RaisePropertyChanged("OtherColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> ImageColumnSettings
        {
            get { return _ImageColumnSettings; }
            set
            {
                _ImageColumnSettings = value;
                RaisePropertyChanged("ImageColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> EventColumnSettings
        {
            get { return _EventColumnSettings; }
            set
            {
                _EventColumnSettings = value;
                RaisePropertyChanged("EventColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> FamilyColumnSettings
        {
            get { return _FamilyColumnSettings; }
            set
            {
                _FamilyColumnSettings = value;
                RaisePropertyChanged("FamilyColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> GroupColumnSettings
        {
            get { return _GroupColumnSettings; }
            set
            {
                _GroupColumnSettings = value;
                RaisePropertyChanged("GroupColumnSettings");
            }
        }
        public ObservableCollection<MainGridColumnSettings> PlanningColumnSettings
        {
            get { return _PlanningColumnSettings; }
            set
            {
                _PlanningColumnSettings = value;
                RaisePropertyChanged("PlanningColumnSettings");
            }
        }

        public ObservableCollection<MainGridColumnSettings> LinkColumnSettings
        {
            get { return _LinkColumnSettings; }
            set { _LinkColumnSettings = value; RaisePropertyChanged("LinkColumnSettings"); }
        }

        /// <summary>
        /// Plain auto-properties with no change notification. Initialize assigns new lists, so a
        /// view that read them earlier only sees the new menus if it reads them again.
        /// </summary>
        public List<ContextMenuItem> CtrlContextMenuItems { get; set; }
        public List<ContextMenuItem> RowContextMenuItems { get; set; }

        /// <summary>
        /// Starts as External. Initialize replaces it with the configured startup mode.
        /// </summary>
        private EMediaViewerUseModes _CurrentViewerUseMode = EMediaViewerUseModes.External;
        public EMediaViewerUseModes CurrentMediaViewerUseMode
        {
            get { return _CurrentViewerUseMode; }
            // The setter raises no property change. It writes the mode as an int into
            // Settings.Default.ViewerUseMode, and the AsLast branch of Initialize casts that int
            // back into a mode.
            set
            {
                _CurrentViewerUseMode = value;
                Settings.Default.ViewerUseMode = (int)value;
            }
        }

        public KeyValuePair<int, string>[] ParentChildOpts { get { return _ParentChildOpts; } }
        /// <summary>
        /// Pairs of relationship ID and name, filled in the constructor from the data service's
        /// family relationship list.
        /// </summary>
        public KeyValuePair<int, string>[] ParentChildRelationList
        {
            get { return _ParentChildRelationList; }
            set { _ParentChildRelationList = value; RaisePropertyChanged("ParentChildRelationList"); }
        }

        /// <summary>
        /// Reset to null by Initialize each time the editor is activated.
        /// </summary>
        public RESEARCHOBJECTIVEVM ParentResearchObjectiveData { get; set; }
        private string _DetailOverlayText = "";
        private bool _ShowOverlay = true;
        private bool _initialPass = true;
        private bool _resetSelector = true;

        #endregion

        /// <summary>
        /// Takes every service through the constructor and keeps it in a field for the other
        /// partial files. This constructor does no loading beyond the relationship lookup;
        /// activation happens in Initialize.
        /// </summary>
        public SubjectEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IEventService eventService, IFamilyService familyService, IMediaService mediaService)
        {
            // A per-instance Guid goes into the log line, so output from several editor instances
            // can be told apart.
            _SubjEditVMGuid = Guid.NewGuid();
            LogUtil.Log(string.Format("SubjectEditorViewModel {0}: Starting Constructor.", _SubjEditVMGuid.ToString()), ELogPriority.Information);
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _EventService = eventService;
            _FamilyService = familyService;
            _MediaService = mediaService;
            // Pane sizes are read from user settings strings once, at construction. Changes to
            // those settings made later are not picked up by this instance.
            _SubjectTabsHgt = XTools.ConvertSettingsStrToGL(Settings.Default.SubjEditViewHgt);
            _SubjInfoViewHgt = XTools.ConvertSettingsStrToGL(Settings.Default.SubjInfoViewHgt);
            _SubjTabCtrlWidth = XTools.ConvertSettingsStrToGL(Settings.Default.SubjTabCtrlWidth);

            // Starts empty. ReLoadData treats the last entry of this list as the planning view.
            SupportedViews = new List<SubjEditorViewVM>();
            // Stays false until Initialize. While it is false, UpdateSubjectFields ignores subject
            // change messages.
            _EditorActive = false;

            // Built only while the field is still null. Each relationship becomes a (ID cast to
            // int, Name) pair in list order. For example, relations with IDs 1 and 2 give a
            // two-element array in that same order.
            if (_ParentChildRelationList == null)
            {
                ObservableCollection<IndexedNameListItem> relations = _DataService.FamilyRelationshipList(false);
                _ParentChildRelationList = new KeyValuePair<int, string>[relations.Count];
                for (int i = 0; i < relations.Count; i++)
                {
                    _ParentChildRelationList[i] = new KeyValuePair<int, string>((int)relations[i].ID, relations[i].Name);
                }
            }

            // Each message type is routed to its handler on this instance through the default
            // messenger. Plain string messages go to MsgMonitor.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<ShowMediaItemMessage>(this, ShowMedia);
            Messenger.Default.Register<EditorDataLoadedMessage>(this, EditorDataLoaded);
            Messenger.Default.Register<AddLinkDocumentMessage>(this, AddLinkDocument);
            Messenger.Default.Register<SubjectChangeMessage>(this, UpdateSubjectFields);
            Messenger.Default.Register<AddLinkObjectiveMessage>(this, AddLinkObjective);
            Messenger.Default.Register<PlanningObjectiveChangeMessage>(this, PlanningObjectiveSelectionChange);
            Messenger.Default.Register<AddLinkSubjectMessage>(this, AddLinkSubject);

            // Each command pairs an execute method with a can-execute lambda. Methods such as
            // ExecuteOtherSurnamesCommand call UpdateCommands after changing _CommandInProgress,
            // so these checks are evaluated again.
            SaveSubjectCommand = new DelegateCommand(ExecuteSaveSubject, () => CanSaveSubject());
            CancelSubjectEditCommand = new DelegateCommand<bool>(ExecuteCancelSubject, (bool param) => CanCancelSubject(param));
            ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecord, (int param) => CanExportRecord(param));
            RunReportCommand = new DelegateCommand(ExecuteRunReportCommand, () => CanRunReport());
            EditItemCommand = new DelegateCommand(ExecuteEditItem, () => CanExecuteEditItem());
            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumns, () => CanChooseColumns());
            BestFitColumnsCommand = new DelegateCommand(ExecuteBestFitColumns, () => CanBestFitColumns());
            NewSubjectCommand = new DelegateCommand(ExecuteNewSubject, () => CanExecuteNewSubject());
            DeleteSubjectCommand = new DelegateCommand(ExecuteDeleteSubject, () => CanExecuteDeleteSubject());
            UnlinkDocSubjCommand = new DelegateCommand(ExecuteUnlinkDocSubj, () => CanExecuteUnlinkDocSubj());
            LinkDocSubjCommand = new DelegateCommand(ExecuteLinkDocSubj, () => CanExecuteLinkDocSubj());

            // These commands take an untyped parameter from the binding and pass it to both the
            // execute and the can-execute method unchanged.
            OpenEventMemoPopupCommand = new DelegateCommand<object>(ExecuteEventOpenPopupCommand, param => CanEventOpenPopupCommand(param));
            OpenFamilyMemoPopupCommand = new DelegateCommand<object>(ExecuteFamilyOpenPopupCommand, param => CanFamilyOpenPopupCommand(param));
            MoveEvtPersonDownCommand = new DelegateCommand<object>(ExecutesEvtPersonDownCommand, param => CanExecEvtPersDownCmd(param));
            MoveEvtPersonUpCommand = new DelegateCommand<object>(ExecutesEvtPersonUpCommand, param => CanExecEvtPersUpCmd(param));
            MoveFamMemberDownCommand = new DelegateCommand<object>(ExecutesFamMemberDownCommand, param => CanExecFamMemDownCmd(param));
            MoveFamMemberUpCommand = new DelegateCommand<object>(ExecutesFamMemberUpCommand, param => CanExecFamMemUpCmd(param));
            MoveEventDownCommand = new DelegateCommand<object>(ExecutesEventDownCommand, param => CanExecEventDownCmd(param));
            MoveEventUpCommand = new DelegateCommand<object>(ExecutesEventUpCommand, param => CanExecEventUpCmd(param));
            MoveFamilyDownCommand = new DelegateCommand<object>(ExecutesFamilyDownCommand, param => CanExecFamilyDownCmd(param));
            MoveFamilyUpCommand = new DelegateCommand<object>(ExecutesFamilyUpCommand, param => CanExecFamilyUpCmd(param));
            OtherSurnamesCommand = new DelegateCommand(ExecuteOtherSurnamesCommand, () => CanExecOtherSurnamesCmd());
            LaunchSubjectURLCommand = new DelegateCommand(ExecuteLaunchQuickURL, () => CanLaunchQuickURL());
            // The command parameter is the research target type, which is handed to both the
            // execute and the can-execute method.
            AddTargetCommand = new DelegateCommand<EResearchTargetType>(ExecuteAddTargetCmd, param => CanAddTarget(param));
            EditTargetCommand = new DelegateCommand(ExecuteEditTargetCmd, () => CanEditTargetCommand());
            RemoveTargetCommand = new DelegateCommand(ExecuteRemoveTargetCmd, () => CanRemoveTargetCommand());

            // Grid row-filter arguments are routed to FilterRecords, which runs only when
            // CanFilterRecords accepts them.
            CustomRowFilterCommand = new DelegateCommand<RowFilterArgs>(FilterRecords, param => CanFilterRecords(param));
            _DropListCollection = new ObservableCollection<List<string>>();
        }

        /// <summary>
        /// Needs a loaded subject whose URL is neither null nor empty. When any of these is missing
        /// the command is disabled rather than failing.
        /// </summary>
        private bool CanLaunchQuickURL()
        {
            return SubjectDataModel != null && SubjectDataModel.SUBJECT != null && !string.IsNullOrEmpty(SubjectDataModel.SUBJECT.URL);
        }

        private void ExecuteLaunchQuickURL()
        {
            // Repeats the null checks because Execute can be invoked without the can-execute check
            // being consulted first.
            if (SubjectDataModel != null && SubjectDataModel.SUBJECT != null)
            {
                // The stored URL is handed to the media service as a URL-type item for display.
                _MediaService.DisplayFile(SubjectDataModel.SUBJECT.URL, EMediaType.URL);
            }
        }
        /// <summary>
        /// Disabled while any command guarded by _CommandInProgress is running, as well as when no
        /// subject is loaded.
        /// </summary>
        private bool CanExecOtherSurnamesCmd()
        {
            return SubjectDataModel != null && !_CommandInProgress;
        }
        private void ExecuteOtherSurnamesCommand()
        {
            // Re-entry guard: a second invocation while one is still running returns at once.
            if (_CommandInProgress) { return; }
            _CommandInProgress = true;
            // Calling UpdateCommands right after setting the flag makes the bound controls show
            // their disabled state while the regeneration runs.
            UpdateCommands();

            try
            {
                // The value before regeneration is kept so the result message can say whether
                // anything changed.
                string origData = SubjectDataModel.SUBJECT.OTHERSURNAMES;
                // The subject wrapper is passed to the data service. Its OTHERSURNAMES is read
                // again below to detect whether the service changed it.
                _DataService.UpdateOtherSurnames(SubjectDataModel.SUBJECT);

                // The comparison ignores case, so a change only in letter case counts as no change
                // and no notification is raised. For example, "smith" against "Smith" gives 0. Two
                // null values also compare as equal.
                if (String.Compare(origData, SubjectDataModel.SUBJECT.OTHERSURNAMES, ignoreCase: true) == 0)
                {
                    _DialogService.ShowInfoMessage("No changes found to other surnames list.", "Regeneration Results");
                }
                else
                {
                    // Raised only when the list really changed, so bound fields re-read the
                    // subject.
                    RaisePropertiesChanged("SubjectDataModel");
                    _DialogService.ShowInfoMessage("The other surnames list has been successfully updated.", "Regeneration Results");
                }
            }
            catch (Exception ex)
            {
                // The flag is cleared here and again after the try block, so commands are
                // re-enabled on both the success path and the failure path.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while updating the surnames. ", "Contact Fenvalix support for assistance.", ex, true);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Keeps the objective of the selected planning item, or null when the selection is
        /// cleared. The item itself becomes SelectedPlanningItem before the details panel is
        /// refreshed. ResearchTargets is raised last, so bound links are read for the new
        /// objective.
        /// </summary>
        private void PlanningObjectiveSelectionChange(PlanningObjectiveChangeMessage obj)
        {
            if (obj.ObjectiveItem != null) _selectedPlanningObjective = obj.ObjectiveItem.Objective;
            else _selectedPlanningObjective = null;
            SelectedPlanningItem = obj.ObjectiveItem;
            UpdateDocDetailsPanel();
            // Refresh any links
            RaisePropertyChanged("ResearchTargets");
        }

        /// <summary>
        /// Reacts only to messages for the subject editor. Every selected grid item must be a
        /// DocListItemModel, because it is cast to one in order to read its document ID. The data
        /// service creates each link against the current subject. A null result is skipped, and
        /// each non-null link is added to the list of the tab showing now and selected there. With
        /// several items selected, the last one added ends up selected. For tab types without a
        /// case here, the link is created but no list in this class is updated. Tab weights are
        /// refreshed once, after the loop.
        /// </summary>
        private void AddLinkDocument(AddLinkDocumentMessage obj)
        {
            if (obj.EditorContext != EEditorContext.Subject) return;

            // The underlying model object, not the wrapper, is what the data service links
            // documents to.
            SUBJECT subj = SubjectDataModel.SUBJECT.Model;
            foreach (object item in obj.SelectedGridItems)
            {
                SubjectDocDataModelVM newLink = _DataService.DirectLinkSubjDocument(((DocListItemModel)item).DOCUMENTID, subj);
                if (newLink == null) continue;
                switch (CurrentTabType)
                {
                    case EChildListTabType.Generic:
                        GenericListItems.Add(newLink);
                        SelectedGenericItem = newLink;
                        RaisePropertyChanged("GenericListItems");
                        break;
                    case EChildListTabType.Communications:
                        CommsListItems.Add(newLink);
                        SelectedCommsItem = newLink;
                        RaisePropertyChanged("CommsListItems");
                        break;
                    case EChildListTabType.Censuses:
                        CensusListItems.Add(newLink);
                        SelectedCensusItem = newLink;
                        RaisePropertyChanged("CensusListItems");
                        break;
                    case EChildListTabType.Directories:
                        DirRegListItems.Add(newLink);
                        SelectedDirRegItem = newLink;
                        RaisePropertyChanged("DirRegListItems");
                        break;
                    case EChildListTabType.Civil:
                        CivilListItems.Add(newLink);
                        SelectedCivilItem = newLink;
                        RaisePropertyChanged("CivilListItems");
                        break;
                    case EChildListTabType.Religious:
                        ReligiousListItems.Add(newLink);
                        SelectedReligiousItem = newLink;
                        RaisePropertyChanged("ReligiousListItems");
                        break;
                    case EChildListTabType.Land:
                        LandListItems.Add(newLink);
                        SelectedLandItem = newLink;
                        RaisePropertyChanged("LandListItems");
                        break;
                    case EChildListTabType.News:
                        NewsListItems.Add(newLink);
                        SelectedNewsItem = newLink;
                        RaisePropertyChanged("NewsListItems");
                        break;
                    case EChildListTabType.Business:
                        BusinessListItems.Add(newLink);
                        SelectedBusinessItem = newLink;
                        RaisePropertyChanged("BusinessListItems");
                        break;
                    case EChildListTabType.Historical:
                        HistoricalListItems.Add(newLink);
                        SelectedHistItem = newLink;
                        RaisePropertyChanged("HistoricalListItems");
                        break;
                    case EChildListTabType.Images:
                        ImageListItems.Add(newLink);
                        SelectedImageItem = newLink;
                        RaisePropertyChanged("ImageListItems");
                        break;
                    default:
                        break;
                }
            }
            RefreshTabWeights();
        }

        /// <summary>
        /// Activates the editor. It clears the command guard and maps the configured startup option
        /// onto the viewer mode. Assigning through CurrentMediaViewerUseMode also writes the mode
        /// back to settings, so AsLast rewrites the value it just read. A startup option with no
        /// case here leaves the current mode unchanged.
        /// </summary>
        public void Initialize()
        {
            _CommandInProgress = false;

            // set the media viewer startup mode
            switch (_ConfigService.GetOptions().MediaViewerStartup)
            {
                case EMediaViewerStartup.External:
                    CurrentMediaViewerUseMode = EMediaViewerUseModes.External;
                    break;
                case EMediaViewerStartup.Internal:
                    CurrentMediaViewerUseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerStartup.AsLast:
                    CurrentMediaViewerUseMode = (EMediaViewerUseModes)Settings.Default.ViewerUseMode;
                    break;
            }

            // From this point on, UpdateSubjectFields can flag subject changes made elsewhere.
            _EditorActive = true;
            // Both menus are rebuilt on every Initialize, replacing any lists from an earlier
            // activation.
            CtrlContextMenuItems = GetCtrlContextMenuItems();
            RowContextMenuItems = GetContextMenuItems();
            _dataLoaded = false;
            ParentResearchObjectiveData = null;
            // Raised so bound user-field headers read their text again on activation.
            RaisePropertiesChanged("UserField1HdrText");
            RaisePropertiesChanged("UserField2HdrText");
        }

        /// <summary>
        /// Only the document editor's loaded notice triggers SetupMediaViewer here. Messages for
        /// every other editor context are ignored.
        /// </summary>
        private void EditorDataLoaded(EditorDataLoadedMessage obj)
        {
            if (obj.EditorContext == EEditorContext.Document) SetupMediaViewer();
        }

        /// <summary>
        /// Marks the subject as changed elsewhere only if the editor is active, a current subject
        /// exists and the message's subject ID matches it. ReLoadData then takes its full-reload
        /// path. UpdateCommands runs even when the IDs differ, as long as the editor is active.
        /// </summary>
        public void UpdateSubjectFields(SubjectChangeMessage msg)
        {
            SubjectDataModelVM subj = _DataService.GetCurrentSubject();
            if (_EditorActive && subj != null && subj.SUBJECT != null)
            {
                if (_DataService.GetCurrentSubject().SUBJECT.SUBJECTID == msg.Subject.SUBJECTID) _subjectUpdatedExternally = true;
                UpdateCommands();
            }
        }

        /// <summary>
        /// Chooses between two reload paths based on _subjectUpdatedExternally. When the subject
        /// was not flagged, only link lists are reloaded. The tab showing now picks which document
        /// category is reloaded, while the Events, Family and Groups tabs reload all ten document
        /// categories listed. The event, family and group links are then reloaded on this path
        /// whatever the tab. For example, on the Land tab the order is Land, then Events, Family
        /// and Groups.
        /// </summary>
        public void ReLoadData()
        {
            if (!_subjectUpdatedExternally)
            {
                switch (CurrentTabType)
                {
                    case EChildListTabType.Censuses:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Censuses);
                        break;
                    case EChildListTabType.Generic:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Generic);
                        break;
                    case EChildListTabType.Communications:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Communications);
                        break;
                    case EChildListTabType.Religious:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Religious);
                        break;
                    case EChildListTabType.Directories:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Directories);
                        break;
                    case EChildListTabType.Civil:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Civil);
                        break;
                    case EChildListTabType.Land:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Land);
                        break;
                    case EChildListTabType.News:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.News);
                        break;
                    case EChildListTabType.Business:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Business);
                        break;
                    case EChildListTabType.Historical:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Historical);
                        break;
                    case EChildListTabType.Images:
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Images);
                        break;
                    case EChildListTabType.Events:
                    case EChildListTabType.Family:
                    case EChildListTabType.Groups:  // reload everything
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Generic); //  1
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Censuses);       // 2
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Directories);       // 5
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Civil);          // 3
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Communications);           // 8
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Religious);       // 4
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Land);             // 6
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.News);           // 7
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Business);            // 9
                        _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Historical);          // 10
                        break;
                    default:
                        break;
                }
                _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Events);        // 12
                _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Family);       // 13
                _DataService.ReloadCurrentSubjectLinks(EChildListTabType.Groups);        // 14
                UpdateDocDetailsPanel();
            }
            else
            {
                // When the subject was flagged, the whole subject is loaded again by its ID with
                // ESubjectType.ALL. The current subject is then fetched again, the event and
                // family trees are refilled, and AcceptChanges is called on the fetched object.
                SubjectDataModelVM subj = _DataService.GetCurrentSubject();
                // Only a subject with a positive ID is reloaded. Otherwise nothing loads, but the
                // flag below is still cleared.
                if (subj != null && subj.SUBJECT.SUBJECTID > 0)
                {
                    _DataService.LoadCurrentSubject(subj.SUBJECT.SUBJECTID, ESubjectType.ALL);
                    subj = _DataService.GetCurrentSubject();
                    _EventService.FillSubjEventTree(false);
                    _FamilyService.FillSubjFamilyTree(false);
                    subj.AcceptChanges();
                }
            }
            // Cleared on both paths, so one change message leads to exactly one full reload.
            _subjectUpdatedExternally = false;
            // Every list property is raised whichever lists were reloaded, so bound tabs all
            // re-read their data.
            RaisePropertyChanged("SubjectDataModel");
            RaisePropertyChanged("CensusListItems");
            RaisePropertyChanged("GenericListItems");
            RaisePropertyChanged("CommsListItems");
            RaisePropertyChanged("DirRegListItems");
            RaisePropertyChanged("ReligiousListItems");
            RaisePropertyChanged("CivilListItems");
            RaisePropertyChanged("LandListItems");
            RaisePropertyChanged("NewsListItems");
            RaisePropertyChanged("BusinessListItems");
            RaisePropertyChanged("HistoricalListItems");
            RaisePropertyChanged("OtherListItems");
            RaisePropertyChanged("ImageListItems");
            RaisePropertyChanged("EventListItems");
            RaisePropertyChanged("FamilyListItems");
            RaisePropertyChanged("GroupListItems");
            RaisePropertyChanged("LinkListItems");
            RaisePropertyChanged("TaskListItems");
            RefreshTabWeights();
            // The last SupportedViews entry is taken to be the planning view. Its content must be
            // a PlanningPanelView for the cast, and its DataContext must have exactly the type
            // PlanningPanelViewModel, not a subclass, before that view model reloads.
            if (SupportedViews != null && SupportedViews.Count > 0 && SupportedViews[SupportedViews.Count - 1].View != null && SupportedViews[SupportedViews.Count - 1].TabContentControl != null && // Planning View is last
                ((PlanningPanelView)SupportedViews[SupportedViews.Count - 1].TabContentControl).DataContext.GetType() == typeof(PlanningPanelViewModel))
            {
                ((PlanningPanelViewModel)((PlanningPanelView)SupportedViews[SupportedViews.Count - 1].TabContentControl).DataContext).ReloadData();
            }
            // The media viewer is set up again after every reload, on both paths.
            SetupMediaViewer();
        }

        /// <summary>
        /// Reacts only to media owned by a subject. Internal mode asks for the docked viewer, and
        /// any other mode asks for a floating one; for example, External sends FloatViewer.
        /// </summary>
        private void ShowMedia(ShowMediaItemMessage obj)
        {
            if (obj.OwnerType == EMediaOwnerType.SUBJECT)
            {
                if (_CurrentViewerUseMode == EMediaViewerUseModes.Internal )
                {
                    Messenger.Default.Send(new ViewerActionMessage(){ EditorType = EMediaOwnerType.SUBJECT, ViewerAction = EViewerActions.ShowViewer});
                }
                else
                {
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = EMediaOwnerType.SUBJECT, ViewerAction = EViewerActions.FloatViewer });
                }
            } 
        }
    }
}
