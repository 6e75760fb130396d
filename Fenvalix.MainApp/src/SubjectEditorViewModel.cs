/*
 * Exposes the currently loaded subject for editing by reading it from _DataService on every
 * access. The subject's document, event, family, group, task and link collections are bindable
 * properties that read from and write into that subject model. The census, directory and civil
 * selection setters each swap the document-to-subject grid, switch a message overlay on when
 * nothing is selected, and post the record's media links through the default Messenger in
 * read-only mode. Every selection setter calls UpdateCommands, so command availability follows the
 * current selection. Drop-down lists are read by fixed position from one shared collection, and
 * the three layout sizes set DirtyHgtSettings.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using System.Windows.Threading;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data.Filtering;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Core;
using DevExpress.Mvvm.Xpf;
using System.Windows.Input;
using System.Windows.Forms;


namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        /// <summary>
        /// These services are readonly, so they can only be set during construction. _DataService
        /// is the single source of the current subject, and every subject-backed property below
        /// re-reads it on each get instead of caching it.
        /// </summary>
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IEventService _EventService;
        private readonly IFamilyService _FamilyService;
        private readonly IMediaService _MediaService;
        private System.Guid _SubjEditVMGuid;

        #region "Distributed Content Panel Support"

        /// <summary>
        /// Set to true on every assignment to SubjectTabsHgt, SubjInfoViewHgt or SubjTabCtrlWidth,
        /// even when the new GridLength equals the old one. It therefore means a layout size was
        /// written, not that a size actually changed.
        /// </summary>
        public bool DirtyHgtSettings { get; set; }
        public double FullContentHgt { get; set; }

        public Typeface Typeface { get; set; }
        public double TypeFontSize { get; set; }
        public double DpiScale {get; set; }

        public List<SubjEditorViewVM> SupportedViews { get; set; }
        private bool UpdatedCols = false;

        #endregion

        #region "Subject Editor Commands"

        private bool _maintainScrollbarPosition;

        public DelegateCommand SaveSubjectCommand { get; set; }
        public DelegateCommand<bool> CancelSubjectEditCommand { get; set; }
        public DelegateCommand<int> ExportRecordCommand { get; set; }
        public DelegateCommand RunReportCommand { get; set; }
        public DelegateCommand EditItemCommand { get; set; }
        public DelegateCommand ChooseColumnsCommand { get; set; }
        public DelegateCommand BestFitColumnsCommand { get; set; }
        public DelegateCommand NewSubjectCommand { get; set; }
        public DelegateCommand DeleteSubjectCommand { get; set; }
        public DelegateCommand UnlinkDocSubjCommand { get; set; }
        public DelegateCommand LinkDocSubjCommand { get; set; }
        public DelegateCommand<object> OpenEventMemoPopupCommand { get; set; }
        public DelegateCommand<object> OpenFamilyMemoPopupCommand { get; set; }
        public DelegateCommand<object> MoveEvtPersonUpCommand { get; set; }
        public DelegateCommand<object> MoveEvtPersonDownCommand { get; set; }
        public DelegateCommand<object> MoveFamMemberUpCommand { get; set; }
        public DelegateCommand<object> MoveFamMemberDownCommand { get; set; }

        public DelegateCommand<object> MoveEventUpCommand { get; set; }
        public DelegateCommand<object> MoveEventDownCommand { get; set; }
        public DelegateCommand<object> MoveFamilyUpCommand { get; set; }
        public DelegateCommand<object> MoveFamilyDownCommand { get; set; }

        public DelegateCommand LaunchSubjectURLCommand { get; set; }

        public DelegateCommand<EResearchTargetType> AddTargetCommand { get; set; }
        public DelegateCommand EditTargetCommand { get; set; }
        public DelegateCommand RemoveTargetCommand { get; set; }
        public DelegateCommand OtherSurnamesCommand { get; set; }

        /// <summary>
        /// Unlike its neighbours, this property has no backing field. It stores its value through
        /// the base class's GetValue and SetValue.
        /// </summary>
        public ICommand<RowFilterArgs> CustomRowFilterCommand { get { return GetValue<ICommand<RowFilterArgs>>(); } set { SetValue(value); } }

        /// <summary>
        /// The setter has no equality check, so every assignment raises a change notification even
        /// if the value is unchanged.
        /// </summary>
        public bool ShowDocumentButtons { get { return _ShowDocumentButtons; }
            set {
                    _ShowDocumentButtons = value;
                    RaisePropertyChanged("ShowDocumentButtons");
            } }
        /// <summary>
        /// Turning the overlay on also re-raises DetailOverlayText, so text assigned while the
        /// overlay was hidden is picked up when it appears. Turning it off raises only ShowOverlay.
        /// </summary>
        public bool ShowOverlay { get { return _ShowOverlay; } set {
            _ShowOverlay = value;
            if(_ShowOverlay)
                RaisePropertyChanged("DetailOverlayText");
            RaisePropertyChanged("ShowOverlay");
        } }
        public string DetailOverlayText { get { return _DetailOverlayText; } set { _DetailOverlayText = value; RaisePropertyChanged("DetailOverlayText"); } }

        #endregion

        #region "Drop-down Lists"

        private bool _ShowDocumentButtons = false;
        
        private long _OriginalSubjectID = 0;

        private bool _EditorActive;

        /// <summary>
        /// These tree-grid sets are created lazily by their getters. They are held by this view
        /// model, not by the subject model.
        /// </summary>
        private ObservableCollection<TreeGridRecordVM> _EventItemsSet;
        private ObservableCollection<TreeGridRecordVM> _FamilyItemsSet;
        private ObservableCollection<TreeGridRecordVM> _GroupItemsSet;

        /// <summary>
        /// The selection setters fill this with the selected document's Subjects value, or set it
        /// to null when the selection is cleared.
        /// </summary>
        private ObservableCollection<SubjectDataLinkModelVM> _DocNamesList;
        /// <summary>
        /// The DropList accessors below read this collection by position, so the order of its
        /// entries matters.
        /// </summary>
        private ObservableCollection<List<string>> _DropListCollection;

        private KeyValuePair<int, string>[] _ParentChildRelationList;

        #endregion

        #region "Television Support"


        private int? _currentSupportedView = null;

        #endregion

        private TreeGridRecordVM _selectedEvent;
        /// <summary>
        /// UpdateCommands runs before the change notification, so command states are already
        /// refreshed when bound views react. There is no equality check, so re-assigning the same
        /// event still refreshes the commands.
        /// </summary>
        public TreeGridRecordVM SelectedEvent
        {
            get { return _selectedEvent; }
            set 
            { 
                _selectedEvent = value;
                UpdateCommands();
                RaisePropertyChanged("SelectedEvent"); 
            }
        }

        private TreeGridRecordVM _selectedFamily;
        /// <summary>
        /// Follows the same pattern as SelectedEvent: it refreshes commands first, then notifies,
        /// on every assignment.
        /// </summary>
        public TreeGridRecordVM SelectedFamily
        {
            get { return _selectedFamily; }
            set
            {
                _selectedFamily = value;
                UpdateCommands();
                RaisePropertyChanged("SelectedFamily");
            }
        }

        private bool _subjectUpdatedExternally;
        private bool _dataLoaded;
        protected bool _FilterActive;
        private bool _CommandInProgress;

        #region "Drop List Collections"

        /// <summary>
        /// Replacing the collection raises a notification only for DropListCollection. The DropList
        /// accessors below raise nothing, so a binding to them directly is not told when the
        /// underlying lists change.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<List<string>> DropListCollection
        {
            get { return _DropListCollection; }
            set
            {
                _DropListCollection = value;
                RaisePropertyChanged("DropListCollection");
            }
        }

        // Collection for Person panel
        public List<string> DropListPersonSurname { get { return DropListCollection[0]; } }
        public List<string> DropListPersonGiven { get { return DropListCollection[1]; } }
        public List<string> DropListPersonPrefix { get { return DropListCollection[2]; } }
        public List<string> DropListPersonSuffix { get { return DropListCollection[3]; } }
        /// <summary>
        /// Sex is stored at index 22, out of sequence with the other person lists. Across all these
        /// accessors, indices 0 through 23 are each used once, so the collection must hold at least
        /// 24 lists before any accessor is read. Otherwise the indexer throws.
        /// </summary>
        public List<string> DropListPersonSex { get { return DropListCollection[22]; } }

        // Collections for Business panel
        public List<string> DropListBusinessOwner { get { return DropListCollection[4]; } }
        public List<string> DropListBusinessType { get { return DropListCollection[5]; } }

        // Collection for Building panel - common attributes for census and building panels
        public List<string> DropListBuildingStreet { get { return DropListCollection[6]; } }
        public List<string> DropListBuildingFormerSt { get { return DropListCollection[7]; } }
        public List<string> DropListBuildingCountry { get { return DropListCollection[8]; } }
        public List<string> DropListBuilding1stOrder { get { return DropListCollection[9]; } }
        public List<string> DropListBuilding2ndOrder { get { return DropListCollection[10]; } }
        public List<string> DropListBuildingParish { get { return DropListCollection[11]; } }
        public List<string> DropListBuildingTownship { get { return DropListCollection[12]; } }
        public List<string> DropListBuildingLocality { get { return DropListCollection[13]; } }
        public List<string> DropListBuildingType { get { return DropListCollection[14]; } }

        // Collection for Building owner
        public List<string> DropListBuildingOwner { get { return DropListCollection[23]; } }

        // Collections for Shipping panel
        public List<string> DropListShipReg { get { return DropListCollection[15]; } }
        /// <summary>
        /// Ship owner is at index 21, between the artifact type list (20) and the person sex list
        /// (22), not next to the other shipping lists at 15 and 16.
        /// </summary>
        public List<string> DropListShipOwner { get { return DropListCollection[21]; } }
        public List<string> DropListShipType { get { return DropListCollection[16]; } }

        // Collections for Artifact panel
        public List<string> DropListArtifactMaker { get { return DropListCollection[17]; } }
        public List<string> DropListArtifactOrigOwner { get { return DropListCollection[18]; } }
        public List<string> DropListArtifactCurOwner { get { return DropListCollection[19]; } }
        public List<string> DropListArtifactType { get { return DropListCollection[20]; } }
        

        #endregion

        #region "Original Subject Editing"
        /// <summary>
        /// Reports Person when no subject is loaded. Otherwise it casts the stored SUBJECTTYPE
        /// number to the enum, and that cast does no range check.
        /// </summary>
        public ESubjectType CurrentSubjectType
        {
            get
            {
                if (_DataService.GetCurrentSubject() == null)
                    return ESubjectType.Person;
                else
                    return (ESubjectType)_DataService.GetCurrentSubject().SUBJECT.SUBJECTTYPE;
            }
        }
        /// <summary>
        /// Returns null rather than 0 when no subject is loaded, so callers can tell "no subject"
        /// apart from a real ID.
        /// </summary>
        public long? CurrentSubjectId
        {
            get
            {
                if (_DataService.GetCurrentSubject() == null)
                    return null;
                else
                    return _DataService.GetCurrentSubject().SUBJECT.SUBJECTID;
            }
        }
        /// <summary>
        /// Returns null when no subject is loaded. Every list property below dereferences this
        /// value without a check, so reading them needs a current subject.
        /// </summary>
        public SubjectDataModelVM SubjectDataModel
        {
            get
            {
                if (_DataService.GetCurrentSubject() != null)
                    return _DataService.GetCurrentSubject();
                else
                    return null;
            }
        }
        
        #endregion


        #region "Subject Editing"

        /// <summary>
        /// These are backing fields for the three panel sizes. Their setters also set
        /// DirtyHgtSettings.
        /// </summary>
        private GridLength _SubjectTabsHgt;
        private GridLength _SubjInfoViewHgt;
        private GridLength _SubjTabCtrlWidth;

        /// <summary>
        /// Sets the height of the Tab Control of Top Content Tabs
        /// </summary>
        public GridLength SubjectTabsHgt { get { return _SubjectTabsHgt;  } set
        {
            _SubjectTabsHgt = value;
            DirtyHgtSettings = true;
            RaisePropertyChanged("SubjectTabsHgt");
        } }

        /// <summary>
        /// Follows the same pattern as SubjectTabsHgt: store the value, set DirtyHgtSettings, then
        /// notify.
        /// </summary>
        public GridLength SubjInfoViewHgt { get { return _SubjInfoViewHgt; } set
        {
            _SubjInfoViewHgt = value;
            DirtyHgtSettings = true;
            RaisePropertyChanged("SubjInfoViewHgt");
        }    }

        /// <summary>
        /// Sets the width of the Tab Control of Bottom Content Tabs - all Media types, Events, Families, Planning, and Media Links
        /// </summary>
        public GridLength SubjTabCtrlWidth { get { return _SubjTabCtrlWidth; } set
        {
            _SubjTabCtrlWidth = value;
            DirtyHgtSettings = true;
            RaisePropertyChanged("SubjTabCtrlWidth");
        }
        }

        /// <summary>
        /// Holds the target selected in the research-target list. DetailsText writes its
        /// DETAILNOTES through this field's property.
        /// </summary>
        private Fenvalix.DataService.Wrappers.RESEARCHTARGETLINKVM _SelectedTarget;
        private string _detailsHeaderText;
        private string _detailsText;
        private bool _detailsEnabled;
        private ObservableCollection<SubjTabModel> _SubjTabItems;
        /// <summary>
        /// When no planning objective is selected, each read returns a new empty collection.
        /// Anything added to that collection is never kept. Nothing in this getter raises a
        /// notification, so changing _selectedPlanningObjective alone does not refresh bindings to
        /// this list.
        /// </summary>
        public ChangeTrackingCollection<Fenvalix.DataService.Wrappers.RESEARCHTARGETLINKVM> ResearchTargets
        {
            get
            {
                if (_selectedPlanningObjective != null)
                    return _selectedPlanningObjective.ResearchTargets;

                else
                    return new ChangeTrackingCollection<
                        Fenvalix.DataService.Wrappers.RESEARCHTARGETLINKVM>(
                        new List<Fenvalix.DataService.Wrappers.RESEARCHTARGETLINKVM>());

            }
        }

        /// <summary>
        /// The order matters. The new target is stored before UpdateTargetDetails runs, so any
        /// DetailsText assignment made during that call writes DETAILNOTES onto the new target, not
        /// the previous one.
        /// </summary>
        public Fenvalix.DataService.Wrappers.RESEARCHTARGETLINKVM SelectedTarget
        {
            get { return _SelectedTarget; }
            set { _SelectedTarget = value;
                UpdateCommands();
                RaisePropertyChanged("SelectedTarget");
                UpdateTargetDetails(_SelectedTarget);
            }
        }

        public string DetailsHeaderText
        {
            get { return _detailsHeaderText; }
            set { _detailsHeaderText = value;
                RaisePropertyChanged("DetailsHeaderText");
            }
        }

        /// <summary>
        /// Each assignment writes through to the selected target. Example: with target T selected,
        /// setting "seen 1901" makes T.DETAILNOTES "seen 1901". With no target selected, only the
        /// local text changes.
        /// </summary>
        public string DetailsText
        {
            get { return _detailsText; }
            set {
                _detailsText = value;
                if (SelectedTarget != null)
                    SelectedTarget.DETAILNOTES = value;
                RaisePropertyChanged("DetailsText");
               }
        }

        /// <summary>
        /// Raises a change notification on every assignment, with no equality check.
        /// </summary>
        public bool DetailsEnabled
        {
            get { return _detailsEnabled;}
            set { _detailsEnabled = value;
                RaisePropertyChanged("DetailsEnabled");
            }
        }

        /// <summary>
        /// Replacing the collection raises SubjTabItems. Changes to the contents are reported by
        /// the ObservableCollection itself.
        /// </summary>
        public ObservableCollection<SubjTabModel> SubjTabItems
        {
            get { return _SubjTabItems; }
            set {_SubjTabItems = value;
                RaisePropertyChanged("SubjTabItems");
            }
        }

        #region "Census, Directories, Records, Documents etc."

        /// <summary>
        /// Each document tab keeps its own selection, so switching tabs does not lose the row
        /// chosen in another tab.
        /// </summary>
        private SubjectDocDataModelVM _SelectedCensusItem;
        private SubjectDocDataModelVM _SelectedDirRegItem;
        private SubjectDocDataModelVM _SelectedCivilItem;
        private SubjectDocDataModelVM _SelectedGenericItem;
        private SubjectDocDataModelVM _SelectedCommsItem;
        private SubjectDocDataModelVM _SelectedReligiousItem;
        private SubjectDocDataModelVM _SelectedLandItem;
        private SubjectDocDataModelVM _SelectedNewsItem;
        private SubjectDocDataModelVM _SelectedBusinessItem;
        private SubjectDocDataModelVM _SelectedHistItem;
        private SubjectDocDataModelVM _SelectedOtherItem;
        private SubjectDocDataModelVM _SelectedImageItem;

        private AssertedTargetModelVM _SelectedEventItem;
        private AssertedTargetModelVM _SelectedFamilyItem;
        private AssertedTargetModelVM _SelectedGroupItem;
        private TaskPanelRecordVM _SelectedPlanningItem;
        private EXTERNALSYNCVM _SelectedLinkItem;

        /// <summary>
        /// Per-tab column layouts, one collection for each tab kind listed by the selection fields
        /// above.
        /// </summary>
        private EChildListTabType _CurrentTabType;
        private ObservableCollection<MainGridColumnSettings> _ColSettings;
        private ObservableCollection<MainGridColumnSettings> _CensusColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _DirRegColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _CivilColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _GenericColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _CommsColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _ReligiousColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _LandColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _NewsColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _BusinessColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _HistColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _OtherColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _ImageColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _EventColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _FamilyColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _GroupColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _PlanningColumnSettings;
        private ObservableCollection<MainGridColumnSettings> _LinkColumnSettings;

        /// <summary>
        /// Unlike the other selection properties, this one raises no change notification.
        /// UpdateCommands still runs on every assignment, even when the value is unchanged.
        /// </summary>
        public TaskPanelRecordVM SelectedPlanningItem
        {
            get { return _SelectedPlanningItem; }
            set
            {
                if (_SelectedPlanningItem != value)
                {
                    _SelectedPlanningItem = value;
                }
                UpdateCommands();
            }
        }


        /// <summary>
        /// Reads and writes pass straight through to the current subject model's collection.
        /// Assigning a value replaces the model's own census collection.
        /// </summary>
        public ChangeTrackingCollection<SubjectDocDataModelVM> CensusListItems
        {
            get { return SubjectDataModel.CensusDocuments; }
            set 
            { 
                SubjectDataModel.CensusDocuments = value;
                RaisePropertyChanged("CensusListItems"); 
            }
        }
        /// <summary>
        /// Follows the same pass-through pattern. The model member here is named Directories.
        /// </summary>
        public ChangeTrackingCollection<SubjectDocDataModelVM> DirRegListItems
        {
            get { return SubjectDataModel.Directories; }
            set { 
                SubjectDataModel.Directories = value; 
                RaisePropertyChanged("DirRegListItems"); }
        }
        public ChangeTrackingCollection<SubjectDocDataModelVM> CivilListItems
        {
            get { return SubjectDataModel.CivilRecs; }
            set { 
                SubjectDataModel.CivilRecs = value; 
                RaisePropertyChanged("CivilListItems"); }
        }
        public ChangeTrackingCollection<SubjectDocDataModelVM> GenericListItems
        {
            get { return SubjectDataModel.GenericRecs; }
            set { 
                SubjectDataModel.GenericRecs = value; 
                RaisePropertyChanged("GenericListItems"); }
        }
        /// <summary>
        /// The property name and the model member differ here: CommsListItems maps to
        /// CommunicationRecs.
        /// </summary>
        public ChangeTrackingCollection<SubjectDocDataModelVM> CommsListItems
        {
            get { return SubjectDataModel.CommunicationRecs; }
            set { 
                SubjectDataModel.CommunicationRecs = value; 
                RaisePropertyChanged("CommsListItems"); }
        }
        public ChangeTrackingCollection<SubjectDocDataModelVM> ReligiousListItems
        {
            get { return SubjectDataModel.ReligiousRecs; }
            set { 
                SubjectDataModel.ReligiousRecs = value; 
                RaisePropertyChanged("ReligiousListItems"); }
        }

        public ChangeTrackingCollection<SubjectDocDataModelVM> LandListItems
        {
            get { return SubjectDataModel.LandRecords; }
            set { 
                SubjectDataModel.LandRecords = value; 
                RaisePropertyChanged("LandListItems"); }
        }

        public ChangeTrackingCollection<SubjectDocDataModelVM> NewsListItems
        {
            get { return SubjectDataModel.NewsRecords; }
            set { 
                SubjectDataModel.NewsRecords = value; 
                RaisePropertyChanged("NewsListItems"); }
        }

        public ChangeTrackingCollection<SubjectDocDataModelVM> BusinessListItems
        {
            get { return SubjectDataModel.BusinessRecs; }
            set { 
                SubjectDataModel.BusinessRecs = value; 
                RaisePropertyChanged("BusinessListItems"); }
        }

        /// <summary>
        /// HistoricalListItems maps to the model's HistoricalRecs.
        /// </summary>
        public ChangeTrackingCollection<SubjectDocDataModelVM> HistoricalListItems
        {
            get { return SubjectDataModel.HistoricalRecs; }
            set { 
                SubjectDataModel.HistoricalRecs = value; 
                RaisePropertyChanged("HistoricalListItems"); }
        }

        public ChangeTrackingCollection<SubjectDocDataModelVM> OtherListItems
        {
            get { return SubjectDataModel.OtherRecords; }
            set { 
                SubjectDataModel.OtherRecords = value; 
                RaisePropertyChanged("OtherListItems"); }
        }

        public ChangeTrackingCollection<SubjectDocDataModelVM> ImageListItems
        {
            get { return SubjectDataModel.ImageDocuments;}
            set { 
                SubjectDataModel.ImageDocuments = value; 
                RaisePropertyChanged("ImageListItems"); }
        }

        /// <summary>
        /// Tasks from the subject model, shown as TaskPanelRecordVM rows. SelectedPlanningItem
        /// holds the chosen row.
        /// </summary>
        public ChangeTrackingCollection<TaskPanelRecordVM> TaskListItems
        {
            get { return SubjectDataModel.Tasks; }
            set
            {
                SubjectDataModel.Tasks = value;
                RaisePropertyChanged("TaskListItems");
            }
        }

        /// <summary>
        /// Never returns null. If a setter assigns null, the next read creates and keeps a fresh
        /// empty collection, so a binding that re-reads after the null notification receives an
        /// empty set.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> EventItemsSet
        {
            get
            {
                if (_EventItemsSet == null)
                {
                    _EventItemsSet = new ObservableCollection<TreeGridRecordVM>();
                }

                return _EventItemsSet;
            }
            set
            {
                _EventItemsSet = value;
                RaisePropertyChanged("EventItemsSet");
            }
        }

        /// <summary>
        /// Source of ResearchTargets. While this is null, that property hands out throwaway empty
        /// collections.
        /// </summary>
        private RESEARCHOBJECTIVEVM _selectedPlanningObjective;

        /// <summary>
        /// This is the subject model's own event list, separate from EventItemsSet, which this view
        /// model holds for the tree grid.
        /// </summary>
        public ChangeTrackingCollection<AssertedTargetModelVM> EventListItems
        {
            get { return SubjectDataModel.Events; }
            set { 
                SubjectDataModel.Events = value; 
                RaisePropertyChanged("EventListItems"); }
        }

        /// <summary>
        /// Same lazy creation as EventItemsSet: a null assignment reads back as a new empty
        /// collection.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> FamilyItemsSet
        {
            get {
                if(_FamilyItemsSet == null)
                {
                    _FamilyItemsSet = new ObservableCollection<TreeGridRecordVM>();
                }

                return _FamilyItemsSet; }
            set
            {
                _FamilyItemsSet = value;
                RaisePropertyChanged("FamilyItemsSet");
            }
        }

        public ChangeTrackingCollection<AssertedTargetModelVM> FamilyListItems
        {
            get { return SubjectDataModel.Families; }
            set { 
                SubjectDataModel.Families = value; 
                RaisePropertyChanged("FamilyListItems"); }
        }

        /// <summary>
        /// Same lazy creation as EventItemsSet and FamilyItemsSet.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> GroupItemsSet
        {
            get
            {
                if (_GroupItemsSet == null)
                {
                    _GroupItemsSet = new ObservableCollection<TreeGridRecordVM>();
                }

                return _GroupItemsSet;
            }
            set
            {
                _GroupItemsSet = value;
                RaisePropertyChanged("GroupItemsSet");
            }
        }

        /// <summary>
        /// Clearing a selection assigns null here. Because of the lazy getter, bindings then see an
        /// empty collection rather than null.
        /// </summary>
        public ObservableCollection<SubjectDataLinkModelVM> DocNamesList
        {
            get {
                if (_DocNamesList == null)
                {
                    _DocNamesList = new ObservableCollection<SubjectDataLinkModelVM>();
                }
                return _DocNamesList; }
            set
            {
                _DocNamesList = value;
                RaisePropertyChanged("DocNamesList");
            }
        }

        public ChangeTrackingCollection< AssertedTargetModelVM> GroupListItems
        {
            get { return SubjectDataModel.Groups; }
            set { 
                SubjectDataModel.Groups = value; 
                RaisePropertyChanged("GroupListItems"); }
        }

        /// <summary>
        /// External sync links come from the subject model, like the other list properties, and
        /// also need a current subject.
        /// </summary>
        public ChangeTrackingCollection<EXTERNALSYNCVM> LinkListItems
        {
            get { return SubjectDataModel.Links;}
            set { 
                SubjectDataModel.Links = value; 
                RaisePropertyChanged("LinkListItems");}
        }

        #endregion

        #region "Headers for UDF fields in Census Tree Grid"


        /// <summary>
        /// Reads the configured header from the options on every get. No notification is raised
        /// here, so a new option value appears only when the binding re-reads.
        /// </summary>
        public string UserField1HdrText
        {
            get { return _ConfigService.GetOptions().UserField1Header; }
        }

        public string UserField2HdrText
        {
            get { return _ConfigService.GetOptions().UserField2Header; }
        }

        #endregion

        /// <summary>
        /// Example: selecting record R raises SelectedCensusItem, hides the overlay, loads
        /// R.Subjects into DocNamesList and posts R's media links. Clearing it raises the
        /// notification, posts null links, empties DocNamesList and shows the census message.
        /// Assigning null when it is already null skips the posting but still shows the overlay.
        /// </summary>
        public SubjectDocDataModelVM SelectedCensusItem
        {
            get { return _SelectedCensusItem; }
            set
            {
                if (_SelectedCensusItem != value)
                {
                    _SelectedCensusItem = value;

                    this.RaisePropertyChanged("SelectedCensusItem");


                    if (_SelectedCensusItem != null)
                    {
                        // The overlay is hidden before DocNamesList changes, so the refreshed grid
                        // is not drawn behind the overlay.
                        ShowOverlay = false;
                        // Load the doc-sub relations grid.  
                        DocNamesList = _SelectedCensusItem.Subjects;
                    }

                    // Send the census records media links to the media links grid.
                    if( _SelectedCensusItem != null)
                        Messenger.Default.Send(new MediaLinksLoadedMessage() { EditorContext= EEditorContext.ReadOnly, 
                                                                               ReadOnlyMode = true,
                                                                               MediaLinks = _SelectedCensusItem.MediaLinks});
                    else
                        Messenger.Default.Send(new MediaLinksLoadedMessage() { EditorContext = EEditorContext.ReadOnly,
                                                                               ReadOnlyMode = true,
                                                                               MediaLinks = null});
                }
                // This check sits outside the change test, so even a repeated null assignment
                // re-applies the overlay and its text.
                if (_SelectedCensusItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No census records have been selected.";
                }
                // Runs on every assignment, changed or not.
                UpdateCommands();
            }
        }


        /// <summary>
        /// Same flow as SelectedCensusItem, except the overlay text is the generic records message
        /// rather than the census one.
        /// </summary>
        public SubjectDocDataModelVM SelectedDirRegItem
        {
            get { return _SelectedDirRegItem; }
            set
            {
                if (_SelectedDirRegItem != value)
                {
                    _SelectedDirRegItem = value;

                    this.RaisePropertyChanged("SelectedDirRegItem");


                    if (_SelectedDirRegItem != null)
                    {
                        ShowOverlay = false;
                        // Load the doc-sub relations grid.  
                        DocNamesList = _SelectedDirRegItem.Subjects;
                    }

                    // Send the records media links to the television panel.
                    if(_SelectedDirRegItem != null)
                        Messenger.Default.Send(new MediaLinksLoadedMessage(){ EditorContext= EEditorContext.ReadOnly, ReadOnlyMode = true, MediaLinks = _SelectedDirRegItem.MediaLinks});
                    else
                        Messenger.Default.Send(new MediaLinksLoadedMessage() { EditorContext = EEditorContext.ReadOnly, ReadOnlyMode = true, MediaLinks = null });

                }
                // As with the census setter, a repeated null assignment still clears DocNamesList
                // and re-shows the overlay.
                if (_SelectedDirRegItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                UpdateCommands();
            }
        }


        /// <summary>
        /// Same flow as SelectedDirRegItem, applied to the civil records tab, with the same generic
        /// overlay text.
        /// </summary>
        public SubjectDocDataModelVM SelectedCivilItem
        {
            get { return _SelectedCivilItem; }
            set
            {
                if (_SelectedCivilItem != value)
                {
                    _SelectedCivilItem = value;

                    this.RaisePropertyChanged("SelectedCivilItem");


                    if (_SelectedCivilItem != null)
                    {

                        // The overlay is hidden before the subject grid reloads, matching the
                        // other document tabs.
                        ShowOverlay = false;
                        // Load the doc-sub relations grid.  
                        DocNamesList = _SelectedCivilItem.Subjects;
                    }
                    // Send the records media links to the television panel.

                    if (_SelectedCivilItem != null)
                        Messenger.Default.Send(new MediaLinksLoadedMessage() { EditorContext = EEditorContext.ReadOnly, ReadOnlyMode = true, MediaLinks = _SelectedCivilItem.MediaLinks });
                    else
                        Messenger.Default.Send(new MediaLinksLoadedMessage() { EditorContext = EEditorContext.ReadOnly, ReadOnlyMode = true, MediaLinks = null });

                }
                // Handles the cleared state even when the value did not change, so the overlay and
                // its text are always restored.
                if (_SelectedCivilItem == null)
                {
                    DocNamesList = null;
                    ShowOverlay = true;
                    DetailOverlayText = "No records have been selected.";
                }
                // Runs on every assignment so commands stay in step with the civil selection.
                UpdateCommands();
            }
        }

        #endregion
    }
}
