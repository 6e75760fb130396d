namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using DevExpress.Mvvm;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Windows.Controls;

    /// <summary>
    /// Handles all of the ResearcherBackstage page
    /// </summary>
    public class ResearcherViewModel : FenvalixPanelViewModel
    {
        #region Fields
        IDataService _DataService;
        IFenvalixDialogService _DialogService;
        IConfigService _ConfigService;

        /// <summary>
        /// ResearcherSet is refilled from the data service when the external files list is
        /// refreshed; SelectedResearcherItem is set by binding.
        /// </summary>
        private ObservableCollection<RESEARCHERVM>  _ResearcherSet;
        private RESEARCHERVM                        _SelectedResearcherItem;
        private ContextMenu                         _gridRecordContextMenu;

        #endregion Fields
        #region Properties

        /// <summary>
        /// Update the CurrentResearcherID value in the _DataService
        /// </summary>
        public DelegateCommand SetCurrentResearcherCommand { get; set; }

        /// <summary>
        /// List of defined researchers
        /// </summary>
        public ObservableCollection<RESEARCHERVM> ResearcherSet { get { return _ResearcherSet; } set { _ResearcherSet = value; RaisePropertyChanged("ResearcherSet"); } }

        /// <summary>
        /// Actively selected row in the researcher grid
        /// </summary>
        public RESEARCHERVM SelectedResearcherItem { get {return _SelectedResearcherItem; } set {_SelectedResearcherItem = value; RaisePropertyChanged("SelectedResearcherItem"); } }
        #endregion Properties

        #region Constructors & Initialization
        /// <summary>
        /// Only object constructor
        /// </summary>
        public ResearcherViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            this._DataService = dataService;
            this._DialogService = dialogService;
            this._ConfigService = configService;

            SetCurrentResearcherCommand = new DelegateCommand(ExecuteSetCurrentResearcher, CanSetCurrentResearcherCommand);
            // Any string sent through the messenger arrives here, so one message type serves
            // several panels, each matching on its exact text.
            Messenger.Default.Register(this, new System.Action<string>(this.MsgMonitor));
        }

        #endregion Constructors
        #region Can Execute
        private bool CanSetCurrentResearcherCommand()
        {
            // Prevents ExecuteSetCurrentResearcher from reading RESEARCHERID off a null selection.
            return (this.SelectedResearcherItem != null);
        }
        #endregion

        #region Execute
        private void ExecuteSetCurrentResearcher()
        {
            _DataService.SetCurrentResearcherID(SelectedResearcherItem.RESEARCHERID);
        }
        #endregion // Command Implementation

        #region Messenger Registration
        private void MsgMonitor(string msg)
        {
            // The match is exact and case-sensitive; the refresh message reloads the researcher
            // list.
            switch (msg)
            {
                case "REFRESH THE EXTERNAL FILES LIST":
                    ResearcherSet = new ObservableCollection<RESEARCHERVM>(_DataService.GetResearchersList().Select(r => new RESEARCHERVM(r)));
                    break;
            }
        }
        #endregion
    }
}
