/*
 * Backs the export-transfer window: it loads one record (repository, source, document or person)
 * into tree collections, lets the user tick which rows to export, packs the ticked rows into a
 * CSyncExport and hands that to the external data service. LoadDataPart1 has to run first, because
 * it opens the designated external file, creates _ExtDBService and _ExtDBAccess, and fills the
 * People, Event, Family, Source and Repository trees for the current RecordClass. LoadDataPart2
 * then offers to generate missing events or families for documents. Check-box edits flow back
 * through UpdateDomain and the property-changed handlers. ExportCommand runs BuildCSyncExport and
 * PerformExport, and Cleanup and CloseData release the messenger registrations and
 * external-service state.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Input;
using DevExpress.Data;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.XtraGrid;
using Fenvalix;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Runtime.CompilerServices;
using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
using EVENTTYPELOOKUP = Fenvalix.Models.EVENTTYPELOOKUP;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;
using EXTERNALSYNCFILE = Fenvalix.DataAccess.EXTERNALSYNCFILE;
using SUBJECTDOCUMENTLINK = Fenvalix.Models.SUBJECTDOCUMENTLINK;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Implements IModelLookupService, and the constructor stores each new instance in the static
    /// PeopleGridModelService.LookupService. That slot holds one reference, so only the most
    /// recently constructed view model is reachable through it.
    /// </summary>
    public class ExtTransferViewModel : FenvalixPanelViewModel, IModelLookupService
    {
        /// <summary>
        /// Services passed to the constructor and never reassigned. Every tree build, export load,
        /// dialog and configuration access in this class goes through one of them.
        /// </summary>
        private readonly IDataService _DataService = null;
        private readonly IEventService _EventService = null;
        private readonly IFamilyService _FamilyService = null;
        private readonly IFenvalixDialogService _DialogService = null;
        private readonly IMediaService _MediaService = null;
        private readonly IConfigService _ConfigService = null;
        private readonly IPeopleService _PeopleService = null;
        private readonly ISourceService _SourceService = null;
        /// <summary>
        /// The loaded document, set only when RecordClass is Document and null for the other record
        /// classes. LoadDataPart1 resets it before each load and Cleanup clears it. Several Can*
        /// methods and BuildCSyncExport test it for null to tell a document export from the others.
        /// </summary>
        private DocumentDataModelVM _CurrentDocument;
        /// <summary>
        /// Set only for Subject exports: a one-item collection that wraps the current subject, so
        /// GetPeopleTree can build the people tree the same way it does for a document's subjects.
        /// </summary>
        private ChangeTrackingCollection<DocumentSubjectModelVM> _CurrentSubjects;
        private SOURCEVM _CurrentSource;
        private REPOSITORYVM _CurrentRepository;
        private bool _SuggestedFamilyBtnVisibility;
        private bool _AddFamilyBtnVisibility;
        private bool _ItalicsLabelVisibility;
        private bool _advancedExportIsVisible;
        private string _advancedExportText;
        /// <summary>
        /// Alternate-ID handling chosen in the advanced options. UpdateAdvancedOptions sets it,
        /// LoadExportPerson receives it for every exported person, and UpdateDomain uses it to
        /// decide whether code-18 rows are editable. It keeps the enum's default value until an
        /// options update arrives.
        /// </summary>
        private EAltIDHandling _AdvancedExport;
        private string _advancedUIDOverrideText;
        private bool _advancedUIDOverrideIsVisible;
        private string _ExtPeopleValueHeader;
        private string _ItalicsLabelText;
        private string _ExportFilePath;
        private string _DocumentLabelText;
        /// <summary>
        /// Identity of the record to export, set by the caller before LoadDataPart1 runs. _recordID
        /// selects the record to load when none is current, _recordType is compared with the photo,
        /// map, audio and video template codes, and _recordClass picks which trees are built.
        /// </summary>
        private long _recordType;
        private long _recordID;
        private EOverlayScreenType _recordClass;
        private ObservableCollection<IndexedNameListItem> _EventTypeFillList;
        private readonly string _REFNStr = "User ID";

        /// <summary>
        /// Fixed choices 1 and 2 exposed through ParentChildOpts. The array is static and readonly,
        /// so every instance shares the same array object.
        /// </summary>
        private static readonly KeyValuePair<int, string>[] _ParentChildOpts = new KeyValuePair<int, string>[]
        {
            new KeyValuePair<int, string>(1, "Parent"), new KeyValuePair<int, string>(2, "Child")
        };
        /// <summary>
        /// Built once in the constructor from the data service's family-relationship list. Each
        /// entry pairs the item's ID, cast to int, with its name.
        /// </summary>
        private KeyValuePair<int, string>[] _ParentChildRelationList;
        private TreeGridRecordVM _selectedPerson;
        private TreeGridRecordVM _selectedEvent;
        private TreeGridRecordVM _selectedFamily;
        /// <summary>
        /// Root rows of each tab's tree. The event and family setters turn an empty collection into
        /// null, so for those two null means empty. LoadDataPart1 ends by making sure the source
        /// and repository sets are never null.
        /// </summary>
        private ObservableCollection<TreeGridRecordVM> _EventItemsSet = null;
        private ObservableCollection<TreeGridRecordVM> _FamilyItemsSet = null;
        private ObservableCollection<TreeGridRecordVM> _PeopleItemsSet = null;
        private ObservableCollection<TreeGridRecordVM> _SourceItemsSet = null;
        private ObservableCollection<TreeGridRecordVM> _RepositoryItemsSet = null;
        private bool _IncSource = false;
        private bool _ShowSrcRadioBlock = false;
        private string _ExternalSourceLabel;
        private bool _UseExistingSource;
        private bool _IncRepository = false;
        private bool _ShowReposRadioBlock = false;
        private string _ExternalRepositoryName;
        private string _ExternalRepositoryText;
        private bool _UseExistingRepository = false;
        /// <summary>
        /// Created by LoadDataPart1 once the external file is known, with _ExtDBAccess taken from
        /// _ExtDBService. CloseData cleans up and nulls the service, so another export needs a
        /// fresh load.
        /// </summary>
        private IExtDataAccess _ExtDBAccess = null;
        private IExtDataService _ExtDBService = null;
        /// <summary>
        /// Export options. The constructor overwrites these initial values with the stored program
        /// options, the ExportSettings dialog edits them, and ApplyExportSettings turns them into
        /// check-box states in the trees.
        /// </summary>
        private bool _IncludeSourceDetails = true;
        private bool _IncludeSourceDetailMedia = true;
        private bool _OnlyIncludeSupportedVitals = true;
        private bool _IncludeEventMedia = true;
        private bool _IncludeEventSubjectAKAs = true;
        private bool _IncludeCensusEvents = true;
        private bool _IncludeResidenceEvents = true;
        private bool _IncludeCensusPersonName = true;
        private bool _ApplyCensusSummaryToAll = true;
        /// <summary>
        /// Filled by ApplyEventSettings with the date and place text of birth and death events,
        /// keyed by the principal subject's ID. ApplySubjectSettings then reads them to compare
        /// against each person's vital rows. ExecuteExportSettingsCommand clears all four before
        /// each run, because Dictionary.Add throws when a key is already present.
        /// </summary>
        private Dictionary<long, string> birthDateDict = new Dictionary<long, string>();
        private Dictionary<long, string> birthLocationDict = new Dictionary<long, string>();
        private Dictionary<long, string> deathDateDict = new Dictionary<long, string>();
        private Dictionary<long, string> deathLocationDict = new Dictionary<long, string>();
        /// <summary>
        /// Detail-content records of the current document. ExecutesManageFamilyMemberCommand walks
        /// them as dynamic objects to reset each participant's parent/child value before the
        /// participant manager opens.
        /// </summary>
        private DynChangeTrackingCollection<object> _Participants = null;
        /// <summary>
        /// Asserted-target model of the family or event being edited in the participant manager.
        /// ExecutesManageFamilyMemberCommand sets it and then clears it once the manager closes.
        /// ApplyManagementChanges, UpdateParentChildStatus and GetATMStatus do nothing, or return
        /// false, while it is null.
        /// </summary>
        private Fenvalix.DataService.Wrappers.AssertedTargetModelVM _TargetATM = null;
        private DXTabItem _SelectedTabItem;
        /// <summary>
        /// External-file counterparts of the exported repository and source. They are looked up
        /// through sync links at the end of LoadDataPart1 and passed into the CSyncExport as
        /// ExternalRepos and ExternalSource.
        /// </summary>
        private Fenvalix.Common.CRepository _extRepository = null;
        private Fenvalix.Common.CSource _extSource = null;
        private Fenvalix.Common.EnumLabelBinder _GedcomTargetSelection;

        //bound properties
        public List<EnumLabelBinder> GedcomTargets { get; set; }

        /// <summary>
        /// Each command is created in the constructor from an Execute method and a Can method.
        /// UpdateCommands refreshes the selection-dependent ones, and ExportCommand is refreshed on
        /// its own at the end of LoadDataPart1.
        /// </summary>
        public DelegateCommand AdvancedOptionsCommand { get; set; }
        public DelegateCommand ExportCommand { get; set; }
        public DelegateCommand AutoGenEventsCommand { get; set; }
        public DelegateCommand AutoGenFamiliesCommand { get; set; }
        public DelegateCommand AddFamilyCommand { get; set; }
        public DelegateCommand DeleteFamilyCommand { get; set; }
        public DelegateCommand ManageFamilyMembersCommand { get; set; }
        public DelegateCommand ContinueToExportCommand { get; set; }
        public DelegateCommand GoToEditorCommand { get; set; }
        public DelegateCommand CancelExportCommand { get; set; }
        public DelegateCommand ExportSettingsCommand { get; set; }
        public DelegateCommand ApplySourceDetailCommand { get; set; }

        /// <summary>
        /// Parent window for the dialogs opened here. ExecuteExportCommand sets it to null once
        /// PerformExport returns, so the result dialogs shown after that point receive a null
        /// owner.
        /// </summary>
        public Window OwnerWindow { get; set; }

        //------------  Addition for indicator --------------//
        //This is used to toggle color of busy indicator from export transfer window
        public bool IsBusy
        {
            get { return _IsBusy; }
            set
            {
                _IsBusy = value;
                RaisePropertyChanged("IsBusy");
            }
        }

        /// <summary>
        /// Cleared together with IsBusy when an export finishes, so the busy indicator goes back to
        /// having no heading.
        /// </summary>
        public string BusyIndicatorHeader
        {
            get { return _busyIndicatorHeader; }
            set
            {
                _busyIndicatorHeader = value;
                this.RaisePropertyChanged("BusyIndicatorHeader");
            }
        }

        /// <summary>
        /// SetupSorting replaces this with a new collection. AddSortComparer adds to it, so it may
        /// only run after SetupSorting.
        /// </summary>
        public SortComparers SortComparers { get; set; }

        //------- need to store these for use at the end ----------//
        #region "Stored record info"
        public EOverlayScreenType RecordClass
        {
            // RecordClass decides which trees LoadDataPart1 builds, which checks CanExportCommand
            // makes and whether export settings apply. These three record properties raise no
            // change notification.
            get { return _recordClass; }
            set { _recordClass = value; }
        }

        public long RecordID
        {
            get { return _recordID; }
            set { _recordID = value; }
        }


        public long RecordType
        {
            get { return _recordType; }
            set { _recordType = value; }
        }

        #endregion

        public bool SuggestedFamilyBtnVisibility
        {
            get { return _SuggestedFamilyBtnVisibility; }
            set
            {
                _SuggestedFamilyBtnVisibility = value;
                RaisePropertyChanged("SuggestedFamilyBtnVisibility");
            }
        }

        public bool AddFamilyBtnVisibility
        {
            get { return _AddFamilyBtnVisibility; }
            set
            {
                _AddFamilyBtnVisibility = value;
                RaisePropertyChanged("AddFamilyBtnVisibility");
            }
        }

        public bool ItalicsLabelVisibility
        {
            get { return _ItalicsLabelVisibility; }
            set
            {
                _ItalicsLabelVisibility = value;
                RaisePropertyChanged("ItalicsLabelVisibility");
            }
        }

        /// <summary>
        /// Visible when either the alternate-ID option or the UID override is active.
        /// UpdateAdvancedOptions ORs the two flags together as its last step.
        /// </summary>
        public bool AdvancedExportIsVisible
        {
            get { return _advancedExportIsVisible; }
            set
            {
                _advancedExportIsVisible = value;
                RaisePropertyChanged("AdvancedExportIsVisible");
            }
        }

        public string ItalicsLabelText
        {
            get { return _ItalicsLabelText; }
            set
            {
                _ItalicsLabelText = value;
                RaisePropertyChanged("ItalicsLabelText");
            }
        }

        /// <summary>
        /// Column header text chosen from the export file type at the end of LoadDataPart1. It is
        /// empty when no file type is set.
        /// </summary>
        public string ExtPeopleValueHeader
        {
            get { return _ExtPeopleValueHeader; }
            set
            {
                _ExtPeopleValueHeader = value;
                RaisePropertyChanged("ExtPeopleValueHeader");
            }
        }

        public DynChangeTrackingCollection<object> Participants
        {
            get { return _Participants; }
            set
            {
                _Participants = value;
                RaisePropertyChanged("Participants");
            }
        }

        public string AdvancedExportText
        {
            get { return _advancedExportText; }
            set
            {
                _advancedExportText = value;
                RaisePropertyChanged("AdvancedExportText");
            }
        }

        /// <summary>
        /// Notifies through RaisePropertiesChanged with a one-name array, which reaches bindings
        /// the same way as RaisePropertyChanged with that name.
        /// </summary>
        public string AdvancedUIDOverrideText
        {
            get { return _advancedUIDOverrideText; }
            set
            {
                _advancedUIDOverrideText = value;
                RaisePropertiesChanged(new[] {"AdvancedUIDOverrideText"});
            }
        }

        public bool AdvancedUIDOverrideIsVisible
        {
            get { return _advancedUIDOverrideIsVisible; }
            set
            {
                _advancedUIDOverrideIsVisible = value;
                RaisePropertiesChanged(new[] {"AdvancedUIDOverrideIsVisible"});
            }
        }


        /// <summary>
        /// Path of the designated external file. LoadDataPart1 first sets it to a placeholder
        /// message, then to the sync file's path, or to empty for a newly designated GEDCOM target.
        /// It is passed to the family service before every family-tree rebuild.
        /// </summary>
        public string ExportFilePath
        {
            get { return _ExportFilePath; }
            set
            {
                _ExportFilePath = value;
                RaisePropertyChanged("ExportFilePath");
            }
        }

        private bool _ShowFormLabel;
        /// <summary>
        /// True only after a document has loaded. LoadDataPart1 resets it to false on every load,
        /// so the document label is hidden for the other record classes.
        /// </summary>
        public bool ShowFormLabel
        {
            get { return _ShowFormLabel; }
            set
            {
                _ShowFormLabel = value;
                RaisePropertyChanged("ShowFormLabel");
            }
        }

        public string DocumentLabelText
        {
            get { return _DocumentLabelText; }
            set
            {
                _DocumentLabelText = value;
                RaisePropertyChanged("DocumentLabelText");
            }
        }

        /// <summary>
        /// Unlike EventItemsSet and FamilyItemsSet, this setter keeps an empty collection as it is
        /// instead of storing null.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> PeopleItemsSet
        {
            get { return _PeopleItemsSet; }
            set
            {
                _PeopleItemsSet = value;
                RaisePropertyChanged("PeopleItemsSet");
            }
        }

        /// <summary>
        /// Also raises a change for "Children", so anything bound to that name refreshes when the
        /// source tree is swapped.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> SourceItemsSet
        {
            get { return _SourceItemsSet; }
            set
            {
                _SourceItemsSet = value;
                RaisePropertyChanged("SourceItemsSet");
                RaisePropertyChanged("Children");
            }
        }

        public ObservableCollection<TreeGridRecordVM> RepositoryItemsSet
        {
            get { return _RepositoryItemsSet; }
            set
            {
                _RepositoryItemsSet = value;
                RaisePropertyChanged("RepositoryItemsSet");
            }
        }

        /// <summary>
        /// Setting the flag pushes the same check state to every top-level source row and leaves
        /// deeper rows alone, so turning it off unticks the whole source list. UpdateDomain turns
        /// it back on when a source row is ticked.
        /// </summary>
        public bool IncSource
        {
            get { return _IncSource; }
            set
            {
                _IncSource = value;
                if (SourceItemsSet != null)
                {
                    foreach (TreeGridRecordVM treeRec in SourceItemsSet)
                        treeRec.IsChecked = _IncSource;
                }
                RaisePropertyChanged("IncSource");
            }
        }

        public bool ShowSrcRadioBlock
        {
            get { return _ShowSrcRadioBlock; }
            set
            {
                _ShowSrcRadioBlock = value;
                RaisePropertyChanged("ShowSrcRadioBlock");
            }
        }

        public string ExternalSourceLabel
        {
            get { return _ExternalSourceLabel; }
            set
            {
                _ExternalSourceLabel = value;
                RaisePropertyChanged("ExternalSourceLabel");
            }
        }

        /// <summary>
        /// When true, CanExportCommand ignores ticked source rows, because the matching external
        /// source is reused. BuildCSyncExport copies it to UseExternalSource.
        /// </summary>
        public bool UseExistingSource
        {
            get { return _UseExistingSource; }
            set
            {
                _UseExistingSource = value;
                RaisePropertyChanged("UseExistingSource");
            }
        }

        /// <summary>
        /// Works like IncSource for the repository list: the new value is copied to every top-level
        /// repository row.
        /// </summary>
        public bool IncRepository
        {
            get { return _IncRepository; }
            set
            {
                _IncRepository = value;
                if (RepositoryItemsSet != null)
                {
                    foreach (TreeGridRecordVM treeRec in RepositoryItemsSet)
                        treeRec.IsChecked = _IncRepository;
                }
                RaisePropertyChanged("IncRepository");
            }
        }

        public bool ShowReposRadioBlock
        {
            get { return _ShowReposRadioBlock; }
            set
            {
                _ShowReposRadioBlock = value;
                RaisePropertyChanged("ShowReposRadioBlock");
            }
        }

        public string ExternalRepositoryText
        {
            get { return _ExternalRepositoryText; }
            set
            {
                _ExternalRepositoryText = value;
                RaisePropertyChanged("ExternalRepositoryText");
            }
        }

        public string ExternalRepositoryName
        {
            get { return _ExternalRepositoryName; }
            set
            {
                _ExternalRepositoryName = value;
                RaisePropertyChanged("ExternalRepositoryName");
            }
        }

        /// <summary>
        /// When true, ticked repository rows no longer enable the export command, and
        /// BuildCSyncExport sends the reuse flag with the package.
        /// </summary>
        public bool UseExistingRepository
        {
            get { return _UseExistingRepository; }
            set
            {
                _UseExistingRepository = value;
                RaisePropertyChanged("UseExistingRepository");
            }
        }



        /// <summary>
        /// When true, ApplySubjectSettings keeps a person's vital row ticked only if its text
        /// matches the same vital taken from a birth or death event of the document.
        /// </summary>
        public bool OnlyIncludeSupportedVitals
        {
            get { return _OnlyIncludeSupportedVitals; }
            set
            {
                _OnlyIncludeSupportedVitals = value;
                RaisePropertyChanged("OnlyIncludeSupportedVitals");
            }
        }

        /// <summary>
        /// When true, ApplyEventSettings appends the document's URL, and its access date when there
        /// is one, to the displayed text of each source-detail row.
        /// </summary>
        public bool IncludeInfoRecURL
        {
            get { return _IncludeInfoRecURL; }
            set
            {
                _IncludeInfoRecURL = value;
                RaisePropertyChanged("IncludeInfoRecURL");
            }
        }

        public bool IncludeSourceDetails
        {
            get { return _IncludeSourceDetails; }
            set
            {
                _IncludeSourceDetails = value;
                RaisePropertyChanged("IncludeSourceDetails");
            }
        }

        public bool IncludeSourceDetailMedia
        {
            get { return _IncludeSourceDetailMedia; }
            set
            {
                _IncludeSourceDetailMedia = value;
                RaisePropertyChanged("IncludeSourceDetailMedia");
            }
        }

        public bool IncludeEventSubjectAKAs
        {
            get { return _IncludeEventSubjectAKAs; }
            set
            {
                _IncludeEventSubjectAKAs = value;
                RaisePropertyChanged("IncludeEventSubjectAKAs");
            }
        }

        public bool IncludeSubjectMedia
        {
            get { return _IncludeSubjectMedia; }
            set
            {
                _IncludeSubjectMedia = value;
                RaisePropertyChanged("IncludeSubjectMedia");
            }
        }

        public bool IncludeEventMedia
        {
            get { return _IncludeEventMedia; }
            set
            {
                _IncludeEventMedia = value;
                RaisePropertyChanged("IncludeEventMedia");
            }
        }

        /// <summary>
        /// Census and residence events are unticked when their flag is off, and otherwise go back
        /// to their original check state.
        /// </summary>
        public bool IncludeCensusEvents
        {
            get { return _IncludeCensusEvents; }
            set
            {
                _IncludeCensusEvents = value;
                RaisePropertyChanged("IncludeCensusEvents");
            }
        }

        public bool IncludeResidenceEvents
        {
            get { return _IncludeResidenceEvents; }
            set
            {
                _IncludeResidenceEvents = value;
                RaisePropertyChanged("IncludeResidenceEvents");
            }
        }

        public bool IncludeCensusPersonName
        {
            get { return _IncludeCensusPersonName; }
            set
            {
                _IncludeCensusPersonName = value;
                RaisePropertiesChanged(new string[] {"IncludeCensusPersonName"});
            }
        }

        /// <summary>
        /// Controls the census event-notes rows of the second and later participants in
        /// ApplyEventSettings.
        /// </summary>
        public bool ApplyCensusSummaryToAll
        {
            get { return _ApplyCensusSummaryToAll; }
            set
            {
                _ApplyCensusSummaryToAll = value;
                RaisePropertyChanged("ApplyCensusSummaryToAll");
            }
        }

        /// <summary>
        /// Reset to false in the constructor, so the user opts in on each visit. When it is true
        /// after the ExportSettings dialog, the chosen options are written back to the
        /// configuration.
        /// </summary>
        public bool UpdateProgramOptions
        {
            get { return _UpdateProgramOptions; }
            set
            {
                _UpdateProgramOptions = value;
                RaisePropertyChanged("UpdateProgramOptions");
            }
        }

        /// <summary>
        /// Switching tabs chooses the hint text under the grid by the tab's Name. The family hint
        /// uses the export file type's label, and the people hint shows only for document exports.
        /// Any other tab hides the hint but leaves its old text in place.
        /// </summary>
        public DXTabItem SelectedTabItem
        {
            get { return _SelectedTabItem; }
            set
            {
                _SelectedTabItem = value;
                if (_SelectedTabItem != null)
                {
                    switch (_SelectedTabItem.Name)
                    {
                        case "FamilyTab":
                            ItalicsLabelText =
                                $@"(Names in Italics are persons found in {ExportFileType.GetLabel()} families.)" + Environment.NewLine +
                                @"(Lines in bold indicate person was selected for export in People tab.)";
                            ItalicsLabelVisibility = true;
                            break;
                        case "PeopleTab":
                            ItalicsLabelText = "(Bold lines indicate Primary person(s) for main event.)";
                            ItalicsLabelVisibility = RecordClass == EOverlayScreenType.Document;
                            break;
                        default:
                            ItalicsLabelVisibility = false;
                            break;
                    }
                }
                RaisePropertyChanged("SelectedTabItem");
            }
        }

        /// <summary>
        /// An empty collection is stored as null, so readers see either null or at least one event.
        /// ApplyEventSettings, LoadDataPart2 and the missing-content check all rely on that null
        /// test.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> EventItemsSet
        {
            get { return _EventItemsSet; }
            set
            {
                _EventItemsSet = value;
                if (_EventItemsSet != null && _EventItemsSet.Count == 0)
                    _EventItemsSet = null;
                RaisePropertyChanged("EventItemsSet");
                RaisePropertyChanged("Children");
            }
        }

        /// <summary>
        /// Set while UpdateChildRecs cascades check states down a subtree. The Family branch of
        /// UpdateDomain skips its own cascade while it is set, instead of starting a nested one.
        /// </summary>
        bool _ChildUpdatesInProgress = false;
        private bool _ExportSettingsInProgress = false;
        private bool _UpdateProgramOptions = false;
        private bool _IncludeInfoRecURL = false;
        private bool _IncludeSubjectMedia = false;
        
        /// <summary>
        /// Number of rows ApplyNewText actually changed during one ApplySourceDetails run. It is
        /// reset at the start of each run.
        /// </summary>
        private int _LinesChangedAppliedTo;
        private bool _IsBusy;
        private string _busyIndicatorHeader;

        /// <summary>
        /// Refreshes the command states on every assignment, even when the same row is set again.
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

        public ObservableCollection<IndexedNameListItem> EventTypeFillList
        {
            get { return _EventTypeFillList; }
            set
            {
                _EventTypeFillList = value;
                RaisePropertyChanged("EventTypeFillList");
            }
        }

        /// <summary>
        /// Export type code of the line picked for ApplySourceDetails, with 0 meaning none, which
        /// disables ApplySourceDetailCommand. The property raises no notification, so the command's
        /// state changes only when UpdateCommands runs.
        /// </summary>
        public long SelectedLineType { get; set; }

        public string SelectedLineText { get; set; } = string.Empty;


        /// <summary>
        /// Like EventItemsSet, an empty collection is stored as null. Every family rebuild in this
        /// class goes through this setter or sets the field and raises the notification by hand.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> FamilyItemsSet
        {
            get { return _FamilyItemsSet; }
            set
            {
                _FamilyItemsSet = value;
                if (_FamilyItemsSet != null && _FamilyItemsSet.Count == 0)
                    _FamilyItemsSet = null;
                RaisePropertyChanged("FamilyItemsSet");
                RaisePropertyChanged("Children");
            }
        }

        /// <summary>
        /// Moves the FamilyPropChanged subscription from the old selection to the new one, so only
        /// the selected family's rows are watched. Assigning the current value again changes
        /// nothing.
        /// </summary>
        public TreeGridRecordVM SelectedFamily
        {
            get { return _selectedFamily; }
            set
            {
                if (value != _selectedFamily)
                {
                    if (_selectedFamily != null)
                        _selectedFamily.PropertyChanged -= FamilyPropChanged;
                    _selectedFamily = value;
                    UpdateCommands();
                    if (value != null)
                        _selectedFamily.PropertyChanged += FamilyPropChanged;
                    RaisePropertyChanged("SelectedFamily");
                }
            }
        }

        /// <summary>
        /// Moves the PersonPropChanged subscription to the newly selected person row, so edits to
        /// that row's external ID refresh its external data.
        /// </summary>
        public TreeGridRecordVM SelectedPerson
        {
            get { return _selectedPerson; }
            set
            {
                if (value != _selectedPerson)
                {
                    if (_selectedPerson != null)
                        _selectedPerson.PropertyChanged -= PersonPropChanged;
                    _selectedPerson = value;
                    UpdateCommands();
                    if (value != null)
                        _selectedPerson.PropertyChanged += PersonPropChanged;
                    RaisePropertyChanged("SelectedPerson");
                }
            }
        }

        public KeyValuePair<int, string>[] ParentChildOpts
        {
            get { return _ParentChildOpts; }
        }

        public KeyValuePair<int, string>[] ParentChildRelationList
        {
            get { return _ParentChildRelationList; }
            set
            {
                _ParentChildRelationList = value;
                RaisePropertyChanged("ParentChildRelationList");
            }
        }

        private string _RINColHdrText;
        /// <summary>
        /// Set at the end of LoadDataPart1. It keeps "RIN" for one external file type and ends as
        /// "Ext. ID" for every other type.
        /// </summary>
        public string RINColHdrText
        {
            get
            {
                return _RINColHdrText;
            }
            set
            {
                _RINColHdrText = value;
                RaisePropertyChanged("RINColHdrText");
            }


        }

        private bool _AGEVisibility;
        /// <summary>
        /// Shows or hides one auto-generation choice in the missing-content dialog. LoadDataPart2
        /// sets this and AGFVisibility from what the document lacks.
        /// </summary>
        public bool AGEVisibility
        {
            get
            {
                return _AGEVisibility;
            }
            set
            {
                _AGEVisibility = value;
                RaisePropertyChanged("AGEVisibility");
            }
        }

        private bool _AGFVisibility;
        public bool AGFVisibility
        {
            get
            {
                return _AGFVisibility;
            }
            set
            {
                _AGFVisibility = value;
                RaisePropertyChanged("AGFVisibility");
            }
        }

        private bool _AutoGenEvents;
        /// <summary>
        /// User choices in the missing-content dialog. LoadDataPart2 resets both to false before
        /// showing it, and runs the matching generator only if the dialog is confirmed.
        /// </summary>
        public bool AutoGenEvents
        {
            get
            {
                return _AutoGenEvents;
            }
            set
            {
                _AutoGenEvents = value;
                RaisePropertyChanged("AutoGenEvents");
            }
        }

        private bool _AutoGenFamilies;
        public bool AutoGenFamilies
        {
            get
            {
                return _AutoGenFamilies;
            }
            set
            {
                _AutoGenFamilies = value; 
                RaisePropertyChanged("AutoGenFamilies");
            }
        }


        private string _MissingContentHeaderText;
        public string MissingContentHeaderText
        {
            get
            {
                return _MissingContentHeaderText;
            }
            set
            {
                _MissingContentHeaderText = value;
                RaisePropertyChanged("MissingContentHeaderText");
            }
        }
        #region "EventsFamiliesMissingView variables"
        /// <summary>
        /// Missing-content dialog created by LoadDataPart2. The go-to-editor, cancel and continue
        /// commands close it by setting its DialogResult.
        /// </summary>
        EventsFamiliesMissingView _EVMView;
        private bool _GoToEditor;
        private bool _AbortExport;
        #endregion //#region "EventsFamiliesMissingView variables"

        //------------------------
        public long? PrimaryExternalFileID
        {
            // Null until LoadDataPart1 resolves it. LoadDataPart1 does its loading work only when
            // this is null on entry, and CloseData and every failure path reset it to null so the
            // next call loads again.
            get;
            set;
        }

        /// <summary>
        /// Set in LoadDataPart1 from the designation dialog or the sync file's type. None means
        /// there is no export target, and LoadDataPart1 then returns false.
        /// </summary>
        public EFileInterfaceType ExportFileType
        {
            get;
            set;
        }

        public EnumLabelBinder GedcomTargetSelection
        {
            get { return _GedcomTargetSelection; }
            set
            {
                _GedcomTargetSelection = value;
                RaisePropertyChanged("GedcomTargetSelection");
            }
        }

        private bool _gedcomPrimary;
        /// <summary>
        /// Reset to false by the constructor and by LoadDataPart1, and passed to PerformExport at
        /// export time.
        /// </summary>
        public bool GedcomPrimary
        {
            get
            {
                return _gedcomPrimary;
            }
            set
            {
                _gedcomPrimary = value;
                RaisePropertyChanged("GedcomPrimary");
            }
        }

        /// <summary>
        /// Stores the services, loads the export options from the program options, builds the
        /// commands and the parent/child relation list, and registers two messenger handlers that
        /// Cleanup removes again. It then picks the GEDCOM target matching the configured default;
        /// if none matches, GedcomTargetSelection stays null.
        /// </summary>
        public ExtTransferViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService,
            IEventService eventService, IFamilyService familyService, IPeopleService peopleService, ISourceService sourceService)
        {
            _ConfigService = configService;
            _DataService = dataService;
            _DialogService = dialogService;
            _MediaService = mediaService;
            _EventService = eventService;
            _FamilyService = familyService;
            _PeopleService = peopleService;
            _SourceService = sourceService;

            //load the export settings from the program options
            IncludeSourceDetails = _ConfigService.GetOptions().IncludeSourceDetails;
            IncludeSourceDetailMedia = _ConfigService.GetOptions().IncludeSourceDetailMedia;
            OnlyIncludeSupportedVitals = _ConfigService.GetOptions().OnlyIncludeSupportedVitals;
            IncludeSubjectMedia = _ConfigService.GetOptions().IncludeSubjectMedia;
            IncludeEventMedia = _ConfigService.GetOptions().IncludeEventMedia;
            IncludeEventSubjectAKAs = _ConfigService.GetOptions().IncludeEventSubjectAKAs;
            IncludeCensusEvents = _ConfigService.GetOptions().IncludeCensusEvents;
            IncludeResidenceEvents = _ConfigService.GetOptions().IncludeResidenceEvents;
            ApplyCensusSummaryToAll = _ConfigService.GetOptions().IncludeCensusSummaryAll;
            IncludeInfoRecURL = _ConfigService.GetOptions().IncludeInfoRecURL;
            IncludeCensusPersonName = _ConfigService.GetOptions().IncludeCensusPersonName;
            // Never loaded from the options, so options are saved only when the user asks for it
            // in the settings dialog during this session.
            UpdateProgramOptions = false;

            AdvancedOptionsCommand = new DelegateCommand(ExecuteAdvancedOptionsCommand, CanAdvancedOptionsCommand);
            ExportCommand = new DelegateCommand(ExecuteExportCommand, CanExportCommand);
            AutoGenEventsCommand = new DelegateCommand(ExecuteAutoGenEventsCommand, CanExecAutoGenEvtsCmd);
            AutoGenFamiliesCommand = new DelegateCommand(ExecuteAutoGenFamiliesCommand, CanExecAutoGenFamsCmd);
            AddFamilyCommand = new DelegateCommand(ExecutesAddFamilyCommand, CanExecAddFamilyCmd);
            ManageFamilyMembersCommand = new DelegateCommand(ExecutesManageFamilyMemberCommand, CanExecManageFamilyMemberCmd);
            ContinueToExportCommand = new DelegateCommand(ExecutesContinueExportCommand, CanExecContExportCmd);
            GoToEditorCommand = new DelegateCommand(ExecutesGoToEditorCommand, CanExecGoToEdtrCmd);
            CancelExportCommand = new DelegateCommand(ExecutesCancelExportCommand, CanExecCancelExportCmd);
            DeleteFamilyCommand = new DelegateCommand(ExecuteDeleteFamilyCommand, CanExecDelFamilyCmd);
            ExportSettingsCommand = new DelegateCommand(ExecuteExportSettingsCommand, CanExportSettingsCommand);
            ApplySourceDetailCommand = new DelegateCommand(ApplySourceDetails, CanApplySourceDetails);

            // The field is always null in a new instance, so the relation list is built on every
            // construction. An empty list from the data service gives an empty array.
            if (_ParentChildRelationList == null)
            {
                ObservableCollection<IndexedNameListItem> relationList = _DataService.FamilyRelationshipList(false);
                _ParentChildRelationList = new KeyValuePair<int, string>[relationList.Count];
                for (int idx = 0; idx < relationList.Count; idx++)
                    _ParentChildRelationList[idx] = new KeyValuePair<int, string>((int)relationList[idx].ID, relationList[idx].Name);
            }

            GedcomTargets = _DataService.GetGedcomTargets();
            RaisePropertyChanged("GedcomTargets");

            // Both handlers are bound to this instance. Cleanup unregisters the same pair, so it
            // has to be called when the window is done with this view model.
            Messenger.Default.Register<UpdateAdvanceOptionsMessage>(this, UpdateAdvancedOptions);
            Messenger.Default.Register<AdvancedOptionsMessage>(this, ShowAdvancedOptions);

            _DataService.GetPrimaryExternalID();
            ExportFilePath = "";
            _ItalicsLabelText = "";
            GedcomPrimary = false;
            // If several targets share the configured value, the last one in GedcomTargets wins.
            foreach (EnumLabelBinder target in GedcomTargets)
            {
                if (target.IntValue == (int)_ConfigService.GetOptions().DefaultGEDCOMTarget)
                    GedcomTargetSelection = target;
            }

            PeopleGridModelService.LookupService = this;
        }

        /// <summary>
        /// Reports whether any other person row has the same Column4Text as this row, ignoring
        /// case. Rows with empty text never match, and the row itself is skipped by reference.
        /// Example: "R12" on one row and "r12" on another make each a duplicate of the other; two
        /// empty rows do not.
        /// </summary>
        public bool HasDuplicateRecID(TreeGridRecordVM model)
        {
            bool isDuplicate = false;
            if (PeopleItemsSet != null && PeopleItemsSet.Count > 0)
            {
                foreach (TreeGridRecordVM itemRec in PeopleItemsSet)
                {
                    if (itemRec != model && !string.IsNullOrEmpty(itemRec.Column4Text) && !string.IsNullOrEmpty(model.Column4Text))
                    {
                        //compare values
                        if (string.Compare(itemRec.Column4Text, model.Column4Text, true) == 0)
                        {
                            isDuplicate = true;
                            break;
                        }
                    }
                }
            }
            return isDuplicate;
        }
        
        /// <summary>
        /// Enabled only while a line type is picked; ApplySourceDetails sets it back to 0 when it
        /// finishes.
        /// </summary>
        private bool CanApplySourceDetails()
        {
            return SelectedLineType > 0;
        }

        /// <summary>
        /// Walks one event subtree depth-first and replaces Column2Text on every row whose
        /// ExportTypeCode equals SelectedLineType. Only rows whose text really changed are counted,
        /// using a case-sensitive compare, so applying the same text twice reports 0 the second
        /// time, while "abc" to "ABC" counts as a change.
        /// </summary>
        private void ApplyNewText(TreeGridRecordVM treeitem)
        {
            if (treeitem.ExportTypeCode == SelectedLineType)
            {
                if (string.Compare(treeitem.Column2Text, SelectedLineText, false) != 0)
                {
                    treeitem.Column2Text = SelectedLineText;
                    _LinesChangedAppliedTo++;
                }
            }
            if (treeitem.Children != null && treeitem.Children.Count > 0)
                foreach (TreeGridRecordVM childRec in treeitem.Children)
                    ApplyNewText(childRec);
        }

        /// <summary>
        /// Copies SelectedLineText to every event-tree row of the picked type, shows how many rows
        /// changed, and clears the selection. A blank text asks for confirmation first, and
        /// declining clears the type without changing anything.
        /// </summary>
        private void ApplySourceDetails()
        {
            _LinesChangedAppliedTo = 0;
            if (SelectedLineType == 0)
                return;

            if (string.IsNullOrEmpty(SelectedLineText))
            {
                //warn
                if (!_DialogService.ShowYesNoMessage("Selected line is blank. Continue to blank out all fields of this type?",
                     "Empty Text Value", MessageBoxButtonDefault.No, null))
                {
                    SelectedLineType = 0;
                    return;
                }

            }
            // Each root event is handed to ApplyNewText, which recurses into all its descendants.
            foreach (TreeGridRecordVM treeRec in EventItemsSet)
            {
                ApplyNewText(treeRec);
            }

            System.Windows.MessageBox.Show($@"Text value was updated in {_LinesChangedAppliedTo} records.");
            SelectedLineType = 0;
            SelectedLineText = string.Empty;
        }

        /// <summary>
        /// Display advanced options dialog
        /// </summary>
        /// <param name="obj">AdvancedOptionsMessage</param>
        private void ShowAdvancedOptions(AdvancedOptionsMessage obj)
        {
            // Only messages whose Sender is one of these view models are handled. A message from
            // another instance is still shown, but owned by the main window instead of this
            // window, as is one sent while OwnerWindow is unset or not loaded.
            if (obj != null && obj.Sender is ExtTransferViewModel)
            {
                AdvancedOptions advancedOptions = new AdvancedOptions(obj.FileInterfaceType, obj.ExternalFileID);
                if (obj.Sender == this && OwnerWindow != null && OwnerWindow.IsLoaded)
                {
                    advancedOptions.Owner = OwnerWindow;
                }
                else
                {
                    advancedOptions.Owner = Application.Current.MainWindow;
                }
                // ShowDialog blocks until the options dialog closes; it is then cleaned up and
                // closed, and the local reference is dropped.
                advancedOptions.ShowDialog();
                advancedOptions.Cleanup();
                advancedOptions.Close();
                advancedOptions = null;
            }
        }

        /// <summary>
        /// Keeps derived family text in step with edits to the selected family's member rows. When
        /// a member's Column2Text changes, the family row's Column2Text is rebuilt from the
        /// Column1Text of members flagged "1", joined by " / ". Example: members A flagged 1, B
        /// flagged 2 and C flagged 1 give "A / C".
        /// </summary>
        private void FamilyPropChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            TreeGridRecordVM treeRec = sender as TreeGridRecordVM;
            if (e.PropertyName == "Column2Text" && treeRec.RecType == ETreeRecordType.EventWrapper)
            {
                //if the Spouse/Parent flag has changed, 
                StringBuilder sb = new StringBuilder();
                int defCount = 0;
                foreach (TreeGridRecordVM memberRec in treeRec.ParentRec.Children)
                {
                    if (memberRec.Column2Text == "1")
                    {
                        defCount++;
                        if (defCount > 1)
                            sb.Append(" / ");
                        sb.Append(memberRec.Column1Text);
                    }
                }
                treeRec.ParentRec.Column2Text = sb.ToString();
                // Both notifications are raised so the family grid and the selection redraw the
                // rebuilt summary.
                RaisePropertyChanged("SelectedFamily");
                RaisePropertyChanged("FamilyItemsSet");
            }
            else if (e.PropertyName == "Column6Text" && treeRec.RecType == ETreeRecordType.EventWrapper && _PeopleItemsSet != null)
            {
                //update the same person object in the people tree
                foreach (TreeGridRecordVM parentRec in _PeopleItemsSet)
                {
                    if (parentRec.SubjectID == treeRec.SubjectID)
                    {
                        parentRec.Column4Text = treeRec.Column6Text ?? string.Empty;
                        UpdatePersonExternalReference(parentRec);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Makes bound grids reload by setting each set to null and back. Because the setters store
        /// empty collections as null, an empty family or event set ends up null after this call.
        /// </summary>
        public void InvalidateData()
        {
            var familyData = _FamilyItemsSet;
            FamilyItemsSet = null;
            FamilyItemsSet = familyData;

            var eventData = _EventItemsSet;
            EventItemsSet = null;
            EventItemsSet = eventData;
        }

        /// <summary>
        /// Only a change of Column4Text on a person-level row refreshes external data; other
        /// property changes are ignored.
        /// </summary>
        private void PersonPropChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            TreeGridRecordVM treeRec = sender as TreeGridRecordVM;
            if (e.PropertyName == "Column4Text" && treeRec.RecType == ETreeRecordType.Entity)
            {
                UpdatePersonExternalReference(treeRec);
            }
        }

        /// <summary>
        /// With external-ID text and an external person that has a UniqueID, the row's vital
        /// summary and child rows are refreshed from that person. Otherwise the summary is cleared
        /// and ExternalPerson is replaced with an empty CPerson before the children are refreshed.
        /// The family tree is then rebuilt, since family rows show the people's external data.
        /// </summary>
        private void UpdatePersonExternalReference(TreeGridRecordVM personTreeRec)
        {
            if (!string.IsNullOrEmpty(personTreeRec.Column4Text) &&
                !string.IsNullOrEmpty(((personTreeRec.Model as PeopleGridModel).SourceObject as Fenvalix.DataService.Wrappers.SUBJECTVM).ExternalPerson.UniqueID))
            {
                //update the person details with what's in the location
                personTreeRec.Column2Text = _PeopleService.BuildExtVitalString(((personTreeRec.Model as PeopleGridModel).SourceObject as SUBJECTVM).ExternalPerson);
                foreach (TreeGridRecordVM treeRec in personTreeRec.Children)
                    _PeopleService.UpdateExternalPersonData(treeRec, ((personTreeRec.Model as PeopleGridModel).SourceObject as SUBJECTVM).ExternalPerson);
            }
            else
            {
                personTreeRec.Column2Text = string.Empty;
                ((personTreeRec.Model as PeopleGridModel).SourceObject as SUBJECTVM).ExternalPerson = new CPerson();
                foreach (TreeGridRecordVM treeRec in personTreeRec.Children)
                    _PeopleService.UpdateExternalPersonData(treeRec, ((personTreeRec.Model as PeopleGridModel).SourceObject as SUBJECTVM).ExternalPerson);
            }
            // Clearing the selection through the property removes the FamilyPropChanged
            // subscription before the old family rows are thrown away.
            SelectedFamily = null;
            FamilyItemsSet = null;    //refresh it
            _FamilyService.SetExtFilePath(_ExportFilePath);
            FamilyItemsSet = _FamilyService.GetFamilyTree(forExport: true, _ExtDBAccess, _ExtDBService);
        }

        /// <summary>
        /// Export settings exist only for document exports, and the command is disabled while the
        /// dialog is already open.
        /// </summary>
        private bool CanExportSettingsCommand()
        {
            return !_ExportSettingsInProgress && RecordClass == EOverlayScreenType.Document;
        }

        /// <summary>
        /// Opens the ExportSettings dialog bound to this view model. On OK it reapplies the options
        /// to the trees and, if asked, saves them to the program options. The in-progress flag
        /// blocks a second call while the modal dialog is open.
        /// </summary>
        private void ExecuteExportSettingsCommand()
        {
            if (_ExportSettingsInProgress)
                return;
            _ExportSettingsInProgress = true;

            //reset the settings in the event that the user has made a change within the dialog
            birthDateDict.Clear();
            birthLocationDict.Clear();
            deathDateDict.Clear();
            deathLocationDict.Clear();

            ExportSettings esw = new ExportSettings { DataContext = this, Owner = OwnerWindow };
                
            // A null or false dialog result skips both applying and saving, but the dictionaries
            // stay cleared until the next run.
            if (esw.ShowDialog().GetValueOrDefault())
            {
                ApplyExportSettings();

                //update the options file if requested
                if (UpdateProgramOptions)
                {
                    _ConfigService.GetOptions().IncludeSourceDetails = _IncludeSourceDetails;
                    _ConfigService.GetOptions().IncludeSourceDetailMedia = _IncludeSourceDetailMedia;
                    _ConfigService.GetOptions().OnlyIncludeSupportedVitals = _OnlyIncludeSupportedVitals;
                    _ConfigService.GetOptions().IncludeSubjectMedia = _IncludeSubjectMedia;
                    _ConfigService.GetOptions().IncludeEventMedia = _IncludeEventMedia;
                    _ConfigService.GetOptions().IncludeEventSubjectAKAs = IncludeEventSubjectAKAs;
                    _ConfigService.GetOptions().IncludeCensusSummaryAll = ApplyCensusSummaryToAll;
                    _ConfigService.GetOptions().IncludeCensusEvents = IncludeCensusEvents;
                    _ConfigService.GetOptions().IncludeResidenceEvents = IncludeResidenceEvents;
                    _ConfigService.GetOptions().IncludeInfoRecURL= IncludeInfoRecURL;
                    _ConfigService.GetOptions().IncludeCensusPersonName = IncludeCensusPersonName;
                    _ConfigService.WriteConfiguration();
                }
            }

            // Detaching DataContext and Owner before Close drops the dialog's references to this
            // view model and to the owner window.
            esw.DataContext = null;
            esw.Owner = null;
            esw.Close();
            _ExportSettingsInProgress = false;
        }

        /// <summary>
        /// Only document exports have event and people options to apply. ApplyEventSettings must
        /// run first, because it fills the vital dictionaries that ApplySubjectSettings compares
        /// against.
        /// </summary>
        public void ApplyExportSettings()
        {
            if (RecordClass == EOverlayScreenType.Document)
            {
                ApplyEventSettings();
                ApplySubjectSettings();
            }
        }

        /// <summary>
        /// Recomputes the event tree's check boxes from each row's original state and the current
        /// options. A row stays ticked only if it was ticked originally, its event is ticked, and
        /// every option governing its kind (media, alternate names, source details, census notes)
        /// is on. Along the way it records birth and death date and place text for each principal
        /// subject.
        /// </summary>
        private void ApplyEventSettings()
        {
            if (EventItemsSet == null)
                return;

            //check options for this tab only
            foreach (TreeGridRecordVM eventRec in EventItemsSet)
            {
                //reset first, as user has re-visited this tab and removed the check on these events
                long evType = eventRec.ItemType;
                // Stays 0 unless this is a birth or death asserted-target event with a principal
                // sub-group. Date and Place rows are recorded only when it is above 0.
                long eventID = 0;

                //census
                if (evType == Constants.CENSUS_EVENTTYPE)                     //census
                    eventRec.IsChecked = IncludeCensusEvents && eventRec.IsCheckedOriginalValue;
                else if (evType == Constants.RESIDENCE_EVENTTYPE)                //residence
                    eventRec.IsChecked = IncludeResidenceEvents && eventRec.IsCheckedOriginalValue;

                if (eventRec.Model.SourceType == ETreeSourceType.AssertedTargetModel)
                {
                    if (evType == Constants.BIRTH_EVENTTYPE || evType == Constants.DEATH_EVENTTYPE) //birth or death event
                    {
                        // If several sub-groups are marked principal, the last one's subject ID is
                        // kept.
                        foreach (AssertedTargetModelVM atmRec in ((eventRec.Model as EventGridModel).SourceObject as AssertedTargetModelVM).SubGroups)
                        {
                            if (atmRec.ISPRINCIPAL)
                                eventID = atmRec.SUBJECT1ID.GetValueOrDefault();
                        }
                    }
                }
                
                // Row kinds are recognised by how Column1Text begins, so changing the labels the
                // event service builds changes which rule applies to a row.
                foreach (TreeGridRecordVM subRec in eventRec.Children)
                {
                    subRec.IsChecked = subRec.IsCheckedOriginalValue && eventRec.IsChecked;

                    // Media subtrees are reset down to three levels below the Media row. Rows
                    // deeper than that keep whatever state they already had.
                    if (subRec.Column1Text.StartsWith("Media"))
                    {
                        subRec.IsChecked = IncludeEventMedia && subRec.IsCheckedOriginalValue && eventRec.IsChecked;
                        foreach (TreeGridRecordVM r1 in subRec.Children)
                        {
                            r1.IsChecked = IncludeEventMedia && r1.IsCheckedOriginalValue && eventRec.IsChecked;
                            foreach (TreeGridRecordVM r2 in r1.Children)
                            {
                                r2.IsChecked = IncludeEventMedia && r2.IsCheckedOriginalValue && eventRec.IsChecked;
                                foreach (TreeGridRecordVM r3 in r2.Children)
                                {
                                    r3.IsChecked = IncludeEventMedia && r3.IsCheckedOriginalValue && eventRec.IsChecked;
                                }
                            }
                        }
                    }
                    else if (subRec.Column1Text.StartsWith("Parti"))
                    {
                        // Counts participants in order, so the first participant has givenIndex 1
                        // and the census event-notes rule below touches only the second and later
                        // participants.
                        int givenIndex = 0;
                        foreach (TreeGridRecordVM partRec in subRec.Children)
                        {
                            partRec.IsChecked = partRec.IsCheckedOriginalValue && eventRec.IsChecked;
                            givenIndex++;

                            foreach (TreeGridRecordVM atntRec in partRec.Children)
                            {
                                atntRec.IsChecked = atntRec.IsCheckedOriginalValue && eventRec.IsChecked;
                                if (atntRec.Column1Text.StartsWith("Alternate"))
                                {
                                    atntRec.IsChecked = IncludeEventSubjectAKAs && atntRec.IsCheckedOriginalValue && eventRec.IsChecked;
                                    foreach (TreeGridRecordVM akaRec in atntRec.Children)
                                    {
                                        akaRec.IsChecked = IncludeEventSubjectAKAs && akaRec.IsCheckedOriginalValue && eventRec.IsChecked;
                                    }
                                }

                                if (atntRec.Column1Text.StartsWith("Source Detail:"))
                                {
                                    atntRec.IsChecked = IncludeSourceDetails && atntRec.IsCheckedOriginalValue && eventRec.IsChecked;
                                    string sourceDetail = ((atntRec.Model as EventGridModel).SourceObject as AssertedTargetModelVM).SOURCEDETAIL;
                                    // The displayed text is built from a copy of the model's
                                    // source detail. Example: with a URL and an access date, "Page
                                    // 4" becomes "Page 4 (url : accessed D)"; with only a URL it
                                    // becomes "Page 4 (url)"; with no URL it stays "Page 4".
                                    string tempText = string.Copy(sourceDetail);
                                    if (_IncludeInfoRecURL)
                                    {
                                        string url = _CurrentDocument.URL;
                                        string accDate = DateTimeUtils.DateStringFromLong(_CurrentDocument.ACCESSDATE, true);
                                        if (!(string.IsNullOrEmpty(url) || string.IsNullOrEmpty(accDate)))
                                            tempText = $@"{tempText} ({url} : accessed {accDate})".Trim();
                                        else if (!string.IsNullOrEmpty(url))
                                            tempText = $@"{tempText} ({url})".Trim();
                                    }
                                    // The saved text is written back to the model afterwards, so
                                    // the URL suffix appears only on the row's displayed text and
                                    // not in the model's SOURCEDETAIL.
                                    atntRec.Column2Text = tempText;
                                    ((atntRec.Model as EventGridModel).SourceObject as AssertedTargetModelVM).SOURCEDETAIL = sourceDetail;

                                }

                                if (atntRec.Column1Text.StartsWith("Source Detail Media"))
                                {
                                    // Source-detail media need both the source-detail and the
                                    // source-detail-media option, and the reset again reaches
                                    // three levels down.
                                    atntRec.IsChecked = IncludeSourceDetails && IncludeSourceDetailMedia && atntRec.IsCheckedOriginalValue && eventRec.IsChecked;
                                    foreach (TreeGridRecordVM r1 in atntRec.Children)
                                    {
                                        r1.IsChecked = IncludeSourceDetails && IncludeSourceDetailMedia && r1.IsCheckedOriginalValue && eventRec.IsChecked;
                                        foreach (TreeGridRecordVM r2 in r1.Children)
                                        {
                                            r2.IsChecked = IncludeSourceDetails && IncludeSourceDetailMedia && r2.IsCheckedOriginalValue && eventRec.IsChecked;
                                            foreach (TreeGridRecordVM r3 in r2.Children)
                                            {
                                                r3.IsChecked = IncludeSourceDetails && IncludeSourceDetailMedia && r3.IsCheckedOriginalValue && eventRec.IsChecked; ;
                                            }
                                        }
                                    }
                                }

                                // For census events, the event-notes rows of later participants
                                // follow ApplyCensusSummaryToAll and their original state only,
                                // without regard to whether the event itself is ticked.
                                if (evType == Constants.CENSUS_EVENTTYPE && atntRec.Column1Text.StartsWith("Event Notes") && givenIndex > 1)    //census
                                    atntRec.IsChecked = ApplyCensusSummaryToAll && atntRec.IsCheckedOriginalValue;
                            }
                        }
                    }
                    else if (subRec.Column1Text.StartsWith("Date") && eventID > 0)
                    {
                        if (evType == Constants.BIRTH_EVENTTYPE)   //Birth
                        {
                            // Each principal subject may have at most one birth and one death Date
                            // row per run, since a second Add for the same key throws.
                            birthDateDict.Add(eventID, subRec.Column2Text);
                        }
                        else if (evType == Constants.DEATH_EVENTTYPE)    //Death
                        {
                            deathDateDict.Add(eventID, subRec.Column2Text);
                        }
                    }
                    else if (subRec.Column1Text.StartsWith("Place:") && eventID > 0)
                    {
                        if (evType == Constants.BIRTH_EVENTTYPE)   //Birth
                        {
                            birthLocationDict.Add(eventID, subRec.Column2Text);
                        }
                        else if (evType == Constants.DEATH_EVENTTYPE) //Death
                        {
                            deathLocationDict.Add(eventID, subRec.Column2Text);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets each person's child check boxes. Media rows follow IncludeSubjectMedia alone. Each
        /// birth or death date or location row compares its Column3Text, ignoring case, with the
        /// value ApplyEventSettings recorded for the same subject. Example: with
        /// OnlyIncludeSupportedVitals on, a Birth Date row reading "T" stays ticked only if it was
        /// ticked originally and the birth event's Date text for that subject is also "t" in any
        /// case; with no recorded birth it is unticked.
        /// </summary>
        private void ApplySubjectSettings()
        {
            if (PeopleItemsSet == null)
                return;

            //check options for this tab only
            foreach (TreeGridRecordVM treeRec in PeopleItemsSet)
            {
                long id = treeRec.SubjectID;
                //att media subject
                foreach (TreeGridRecordVM subRec in treeRec.Children)
                {
                    if (subRec.Column1Text.StartsWith("Media"))
                    {
                        // Media rows ignore their original state, so turning the option on ticks
                        // every person's media rows.
                        subRec.IsChecked = IncludeSubjectMedia;
                    }
                    else if (subRec.Column1Text.StartsWith("Birth Date"))
                    {
                        //birth date of subject						
                        if (birthDateDict.ContainsKey(id))
                        {
                            bool match = string.Compare(subRec.Column3Text, birthDateDict[id], true) == 0;
                            // With the option off, a recorded vital makes no difference and the
                            // row keeps its original state.
                            if (OnlyIncludeSupportedVitals)
                                subRec.IsChecked = match && subRec.IsCheckedOriginalValue;
                            else
                                subRec.IsChecked = subRec.IsCheckedOriginalValue;
                        }
                        else
                            subRec.IsChecked = subRec.IsCheckedOriginalValue && !OnlyIncludeSupportedVitals;
                    }
                    else if (subRec.Column1Text.StartsWith("Birth Loc"))
                    {
                        if (birthLocationDict.ContainsKey(id))
                        {
                            bool match = string.Compare(subRec.Column3Text, birthLocationDict[id], true) == 0;
                            if (OnlyIncludeSupportedVitals)
                                subRec.IsChecked = match && subRec.IsCheckedOriginalValue;
                            else
                                subRec.IsChecked = subRec.IsCheckedOriginalValue;
                        }
                        else
                            subRec.IsChecked = subRec.IsCheckedOriginalValue && !OnlyIncludeSupportedVitals;
                    }
                    else if (subRec.Column1Text.StartsWith("Death Date"))
                    {
                        if (deathDateDict.ContainsKey(id))
                        {
                            bool match = string.Compare(subRec.Column3Text, deathDateDict[id], true) == 0;
                            if (OnlyIncludeSupportedVitals)
                                subRec.IsChecked = match && subRec.IsCheckedOriginalValue;
                            else
                                subRec.IsChecked = subRec.IsCheckedOriginalValue;
                        }
                        else
                            subRec.IsChecked = subRec.IsCheckedOriginalValue && !OnlyIncludeSupportedVitals;
                    }
                    else if (subRec.Column1Text.StartsWith("Death Loc"))
                    {
                        if (deathLocationDict.ContainsKey(id))
                        {
                            bool match = string.Compare(subRec.Column3Text, deathLocationDict[id], true) == 0;
                            if (OnlyIncludeSupportedVitals)
                                subRec.IsChecked = match && subRec.IsCheckedOriginalValue;
                            else
                                subRec.IsChecked = subRec.IsCheckedOriginalValue;
                        }
                        else
                            subRec.IsChecked = subRec.IsCheckedOriginalValue && !OnlyIncludeSupportedVitals;
                    }
                }
            }
        }

        private bool CanAdvancedOptionsCommand()
        {
            return true;
        }

        private void ExecuteAdvancedOptionsCommand()
        {
            // The message uses the current external file's type and ID, and Sender is this
            // instance, so ShowAdvancedOptions owns the dialog by this window when it is loaded.
            AdvancedOptionsMessage msg = new AdvancedOptionsMessage
                {
                    FileInterfaceType = _ExtDBService.GetExternalFileType(),
                    ExternalFileID = _DataService.GetCurrentExtFileID().GetValueOrDefault(),
                    Sender = this
                };
            ShowAdvancedOptions(msg);

            //Validate all External IDs exposed in the People Tree after updating the advanced options modification
            foreach (TreeGridRecordVM peopleTreeRec in PeopleItemsSet)
            {
                // Only direct children of top-level people rows are checked, and only rows with
                // export type code 20 run Validate.
                if (peopleTreeRec.Children.Count>0)
                {
                    foreach(TreeGridRecordVM nodeTreeRec in peopleTreeRec.Children)
                    {
                            if(nodeTreeRec.ExportTypeCode == 20)
                            {
                                //Perform validation
                                nodeTreeRec.Validate();
                            }
                    }
                }
            }
        }


        /// <summary>
        /// Shows the active alternate-ID and UID override options as one label. The alternate-ID
        /// line is shown only when the export option is active and its ID is above 0. Otherwise
        /// _AdvancedExport goes back to ByFenvaLix.
        /// </summary>
        private void UpdateAdvancedOptions(UpdateAdvanceOptionsMessage msg)
        {
            // Builds the options label from up to two lines: the alternate-ID line first, then the
            // UID override line, joined by a newline only when both exist. GetAdvancedOptionText
            // returns the export-ID text and sets uidText for the first line. Example: both active
            // gives "Option set: ..." then a newline and "Option Overridden: ...", and
            // AdvancedExportIsVisible ends true if either part is shown.
            string uidText = "";
            string exportIDText = _ExtDBService.GetAdvancedOptionText(msg.ExportAltID, ExportFileType,out uidText);
                
            // An alternate-ID line needs both the active flag and an ID above 0; otherwise the
            // handling goes back to None and the first line is cleared.
            if (msg.ExportActive && msg.ExportAltID > 0)
            {
                _AdvancedExport = msg.ExportAltID;
                AdvancedExportText = $@"Option set: Export Alternate ID as {uidText} {exportIDText} value.";
                AdvancedExportIsVisible = true;
            }
            else
            {
                _AdvancedExport = EAltIDHandling.None;
                AdvancedExportText = "";
                AdvancedExportIsVisible = false;
            }

            if (msg.ExportUIDActive)
            {
                if (msg.ExportUID == true)
                {
                    AdvancedUIDOverrideText = string.Format("Option Overridden: Export now set to include Unique Identifiers.");
                }
                else
                {
                    AdvancedUIDOverrideText = string.Format("Option Overridden: Unique Identifiers for individuals will not be exported.");
                }
                AdvancedUIDOverrideIsVisible = true;
            }
            else
            {
                AdvancedUIDOverrideText = string.Empty;
                AdvancedUIDOverrideIsVisible = false;
            }

            // When only one line exists, appending it to an empty string leaves just that line.
            if (!string.IsNullOrEmpty(AdvancedExportText) && !string.IsNullOrEmpty(AdvancedUIDOverrideText))
                AdvancedExportText += Environment.NewLine + AdvancedUIDOverrideText;
            else
                AdvancedExportText += AdvancedUIDOverrideText;

            AdvancedExportIsVisible = AdvancedExportIsVisible | AdvancedUIDOverrideIsVisible;

            LogUtil.Log($@"ExtXfer UpdatedAdvOpts: _AdvAltID Export = {msg.ImportAltID}   _AdvAltID Import = {msg.ExportAltID}   UID= {msg.ExportUID} ", ELogPriority.Information);
        }

        /// <summary>
        /// This adds a sort comparer descriptor to the external list for export
        /// </summary>
        /// <param name="SortComparerType"></param>
        /// <param name="FieldName"></param>
        /// <returns></returns>
        private ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            // Three comparer kinds add a MappedNumericTextComparer for the field's
            // RowData.Row.Model path and return Custom; the other kinds add nothing and return
            // Default. The returned mode therefore matches whether a comparer was added.
            ColumnSortMode ColumnSortMode = ColumnSortMode.Default;

            switch (SortComparerType)
            {
                case ESortComparerType.Alpha:
                    break;
                case ESortComparerType.MappedNumericText:
                    SortComparers.Add(new SortComparer { Comparer = new MappedNumericTextComparer(FieldName),
                        PropertyName = string.Format("RowData.Row.Model.{0}", FieldName) });
                    ColumnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericStrings:
                    SortComparers.Add(new SortComparer
                    {
                        Comparer = new MappedNumericTextComparer(FieldName),PropertyName = $@"RowData.Row.Model.{FieldName}"
                    });
                    ColumnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.AlphaNumeric:
                    SortComparers.Add(new SortComparer { Comparer = new MappedNumericTextComparer(FieldName), 
                        PropertyName = string.Format("RowData.Row.Model.{0}", FieldName) });
                    ColumnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.SubjectName:
                    break;
                case ESortComparerType.NumericTextID:
                    break;
            }

            return ColumnSortMode;
        }

        /// <summary>
        /// Starts a new comparer list on every call, so repeated loads do not stack comparers. Only
        /// SUBJECTID gets a custom comparer.
        /// </summary>
        public void SetupSorting()
        {
            SortComparers = new SortComparers();
            AddSortComparer(ESortComparerType.MappedNumericText, "SUBJECTID");
        }

        /// <summary>
        /// Counts only ticked top-level rows, not their children. A null set counts as 0.
        /// </summary>
        private int CountIncludedTreeItems(ObservableCollection<TreeGridRecordVM> itemsSet)
        {
            int itemCount = 0;
            if (itemsSet != null)
            {
                foreach (TreeGridRecordVM treeRec in itemsSet)
                {
                    if (treeRec.IsChecked)
                        itemCount++;
                }
            }
            return itemCount;
        }

        /// <summary>
        /// Export needs at least one ticked top-level row in a list that will actually be written.
        /// Repository and source rows count only when the matching existing external record is not
        /// reused; document exports also count people rows, and person exports count only people.
        /// Example: a document with both the existing source and repository reused and no person
        /// ticked stays disabled.
        /// </summary>
        private bool CanExportCommand()
        {
            if (_exportInProgress)
                return false;

            bool enableExport = false;
            switch (RecordClass)
            {
                case EOverlayScreenType.Repository:
                    enableExport = CountIncludedTreeItems(RepositoryItemsSet) > 0 && !UseExistingRepository;
                    break;
                case EOverlayScreenType.Source:
                    enableExport = CountIncludedTreeItems(RepositoryItemsSet) > 0 && !UseExistingRepository
                            || (CountIncludedTreeItems(SourceItemsSet) > 0 && !UseExistingSource);
                    break;
                case EOverlayScreenType.Document:
                    enableExport = CountIncludedTreeItems(RepositoryItemsSet) > 0 && !UseExistingRepository
                            || CountIncludedTreeItems(SourceItemsSet) > 0 && !UseExistingSource
                            || CountIncludedTreeItems(PeopleItemsSet) > 0;
                    break;
                case EOverlayScreenType.Subject:
                    enableExport = CountIncludedTreeItems(PeopleItemsSet) > 0;
                    break;
            }

            return enableExport;
        }

        /// <summary>
        /// Documents using the photo, map, audio or video templates are exported as Image. Any
        /// unlisted overlay type falls back to Document.
        /// </summary>
        private ESyncExportType ConvertExportType(EOverlayScreenType overlayType)
        {
            ESyncExportType exportType;
            switch (overlayType)
            {
                case EOverlayScreenType.Repository:
                    exportType = ESyncExportType.Repository;
                    break;
                case EOverlayScreenType.Source:
                    exportType = ESyncExportType.Source;
                    break;
                case EOverlayScreenType.Document:
                    exportType = ESyncExportType.Document;
                    //if you're exporting related images, you also have to choose that option at the data level
                    if (RecordType == Constants.PHOTO_TEMPLATE || RecordType == Constants.MAP_TEMPLATE || RecordType == Constants.AUDIO_TEMPLATE || RecordType == Constants.VIDEO_TEMPLATE)
                        exportType = ESyncExportType.Image;
                    break;
                case EOverlayScreenType.Subject:
                    exportType = ESyncExportType.Person;
                    break;
                default:
                    exportType = ESyncExportType.Document;
                    break;
            }
            return exportType;
        }


        /// <summary>
        /// Take the data found in the trees and put together a CSyncExport record that
        /// details what the user has selected to export.  
        /// </summary>
        /// <returns></returns>
        private CSyncExport BuildCSyncExport()
        {
            // Every list and object starts out non-null, so the export service can iterate every
            // section even when nothing was selected for it.
            CSyncExport csyncExport = new CSyncExport();
            csyncExport.ExportType = ConvertExportType(_recordClass);
            csyncExport.People = new List<CPerson>();
            csyncExport.ExternalDBPeople = new List<CPerson>();
            csyncExport.Document = new CDocument { ID = 0, PersonalFileID = string.Empty };
            csyncExport.DocLocation = string.Empty;
            csyncExport.Events = new List<DocumentEventModel>();
            csyncExport.FamilyList = new FamilyLists();
            csyncExport.SuggestedList = new FamilyLists();
            csyncExport.Source = new CSource(ESourceTitlingMode.SourceTitle);
            csyncExport.ExternalSource = new CSource(ESourceTitlingMode.SourceTitle);
            csyncExport.CiteMedia = new List<MediaRecModel>();
            csyncExport.SourceMedia = new List<MediaRecModel>();
            csyncExport.Repository = new CRepository();
            csyncExport.ExternalRepos = new CRepository();
            csyncExport.ReposMedia = new List<MediaRecModel>();
            csyncExport.FamiliesModified = false;
            csyncExport.IncSource = _IncSource;
            csyncExport.IncSourceMedia = false;
            csyncExport.IncRepos = _IncRepository;
            csyncExport.IncReposMedia = false;
            csyncExport.UseExternalSource = UseExistingSource;
            csyncExport.UseExternalRepos = UseExistingRepository;

            //save original setting to restore later if we change these here
            int monthCaps = Fenvalix.AccessSupport.modDateRoutines.MonthCaps_;
            int monthName = Fenvalix.AccessSupport.modDateRoutines.MonthName_;                
            bool includeMedia = false;
            // GEDCOM or no file type switches the shared date settings to all-caps abbreviated
            // month names and turns ForceGED_ on; other types turn ForceGED_ off. They are set
            // before people and events are loaded below, so those loads see them.
            if (ExportFileType == EFileInterfaceType.GEDCOM || ExportFileType == EFileInterfaceType.GEDCOM || ExportFileType == EFileInterfaceType.None)
            {
                Fenvalix.AccessSupport.modDateRoutines.MonthCaps_ = 1;        //all caps
				Fenvalix.AccessSupport.modDateRoutines.MonthName_ = 0;		   //use abbrev		
                Fenvalix.AccessSupport.modDateRoutines.ForceGED_ = true;
            }
            else
            {
                Fenvalix.AccessSupport.modDateRoutines.ForceGED_ = false;
            }

            //first build export person list
            foreach (TreeGridRecordVM treeRec in PeopleItemsSet)
            {
                if (treeRec.IsChecked)
                {
                    SUBJECTVM subject = (treeRec.Model as PeopleGridModel).SourceObject as SUBJECTVM;
                    CPerson person = _PeopleService.LoadExportPerson(treeRec, _AdvancedExport);
                    csyncExport.People.Add(person);
                    if (subject.ExternalPerson != null)
                        csyncExport.ExternalDBPeople.Add(subject.ExternalPerson);
                    else
                        csyncExport.ExternalDBPeople.Add(new CPerson());
                }
            }

            // The document-only parts are filled here: location, IDs, main event name, personal
            // file ID, events and families.
            if (_CurrentDocument != null)
            {
                csyncExport.DocLocation = _CurrentDocument.PLACESUMMARY;
                csyncExport.Document.ID = (int)_CurrentDocument.DocumentID;
                csyncExport.Document.TemplateCode = (long)_CurrentDocument.TEMPLATECODE.GetValueOrDefault();
                EVENTTYPELOOKUP evtType = _DataService.GetEventType(_CurrentDocument.EVENTTYPECODE.GetValueOrDefault());
                csyncExport.Document.MainEventName = evtType.EVENTTYPENAME;
                string fileRef = "";
                string recId = "";
                recId = _CurrentDocument.DocumentID.ToString();
                fileRef = _CurrentDocument.USERFILEID;
                StringBuilder sb = new StringBuilder();
                // The personal file ID text reads "Fenvalix Info Rec. ID: 123", followed by ";
                // Pers. File ID: ABC" when the document has a user file ID.
                sb.Append($@"Fenvalix Info Rec. ID: {recId}");
                if (!string.IsNullOrEmpty(fileRef))
                    sb.Append($@";  Pers. File ID: {fileRef}");
                csyncExport.Document.PersonalFileID = sb.ToString();

                // includeMedia becomes true if any exported event, or the source detail of any of
                // its persons, asks for media. It later sets the Include flag of the citation
                // media.
                if (EventItemsSet != null)
                {
                    foreach (TreeGridRecordVM treeRec in EventItemsSet)
                    {
                        if (treeRec.IsChecked)
                        {
                            // An event for which the service returns null is left out of the
                            // export and does not affect includeMedia.
                            var docEvent = _EventService.LoadExportEvent(treeRec, csyncExport);
                            if (docEvent != null)
                            {
                                includeMedia = includeMedia || docEvent.IncMedia;
                                foreach (EventPersonModel evtPer in docEvent.EventPersons)
                                {
                                    includeMedia = includeMedia || evtPer.SrcDetail.IncSrcMedia;

                                }
                                csyncExport.Events.Add(docEvent);
                            }
                        }
                    }
                }

                if (FamilyItemsSet != null)
                {
                    foreach (TreeGridRecordVM treeRec in FamilyItemsSet)
                    {
                        if (treeRec.IsChecked)
                        {
                            var faml = _FamilyService.LoadExportFamily(treeRec);
                            if (faml != null)
                                csyncExport.FamilyList.Add(faml);
                        }
                    }
                }
            }

            //delete export fields if we have a main event and birth or death event
            foreach (CPerson person in csyncExport.People)
            {
                // When HasVitalDateAsEvent finds the person's birth year and place already carried
                // as an event, both flags are cleared together, even if only one was set. The
                // death check below works the same way.
                if (person.IncBirthYear || person.IncBirthLoc)
                {
                    if (csyncExport.HasVitalDateAsEvent(person.BirthYear, person.BirthLoc, person.PersonID, EFenvalixEventType.Birth))
                    {
                        person.IncBirthYear = false;
                        person.IncBirthLoc = false;
                    }
                }

                if (person.IncDeathYear || person.IncDeathLoc)
                {
                    if (csyncExport.HasVitalDateAsEvent(person.DeathYear, person.DeathLoc, person.PersonID, EFenvalixEventType.Death))
                    {
                        person.IncDeathYear = false;
                        person.IncDeathLoc = false;
                    }
                }
            }

            // The source section is filled only when the source list has rows and IncSource is on.
            // The row with export type code 950 decides whether source media are included, and its
            // children supply those media.
            if (SourceItemsSet.Count > 0 && _IncSource)
            {
                csyncExport.IncSource = _IncSource;
                foreach (TreeGridRecordVM treeRec in SourceItemsSet)
                {
                    if (treeRec.ExportTypeCode == 950)
                    {
                        csyncExport.IncSourceMedia = treeRec.IsChecked;
                        if (csyncExport.IncSourceMedia)
                        {
                            foreach (TreeGridRecordVM childRec in treeRec.Children)
                                csyncExport.SourceMedia.Add(_SourceService.LoadExportMedia(childRec));
                        }
                    }
                }
                csyncExport.Source = _SourceService.LoadExportSource(SourceItemsSet);
                if (_UseExistingSource)
                    csyncExport.UseExternalSource = true;
                // _extSource is set only when LoadDataPart1 found a sync link for the source, so
                // ExternalSource can be null here.
                csyncExport.ExternalSource = _extSource;

                //include citation media here
                if (_CurrentDocument != null)
                {
                    // Every media link of the document goes in as citation media, carrying the
                    // document's user file ID, with Include taken from the events' media choices
                    // above.
                    foreach (MediaLinkModelVM mediaLink in _CurrentDocument.MediaLinks)
                    {
                        csyncExport.CiteMedia.Add(new MediaRecModel
                        {
                            Caption = mediaLink.Media.TITLE,
                            Description = mediaLink.MediaLink.DESCRIPTION,
                            FilePath = mediaLink.Media.FILEPATH,
                            FileRef = _CurrentDocument.USERFILEID,
                            Include = includeMedia
                        });
                    }
                }
            }

            // The repository section mirrors the source section: code-950 rows control repository
            // media, and the external repository found during loading is attached.
            if (RepositoryItemsSet.Count > 0 && _IncRepository)
            {
                csyncExport.IncRepos = _IncRepository;
                foreach (TreeGridRecordVM treeRec in RepositoryItemsSet)
                {
                    if (treeRec.ExportTypeCode == 950)
                    {
                        csyncExport.IncReposMedia = treeRec.IsChecked;
                        if (csyncExport.IncReposMedia)
                        {
                            foreach (TreeGridRecordVM childRec in treeRec.Children)
                                csyncExport.ReposMedia.Add(_SourceService.LoadExportMedia(childRec));
                        }
                    }
                }
                csyncExport.Repository = _SourceService.LoadExportRepository(RepositoryItemsSet);
                if (_UseExistingRepository)
                    csyncExport.UseExternalRepos = true;
                csyncExport.ExternalRepos = _extRepository;
            }

            //restore original setting
            Fenvalix.AccessSupport.modDateRoutines.MonthCaps_ = monthCaps;
            Fenvalix.AccessSupport.modDateRoutines.MonthName_ = monthName;
            return csyncExport;
        }

        /// <summary>
        /// Blocks a second ExecuteExportCommand while one runs, and makes CanExportCommand return
        /// false meanwhile.
        /// </summary>
        bool _exportInProgress = false;

        /// <summary>
        /// Builds the export package, resolves the output file, sets the access layer's data-type
        /// label and the activity record type, checks the media-copy setup, then runs PerformExport
        /// and reports the outcome. A clean success shows the completion message, warnings or
        /// errors show their counts, and a failure with no counts is reported as cancelled.
        /// </summary>
        private void ExecuteExportCommand()
        {
            if (_exportInProgress)
                return;
            try
            {
                _exportInProgress = true;
                CSyncExport csyncExport = BuildCSyncExport();

                //Designate the Database to Export to
                string _ExportFile = _ExtDBService.GetExternalFilePath();
                // For two external file types, and for GEDCOM unless export-only mode is on, the
                // stored path is dropped so the user is asked for an output file below.
                if (_ExtDBAccess.ExtFileType == EFileInterfaceType.RootsMagic || _ExtDBAccess.ExtFileType == EFileInterfaceType.AncQuest  
                    || (_ExtDBAccess.ExtFileType == EFileInterfaceType.GEDCOM && !_ExtDBAccess.ExportOnlyMode))
                    _ExportFile = string.Empty;

                // Only used to tag the activity entry written after a successful export.
                EDataRecordTypes DataRecordType = EDataRecordTypes.Document;
                switch (csyncExport.ExportType)
                {
                    case ESyncExportType.Document:
                        _ExtDBAccess.ExportDataType = "InfoData";
                        DataRecordType = EDataRecordTypes.InfoRecord;
                        break;
                    case ESyncExportType.Image:
                        _ExtDBAccess.ExportDataType = "Images";
                        DataRecordType = EDataRecordTypes.InfoRecord;
                        break;
                    case ESyncExportType.Person:
                        _ExtDBAccess.ExportDataType = "People";
                        DataRecordType = EDataRecordTypes.Subject;
                        break;
                    case ESyncExportType.Source:
                        _ExtDBAccess.ExportDataType = "Sources";
                        DataRecordType = EDataRecordTypes.InfoRecord;
                        break;
                    case ESyncExportType.Repository:
                        _ExtDBAccess.ExportDataType = "Repositories";
                        DataRecordType = EDataRecordTypes.Repository;
                        break;
                }

                LogUtil.Log("Performing export of " + _ExtDBAccess.ExportDataType + " record ID " + RecordID, ELogPriority.Information);

                if (string.IsNullOrEmpty(_ExportFile))
                {
                    // The user picks the output file here; an empty answer cancels the export,
                    // logs the cancellation and re-enables the command.
                    _ExportFile = _ExtDBService.GetExtOtherDataAccess().SelectFilePath();
                    if (string.IsNullOrEmpty(_ExportFile))
                    {
                        DevExpress.Mvvm.Messenger.Default.Send(new ImportExportLogMessage { Priority = ELogPriority.Information, Description = "No filename " +
                            $@"for the GEDCOM output was provided.   Export cancelled.", TechInfo="", exception=null, TransferMode=EDataTransferType.Export});
                        LogUtil.EndXLog("Export transfer cancelled.");
                        UpdateCommands();
                        _exportInProgress = false;
                        return;
                    }
                }
                _ExtDBService.GetExtOtherDataAccess().OutputFilePath = _ExportFile;

                Mouse.OverrideCursor = null;
                // Media copy actions need setting up only when the package holds media; if that
                // setup is not completed, the export stops before anything is written.
                if (csyncExport.HasMedia())
                {
                    if (!_MediaService.SetMediaActions(_ConfigService, ExportFileType, _ExportFile))
                    {
                        DevExpress.Mvvm.Messenger.Default.Send(new ImportExportLogMessage { Priority = ELogPriority.Information, Description = "Setup of media copying actions " +
                            $@"was not completed.   Export cancelled.", TechInfo="", exception=null, TransferMode=EDataTransferType.Export});
                        Mouse.OverrideCursor = null;                       
                        _exportInProgress = false;
                        return;
                    }
                }

               
                Mouse.OverrideCursor = Cursors.Wait;
                
                //when the data service preforms the following, events are sent and received by this view model.  See the messages that get sent to the log window for more
                //information.
                bool exportSuccess = _ExtDBService.PerformExport(csyncExport, GedcomPrimary);

                // The completion broadcast and the activity entry, naming the data type, record
                // ID, file type and file name, are made only on success.
                if (exportSuccess)
                {
                    Messenger.Default.Send("EXPORT TRANSFER COMPLETED");
                    _DataService.AddActivity(EActivityAction.Exported, $@" {_ExtDBAccess.ExportDataType} record {RecordID} to {_ExtDBAccess.ExtFileType} [{System.IO.Path.GetFileName(_ExportFile)}]", DataRecordType);
                }
               
                OwnerWindow = null;
                IsBusy = false;
                BusyIndicatorHeader = "";
                Mouse.OverrideCursor = null;
                LogUtil.EndXLog("");

                string finalMsg = "The data export was successfully completed.";
                StringBuilder warnMessage = new StringBuilder();
                int warnCount = _ExtDBService.GetWarningCount();
                int errorCount = _ExtDBService.GetErrorCount();
                // A clean success skips this block. Otherwise error counts take priority over
                // warning counts in the summary, and some file types append extra advice from the
                // service.
                if (!exportSuccess || warnCount > 0 || errorCount > 0)
                {
                    StringBuilder sbWarningDetails = new StringBuilder();
                    if (errorCount > 0)
                    {
                        sbWarningDetails.Append(string.Format("{0} errors and {1} warnings were recorded during the export operation.",
                            errorCount.ToString(), warnCount.ToString()));
                        warnMessage.Append(string.Format("View the log file for more specific information.  For assistance, contact Fenvalix support."));
                    }
                    else if (warnCount > 0)
                    {
                        sbWarningDetails.Append(string.Format("{0} warnings were recorded during the export operation.", warnCount.ToString()));
                        warnMessage.Append(string.Format("View the log file for more specific information.  For assistance, contact Fenvalix support."));
                    }  

                    switch (ExportFileType)
                    {
                        case EFileInterfaceType.Legacy:
                            if (_ExtDBService.NeedsRestoration())
                            {
                                warnMessage.Append(Environment.NewLine);
                                warnMessage.Append(Environment.NewLine);
                                warnMessage.Append(string.Format("Consider restoring your original data file."));
                            }
                            break;

                        case EFileInterfaceType.FHist:
                            if (!string.IsNullOrEmpty(_ExtDBService.GetFileStatusMessage()))
                            {
                                warnMessage.Append(Environment.NewLine);
                                warnMessage.Append(Environment.NewLine);
                                warnMessage.Append(_ExtDBService.GetFileStatusMessage());
                            }
                            break;
                    }

                    // A failed export with no recorded warnings or errors is shown as cancelled
                    // rather than as an error.
                    if (warnCount > 0 || errorCount > 0)
                    {
                        finalMsg = sbWarningDetails.ToString();
                        _DialogService.ShowImpExpCompletionMessage(finalMsg, warnMessage.ToString(),string.Empty,true,OwnerWindow);
                    }
                    else
                    {
                        _DialogService.ShowInfoMessage(@"The data export was cancelled.", @"Data Transfer Cancelled", OwnerWindow);
                    }
                }
                else
                {
                    _DialogService.ShowInfoMessage(finalMsg, @"Data Transfer Completed", OwnerWindow);
                }
            }
            catch (AbortDTMException adtme)
            {
                Mouse.OverrideCursor = null;
                _DialogService.ShowWarningMessage(adtme.Message, "Operation aborted", this.OwnerWindow);
            }
            catch (Exception ex)
            {
                Mouse.OverrideCursor = null;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred during the export operation.  Export will be aborted.", "Contact Fenvalix support.",
                    ex, true, OwnerWindow);
            }
            _exportInProgress = false;
        }
        
        /// <summary>
        /// Needs a loaded document with at least one subject, checked both on the cached
        /// _CurrentDocument and on the data service's current document.
        /// </summary>
        private bool CanExecAutoGenEvtsCmd()
        {
            return (_EventService != null && _CurrentDocument != null && _DataService.GetCurrentDocument() != null &&
                    _CurrentDocument.DocSubjects.Count > 0);
        }

        /// <summary>
        /// Regenerates events on the data service's document, rebuilds the event tree (an empty
        /// result becomes null through the setter), then broadcasts a refresh so information-record
        /// screens and export dialogs redraw their event trees.
        /// </summary>
        private void ExecuteAutoGenEventsCommand()
        {
            _EventService.UpdateDocDataModelEvents(false);
            SelectedEvent = null;
            EventItemsSet = _EventService.GetDocEventTree(true, _ExtDBAccess);
            RaisePropertyChanged("EventItemsSet");
            Messenger.Default.Send(new RefreshAssertedTreesMessage
            {
                TargetClass = EAssertedTargetClass.Events,
                ScreenTypes = EClzScreenTypes.Information_Records | EClzScreenTypes.ExportDialog
            });
        }

        /// <summary>
        /// Family generation needs at least two subjects on the document, as well as both the
        /// family and event services.
        /// </summary>
        private bool CanExecAutoGenFamsCmd()
        {
            if (_FamilyService == null)
                return false;
            if (_EventService == null)
                return false;
            return (_CurrentDocument != null && _DataService.GetCurrentDocument() != null && 
                    _CurrentDocument.DocSubjects.Count > 1);
        }

        /// <summary>
        /// The order of checks matters. An empty tree reports that no families exist, a non-empty
        /// tree with fCount 0 reports that none were added, and otherwise CheckForMergedFamilies
        /// returning false warns about too many parents. Only the last path sends the refresh
        /// message; the two early returns skip it.
        /// </summary>
        private void ExecuteAutoGenFamiliesCommand()
        {
            int fCount = _FamilyService.UpdateDocDataModelFamilies();
            SelectedFamily = null;
            _FamilyService.SetExtFilePath(_ExportFilePath);
            FamilyItemsSet = _FamilyService.GetFamilyTree(forExport: true, _ExtDBAccess, _ExtDBService);
            if (FamilyItemsSet == null || FamilyItemsSet.Count == 0)
            {
                _DialogService.ShowInfoMessage("No families could be identified." + Environment.NewLine + 
                "Build families manually in the Information Editor if you can identify them.", "No Families Found", OwnerWindow);
                return;
            }
            if (fCount == 0)
            {
                _DialogService.ShowInfoMessage("No additional families could be identified." + Environment.NewLine + 
                    "Build families manually if you can identify them.", "No Families Found", null);
                return;
            }
            if (!_FamilyService.CheckForMergedFamilies(FamilyItemsSet))
                _DialogService.ShowInfoMessage("Too many parents in the family have been identified." + Environment.NewLine +
                    "Correct this family and build additional families manually if you can identify them.", 
                    "Invalid Families Need Correction", null);
            Messenger.Default.Send(new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Families});
        }

        private bool CanExecManageFamilyMemberCmd()
        {
            return _selectedFamily != null;
        }

        /// <summary>
        /// Finds the root row of the selected family, takes its AssertedTargetModelVM as
        /// _TargetATM, and resets each participant's parent/child value from it. The participant
        /// manager then opens with this view model as its DataContext, so the members it edits act
        /// on that family. _TargetATM is cleared again once the dialog closes.
        /// </summary>
        private void ExecutesManageFamilyMemberCommand()
        {
            _TargetATM = null;
            if (_selectedFamily != null)
            {
                //set the parent treeitem that holds the ATM object
                TreeGridRecordVM parentRec = _selectedFamily;
                // Climbs from whatever row is selected to the top-level family row, which holds
                // the asserted-target model.
                while (parentRec != null && parentRec.ParentRec != null)
                    parentRec = parentRec.ParentRec;
                if (parentRec != null)
                    _TargetATM = (parentRec.Model as FamilyGridModel).SourceObject as AssertedTargetModelVM;

                //reset all to initial state the way document defines it
                foreach (dynamic item in _Participants)
                {
                    UpdateParentChildStatus(item);
                }
            }
            //nothing should write to the att record here, so ok to open at the document level in the participant manager
            ParticipantManagerView pmw = new ParticipantManagerView(EAssertedTargetClass.Families) { DataContext = this, SupportingExportWindow = true,
                Owner = Application.Current.MainWindow };
            pmw.ShowDialog();
            pmw.Owner = null;

            //reconcile families
            _FamilyService.SetExtFilePath(_ExportFilePath);
            // A null family tree is how an empty tree is stored elsewhere, so it is left as is.
            if (_FamilyItemsSet != null && _FamilyItemsSet.Count == 0)
                FamilyItemsSet = null;      //refresh it
            _TargetATM = null;
            Messenger.Default.Send(new RefreshAssertedTreesMessage
            {
                TargetClass = EAssertedTargetClass.Families,
                ScreenTypes = EClzScreenTypes.Information_Records | EClzScreenTypes.ExportDialog
            });
        }

        /// <summary>
        /// Applies one tick change from the participant manager to _TargetATM. Unticking an
        /// existing member removes its sub-group, ticking an existing member updates its
        /// parent/child value, and ticking a new subject adds it through the event or family
        /// service. For families, the family's tree row is then rebuilt in place.
        /// </summary>
        public void ApplyManagementChanges(dynamic subject, bool isChecked, EAssertedTargetClass targetClass)
        {
            if (_TargetATM != null && _TargetATM.SubGroups != null)
            {
                bool isExisting = false;

                //Get the assigned participant collection list
                if(subject == null)
                {
                    return;
                }
                var subjId = ((ExpandoVM)subject).SubjectID;

                foreach (AssertedTargetModelVM itemATM in _TargetATM.SubGroups)
                {
                    if (itemATM.SUBJECT1ID == subjId)
                    {
                        if (!isChecked)
                        {
                            // The loop breaks right after the removal, so the enumerator never
                            // moves on over the changed collection.
                            _TargetATM.SubGroups.Remove(itemATM);
                        }
                        else
                        {
                            itemATM.PARENTCHILD = (EParentChild)((ExpandoVM)subject).ParentChild;
                        }

                        isExisting = true;
                        break;
                    }
                }
               
                if (!isExisting && isChecked)
                {
                    //Refresh the DB content before adding participant
                    _DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());

                    // New members are added only for subjects that are ticked and not already in
                    // the sub-groups; the document content is refreshed first.
                    _TargetATM.IsUserdefineable = true;    //this has to be true or the add asserted target will not get called
                    //add the family member at the document level
                    switch (targetClass)
                    {
                        case EAssertedTargetClass.Document:
                            break;
                        case EAssertedTargetClass.DocSummary:
                            break;
                        case EAssertedTargetClass.Events:
                            _EventService.AddEventParticipant(_TargetATM, subjId);
                            break;
                        case EAssertedTargetClass.Families:
                            //attach extra role codes for families too
                            _FamilyService.AddFamilyMember(_TargetATM, subjId, (EParentChild)((ExpandoVM)subject).ParentChild);

                            //the person RIN/extID will be -1 if it is a new member so added before this person was selected for family reconciliation
                            foreach (AssertedTargetModelVM atmMem in _TargetATM.SubGroups)
                            {
                                // A new member whose RIN is -1 takes the numeric external ID of
                                // the matching people row. Example: Column4Text "57" gives RIN 57,
                                // while an empty or non-numeric text leaves it at -1.
                                if (atmMem.RIN == -1)
                                {
                                    //what's the new RIN?
                                    foreach (TreeGridRecordVM ptRec in PeopleItemsSet)
                                    {
                                        var val = ptRec.SubjectID;
                                        var val2 = atmMem.SUBJECT1ID;
                                        if ((val == val2))
                                        {
                                            long RIN;
                                            //it might be an unmatched person that's pre-populated so the RIN would still be -1
                                            if (long.TryParse(ptRec.Column4Text, out RIN))
                                                atmMem.RIN = RIN;
                                        }
                                    }
                                }
                            }
                            break;
                    }
                }

                //Call this only for family reconciliation
                if (targetClass == EAssertedTargetClass.Families)
                {
                    //update the treeview
                    while (_selectedFamily != null && _selectedFamily.ParentRec != null)
                        _selectedFamily = _selectedFamily.ParentRec;

                    var famIndex = _FamilyItemsSet.IndexOf(_selectedFamily);
                    var itemCount = _FamilyItemsSet.Count();
                    SelectedFamily = null;
                    // A selection that is not a top-level family row gives index -1, and then
                    // nothing is rebuilt.
                    if (famIndex >= 0)
                    {

                        //rebuild the family tree
                        _FamilyItemsSet[famIndex] = _FamilyService.BuildFamilyTree(_TargetATM, true);
                        // The rebuilt family is reselected and ticked only if the list length did
                        // not change during the rebuild.
                        if (itemCount == _FamilyItemsSet.Count)
                        {
                            _FamilyItemsSet[famIndex].IsChecked = true;
                            SelectedFamily = _FamilyItemsSet[famIndex];


                            //update the people grid for active persons
                            foreach (TreeGridRecordVM ptRec in _PeopleItemsSet)
                            {
                                foreach (TreeGridRecordVM fam in _FamilyItemsSet[famIndex].Children)
                                {
                                    // A member can be picked only if it is not already in the
                                    // external file and the person is active in the people tree.
                                    // Existing members are never selectable, and a member is
                                    // ticked only when it is both active and selectable.
                                    if (fam.SubjectID == ptRec.SubjectID)
                                    {
                                        if (!fam.IsExisting)
                                            fam.Selectable = ptRec.ActivePerson;
                                        else
                                            fam.Selectable = false;
                                        fam.ActivePerson = ptRec.ActivePerson;
                                        fam.IsChecked = ptRec.ActivePerson && fam.Selectable;
                                    }
                                }
                            }
                        }
                        else
                        {
                            SelectedFamily = null;
                        }
                    }
                }
            }
        }



        /// <summary>
        /// Refreshes a tab after asserted targets change elsewhere. Events are rebuilt from the
        /// event service, while Families only re-notify the current set and turn an empty one into
        /// null. The document-level classes change nothing, and both handled branches clear
        /// _TargetATM.
        /// </summary>
        public void RefreshAssertedItemsTree(EAssertedTargetClass targetClass)
        {
            switch (targetClass)
            {
                case EAssertedTargetClass.Document:
                    break;
                case EAssertedTargetClass.DocSummary:
                    break;
                case EAssertedTargetClass.Events:
                    EventItemsSet = _EventService.GetDocEventTree(true, _ExtDBAccess);
                    RaisePropertyChanged("EventItemsSet");
                    _TargetATM = null;
                    break;
                case EAssertedTargetClass.Families:
                    _FamilyService.SetExtFilePath(_ExportFilePath);
                    if (_FamilyItemsSet.Count == 0)
                        _FamilyItemsSet = null;
                    RaisePropertyChanged("FamilyItemsSet");
                    _TargetATM = null;
                    break;
            }
        }

        private bool CanExecGoToEdtrCmd()
        {
            return true;
        }

        /// <summary>
        /// Flags the jump to the editor and closes the missing-content dialog with a false result.
        /// LoadDataPart2 then closes data and reports the jump through its out parameter.
        /// </summary>
        private void ExecutesGoToEditorCommand()
        {
            _GoToEditor = true;
            _EVMView.DialogResult = false;
        }

        private bool CanExecCancelExportCmd()
        {
            return true;
        }
        /// <summary>
        /// Makes sure DialogResult is set only once per dialog shown. Setting it again after the dialog
        /// has closed would throw.
        /// </summary>
        bool _closed = false;
        /// <summary>
        /// Marks the export as aborted and closes the missing-content dialog with a false result,
        /// at most once per showing.
        /// </summary>
        private void ExecutesCancelExportCommand()
        {
            _AbortExport = true;
            _GoToEditor = false;
            if (!_closed)
            {
                _closed = true;
                _EVMView.DialogResult = false;
            }
        }

        private bool CanExecContExportCmd()
        {
            return true;
        }

        /// <summary>
        /// Clears both flags and closes the dialog with a true result, so LoadDataPart2 runs any
        /// chosen generators and continues.
        /// </summary>
        private void ExecutesContinueExportCommand()
        {
            _AbortExport = false; _GoToEditor = false;
            if (!_closed)
            {
                _closed = true;
                _EVMView.DialogResult = true;
            }
        }

        /// <summary>
        /// Copies the parent/child value of the subject's matching sub-group in _TargetATM onto the
        /// dynamic participant. A subject with no ID or no match keeps its current value.
        /// </summary>
        public void UpdateParentChildStatus(dynamic subject)
        {
            if (_TargetATM != null && _TargetATM.SubGroups.Count > 0)
            {
                long? subjectID = ((ExpandoVM)subject).SubjectID;
                if (!subjectID.HasValue)
                    return;
                foreach (AssertedTargetModelVM itemATM in _TargetATM.SubGroups)
                {
                    if (itemATM.SUBJECT1ID == subjectID)
                    {
                        ((ExpandoVM)subject).ParentChild = (int)itemATM.PARENTCHILD;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// True when the subject already has a sub-group in the family or event being edited. It is
        /// false whenever no target is set or the target has no sub-groups.
        /// </summary>
        public bool GetATMStatus(dynamic subject)
        {
            if (_TargetATM != null && _TargetATM.SubGroups.Count > 0)
            {
                long? subjectID = ((ExpandoVM)subject).SubjectID;
                if (!subjectID.HasValue)
                    return false;
                foreach (AssertedTargetModelVM itemATM in _TargetATM.SubGroups)
                {
                    if (itemATM.SUBJECT1ID == subjectID)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Adding a family needs a loaded document with at least two subjects.
        /// </summary>
        private bool CanExecAddFamilyCmd()
        {
            return (_CurrentDocument != null && _DataService.GetCurrentDocument() != null && _CurrentDocument.DocSubjects.Count > 1);
        }

        /// <summary>
        /// AddNewFamily creates the family through the family service. If no family tree existed
        /// yet, the tree is built from scratch and its last row is taken as the new family. The
        /// selection is stored in the field directly, so no FamilyPropChanged subscription is made,
        /// and DBUtils.DoEvents runs before the member manager opens for the new family.
        /// </summary>
        private void ExecutesAddFamilyCommand()
        {
            TreeGridRecordVM famTreeRec = _FamilyService.AddNewFamily(forExport: true);
            // An empty family tree is kept as null, so the first family is shown in a tree built anew.
            if (_FamilyItemsSet == null)
                famTreeRec = (FamilyItemsSet = _FamilyService.GetFamilyTree(true, _ExtDBAccess, _ExtDBService)).Last();
            RaisePropertyChanged("FamilyItemsSet");
            _selectedFamily = famTreeRec;           //this is okay to set the value directly here
            DBUtils.DoEvents();
            //now call a function that processes the add family command.
            ExecutesManageFamilyMemberCommand();
        }

        private bool CanExecDelFamilyCmd()
        {
            return _selectedFamily != null;
        }

        /// <summary>
        /// Removes the selected row from the top level of the family tree. If the selection is a
        /// member row rather than a family row, Remove finds nothing there and the list stays
        /// unchanged.
        /// </summary>
        private void ExecuteDeleteFamilyCommand()
        {
            _FamilyItemsSet.Remove(_selectedFamily);
        }

        /// <summary>
        /// Walks up from treeRec to the ancestor at the given Level. It returns treeRec itself when
        /// that row is already at the level, and null when the level is deeper than treeRec or no
        /// ancestor matches. Example: for a row at Level 3, asking for level 1 returns its topmost
        /// ancestor with Level 1.
        /// </summary>
        private TreeGridRecordVM GetAncestorLevel(TreeGridRecordVM treeRec, int level)
        {
            TreeGridRecordVM parentRec = treeRec;
            if (parentRec == null)
                return null;

            if (level <= parentRec.Level)
            {
                while (parentRec != null)
                {
                    if (parentRec.Level == level)
                    {
                        return parentRec;
                    }
                    parentRec = parentRec.ParentRec;
                }
            }
            return null;
        }

        public void UpdateAKAName(object recContent)
        {
            // Only an exact TreeGridRecordVM is handled; other types, including derived ones, are
            // ignored.
            if (recContent.GetType() == typeof(TreeGridRecordVM))
            {
                TreeGridRecordVM treeRec = recContent as TreeGridRecordVM;
                //name alternate type ranges  from 901-904
                if (treeRec.RecType == ETreeRecordType.DetailChild && treeRec.ExportTypeCode >= 901 && treeRec.ExportTypeCode <= 904)
                {
                    TreeGridRecordVM pRec = treeRec.ParentRec;
                    // The parent needs more than four children. Children 2, 1, 0 and 3 are passed
                    // to BuildFullName in that order. The alternate name stays ticked only if the
                    // rebuilt name differs, ignoring case, from the top-level person row's text,
                    // so an alternate equal to the main name is unticked.
                    if (pRec.Children.Count > 4)
                    {
                        pRec.Column2Text = _DataService.BuildFullName(pRec.Children[2].Column2Text ?? string.Empty, pRec.Children[1].Column2Text ?? string.Empty, pRec.Children[0].Column2Text ?? string.Empty,
                            pRec.Children[3].Column2Text ?? string.Empty, ESubjectType.Person);
                        var rootRec = GetAncestorLevel(pRec, 1);
                        if (rootRec != null)
                            pRec.IsChecked = string.Compare(rootRec.Column2Text, pRec.Column2Text, true) != 0;
                    }
                }
            }
        }

        /// <summary>
        /// Copies a row's check state to all its descendants, recursively. The flag is set again
        /// after each nested call because the inner call clears it on exit, so it stays true until
        /// the outermost call finishes.
        /// </summary>
        private void UpdateChildRecs(TreeGridRecordVM parentTreeRec)
        {
            _ChildUpdatesInProgress = true;
            foreach (TreeGridRecordVM childRec in parentTreeRec.Children)
            {
                childRec.IsChecked = parentTreeRec.IsChecked;
                if (childRec.Children.Count > 0)
                {
                    UpdateChildRecs(childRec);
                    _ChildUpdatesInProgress = true;
                }
            }            
            _ChildUpdatesInProgress = false;
        }

        /// <summary>
        /// Applies the cascade rules after a row's check box changes, chosen by which tree sent the
        /// change. Rows generally push their state down to their descendants and tick a selectable
        /// parent when they are ticked. The external-file sync types are accepted but do nothing.
        /// </summary>
        public void UpdateDomain(ESyncType sender, TreeGridRecordVM treeRec)
        {
            switch (sender)
            {
                case ESyncType.Subject:
                    // Ticking a person row sets each child by export code: a child whose
                    // Column2Text holds a value is unticked, and an empty one is ticked. Gender is
                    // unticked when it already holds M or F, and codes 20 and 50 are left alone.
                    // Unticking the person clears every child except codes 20 and 50.
                    if (treeRec.Level == 1)
                    {
                        foreach (TreeGridRecordVM curRec in treeRec.Children)
                        {
                            if (treeRec.IsChecked)
                            {
                                switch (curRec.ExportTypeCode)
                                {
                                    case 20://Addl info
                                    case 50://Repository
                                        break;
                                    case 12://gender
                                        if (curRec.Column2Text == "M" || curRec.Column2Text == "F")
                                        {
                                            //always has a value ,so cannot be off
                                            curRec.IsChecked = false;
                                        }
                                        else
                                        { curRec.IsChecked = true; }
                                        break;
                                    // With no alternate-ID handling the code-18 row is ticked but
                                    // locked against change; with handling chosen it is ticked and
                                    // editable.
                                    case 18://by _AdvancedExport
                                        if (_AdvancedExport == EAltIDHandling.None)
                                        {
                                            curRec.IsChecked = true;
                                            curRec.Selectable = false;//The value always comes from the external file
                                            curRec.Editable3 = false;
                                        }
                                        else
                                        {
                                            curRec.IsChecked = true;
                                            curRec.Selectable = true;
                                            curRec.Editable3 = true;
                                        }
                                        break;
                                    case 17://Fenvalix ExportID
                                        curRec.IsChecked = true;
                                        curRec.Selectable = true;
                                        curRec.Editable3 = true;
                                        break;
                                    default:
                                        if (!string.IsNullOrEmpty(curRec.Column2Text))
                                            curRec.IsChecked = false;
                                        else
                                            curRec.IsChecked = true;
                                        break;
                                }
                            }
                            else
                            {
                                switch (curRec.ExportTypeCode)
                                {
                                    case 20:
                                    case 50:
                                        break;
                                    default:
                                        curRec.IsChecked = false;
                                        break;
                                }
                            }

                            // A child that cannot be selected always mirrors the person row,
                            // whatever the switch decided.
                            if (!curRec.Selectable)
                            {
                                curRec.IsChecked = treeRec.IsChecked;
                            }

                            UpdateChildRecs(curRec);
                        }
                    }
                    else
                    {
                        UpdateChildRecs(treeRec);
                    }

                    if (treeRec.ParentRec != null && treeRec.ParentRec.Selectable && treeRec.IsChecked)
                    {
                        treeRec.ParentRec.IsChecked = true;
                    }

                    RaisePropertyChanged("PeopleItemsSet");
                    break;
                case ESyncType.Source:
                    // Ticking any source row ticks its selectable parent and turns IncSource on,
                    // which in turn ticks every top-level source row. Unticking a row leaves
                    // IncSource as it is.
                    UpdateChildRecs(treeRec);
                    if (treeRec.IsChecked)
                    {
                        if (treeRec.ParentRec != null && treeRec.ParentRec.Selectable)
                            treeRec.ParentRec.IsChecked = true;
                        IncSource = true;
                    }
                    RaisePropertyChanged("SourceItemsSet");
                    break;
                case ESyncType.Repository:
                    // Repository rows follow the same rules as source rows, through IncRepository.
                    UpdateChildRecs(treeRec);
                    if (treeRec.IsChecked)
                    {
                        if (treeRec.ParentRec != null && treeRec.ParentRec.Selectable)
                            treeRec.ParentRec.IsChecked = true;
                        IncRepository = true;
                    }
                    RaisePropertyChanged("RepositoryItemsSet");
                    break;
                case ESyncType.Event:
                    //interesting because of 210=Parent of Person checkbox...
                    foreach (TreeGridRecordVM childRec in treeRec.Children)
                    {
                        //only should uncheck the children of 210s when their parent gets checked
                        if (treeRec.IsChecked)
                        {
                            if (childRec.ExportTypeCode == 210)
                            {
                                // Example: an event labelled "Birth" and a 210 child reading
                                // "birth" compare equal when case is ignored, so that child is set
                                // unticked; a null child text is treated as empty.
                                string parText = treeRec.Column1Text;
                                bool differsFromParent = string.Compare(childRec.Column2Text?? string.Empty, parText, true) != 0;
                                childRec.IsChecked = differsFromParent;
                            }

                        }
                    }
                    UpdateChildRecs(treeRec);

                    if (treeRec.ParentRec != null && treeRec.ParentRec.Selectable && treeRec.IsChecked)
                    {
                        treeRec.ParentRec.IsChecked = true;
                    }

                    RaisePropertyChanged("EventItemsSet");
                    break;
                case ESyncType.Family:
                    // Skipped while a cascade is already running. Example: two ticked members, one
                    // of them selectable, keep the family row ticked, while a single ticked member
                    // unticks it.
                    if (!_ChildUpdatesInProgress)
                    {
                        UpdateChildRecs(treeRec);
                        //three conditions, 
                        //1.  there's no selectable person checked - uncheck family
                        //2.  the family has no family members
                        //3.  the family has no selectable people & 1 or more family members
                        if (treeRec.ParentRec != null && treeRec.IsChecked)
                        {
                            int famCount = 0, selectableCount = 0;
                            foreach (TreeGridRecordVM curRec in treeRec.ParentRec?.Children)
                            {
                                if (curRec.IsChecked && curRec.Selectable)
                                    selectableCount++;
                                if (curRec.IsChecked)
                                    famCount++;
                            }
                            if (famCount > 1 && selectableCount > 0)
                                treeRec.ParentRec.IsChecked = true;

                            else
                                treeRec.ParentRec.IsChecked = false;
                        }
                    }
                    RaisePropertyChanged("FamilyItemsSet");
                    break;
                case ESyncType.RootsMagic:
                case ESyncType.FamilyHistorian:
                case ESyncType.Legacy:
                case ESyncType.AncestralQuest:
                case ESyncType.Gedcom:
                case ESyncType.GedcomFile:
                    break;
            }
        }

        /// <summary>
        /// Re-evaluates CanExecute for the commands whose state depends on the current selection
        /// and document.
        /// </summary>
        private void UpdateCommands()
        {
            AutoGenEventsCommand.RaiseCanExecuteChanged();
            AutoGenFamiliesCommand.RaiseCanExecuteChanged();
            AddFamilyCommand.RaiseCanExecuteChanged();
            ManageFamilyMembersCommand.RaiseCanExecuteChanged();
            ApplySourceDetailCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Passes the exception's message text, not the exception object, to the dialog service,
        /// and the dialog gets no owner window.
        /// </summary>
        public void ShowExceptionMsg(Exception e, string leadMsg)
        {
            _DialogService.ShowExceptionMessage(leadMsg, "Contact Fenvalix Support", e.Message, true, null);
        }

        /// <summary>
        /// Drops the tree and record references and unregisters the two messenger handlers the
        /// constructor registered. The tree fields are cleared directly, so only Participants
        /// raises a change notification.
        /// </summary>
        public void Cleanup()
        {
            _EventItemsSet = null;
            _FamilyItemsSet = null;
            _PeopleItemsSet = null;
            _SourceItemsSet = null;
            _RepositoryItemsSet = null;
            Participants = null;

            _CurrentDocument = null;
            _CurrentRepository = null;
            _CurrentSource = null;
            _CurrentSubjects = null;

            Messenger.Default.Unregister<UpdateAdvanceOptionsMessage>(this, UpdateAdvancedOptions);
            Messenger.Default.Unregister<AdvancedOptionsMessage>(this, ShowAdvancedOptions);
        }

        /// <summary>
        /// Releases the external link and clears the data service's current records. A link whose
        /// external file has no sync path is deleted rather than kept. The external data service is
        /// then cleaned up and dropped, and PrimaryExternalFileID is reset so the next
        /// LoadDataPart1 starts over.
        /// </summary>
        public void CloseData()
        {
            if (_DataService != null)
            {
                if (_ExtDBService != null && _ExtDBService.GetExternalLinkModelVM() != null)
                    if (string.IsNullOrEmpty(_ExtDBService.GetExternalLinkModelVM().ExternalFile.SYNCFILEPATH))
                        _DataService.DeleteExternalLinkModel(_ExtDBService.GetExternalLinkModelVM());

                _DataService.ClearCurrentSubject();
                _DataService.ClearCurrentDocument();
                _DataService.ClearCurrentRepository();
                _DataService.ClearCurrentSource();
            }
            if (_ExtDBService != null)
            {
                _ExtDBService.Cleanup();
                _ExtDBService = null;
            }
            PrimaryExternalFileID = null;
        }

        /// <summary>
        /// Resolves the export target and loads the record into trees. When PrimaryExternalFileID
        /// is null it finds the primary external file or asks for a GEDCOM target, opens the
        /// external data service, clears the current records, and builds the trees for RecordClass.
        /// It then looks up existing external sources and repositories and sets column headers. It
        /// returns true when an export file type is set; every failure shows a message, resets the
        /// state and returns false.
        /// </summary>
        public bool LoadDataPart1()
        {
            GedcomPrimary = false;
            if (PrimaryExternalFileID == null)
            {
                PrimaryExternalFileID = _DataService.GetPrimaryExternalID();
                ExportFileType = EFileInterfaceType.None;
                ExportFilePath = "No export file is designated!";

                // Without a primary external file, the user must designate a GEDCOM target.
                // Cancelling leaves ExportFileType at None and ends the load with false.
                if (PrimaryExternalFileID == null)
                {
                    GedcomDesignationView gdView = new GedcomDesignationView { Owner = Application.Current.MainWindow };
                    var result = gdView.ShowDialog();
                    if (result.GetValueOrDefault())
                    {
                        ExportFileType = GedcomTargetSelection.IntValue == 1 ? EFileInterfaceType.GEDCOM : EFileInterfaceType.GEDCOM;
                        ExportFilePath = "";
                    }
                    else
                    {
                        ExportFileType = EFileInterfaceType.None;
                    }
                    
                    gdView.Owner = null;
                    gdView.Close();

                    if (ExportFileType == EFileInterfaceType.None)
                    {
                        LogUtil.Log("Export Transfer aborted by user, no Primary external file.", ELogPriority.Information);
                        return false;
                    }
                }
                else
                {
                    try
                    {
                        ExportFilePath = _DataService.GetExternalLinksModel((long)PrimaryExternalFileID).ExternalFile.SYNCFILEPATH;
                        ExportFileType = (EFileInterfaceType)(int)_DataService.GetExternalLinksModel((long)PrimaryExternalFileID).ExternalFile.SYNCFILETYPE;
                    }
                    catch(Exception e)
                    {
                        LogUtil.Log($@"Attempting to get info related to external file ID {PrimaryExternalFileID}", ELogPriority.Information);
                        _DialogService.ShowExceptionMessage("An error occurred while trying to retrieve information about the external file.",
                            "Contact support@vendor.example", e, true, OwnerWindow);
                        PrimaryExternalFileID = null;
                        ExportFileType = EFileInterfaceType.None;
                        return false;
                    }
                }

                // The transfer log is set up only when a path is known, so a newly designated
                // GEDCOM target with an empty path gets no log here.
                if (!string.IsNullOrEmpty(ExportFilePath))
                    Fenvalix.Common.LogUtil.SetupXferLog(_DataService.GetDbPath(), ExportFilePath, EDataTransferType.Export);

                try
                {
                    _ExtDBService = new ExtDataService(_DialogService, _DataService, _ConfigService, _MediaService);
                    // Export-only mode applies when there is no primary external file, or when the
                    // target is GEDCOM.
                    bool exportOnly = PrimaryExternalFileID == null || ExportFileType == EFileInterfaceType.GEDCOM || ExportFileType == EFileInterfaceType.GEDCOM;
                    if (!_ExtDBService.Initialize(this, ExportFileType, true, exportOnly, _ExportFilePath))
                    {
                        LogUtil.Log(string.Format("ExtTrfrVM.InitExternalDataService: ExtDataService.Initialize failed. Type: {0}  File: {1}", 
                            ExportFileType.ToString(), _ExportFilePath), ELogPriority.Information);
                        PrimaryExternalFileID = null;
                        ExportFileType = EFileInterfaceType.None;
                        ExternalRepositoryText = string.Empty;
                        return false;
                    }
                    _ExtDBAccess = _ExtDBService.GetExtOtherDataAccess();
                    long currentExtFileID = _DataService.GetCurrentExtFileID().GetValueOrDefault();
                    // Stored advanced options are pushed into the UI through the same handler the
                    // messenger uses, so AdvancedExportText reflects them from the start.
                    if (currentExtFileID > 0)
                    {
                        _ExtDBService.SetLastTransferExternalID(currentExtFileID.ToString());

                        //This is to bring the stored options into the UI and handle properly during export
                        EAltIDHandling altID = _ExtDBService.GetImportAltID(); 
                        EAltIDHandling expAltID = _ExtDBService.GetExportAltID();
                        bool exportUID = _ExtDBService.GetDefaultExportUIDSetting();

                        bool importActive = (int)altID > 0;                 //flags that there is an active option
                        bool exportActive = (int)expAltID > 0;

                        //This flag needs to be registered to determine if the UID setting has been modified for the external file
                        bool exportUIDActive = (exportUID != _ExtDBService.GetDefaultExportUIDSetting());

                        UpdateAdvancedOptions(new UpdateAdvanceOptionsMessage() { ImportActive = importActive, ImportAltID = altID,
                            ExportActive = exportActive, ExportAltID = expAltID, ExportUID = exportUID, ExportUIDActive = exportUIDActive});

                        LogUtil.Log($@"EvtXfer VM: _AdvAltID Export = {altID}  _AdvAltID Import = {expAltID}   {exportUIDActive}", ELogPriority.Information);
                    }

                    ExternalRepositoryText = string.Format("Use existing {0} repository:", _ExtDBService.GetExternalFileType().GetLabel());
                }
                catch (Exception ex)
                {
                    LogUtil.Log(string.Format($@"Attempting to open external file: {ExportFilePath}"), ELogPriority.Information);
                    _DialogService.ShowExceptionMessage(@"An error occurred while opening the external file."
                        + Environment.NewLine + $@"({ExportFilePath})",
                        "Contact support@vendor.example", ex, true, OwnerWindow);
                    PrimaryExternalFileID = null;
                    ExportFileType = EFileInterfaceType.None;
                    ExternalRepositoryText = string.Empty;
                    return false;
                }

                // Every return from here on clears the wait cursor first.
                Mouse.OverrideCursor = Cursors.Wait;
                _DataService.ClearCurrentSubject();
                _DataService.ClearCurrentDocument();
                _DataService.ClearCurrentRepository();
                _DataService.ClearCurrentSource();
                _PeopleService.ResetPeople();
                _CurrentRepository = null;
                _CurrentSource = null;
                _CurrentDocument = null;
                _CurrentSubjects = null;
                ShowFormLabel = false;
                DocumentLabelText = "";
                switch (RecordClass)
                {
                    case EOverlayScreenType.Repository:
                        _CurrentRepository = _DataService.GetCurrentRepository();
                        if (_CurrentRepository == null)
                        {
                            // When nothing is current, the record is loaded by _recordID and then
                            // read back.
                            _DataService.LoadCurrentRepository(_recordID);
                            _CurrentRepository = _DataService.GetCurrentRepository();
                        }

                        if (_CurrentRepository != null)
                        {
                            RepositoryItemsSet = _SourceService.GetRepositoryItems(_CurrentRepository, _ExtDBAccess);
                        }
                        else 
                        {
                            // Fields are set directly here, so the other trees are empty
                            // collections rather than null for non-document record classes.
                            _RepositoryItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        }

                        _SourceItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _EventItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _PeopleItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _FamilyItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        break;
                    case EOverlayScreenType.Source:
                        _CurrentSource = _DataService.GetCurrentSource();
                        if (_CurrentSource == null)
                        {
                            _DataService.LoadCurrentSource(_recordID);
                            _CurrentSource = _DataService.GetCurrentSource();
                            _CurrentRepository = _CurrentSource.Repository;
                        }

                        if (_CurrentSource != null)
                        {
                            SourceItemsSet = _SourceService.GetSourceItems(_CurrentSource, _ExtDBAccess);
                        }
                        else
                        {
                            _SourceItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        }

                        if (_CurrentRepository != null)
                        {
                            RepositoryItemsSet = _SourceService.GetRepositoryItems(_CurrentRepository, _ExtDBAccess);
                        }
                        else
                        {
                            _RepositoryItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        }

                        _EventItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _PeopleItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _FamilyItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        break;
                    case EOverlayScreenType.Document:
                        _CurrentDocument = _DataService.GetCurrentDocument();
                        if (_CurrentDocument == null)
                        {
                            _DataService.LoadCurrentDocument(_recordID);
                            _CurrentDocument = _DataService.GetCurrentDocument();
                        }

                        if (_CurrentDocument != null)
                        {                           
                            _PeopleItemsSet = _PeopleService.GetPeopleTree(
                                _CurrentDocument.DocSubjects, _ExtDBAccess, _ExtDBService);
                            // A document with no linked people cannot be exported, so the load
                            // ends and ExportFileType goes back to None.
                            if (_PeopleItemsSet == null || _PeopleItemsSet.Count == 0)
                            {
                                Mouse.OverrideCursor = null;
                                _DialogService.ShowWarningMessage("This record cannot be exported.  No people are linked to it.",
                                    "Export Not Available", OwnerWindow);
                                ExportFileType = EFileInterfaceType.None;
                                return false;
                            }
                            _EventItemsSet = _EventService.GetDocEventTree(true, _ExtDBAccess);
                            if (_EventItemsSet.Count == 0)
                                _EventItemsSet = null;
                            RaisePropertyChanged("EventItemsSet");

                            SelectedEvent = null;
                            _FamilyService.SetExtFilePath(_ExportFilePath);
                            _FamilyItemsSet = _FamilyService.GetFamilyTree(forExport: true, _ExtDBAccess, _ExtDBService);
                            if (_FamilyItemsSet.Count == 0)
                                _FamilyItemsSet = null;
                            RaisePropertyChanged("FamilyItemsSet");
                            SelectedFamily = null;

                            //populate participants with no subject
                            var isMediaRecord = (RecordType == Constants.PHOTO_TEMPLATE) || (RecordType == Constants.MAP_TEMPLATE) ||
                                (RecordType == Constants.AUDIO_TEMPLATE) || (RecordType == Constants.VIDEO_TEMPLATE);
                            foreach (TreeGridRecordVM subRec in _PeopleItemsSet)
                            {
                                // sourceSub starts true only for media templates and turns false
                                // once the person is the subject of a birth, baptism, christening,
                                // death or burial event. AddPersonMedia receives it for each
                                // person row.
                                var sourceSub = isMediaRecord;
                                foreach (AssertedTargetModelVM atm in _CurrentDocument.Events)
                                {
                                    if ((atm.TargetTypeCode == Constants.BIRTH_EVENTTYPE || atm.TargetTypeCode == Constants.BAPTISM_EVENTTYPE || atm.TargetTypeCode == Constants.CHRISTENING_EVENTTYPE ||
                                         atm.TargetTypeCode == Constants.DEATH_EVENTTYPE || atm.TargetTypeCode == Constants.BURIAL_EVENTTYPE) && atm.SUBJECT1ID == subRec.SubjectID)
                                    {
                                        sourceSub = false;
                                        break;
                                    }
                                }
                                _PeopleService.AddPersonMedia(subRec, _CurrentDocument, sourceSub);
                            }

                            var templateType = _DataService.GetCurrentDocument().TEMPLATECODE;
                            // For obituary and news-article templates, a news-topic value is
                            // copied to the source as the article title, together with the
                            // document's year, month and day. If several such values exist, the
                            // last one wins.
                            if (templateType == Constants.DOC_OBITUARY_TEMPLATECODE || templateType == Constants.DOC_NEWSARTICLE_TEMPLATECODE)
                            {
                                //set article info
                                foreach (DOCUMENTCOMMONCONTENTVM dm in _DataService.GetCurrentDocument().CommonContentRecs)
                                {
                                    if (dm.INFOTYPECODE == Constants.DOC_NEWSTOPIC_INFOTYPECODE && dm.VALUE != null)
                                    {
                                        //copy to source
                                        _CurrentDocument.SOURCE.DocArticleTitle = dm.VALUE.ToString();
                                        _CurrentDocument.SOURCE.DocYear = _CurrentDocument.YEAR;
                                        _CurrentDocument.SOURCE.DocMonth = (int)_CurrentDocument.MONTH.GetValueOrDefault();
                                        _CurrentDocument.SOURCE.DocDay = _CurrentDocument.DAY;
                                    }
                                }
                            }

                            // The source and repository trees both come from the document's own
                            // source record.
                            SourceItemsSet = _SourceService.GetSourceItems(_CurrentDocument.SOURCE, _ExtDBAccess);
                            RepositoryItemsSet = _SourceService.GetRepositoryItems(_CurrentDocument.SOURCE.Repository, _ExtDBAccess);

                            ShowFormLabel = true;
                            string fileID = "";
                            if (!string.IsNullOrEmpty(_CurrentDocument.USERFILEID))
                                fileID = $@"     [{_CurrentDocument.USERFILEID}]";
                            DocumentLabelText = _CurrentDocument.GetDocumentTitle(_DataService, false) + fileID;

                            SetupSorting();

                            // The document's detail records become the participant list used by
                            // the family member manager.
                            Participants = _DataService.GetCurrentDocument().DetailContent.Records;

                        }
                        break;
                    case EOverlayScreenType.Subject:
                        SubjectDataModelVM subject = _DataService.GetCurrentSubject();
                        if (subject == null)
                        {
                            _DataService.LoadCurrentSubject(_recordID, ESubjectType.Person);
                            subject = _DataService.GetCurrentSubject();
                        }
                        if (subject != null && subject.SUBJECT != null)
                        {
                            // The subject is wrapped as a document subject with empty names and
                            // details, so the people service can treat it like a document
                            // participant.
                            _CurrentSubjects = new ChangeTrackingCollection<DocumentSubjectModelVM>(new List<DocumentSubjectModelVM>());
                            _CurrentSubjects.Add(new DocumentSubjectModelVM(
                                new DocumentSubjectModel
                                {
                                    ACTUALNAME = "",
                                    HASDETAILS = false,
                                    NAME = "",
                                    DetailContentRecs = new List<DOCUMENTDETAILSCONTENT>(),
                                    ROLE = null,
                                    SUBJDOCLINK = new SUBJECTDOCUMENTLINK(),
                                    Subject = subject.SUBJECT.Model
                                }));
                            _PeopleItemsSet = _PeopleService.GetPeopleTree(
                                _CurrentSubjects, _ExtDBAccess, _ExtDBService);
                        }
                        else
                        {
                            _PeopleItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        }
                        _RepositoryItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _SourceItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _EventItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        _FamilyItemsSet = new ObservableCollection<TreeGridRecordVM>();
                        break;
                }
            }

            // These guarantees also cover calls where PrimaryExternalFileID was already set and no
            // tree was built, because the code below indexes both sets.
            if (_SourceItemsSet == null)
                _SourceItemsSet = new ObservableCollection<TreeGridRecordVM>();
            if (_RepositoryItemsSet == null)
                _RepositoryItemsSet = new ObservableCollection<TreeGridRecordVM>();

            // The flags start on only when the first row has display text. Setting them also ticks
            // every top-level row of that list.
            IncSource = SourceItemsSet.Count > 0 && !string.IsNullOrEmpty(SourceItemsSet[0].Column2Text);
            IncRepository = RepositoryItemsSet.Count > 0 && !string.IsNullOrEmpty(RepositoryItemsSet[0].Column2Text);

            int extMediaSrcID = 0, extMediaReposID = 0;
            string sourceName = "", reposName = "";
            // extFileID is null when no sync file matches the access layer's path, and the link
            // lookups below then use 0.
            EXTERNALSYNCFILE syncFile = _DataService.GetDataAccess().GetSyncFileByName(_ExtDBAccess.FilePath);
            long? extFileID = syncFile != null ? (long?)syncFile.SYNCFILEID : null;
            if (SourceItemsSet.Count > 0)
            {
                //there is a source export; check if there's a link and media is included in the export
                long clzId = SourceItemsSet[0].TargetID;
                EXTERNALSYNC extObj = _DataService.GetExternalLinksByIDToFile(ESyncType.Source, clzId, extFileID.GetValueOrDefault());
                if (extObj != null)
                {
                    _extSource = new CSource(ESourceTitlingMode.SourceTitle);
                    // Example: a SYNCUNIQUEID of "57" sets ExternalID 57 and looks up the source's
                    // name, while an empty or non-numeric value leaves the ID at 0 and shows the
                    // broken-link alert.
                    if (int.TryParse(extObj.SYNCUNIQUEID, out extMediaSrcID))
                        _extSource.ExternalID = extMediaSrcID;
                    if (extMediaSrcID > 0)
                    {
                        if (_ExtDBAccess.GetExternalSourceByID(_extSource))
                            sourceName = _extSource.SourceName(_ConfigService.GetOptions().SourceTitlingMode);
                    }
                    else
                    {
                        _DialogService.ShowAlertMessage(string.Format("There is a broken Source link between Fenvalix Source {0} " +
                            "and the external file." + Environment.NewLine + "Use Data Transfer Manager to correct the linkage.", 
                            clzId.ToString()), "Broken External Link");
                    }
                }
            }
            // The reuse choice is offered, and preselected, only when an external source name was
            // found.
            ShowSrcRadioBlock = !string.IsNullOrEmpty(sourceName);
            UseExistingSource = _ShowSrcRadioBlock;
            ExternalSourceLabel = sourceName;

            if (RepositoryItemsSet.Count > 0)
            {
                //there is a repos export; check if there's a link and media is included in the export
                long clzId = RepositoryItemsSet[0].TargetID;
                EXTERNALSYNC extObj = _DataService.GetExternalLinksByIDToFile(ESyncType.Repository, clzId, extFileID.GetValueOrDefault());
                // A new repository object is created whenever there are repository rows. A
                // successful ID lookup replaces it with the external file's record.
                _extRepository = new CRepository();

                if (extObj != null)
                {
                    if (int.TryParse(extObj.SYNCUNIQUEID, out extMediaReposID))
                    {
                        if (extMediaReposID > 0)
                        {
                            _extRepository.IDAR = extMediaReposID;
                            _extRepository = _ExtDBAccess.GetRepositoryByID(_extRepository.IDAR);
                            reposName = _extRepository.AddrName;
                        }
                        else
                        {
                            _DialogService.ShowAlertMessage(string.Format("There is a broken Repository link between Fenvalix Repository {0} " +
                            "and the external file." + Environment.NewLine + "Use Data Transfer Manager to correct the linkage.", 
                            clzId.ToString()), "Broken External Link");
                        }
                    }
                }
                // Without a linked name, an external repository with the same name as the first
                // repository row still counts as existing. Example: a row named "County Archive"
                // matches an external repository of that name, and reuse is then offered.
                if (string.IsNullOrEmpty(reposName))
                {
                    //no link, but does a repository of the same name already exist?
                    _extRepository.AddrName = RepositoryItemsSet[0].Column2Text ?? string.Empty;
                    if (_ExtDBAccess.GetExternalRepositoryByName(_extRepository))
                    {
                        reposName = _extRepository.AddrName;
                    }
                }
            }
            ShowReposRadioBlock = !string.IsNullOrEmpty(reposName);
            UseExistingRepository = _ShowReposRadioBlock;
            ExternalRepositoryName = reposName;

            // The trees and reuse flags have all changed, so the export command's state is
            // re-evaluated once here.
            ExportCommand.RaiseCanExecuteChanged();

            switch (ExportFileType)
            {
                case EFileInterfaceType.None:
                    RINColHdrText = "Ext. ID";
                    ExtPeopleValueHeader = "";
                    break;
                case EFileInterfaceType.Legacy:
                    _ExtDBAccess.GetDBVersion();
                    RINColHdrText = "RIN";
                    ExtPeopleValueHeader = "Current Legacy Value";
                    break;
                case EFileInterfaceType.RootsMagic:
                    RINColHdrText = "Ext. ID";
                    ExtPeopleValueHeader = "Current RootsMagic Value";
                    break;
                case EFileInterfaceType.FHist:
                    RINColHdrText = "Ext. ID";
                    ExtPeopleValueHeader = "Family Historian Value";
                    break;
                case EFileInterfaceType.AncQuest:
                    RINColHdrText = "RIN";
                    ExtPeopleValueHeader = "Current Ancestral Quest Value";
                    break;
                default:
                    RINColHdrText = "Ext. ID";
                    ExtPeopleValueHeader = "Current External Value";
                    break;
            }
            // After the switch, only one file type keeps the "RIN" header; every other type ends
            // with "Ext. ID".
            if (ExportFileType != EFileInterfaceType.Legacy)
                RINColHdrText = "Ext. ID";

			Mouse.OverrideCursor = null;
            //only do the work if there are people to process
            if (_PeopleItemsSet.Count > 0)
            {
                RaisePropertyChanged("PeopleItemsSet");
            }
            Mouse.OverrideCursor = null;

            // The result depends only on the file type, so a load with a file type set but some
            // trees empty still returns true.
            return ExportFileType != EFileInterfaceType.None;
        }

        /// <summary>
        /// For non-media document exports, opens the missing-content dialog when there are no
        /// events, or when several subjects have no families. It returns false and closes the data
        /// when the user cancels or chooses the editor, and GoToEditor tells the caller which of
        /// the two happened.
        /// </summary>
        public bool LoadDataPart2(out bool GoToEditor)
        {
            GoToEditor = false;
            if (RecordClass == EOverlayScreenType.Document)
            {
                //There could be a situation where there are multiple people and no families or events. User should be able to continue processing...no messages.
                if ((RecordType == Constants.PHOTO_TEMPLATE) || (RecordType == Constants.MAP_TEMPLATE) || 
                    (RecordType == Constants.AUDIO_TEMPLATE) || (RecordType == Constants.VIDEO_TEMPLATE))
                {
                    return true;
                }
                else
                {
                    // Example: two subjects with events but no families show only the family
                    // generator, while one subject with no events, including no document events,
                    // shows only the event generator.
                    if (_EventItemsSet == null ||
                        ((_FamilyItemsSet == null || _CurrentDocument.Families == null || _CurrentDocument.Families.Count == 0) &&
                            _CurrentDocument.DocSubjects.Count > 1))
                    {
                        _EVMView = new EventsFamiliesMissingView { Owner = OwnerWindow };
                        MissingContentHeaderText = "There are no events or family links identified in this export.";
                        AutoGenEvents = false;
                        AutoGenFamilies = false;
                        AGEVisibility = true;
                        AGFVisibility = true;
                        if (_CurrentDocument.Events != null && _CurrentDocument.Events.Count > 0)
                        {
                            MissingContentHeaderText = "There are no links to families identified for this export.";
                            AGEVisibility = false;
                        }
                        if ((_CurrentDocument.Families != null && _CurrentDocument.Families.Count > 0) ||
                            _CurrentDocument.DocSubjects.Count < 2)
                        {
                            MissingContentHeaderText = "There are no events identified for this export.";
                            AGFVisibility = false;
                        }
                        _GoToEditor = false;
                        _AbortExport = false;
                        // The closed flag is reset so the cancel or continue command may set
                        // DialogResult once for this showing.
                        _closed = false;
                        var result = _EVMView.ShowDialog();
                        // The chosen generators run only when the dialog was continued, with
                        // neither abort nor editor selected.
                        if (result.GetValueOrDefault() && !_AbortExport && !_GoToEditor)
                        {
                            if (AutoGenEvents) ExecuteAutoGenEventsCommand();
                            if (AutoGenFamilies) ExecuteAutoGenFamiliesCommand();
                        }
                        // Any result other than true counts as an abort, including closing the
                        // dialog from its frame.
                        _AbortExport = !(result.HasValue && result.GetValueOrDefault() == true);
                        _EVMView.Close();
                        _EVMView.Owner = null;

                        if (_AbortExport || _GoToEditor)
                        {
                            CloseData();
                            GoToEditor = _GoToEditor;
                            return false;
                        }
                    }
                }
            }
            return true;
        }
    }
}
