/*
 * Backs the new-subject dialog: it holds the subject being created, the template's allowed subject
 * types and the auto-fill lists behind the combo boxes. The view calls InitLists, then sets
 * SelectedSubjectType and DialogOwnerWindow at construction. On load it calls GetSubject, which
 * replaces SubjectModel with a new record of the selected type. Saving goes through
 * SaveNewSubjectCommand, which blanks the fields the chosen type does not use, stores the subject
 * and announces it by message. Each DropList property reads a fixed position in the one collection
 * the data service returns.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Creates a new subject when called from the New Subject
    /// dialog box.
    /// </summary>
    public class NewSubjectViewModel : FenvalixPanelViewModel
    {
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;

        /// <summary>
        /// Mirrors the owner window given to the dialog service, so the view can clear both by
        /// assigning null when it closes.
        /// </summary>
        private Window _dialogOwnerWindow;

        /// <summary>
        /// Holds one list per auto-fill field, addressed by fixed index through the DropList
        /// properties below.
        /// </summary>
        private ObservableCollection<List<string>> _DropListCollection;

        private SUBJECTVM _SubjectModel;

        /// <summary>
        /// Held as a long; the setter casts it to int when copying it into the subject.
        /// </summary>
        private long _SelectedSubjectType;
        
        public Window DialogOwnerWindow
        {
            get { return _dialogOwnerWindow; }
            set 
            { 
                _dialogOwnerWindow = value;
                // Every assignment, including null from the closing view, is passed on so the
                // dialog service tracks the same window.
                _DialogService.SetOwnerWindow(_dialogOwnerWindow);
            }
        }
        
        public DelegateCommand SaveNewSubjectCommand { get; set; }

        public SUBJECTVM SubjectModel
        {
            get { return _SubjectModel; }
            set 
            { 
                _SubjectModel = value;
                RaisePropertyChanged(() => SubjectModel);
            }
        }

        public long SelectedSubjectType
        {
            get { return _SelectedSubjectType; }
            set 
            { 
                _SelectedSubjectType = value;
                // Before GetSubject has run there is no subject, so the value is only stored and
                // GetSubject uses it to request the subject. After that, a change of type is
                // written straight into the subject.
                if (SubjectModel != null)
                {
                    SubjectModel.SUBJECTTYPE = (int)value;
                }
                RaisePropertyChanged(() => SelectedSubjectType);
            }
        }

        public List<EnumLabelBinder> SubjectTypes { get; set; }

        public ObservableCollection<List<string>> DropListCollection
        {
            get { return _DropListCollection; }
            set 
            { 
                _DropListCollection = value;
                RaisePropertyChanged(() => DropListCollection);
            }
        }

        public List<string> DropListPersonSurname
        {
            get
            {
                // These getters index the collection directly, so InitLists must have filled it
                // first. A null collection, or one shorter than the index, makes them throw.
                return DropListCollection[0];
            }
        }

        public List<string> DropListPersonGiven
        {
            get
            {
                return DropListCollection[1];
            }
        }

        public List<string> DropListPersonPrefix
        {
            get
            {
                return DropListCollection[2];
            }
        }

        public List<string> DropListPersonSuffix
        {
            get
            {
                return DropListCollection[3];
            }
        }

        public List<string> DropListPersonSex
        {
            get
            {
                // Sex is at index 22, not next to the other person lists at 0 to 3.
                return DropListCollection[22];
            }
        }

        public List<string> DropListBusinessOwner
        {
            get
            {
                return DropListCollection[4];
            }
        }

        public List<string> DropListBusinessType
        {
            get
            {
                return DropListCollection[5];
            }
        }

        public List<string> DropListBuildingStreet
        {
            get
            {
                return DropListCollection[6];
            }
        }

        public List<string> DropListBuildingFormerSt
        {
            get
            {
                return DropListCollection[7];
            }
        }

        public List<string> DropListBuildingCountry
        {
            get
            {
                return DropListCollection[8];
            }
        }

        public List<string> DropListBuilding1stOrder
        {
            get
            {
                return DropListCollection[9];
            }
        }

        public List<string> DropListBuilding2ndOrder
        {
            get
            {
                return DropListCollection[10];
            }
        }

        public List<string> DropListBuildingParish
        {
            get
            {
                return DropListCollection[11];
            }
        }

        public List<string> DropListBuildingTownship
        {
            get
            {
                return DropListCollection[12];
            }
        }

        public List<string> DropListBuildingLocality
        {
            get
            {
                return DropListCollection[13];
            }
        }

        public List<string> DropListBuildingType
        {
            get
            {
                return DropListCollection[14];
            }
        }

        public List<string> DropListBuildingOwner
        {
            get
            {
                // Building owner is at index 23, the highest one used, so the collection must hold
                // at least 24 lists.
                return DropListCollection[23];
            }
        }

        public List<string> DropListShipReg
        {
            get
            {
                return DropListCollection[15];
            }
        }

        public List<string> DropListShipType
        {
            get
            {
                return DropListCollection[16];
            }
        }
        public List<string> DropListShipLine
        {
            get
            {
                // Ship line is at index 21, apart from the other ship lists at 15 and 16.
                return DropListCollection[21];
            }
        }

        public List<string> DropListArtifactMaker
        {
            get
            {
                return DropListCollection[17];
            }
        }

        public List<string> DropListArtifactOrigOwner
        {
            get
            {
                return DropListCollection[18];
            }
        }

        public List<string> DropListArtifactCurOwner
        {
            get
            {
                return DropListCollection[19];
            }
        }

        public List<string> DropListArtifactType
        {
            get
            {
                return DropListCollection[20];
            }
        }

        public string UserField1HdrText
        {
            // Read from the options on every get, so the header follows the configuration current
            // when the binding asks.
            get { return _ConfigService.GetOptions().UserField1Header; }
        }

        public string UserField2HdrText
        {
            get { return _ConfigService.GetOptions().UserField2Header; }
        }

        public NewSubjectViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            this._DataService = dataService;
            this._DialogService = dialogService;
            this._ConfigService = configService;
             
            // CanExecSaveNewSubjectCmd gates the command; the view calls CanExecute itself before
            // Execute.
            this.SaveNewSubjectCommand = new DelegateCommand(ExecutesSaveNewSubjectCommand, CanExecSaveNewSubjectCmd);
        }

        /// <summary>
        /// Loads the auto-fill lists and other lists supporting combo-fill boxes.
        /// </summary>
        public void InitLists()
        {
            // With no data service, the subject types and lists stay as they were.
            if (_DataService != null)
            {
                TEMPLATEVM theTemplate = _DataService.GetCurrentTemplate();
                this.SubjectTypes = theTemplate.GetAllowedSubjectTypes();
                RaisePropertiesChanged("SubjectTypes");

                // gets the allowed subject types for the template.
                List<ESubjectType> allowedSubTypes = new List<ESubjectType>();
                foreach (EnumLabelBinder subType in this.SubjectTypes)
                {
                    // Each binder's IntValue is cast back to ESubjectType, so the data service is
                    // asked only for lists of the template's allowed types.
                    allowedSubTypes.Add((ESubjectType)subType.IntValue);
                }

                // When the dialog is opened again, the old inner lists are emptied in place and
                // the outer collection is cleared before it is replaced, so a control still bound
                // to an old list sees it empty.
                if (this.DropListCollection != null)
                {
                    foreach (List<string> oneSubjectTypeLists in this.DropListCollection)
                    {
                        oneSubjectTypeLists.Clear();
                    }
                    this.DropListCollection.Clear();
                }
                this.DropListCollection = null;
                this.DropListCollection = _DataService.GetSubjectAutoFillLists(allowedSubTypes);

                // The DropList properties are computed from the collection and raise no change of
                // their own, so each is announced here once the new collection is in place. A new
                // list position needs both a property and a line here.
                RaisePropertyChanged("DropListPersonSurname");
                RaisePropertyChanged("DropListPersonGiven");
                RaisePropertyChanged("DropListPersonPrefix");
                RaisePropertyChanged("DropListPersonSuffix");
                RaisePropertyChanged("DropListPersonSex");
                RaisePropertyChanged("DropListBusinessOwner");
                RaisePropertyChanged("DropListBusinessType");
                RaisePropertyChanged("DropListBuildingStreet");
                RaisePropertyChanged("DropListBuildingFormerSt");
                RaisePropertyChanged("DropListBuildingCountry");
                RaisePropertyChanged("DropListBuilding1stOrder");
                RaisePropertyChanged("DropListBuilding2ndOrder");
                RaisePropertyChanged("DropListBuildingParish");
                RaisePropertyChanged("DropListBuildingTownship");
                RaisePropertyChanged("DropListBuildingLocality");
                RaisePropertyChanged("DropListBuildingType");
                RaisePropertyChanged("DropListBuildingOwner");
                RaisePropertyChanged("DropListShipReg");
                RaisePropertyChanged("DropListShipType");
                RaisePropertyChanged("DropListShipLine");
                RaisePropertyChanged("DropListArtifactMaker");
                RaisePropertyChanged("DropListArtifactOrigOwner");
                RaisePropertyChanged("DropListArtifactCurOwner");
                RaisePropertyChanged("DropListArtifactType");
            }
        }

        private bool CanExecSaveNewSubjectCmd()
        {
            // A null or empty Name1 blocks the save; a name made only of spaces passes this test.
            if (this.SubjectModel != null 
                && !string.IsNullOrEmpty(this.SubjectModel.Name1))
            {
                return true;
            }
            else
                return false;
        }

        private void ExecutesSaveNewSubjectCommand()
        {
            // Before saving, each type clears the shared columns it has no use for. For example, a
            // Business subject loses Name3, Name4, the event 3 fields, MARRIEDNAMES and EXTRA1 to
            // EXTRA3. A type outside the five cases is saved unchanged.
            switch ((ESubjectType)SubjectModel.SUBJECTTYPE)
            {
                case ESubjectType.Person:
                    // Person keeps every event, name and married-name field and clears only the
                    // three extras.
                    SubjectModel.EXTRA1 = "";
                    SubjectModel.EXTRA2 = "";
                    SubjectModel.EXTRA3 = "";
                    break;
                case ESubjectType.Business:
                    SubjectModel.EVENT3DATE = "";
                    SubjectModel.EVENT3LOCATION = "";
                    SubjectModel.Name3 = "";
                    SubjectModel.Name4 = "";
                    SubjectModel.EXTRA1 = "";
                    SubjectModel.EXTRA2 = "";
                    SubjectModel.EXTRA3 = "";
                    SubjectModel.MARRIEDNAMES = "";
                    break;
                case ESubjectType.Building:
                    SubjectModel.EVENT2LOCATION = "";
                    SubjectModel.EVENT3DATE = "";
                    SubjectModel.EVENT3LOCATION = "";
                    SubjectModel.EXTRA1 = "";
                    SubjectModel.EXTRA2 = "";
                    SubjectModel.EXTRA3 = "";
                    SubjectModel.MARRIEDNAMES = "";
                    break;
                // Ship clears the same seven fields as Building.
                case ESubjectType.Ship:
                    SubjectModel.EVENT2LOCATION = "";
                    SubjectModel.EVENT3DATE = "";
                    SubjectModel.EVENT3LOCATION = "";
                    SubjectModel.MARRIEDNAMES = "";
                    SubjectModel.EXTRA1 = "";
                    SubjectModel.EXTRA2 = "";
                    SubjectModel.EXTRA3 = "";
                    break;
                case ESubjectType.Artifact:
                    // Artifact is the only type that also clears EVENT1LOCATION.
                    SubjectModel.EVENT1LOCATION = "";
                    SubjectModel.EVENT2LOCATION = "";
                    SubjectModel.EVENT3DATE = "";
                    SubjectModel.EVENT3LOCATION = "";
                    SubjectModel.MARRIEDNAMES = "";
                    SubjectModel.EXTRA1 = "";
                    SubjectModel.EXTRA2 = "";
                    SubjectModel.EXTRA3 = "";
                    break;
                default:
                    break;
            }
            _DataService.SaveSubject(SubjectModel);
            // The message is sent only if the subject has a positive SUBJECTID after SaveSubject.
            // It is tagged as a new record for the Subjects screen type.
            if (SubjectModel.SUBJECTID > 0)
            {
                Messenger.Default.Send<RecordChangeMessage>(new RecordChangeMessage { ScreenType = EClzScreenTypes.Subjects, ID = SubjectModel.SUBJECTID, IsNew = true });
            }
        }


        public void GetSubject()
        {
            // Passes null and the selected type to the data service. The returned subject replaces
            // the current one and raises SubjectModel's change before it is marked IsNew.
            SubjectModel = _DataService.GetSubject(null, (int)SelectedSubjectType);
            SubjectModel.IsNew = true;
        }
    }
}
