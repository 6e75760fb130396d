namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using DevExpress.Mvvm;
    using DevExpress.Xpf.Dialogs;
    using Microsoft.Win32;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Handles all of the SynchronizationView page
    /// </summary>
    /// <remarks>
    /// A simple dialog for users to select two Fenvalix databases and a set of linkages, and transfers THINECHARTS data between the two.
    /// </remarks>
    public class SynchronizationViewModel : FenvalixPanelViewModel
    {
        #region Fields
        IDataService _DataService;
        IFenvalixDialogService _DialogService;
        IConfigService _ConfigService;

        /// <summary>
        /// refIDType and targetIDType are never assigned here; the ID choices the user makes live
        /// in the two selection properties.
        /// </summary>
        ESyncIDType refIDType;
        ESyncIDType targetIDType;
        private EnumLabelBinder _refIDTypeSelection;
        private EnumLabelBinder _targetIDTypeSelection;
        private string _goBtnText;
        /// <summary>
        /// Button labels for the two phases, select target and then transfer; GoBtnText always
        /// holds one of them.
        /// </summary>
        private string _text1 = "Select Target File";
        private string _text2 = "Perform Transfer";
        private bool _inclPeople;
        private bool _inclSources;
        private bool _inclRepositories;
        /// <summary>
        /// InclInfoRecs is not set in the constructor, so it starts false, unlike the other three
        /// include flags.
        /// </summary>
        private bool _inclInfoRecs;
        private string _refPath = "";
        private string _targetPath = "";
        private bool _transferReady;
        private long _refSyncFileID;
        #endregion Fields
        #region Properties

        /// <summary>
        /// Select the target file, then run the transfer once it is ready
        /// </summary>
        public DelegateCommand SyncActionCommand { get; set; }

        /// <summary>
        /// List of possible identifer model to use in the sync
        /// </summary>
        public List<EnumLabelBinder> SyncIDTypes { get; set; }

        /// <summary>
        /// Identifer variable for reference file
        /// </summary>
        public EnumLabelBinder RefIDTypeSelection { get { return _refIDTypeSelection; } set { _refIDTypeSelection = value; RaisePropertyChanged("RefIDTypeSelection"); } }

        /// <summary>
        /// Identifer variable for target file
        /// </summary>
        public EnumLabelBinder TargetIDTypeSelection { get { return _targetIDTypeSelection; } set { _targetIDTypeSelection = value; RaisePropertyChanged("TargetIDTypeSelection"); } }

        /// <summary>
        /// Synchronization is in a Ready state
        /// </summary>
        public bool TransferReady { get { return _transferReady; } set { _transferReady = value; RaisePropertyChanged("TransferReady"); } }

        /// <summary>
        /// Update the people and attributions (default true)
        /// </summary>
        public bool InclPeople { get { return _inclPeople; } set { _inclPeople = value; RaisePropertyChanged("InclPeople"); } }

        /// <summary>
        /// Update the citations (default true)
        /// </summary>
        public bool InclSources { get { return _inclSources; } set { _inclSources = value; RaisePropertyChanged("InclSources"); } }

        /// <summary>
        /// Update the repositories (default true)
        /// </summary>
        public bool InclRepositories { get { return _inclRepositories; } set { _inclRepositories = value; RaisePropertyChanged("InclRepositories"); } }

        /// <summary>
        /// Update the source records that contain the citations
        /// </summary>
        public bool InclInfoRecs { get { return _inclInfoRecs; } set { _inclInfoRecs = value; RaisePropertyChanged("InclInfoRecs"); } }

        /// <summary>
        /// Text in the button
        /// </summary>
        public string GoBtnText { get { return _goBtnText; } set { _goBtnText = value; RaisePropertyChanged("GoBtnText"); } }
        /// <summary>
        /// Path to the open Fenvalix reference file
        /// </summary>
        public string RefPath { get { return _refPath; } set { _refPath = value; RaisePropertyChanged("RefPath"); } }
        /// <summary>
        /// Sync file ID of the reference file
        /// </summary>
        public long RefSyncFileID { get { return _refSyncFileID; } set { _refSyncFileID = value; RaisePropertyChanged("RefSyncFileID"); } }
        /// <summary>
        /// Path to the Fenvalix target file
        /// </summary>
        public string TargetPath { get { return _targetPath; } set { _targetPath = value; RaisePropertyChanged("TargetPath"); } }
        #endregion System.Windows.Bindings
        #region Constructors

        /// <summary>
        /// Main constructor
        /// </summary>
        public SynchronizationViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            SyncActionCommand = new DelegateCommand(ExecuteSyncAction, CanSyncActionCommand);

            this.SyncIDTypes = _DataService.GetSyncIDTypes();
            // Assumes GetSyncIDTypes returns at least one entry; an empty list throws here.
            this.RefIDTypeSelection = SyncIDTypes[0];
            this.TargetIDTypeSelection  = SyncIDTypes[0];

            this.InclPeople = true;
            this.InclSources = true;
            this.InclRepositories = true;

            this.GoBtnText = _text1;

            RefPath = "";
            TargetPath = "";
        }

        public void Reset()
        {
            GoBtnText = _text1;
            TransferReady = false;
        }
        #endregion Constructors
        #region Can Execute

        /// <summary>
        /// Phase one is always allowed. Phase two refuses identical paths, for example the same
        /// .fdb chosen as both files.
        /// </summary>
        private bool CanSyncActionCommand()
        {
            if(TransferReady == true)
            {
                // String.Compare is case-sensitive and culture-aware here, so paths that differ
                // only in letter case count as different files.
                if (String.Compare(_refPath, _targetPath) == 0)
                {
                    return false;
                }
            }

            return true;
        }

        #endregion Can Execute
        #region Execute
        private void ExecuteSyncAction()
        {
            // Only phase one is handled here; with TransferReady true this method does nothing
            // more.
            if(_transferReady == false)
            {
                //
                // Get a Fenvalix-Connected object
                //
                DXOpenFileDialog dlg = new DXOpenFileDialog
                {
                    CheckFileExists = true,
                    Multiselect = false,
                    Title = "Select the file to link Fenvalix to...",
                    Filter = $"Legacy Files|*.fdb|RootsMagic Files|*.rmgc;*.rmtree|Ancestral Quest|*.aq|Family Historian|*.ged|All files|*.*"
                };

                if (dlg.ShowDialog() == true)
                {
                    TargetPath = dlg.FileName;
                    dlg = null;
                    // TransferReady is derived from the path, so choosing an empty name never
                    // moves the dialog to phase two.
                    TransferReady = !string.IsNullOrEmpty(TargetPath);
                    GoBtnText = _text2;
                    if (TransferReady && String.Compare(_refPath, _targetPath) == 0)
                    {
                        _DialogService.ShowErrorMessage("Reference and target files cannot be the same file.", "Invalid Sync Request");
                    }
                }
                else
                {
                    // Cancelling clears any earlier target but leaves TransferReady and the button
                    // label unchanged.
                    TargetPath = "";
                    dlg = null;
                }
            }
        }
        #endregion // Command Implementation
    }
}
