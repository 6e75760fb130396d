using System;
using System.Collections.ObjectModel;
using DevExpress.Mvvm;
using Fenvalix.DataService;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// ViewModel class that supports the advanced options panel.
    /// This window (panel) is invoked from the import and export views
    /// when advanced options are specified for the specific file interface type.
    /// </summary>
    public class AdvancedOptionsViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Set AltID handling for file transfer with advanced handling specifications
        /// </summary>
        public DelegateCommand SetAdvancedAltIDCommand { get; set; }
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;

        #region Properties
        /// <summary>
        /// List of advanced AltID import options with labels
        /// </summary>
        private ObservableCollection<EnumLabelBinder> _AdvancedAltIDImportList;
        public ObservableCollection<EnumLabelBinder> AdvancedAltIDImportList
        {
            get { return _AdvancedAltIDImportList; }
            set
            {
                _AdvancedAltIDImportList = value;
                RaisePropertyChanged("AdvancedAltIDImportList");
            }
        }

        /// <summary>
        /// List of advanced AltID export options with labels
        /// </summary>
        private ObservableCollection<EnumLabelBinder> _AdvancedAltIDExportList;
        public ObservableCollection<EnumLabelBinder> AdvancedAltIDExportList
        {
            get { return _AdvancedAltIDExportList; }
            set
            {
                _AdvancedAltIDExportList = value;
                RaisePropertyChanged("AdvancedAltIDExportList");
            }
        }

        /// <summary>
        /// Selected AltID import option with label
        /// </summary>
        private EnumLabelBinder _AdvancedAltIDImportSelection;
        public EnumLabelBinder AdvancedAltIDImportSelection
        {
            get { return _AdvancedAltIDImportSelection; }
            set
            {
                _AdvancedAltIDImportSelection = value;
                RaisePropertyChanged("AdvancedAltIDImportSelection");
            }
        }

        /// <summary>
        /// Selected AltID export option with label
        /// </summary>
        private EnumLabelBinder _AdvancedAltIDExportSelection;
        public EnumLabelBinder AdvancedAltIDExportSelection
        {
            get { return _AdvancedAltIDExportSelection; }
            set
            {
                _AdvancedAltIDExportSelection = value;
                RaisePropertyChanged("AdvancedAltIDExportSelection");
            }
        }

        /// <summary>
        /// Boolean field indicating that advanced AtlID option are applicable.
        /// If false, then the option is not presented in the options window.
        /// </summary>
        private bool _AdvancedAltIDImportActive;
        public bool AdvancedAltIDImportActive
        {
            get { return _AdvancedAltIDImportActive; }
            set
            {
                _AdvancedAltIDImportActive = value;
                RaisePropertyChanged("AdvancedAltIDImportActive");
            }
        }

        /// <summary>
        /// Boolean field indicating that advanced AtlID option are applicable.
        /// If false, then the option is not presented in the options window.
        /// </summary>
        private bool _AdvancedAltIDExportActive;
        public bool AdvancedAltIDExportActive
        {
            get { return _AdvancedAltIDExportActive; }
            set
            {
                _AdvancedAltIDExportActive = value;
                RaisePropertyChanged("AdvancedAltIDExportActive");
            }
        }

        /// <summary>
        /// Export UIDs boolean field. If true, then include AltIDs in exported file.
        /// If false, then do not include AltIDs in exported file.
        /// </summary>
        private bool _ExportUIDs;
        public bool ExportUIDs
        {
            get { return _ExportUIDs; }
            set
            {
                _ExportUIDs = value;

                // This raises PropertiesChanged rather than PropertyChanged, unlike the other
                // setters.
                RaisePropertiesChanged("ExportUIDs");
            }
        }

        /// <summary>
        /// File ID for the external file format.
        /// </summary>
        public long ExternalFileID { get; set; }
        #endregion Properties

        /// <summary>
        /// The command can always execute. The panel works only after Initialize has set the file
        /// type and the lists.
        /// </summary>
        public AdvancedOptionsViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            SetAdvancedAltIDCommand = new DelegateCommand(ExecuteSetAdvancedAltIDCommand, CanSetAdvdAltIDCommand);
        }

        private EAltIDHandling _importAltID;
        private EAltIDHandling _exportAltID;

        private EFileInterfaceType _otherType;
        /// <summary>
        /// Initialized the AdvancedOptions view with the file interface type.
        /// </summary>
        /// <param name="otherType">File interface type</param>
        internal void Initialize(EFileInterfaceType otherType, long externalID)
        {
            ExternalFileID = externalID;
            _otherType = otherType;
            _importAltID = _DataService.GetDataAccess().GetImportAltID();
            _exportAltID = _DataService.GetDataAccess().GetExportAltID();
            // Types not listed here, and G54 and Excel, never offer advanced AltID handling.
            switch (_otherType)
            {
                case EFileInterfaceType.G54:
                case EFileInterfaceType.Excel:
                    _AdvancedAltIDImportActive = false;
                    _AdvancedAltIDExportActive = false;
                    break;
                case EFileInterfaceType.G55:
                case EFileInterfaceType.GedcomV5:
                case EFileInterfaceType.V551:
                case EFileInterfaceType.V60:
                case EFileInterfaceType.GrampsXml:
                case EFileInterfaceType.FTM:
                    // Advanced handling is always offered for these types, whatever option is stored.
                    _AdvancedAltIDImportActive = true;
                    _AdvancedAltIDExportActive = true;
                    break;
                default:
                    _AdvancedAltIDImportActive = false;
                    _AdvancedAltIDExportActive = false;
                    break;
            }

            AdvancedAltIDImportList = new ObservableCollection<EnumLabelBinder>(_DataService.GetAltIDImports(_otherType));
            AdvancedAltIDExportList = new ObservableCollection<EnumLabelBinder>(_DataService.GetAltIDExports(_otherType));

            // The stored option is used below as an index into the list, so a value at or past the
            // end of this type's list is reset to None and saved back, which keeps the indexing in
            // bounds. For example, a stored value of 3 against a two-entry list becomes None.
            if ((int)_importAltID >= AdvancedAltIDImportList.Count)
            {
                _importAltID = EAltIDHandling.None;
                _DataService.GetDataAccess().SetImportAltID(_importAltID);
                _AdvancedAltIDImportActive = false;
            }

            if ((int)_exportAltID >= AdvancedAltIDExportList.Count)
            {
                _exportAltID = EAltIDHandling.None;
                _DataService.GetDataAccess().SetExportAltID(_exportAltID);
                _AdvancedAltIDExportActive = false;
            }

            // The selection is found by position, not by matching IntValue, so the list order must
            // follow the EAltIDHandling order, with None at index 0. An empty list would throw
            // here even after the reset above.
            AdvancedAltIDImportSelection = _AdvancedAltIDImportList[(int)_importAltID];
            AdvancedAltIDExportSelection = _AdvancedAltIDExportList[(int)_exportAltID];


            // The Active flags are set through their backing fields above, which raises no
            // notification, so change notices are raised once here after any reset by the bounds
            // checks.
            RaisePropertyChanged("AdvancedAltIDImportActive");
            RaisePropertyChanged("AdvancedAltIDExportActive");
        }

        private bool CanSetAdvdAltIDCommand()
        {
            return true;
        }

        /// <summary>
        /// Command to set advanced options for import and export AltIDs and related fields.
        /// This command is executed from the Advanced Options window.
        /// </summary>
        private void ExecuteSetAdvancedAltIDCommand()
        {
            EAltIDHandling uimpt = EAltIDHandling.None;
            EAltIDHandling uout = EAltIDHandling.None;
            bool impt = false;
            bool expt = false;
            bool eu_ac = false;
            // When advanced handling is not active, None is saved and sent whatever the selection
            // holds.
            if (_AdvancedAltIDImportActive) //  Is advanced handling applicable for import?
            {
                // A null selection counts as None.
                if (_AdvancedAltIDImportSelection == null)
                {
                    uimpt = EAltIDHandling.None;
                }
                else
                {
                    uimpt = (EAltIDHandling)_AdvancedAltIDImportSelection.IntValue;
                }
                impt = uimpt > EAltIDHandling.None;
            }
            if (_AdvancedAltIDExportActive) //  Is advanced handling applicable for export?
            {
                if (_AdvancedAltIDExportSelection == null)
                {
                    uout = EAltIDHandling.None;
                }
                else
                {
                    uout = (EAltIDHandling)_AdvancedAltIDExportSelection.IntValue;
                }
                expt = uout > EAltIDHandling.None;
            }
            bool eu_def = false;
            // The ExportUIDs default depends on the file type. Three types always export UIDs.
            // Three follow the config targets. Any other type gets false.
            switch (_otherType)
            {
                case EFileInterfaceType.G55:
                case EFileInterfaceType.V551:
                case EFileInterfaceType.GrampsXml:
                    eu_def = true;
                    break;
                case EFileInterfaceType.GedcomV5:
                    eu_def = _ConfigService.GetOptions().ExportUIDTargets.UntargetedGedcoms;
                    break;
                case EFileInterfaceType.V60:
                    eu_def = _ConfigService.GetOptions().ExportUIDTargets.FamilyHistorian;
                    break;
                case EFileInterfaceType.FTM:
                    eu_def = _ConfigService.GetOptions().ExportUIDTargets.FamilyTreeMaker;
                    break;
            }

            // This replaces any value ExportUIDs held before. The ExportUIDActive flag sent below
            // is always false.
            ExportUIDs = eu_def;
            eu_ac = false;
            // The settings are saved before the message is sent, so receivers that read the data
            // access see the new values.
            _DataService.GetDataAccess().SetImportAltID(uimpt);
            _DataService.GetDataAccess().SetExportAltID(uout);
            _DataService.GetDataAccess().SetLastTransferExternalID(ExternalFileID.ToString());
            // Listeners receive the effective values. ImportActive and ExportActive are true only
            // when a handling above None was chosen, not just when the option was shown.
            Messenger.Default.Send(new UpdateAdvanceOptionsMessage { ImportActive = impt, ImportAltID = uimpt, ExportActive = expt, ExportAltID = uout, ExportUID = ExportUIDs, ExportUIDActive = eu_ac });

            LogUtil.Log(string.Format("AdvancedOptionsView SetAdv: _AdvAltID Export = {0}  {1}   _AdvAltID Import = {2} {3}     {4}", _AdvancedAltIDExportActive.ToString(), uout.ToString(), _AdvancedAltIDImportActive.ToString(), uimpt.ToString(), eu_ac.ToString()), ELogPriority.Information, null);
        }
    }
}
