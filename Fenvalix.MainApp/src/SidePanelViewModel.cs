/*
 * Holds the state and bindable surface of a side-panel view model that derives from
 * FenvalixPanelViewModel. Six injected services, the selected subject and document, tree-grid
 * records for events and families, their selections and participant collections live in private
 * fields. The view binds to the DelegateCommand properties and to notifying properties such as
 * ShowOverlay and SubjectOverlayText. The DropList accessors each index one shared collection of
 * string lists by a DropList value. IsCaseSensitiveAutoFill reads its answer from the config
 * service on each access.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Timers;
using System.Windows;
using System.Windows.Threading;
using DevExpress.Mvvm;
using DevExpress.Xpf.Docking;
using Microsoft.Win32;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Being readonly, these service references can only be assigned in a field initializer or
        /// a constructor, so they stay fixed for the life of the view model.
        /// </summary>
        private readonly IDataService _DataService;
        private readonly IEventService _EventService;
        private readonly IFamilyService _FamilyService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IMediaService _MediaService;
        private readonly IConfigService _ConfigService;

        /// <summary>
        /// Typed dynamic, so member access on the selected subject is bound at run time, and a
        /// misspelled or absent member fails with a RuntimeBinderException rather than at compile
        /// time.
        /// </summary>
        private dynamic _selectedSubject;
        private DocumentDataModelVM _CurrentDocument;

        private List<string> _EventTypeFillList;
        private System.Collections.Generic.KeyValuePair<int,string>[] _ParentChildRelationList;

        private TreeGridRecordVM _selectedEvent;
        private TreeGridRecordVM _selectedFamily;
        /// <summary>
        /// Kept as object collections alongside the single _selectedEvent and _selectedFamily
        /// records, so the single selection and the multi-selection are two separate values.
        /// </summary>
        private ObservableCollection<object> _selectedEvents;
        private ObservableCollection<object> _selectedFamilys;
        private ObservableCollection<TreeGridRecordVM> _EventItemsSet;
        private ObservableCollection<TreeGridRecordVM> _FamilyItemsSet;
        private DynChangeTrackingCollection<object> _Participants;
        private AssertedTargetModelVM _TargetATM;

        private ObservableCollection<List<string>> _DropListCollection;

        private bool _eventItemsFresh;
        private bool _familyItemsFresh;
        private DocumentEditorViewModel _mainDocumentViewModel; //non wrapped version for use in app code
        /// <summary>
        /// Dictionary.Add throws on a key that is already present, while the indexer setter
        /// overwrites that key's value.
        /// </summary>
        private Dictionary<int, long> _participantOrder;

        #region Command properties

        //Person Events
        public DelegateCommand AutoGenEventsCommand { get; set; }
        /// <summary>
        /// These auto-properties raise no change notification, so assigning a new command after the
        /// view has bound leaves the binding on the old instance.
        /// </summary>
        public DelegateCommand AddEventCommand { get; set; }
        public DelegateCommand DuplicateEventCommand { get; set; }
        public DelegateCommand RemoveEventCommand { get; set; }
        public DelegateCommand AddEventPersonCommand { get; set; }
        public DelegateCommand RemoveEventPersonCommand { get; set; }
        public DelegateCommand ManageEventPersonCommand { get; set; }
        //Family Events
        public DelegateCommand AutoGenFamiliesCommand { get; set; }
        public DelegateCommand AddFamilyCommand { get; set; }
        public DelegateCommand RemoveFamilyCommand { get; set; }
        public DelegateCommand AddFamilyMemberCommand { get; set; }
        public DelegateCommand RemoveFamilyMemberCommand { get; set; }
        public DelegateCommand ManageFamilyMembersCommand { get; set; }
        //Subject attribute commands
        public DelegateCommand UpdateSubjectVitalEvents { get; set; }
        public DelegateCommand ApplySourceDetailCommand { get; set; }
        //New person/family event memo command
        public DelegateCommand<object> OpenEventMemoPopupCommand { get; set; }
        public DelegateCommand<object> OpenFamilyMemoPopupCommand { get; set; }
        //Event person/family order commands
        public DelegateCommand<object> MoveEventUpCommand { get; set; }
        public DelegateCommand<object> MoveEventDownCommand { get; set; }
        public DelegateCommand<object> MoveEvtPersonUpCommand { get; set; }
        public DelegateCommand<object> MoveEvtPersonDownCommand { get; set; }
        public DelegateCommand<object> MoveFamilyUpCommand { get; set; }
        public DelegateCommand<object> MoveFamilyDownCommand { get; set; }
        public DelegateCommand<object> MoveFamMemberUpCommand { get; set; }
        public DelegateCommand<object> MoveFamMemberDownCommand { get; set; }
#endregion

        /// <summary>
        /// The setter notifies on every assignment, even when the value is unchanged. The string
        /// passed must match the property name exactly, or bound controls won't refresh.
        /// </summary>
        public bool ShowOverlay
        {
            get { return _ShowOverlay; }
            set
            {
                _ShowOverlay = value;
                RaisePropertyChanged("ShowOverlay");
            }
        }
        public string SubjectOverlayText
        {
            get { return _SubjectOverlayText; }
            set
            {
                _SubjectOverlayText = value;
                RaisePropertyChanged("SubjectOverlayText");
            }
        }

        /// <summary>
        /// A plain auto-property with no notification, so the view only sees its value when it next
        /// reads it.
        /// </summary>
        public bool ForceFocusToEventEditor { get; set; }

        /// <summary>
        /// Replacing the whole collection notifies DropListCollection alone. Bindings to the
        /// DropList accessors below keep their old lists until they read again.
        /// </summary>
        public ObservableCollection<List<string>> DropListCollection
        {
            get { return _DropListCollection; }
            set
            {
                _DropListCollection = value;
                RaisePropertyChanged("DropListCollection");
            }
        }
        /// <summary>
        /// Each accessor casts its DropList value to an index into DropListCollection and returns
        /// the stored list itself, not a copy, so changes made through it reach every reader. A
        /// null collection throws NullReferenceException. A collection with fewer lists than the
        /// index throws ArgumentOutOfRangeException.
        /// </summary>
        public List<string> DropListPersonSurname { get { return this.DropListCollection[(int)DropList.PersonSurname]; } }
        public List<string> DropListPersonGiven { get { return this.DropListCollection[(int)DropList.PersonGiven]; } }
        public List<string> DropListPersonPrefix { get { return this.DropListCollection[(int)DropList.PersonPrefix]; } }
        public List<string> DropListPersonSuffix { get { return this.DropListCollection[(int)DropList.PersonSuffix]; } }
        public List<string> DropListPersonSex { get { return this.DropListCollection[(int)DropList.PersonSex]; } }
        public List<string> DropListBusinessOwner { get { return this.DropListCollection[(int)DropList.BusinessOwner]; } }
        public List<string> DropListBusinessType { get { return this.DropListCollection[(int)DropList.BusinessType]; } }
        public List<string> DropListBuildingStreet { get { return this.DropListCollection[(int)DropList.BuildingStreet]; } }
        public List<string> DropListBuildingFormerSt { get { return this.DropListCollection[(int)DropList.BuildingFormerSt]; } }
        public List<string> DropListBuildingCountry { get { return this.DropListCollection[(int)DropList.BuildingCountry]; } }
        /// <summary>
        /// Same index-and-return pattern as the accessors above.
        /// </summary>
        public List<string> DropListBuilding1stOrder {get { return this.DropListCollection[(int)DropList.Building1stOrder]; } }
        public List<string> DropListBuilding2ndOrder { get { return this.DropListCollection[(int)DropList.Building2ndOrder]; } }
        public List<string> DropListBuildingParish { get { return this.DropListCollection[(int)DropList.BuildingParish]; } }
        public List<string> DropListBuildingTownship { get { return this.DropListCollection[(int)DropList.BuildingTownship]; } }
        public List<string> DropListBuildingLocality { get { return this.DropListCollection[(int)DropList.BuildingLocality]; } }
        public List<string> DropListBuildingType { get { return this.DropListCollection[(int)DropList.BuildingType]; } }
        public List<string> DropListBuildingOwner { get { return this.DropListCollection[(int)DropList.BuildingOwner]; } }
        public List<string> DropListShipReg { get { return this.DropListCollection[(int)DropList.ShipReg]; } }
        public List<string> DropListShipType { get { return this.DropListCollection[(int)DropList.ShipType]; } }
        public List<string> DropListShipLine { get { return this.DropListCollection[(int)DropList.ShipLine]; } }
        public List<string> DropListArtifactMaker { get { return this.DropListCollection[(int)DropList.ArtifactMaker]; } }
        public List<string> DropListArtifactOrigOwner { get { return this.DropListCollection[(int)DropList.ArtifactOrigOwner]; } }
        public List<string> DropListArtifactCurOwner { get { return this.DropListCollection[(int)DropList.ArtifactCurOwner]; } }
        /// <summary>
        /// Last of the accessors, so DropListCollection needs a list at the ArtifactType index
        /// before any binding reads this property.
        /// </summary>
        public List<string> DropListArtifactType { get { return this.DropListCollection[(int)DropList.ArtifactType]; } }

        public SortComparers SortComparers { get; set; }
        /// <summary>
        /// Kept as its own field beside _Participants, so the sorted view and the source collection
        /// are two separate references.
        /// </summary>
        private DynChangeTrackingCollection<object> _SortedParticipants;

        private bool _CommandInProgress;
        private bool _CommandInProgress2;
        private int _LinesChangedAppliedTo;


        /// <summary>
        /// No value is cached and no change is raised, so each read calls GetOptions afresh. A
        /// changed option is picked up on the next read, but bound controls aren't told.
        /// </summary>
        public bool IsCaseSensitiveAutoFill { get { return _ConfigService.GetOptions().IsCaseSensitiveAutoFill; } }

    }
}
