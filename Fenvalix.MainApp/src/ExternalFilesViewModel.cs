/*
 * Backs a panel that lists the external files linked to the current database and lets the user
 * pick one as the primary file. The list is rebuilt from the data service by UpdatePrimaryValue,
 * which also stores the primary ID and broadcasts a PrimaryExternalLinkChangeMessage when the
 * choice changes. The transfer commands open modal dialogs and are guarded by the shared
 * _DTMgrBusy flag so that one runs at a time. The sync transfer copies the link records of a
 * reference file into new links for a target file. Grid column layout is kept as a serialized
 * string in _CustomColumns, merged with defaults, pushed to View and saved when the "CONFIRMING
 * SHUTDOWN" message arrives.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.Models;
using DevExpress.Data;
using DevExpress.Mvvm;
using EXTERNALSYNC = Fenvalix.DataAccess.EXTERNALSYNC;
using EXTERNALSYNCFILE = Fenvalix.DataAccess.EXTERNALSYNCFILE;

namespace Fenvalix.MainApp
{
    public class ExternalFilesViewModel : FenvalixPanelViewModel
    {
        #region Private Fields
        /// <summary>
        /// Key used both to load the custom and default column strings and to save the custom
        /// string, so a layout saved at shutdown is found again on the next load.
        /// </summary>
        private const long ExtFileListViewID = 50919782746565912L;

        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IConfigService _ConfigService;
        private IMediaService _MediaService;

        /// <summary>
        /// Replaced as a whole collection on each UpdatePrimaryValue call rather than edited in
        /// place, so bindings see a new collection each time.
        /// </summary>
        ObservableCollection<ExtFileListItemModel> _ExtFilesSet;
        ExtFileListItemModel _SelectedExtFileItem;

        /// <summary>
        /// Stays null until RefreshDisplay first builds it; that null check is what makes the grid
        /// column setup run only once.
        /// </summary>
        private ObservableCollection<MainGridColumnSettings> _GridColSettings;
        private List<GridSortSettings> _GridSortSettings;
        /// <summary>
        /// Serialized MainGridSettings for this list; when it is empty, RefreshDisplay reloads it
        /// from the data service and UpdateColumnSettings fills it from the defaults.
        /// </summary>
        private string _CustomColumns;
        private string _DefaultColumns;
        #endregion

        /// <summary>
        /// Filled once in the constructor from the data service; the constructor picks
        /// GedcomTargetSelection from this list.
        /// </summary>
        public List<EnumLabelBinder> GedcomTargets { get; set; }

        public DelegateCommand ChooseColumnsCommand { get; set; }
        public DelegateCommand SetPrimaryLinkCommand { get; set; }
        public DelegateCommand ResetLinkPathCommand { get; set; }
        public DelegateCommand TransferSyncCommand { get; set; }
        public DelegateCommand OpenTransferMgrCommand { get; set; }
        public DelegateCommand<string> CreateNewLinkCommand { get; set; }
        public DelegateCommand CreateNewGedcomCommand { get; set; }
        public DelegateCommand RemoveLinksCommand { get; set; }

        public ExternalFilesView View { get; set; }
        public ObservableCollection<MainGridColumnSettings> ColumnSettings
        {
            get { return _GridColSettings; }
            set
            {
                _GridColSettings = value;
                RaisePropertyChanged("ColumnSettings");
            }

        }

        public ObservableCollection<ExtFileListItemModel> ExtFilesSet
        {
            get { return _ExtFilesSet; }
            set
            {
                _ExtFilesSet = value;
                RaisePropertyChanged("ExtFilesSet");
            }
        }

        /// <summary>
        /// The setter calls UpdateCommands so that each selection change makes the
        /// selection-dependent commands re-check CanExecute.
        /// </summary>
        public ExtFileListItemModel SelectedExtFileItem
        {
            get { return _SelectedExtFileItem; }
            set
            {
                _SelectedExtFileItem = value;
                RaisePropertyChanged("SelectedExtFileItem");
                UpdateCommands();
            }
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

        #region ctor
        /// <summary>
        /// All commands are created before anything calls UpdateCommands, which dereferences six of
        /// them; the SelectedExtFileItem setter also calls it.
        /// </summary>
        public ExternalFilesViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;

            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumns, CanChooseColumnsCommand);
            SetPrimaryLinkCommand = new DelegateCommand(ExecuteSetPrimaryLink, CanSetPrimaryLinkCommand);
            ResetLinkPathCommand = new DelegateCommand(ExecuteResetLinkPath, CanResetLinkPathCommand);
            TransferSyncCommand = new DelegateCommand(ExecuteTransferSync, CanTransferSyncCommand);
            OpenTransferMgrCommand = new DelegateCommand(ExecuteOpenTransferMgr, CanOpenTransferMgrCommand);
            CreateNewLinkCommand = new DelegateCommand<string>(ExecuteCreateNewLink, CanCreateNewLinkCommand);
            RemoveLinksCommand = new DelegateCommand(ExecuteRemoveLinks, CanRemoveLinksCommand);
            CreateNewGedcomCommand = new DelegateCommand(ExecuteCreateNewGedcom, CanCreateNewGedcomCommand);

            GedcomTargets = _DataService.GetGedcomTargets();
            RaisePropertyChanged("GedcomTargets");
            // Picks the first target whose IntValue equals the configured default; if none
            // matches, GedcomTargetSelection stays null.
            foreach (EnumLabelBinder g in GedcomTargets)
            {
                if (g.IntValue == (int)_ConfigService.GetOptions().DefaultGEDCOMTarget)
                {
                    GedcomTargetSelection = g;
                    break;
                }
            }

            // Receives plain string messages from any sender; MsgMonitor acts on just one text and
            // ignores the rest.
            Messenger.Default.Register<string>(this, MsgMonitor);

            // Registers for Action<bool> messages sent with the "CONFIRMING SHUTDOWN" token; the
            // false argument tells the DevExpress messenger not to deliver messages of derived
            // types.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN",
                false, ShutdownActionMessageMonitor);

            UpdateCommands();
        }
        #endregion

        #region Remove Links With External File Command
        private bool CanRemoveLinksCommand()
        {
            return (SelectedExtFileItem != null);
        }

        /// <summary>
        /// Deletes every link with the selected file after a yes/no prompt, then clears the stored
        /// primary if it was this file. The closing UpdatePrimaryValue call passes the stored
        /// primary with toggle mode off, so it only rebuilds the list. Because the ID passed equals
        /// the stored one, it sends no change message. That holds even when the primary was just
        /// cleared, because null equals null.
        /// </summary>
        private void ExecuteRemoveLinks()
        {
            // The ID is read before the dialog opens, so the delete and the primary check below
            // use the same file.
            long selectedFileID = SelectedExtFileItem.SYNCFILEID;
            bool confmrslt = _DialogService.ShowYesNoMessage(
                "All Fenvalix links with this file will be deleted." + Environment.NewLine + "Are you sure?",
                string.Format("Delete Links with {0}", System.IO.Path.GetFileName(SelectedExtFileItem.SYNCFILEPATH)));

            if (!confmrslt)
            {
                return;
            }

            _DataService.DeleteExternalFile(selectedFileID);

            if (selectedFileID == _DataService.GetPrimaryExternalID())
            {
                _DataService.SetPrimaryExternalID(null);
            }

            UpdatePrimaryValue(_DataService.GetPrimaryExternalID(), false);
            RaisePropertyChanged("ExtFilesSet");
            return;
        }
        #endregion Remove Links Command Handlers

        #region Add External Data Files
        /// <summary>
        /// Set for the whole time a transfer dialog is open. The transfer commands' CanExecute
        /// checks return false while it is set, and each Execute method returns at once, so a
        /// second transfer dialog cannot start.
        /// </summary>
        private bool _DTMgrBusy;

        #region Add File Links Command
        private bool CanCreateNewLinkCommand(string parameter)
        {
            return !_DTMgrBusy;
        }

        /// <summary>
        /// The command parameter is a number in string form that is cast to EFileInterfaceType;
        /// Convert.ToInt32 returns 0 for a null string and throws for non-numeric text.
        /// </summary>
        private void ExecuteCreateNewLink(string parameter)
        {
            if (_DTMgrBusy)
                return;

            // Returns before the busy flag is set, so nothing needs resetting on this path.
            if (!_DataService.FenvalixDBReady())
            {
                return;
            }

            _DTMgrBusy = true;

            EFileInterfaceType t = (EFileInterfaceType)Convert.ToInt32(parameter);
            // An empty path opens the manager with no file chosen; the last argument is false here
            // and true only in ExecuteCreateNewGedcom.
            DataTransferMgrView dtmv = new DataTransferMgrView("", t, _DataService.GetDbPath(), false);
            // The dialog is shown only when it initialized, but Owner is cleared and Close is
            // called on both paths.
            if (dtmv.SuccessfulInit)
            {
                dtmv.Owner = Application.Current.MainWindow;
                // Launch the DTUpdateController
                dtmv.ShowDialog();
                // When that method returns and the the transfer completes, do NOT call UpdateExternalDataSource here because the DTMV calls 
                // UpdateExternalData before it completes, and it should not have changes if all went well.

                if (ExtFilesSet != null && ExtFilesSet.Count == 1)
                {
                    // When exactly one external file is listed after the dialog, that file is made
                    // primary; the call uses toggle mode, so a file that is already primary would
                    // be cleared instead.
                    ExtFileListItemModel ext = ExtFilesSet[0];
                    UpdatePrimaryValue(ext.SYNCFILEID); // Primary = True
                }
            }
            dtmv.Owner = null;
            dtmv.Close();

            _DTMgrBusy = false;
        }

        #endregion Add File Links Command Handlers

        #region Create New GEDCOM
        private bool CanCreateNewGedcomCommand()
        {
            return !_DTMgrBusy;
        }

        /// <summary>
        /// Maps the selected GEDCOM target to an interface type: ExcelXML gives ExcelXML; Generic
        /// and any other value give GEDCOM.
        /// </summary>
        private void ExecuteCreateNewGedcom()
        {
            if (_DTMgrBusy)
                return;

            _DTMgrBusy = true;

            EFileInterfaceType t;
            // Reads the backing field directly, so a GedcomTargetSelection left null by the
            // constructor reaches this line as null.
            switch ((EGEDCOMTarget)_GedcomTargetSelection.IntValue)
            {
                case EGEDCOMTarget.Generic:
                    t = EFileInterfaceType.GEDCOM;
                    break;
                case EGEDCOMTarget.ExcelXML:
                    t = EFileInterfaceType.ExcelXML;
                    break;
                default:
                    t = EFileInterfaceType.GEDCOM;
                    break;
            }

            DataTransferMgrView dtmv = new DataTransferMgrView("", t, _DataService.GetDbPath(), true);
            if (dtmv.SuccessfulInit)
            {
                dtmv.Owner = Application.Current.MainWindow;
                // Launch the DTUpdateController
                dtmv.ShowDialog();
                // When that method returns and the the transfer completes, do NOT call UpdateExternalDataSource here because the DTMV calls 
                // UpdateExternalData before it completes, and it should not have changes if all went well. 
            }
            dtmv.Owner = null;
            dtmv.Close();

            _DTMgrBusy = false;
        }
        #endregion

        #region Open Data Transfer Manager Command
        private bool CanOpenTransferMgrCommand()
        {
            return (SelectedExtFileItem != null) && (!_DTMgrBusy);
        }

        /// <summary>
        /// Opens the manager on the selected file, with its stored SYNCFILETYPE number cast to
        /// EFileInterfaceType.
        /// </summary>
        private void ExecuteOpenTransferMgr()
        {
            if (_DTMgrBusy)
                return;

            _DTMgrBusy = true;

            DataTransferMgrView dtmv = new DataTransferMgrView(SelectedExtFileItem.SYNCFILEPATH, (EFileInterfaceType)SelectedExtFileItem.SYNCFILETYPE, _DataService.GetDbPath(), false);
            if (dtmv.SuccessfulInit)
            {
                dtmv.Owner = Application.Current.MainWindow;
                // Launch the DTUpdateController
                dtmv.ShowDialog();
                // When that method returns and the the transfer completes, do NOT call UpdateExternalDataSource here because the DTMV calls 
                // UpdateExternalData before it completes, and it should not have changes if all went well. 
            }
            dtmv.Owner = null;
            dtmv.Close();

            _DTMgrBusy = false;
        }

        #endregion

        #region Sync Transfer
        /// <summary>
        /// Needs a selected file that already has at least one record link, since the sync copies
        /// existing links.
        /// </summary>
        private bool CanTransferSyncCommand()
        {
            return (SelectedExtFileItem != null) && (SelectedExtFileItem.NumberRecordLinks > 0) && (!_DTMgrBusy);
        }

        /// <summary>
        /// Written by PerformSyncTransfer and read afterwards by ExecuteTransferSync to open the
        /// manager on the target, so the call order between them matters.
        /// </summary>
        private EFileInterfaceType _targetType;

        /// <summary>
        /// Recreated on each PerformSyncTransfer call; GetPersonBySyncID, GetSourceBySrcID and
        /// GetRepositoryByID read it, so they only work once that call has initialized it.
        /// </summary>
        private ExtDataService _ExtDataService;
        private EnumLabelBinder _GedcomTargetSelection;

        /// <summary>
        /// Asks for sync options in SynchronizationView, copies the links into the target file,
        /// then opens the transfer manager on the target and refreshes the list. The busy flag
        /// covers both dialogs.
        /// </summary>
        private void ExecuteTransferSync()
        {
            if (_DTMgrBusy)
                return;

            _DTMgrBusy = true;

            SynchronizationView syncDialog = new SynchronizationView(SelectedExtFileItem.SYNCFILEPATH, SelectedExtFileItem.SYNCFILEID);

            syncDialog.Owner = Application.Current.MainWindow;

            // ShowDialog returns bool?, and a null result is treated the same as a cancel.
            if (syncDialog.ShowDialog() ?? false)
            {
                // The options are read from the dialog's view model while it still exists; Close
                // is called further down.
                SynchronizationViewModel VM = (SynchronizationViewModel)syncDialog.DataContext;

                bool inclPeople, inclSources, inclRepos, inclIR;
                ESyncIDType refIDTypeSelection, targetIDTypeSelection;
                string refPath, targetPath;
                long refFileID;

                inclPeople = VM.InclPeople;
                inclSources = VM.InclSources;
                inclRepos = VM.InclRepositories;
                inclIR = VM.InclInfoRecs;
                refIDTypeSelection = (ESyncIDType)VM.RefIDTypeSelection.IntValue;
                targetIDTypeSelection = (ESyncIDType)VM.TargetIDTypeSelection.IntValue;
                refPath = VM.RefPath;
                refFileID = VM.RefSyncFileID;
                targetPath = VM.TargetPath;
                // Reset so a type from an earlier sync cannot carry over when the target path
                // matches none of the extension checks.
                _targetType = default(EFileInterfaceType);

                // The result is not checked: the transfer manager below opens whether or not the
                // link copy succeeded.
                PerformSyncTransfer(refFileID, targetPath, inclPeople, inclSources, inclRepos, inclIR, refIDTypeSelection, targetIDTypeSelection);

                // Launch the DTUpdateController
                DataTransferMgrView dtMgrView = new DataTransferMgrView(targetPath, _targetType, _DataService.GetDbPath(), false);
                if (dtMgrView.SuccessfulInit)
                {
                    dtMgrView.Owner = Application.Current.MainWindow;
                    dtMgrView.ShowDialog();
                }

                dtMgrView.Owner = null;
                dtMgrView.Close();

                // Rebuilds the list so the new link counts show; it also clears the selection.
                RefreshDisplay();
            }
            syncDialog.Owner = null;
            syncDialog.Close();

            _DTMgrBusy = false;
        }
        /// <summary>
        /// Works out the target type from the path extension and initializes a new ExtDataService
        /// on the target. It finds the target's sync file record by path. For each chosen record
        /// kind it copies each reference-file link into a new target-file link, provided the target
        /// holds a matching record and no such link exists yet. It returns false if initialization
        /// fails or an exception escapes. A failed insert of one link is logged and shown, and the
        /// loop goes on.
        /// </summary>
        public bool PerformSyncTransfer(long refSyncFileID, string targetPath, bool inclPeople, bool inclSources, bool inclRepos, bool inclDocs, ESyncIDType refField, ESyncIDType targetField)
        {
            Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage()
            {
                IsBusy = true,
                Header = "Loading Data...",
                ForMainWindow = true
            });
            Mouse.OverrideCursor = Cursors.Wait;

            try
            {
                // Extension checks work on the lower-cased path; the third test uses Contains, so
                // ".aq" anywhere in the path matches. If no test matches, _targetType keeps the
                // value the caller set.
                if (targetPath.ToLower().EndsWith(".rmtree") || targetPath.ToLower().EndsWith(".rmgc"))
                {
                    _targetType = EFileInterfaceType.RootsMagic;
                }
                else if (targetPath.ToLower().EndsWith(".fdb"))
                {
                    _targetType = EFileInterfaceType.Legacy;
                }
                else if (targetPath.ToLower().Contains(".aq"))
                {
                    _targetType = EFileInterfaceType.AncQuest;
                }


                _ExtDataService = new ExtDataService(_DialogService, _DataService, _ConfigService, _MediaService);
                // Type and path are read back from the service on both branches, and those values
                // are the ones logged and used below.
                bool initok = _ExtDataService.Initialize(null, _targetType, null, false, targetPath);
                if (!initok)
                {
                    _targetType = _ExtDataService.GetExternalFileType();
                    targetPath = _ExtDataService.GetExternalFilePath();

                    LogUtil.Log(String.Format("SyncXfer InitExternalDataService: ExtDataService.Initialize failed. Type: {0}  File: {1}",
                        _targetType, targetPath), ELogPriority.Information);

                    Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage()
                    {
                        IsBusy = false,
                        Header = "",
                        ForMainWindow = true
                    });
                    // This early return skips the outer catch, so the busy indicator and cursor
                    // are reset here as well.
                    Mouse.OverrideCursor = null;
                    return false;
                }
                else
                {
                    _targetType = _ExtDataService.GetExternalFileType();
                    targetPath = _ExtDataService.GetExternalFilePath();
                    LogUtil.Log(String.Format("SyncXfer InitExternalDataService: ExtDataService.Initialize completed. Type: {0}  File: {1}",
                        _targetType, targetPath), ELogPriority.Information);
                }

                // Get a handle to the Sync File record for the target file (in the current Fenvalix database)
                EXTERNALSYNCFILE trgsyncfl = _DataService.GetDataAccess().GetSyncFileByName(targetPath);



                #region People
                if (inclPeople)
                {
                    // Do a bulk load of all external people, sources, repositories first to 
                    // speed up sync - this is faster, and also avoids the potential for this
                    // bizarre performance problem someone else experienced: https://www.reddit.com/r/programming/comments/1bhndz/sqlite_is_slow/, 
                    //http://www.sqlite.org/faq.html

                    var tbl = _ExtDataService.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Person, true, false);
                    // Get a handle to the External Sync Rec associated with the sync file selected                    
                    List<Models.EXTERNALSYNC> refsyncrecs = _DataService.GetDataAccess().GetSyncsByTypeandFile(ESyncType.Person, refSyncFileID);

                    // refField picks which of SYNCID1 to SYNCID4 on the reference link holds the
                    // key, and the matching column name for the duplicate check. For example, AFN
                    // gives the value of SYNCID3 and the name "SYNCID3". If refField is none of
                    // the four cases, the value stays empty and the column stays "SYNCID1".
                    foreach (Models.EXTERNALSYNC sourceSync in refsyncrecs)
                    {
                        CPerson aPerson = null;
                        string refDataValue = string.Empty, field = "SYNCID1";
                        switch (refField)
                        {
                            case ESyncIDType.RIN:
                                {
                                    refDataValue = sourceSync.SYNCID1;
                                    field = "SYNCID1";
                                }
                                break;
                            case ESyncIDType.UserRef:
                                {
                                    refDataValue = sourceSync.SYNCID2;
                                    field = "SYNCID2";
                                }
                                break;
                            case ESyncIDType.AFN:
                                {
                                    refDataValue = sourceSync.SYNCID3;
                                    field = "SYNCID3";
                                }
                                break;
                            case ESyncIDType.FSID:
                                {
                                    refDataValue = sourceSync.SYNCID4;
                                    field = "SYNCID4";
                                }
                                break;
                        }
                        // The target person is found by targetField, which can differ from
                        // refField; for example, a reference UserRef value can be looked up as an
                        // AFN in the target.
                        aPerson = GetPersonBySyncID(refDataValue, targetField);

                        if (aPerson != null)
                        {
                            // Check to see if this is already in the local 
                            if (_DataService.GetDataAccess().GetSyncRecByLinkedID(ESyncType.Person, refDataValue, trgsyncfl.SYNCFILEID ?? 0, field) == null)
                            {
                                sourceSync.SYNCFILEID = trgsyncfl.SYNCFILEID;
                                try
                                {
                                    // The new link takes its IDs from the person found in the
                                    // target and keeps the reference link's CLOOZID, so both links
                                    // point at the same local record. Record-type code 1 is used
                                    // here, 2 for sources, 3 for info records and 5 for
                                    // repositories.
                                    EXTERNALSYNC synctrans = new EXTERNALSYNC();
                                    synctrans.SYNCFILEID = trgsyncfl.SYNCFILEID;
                                    synctrans.SYNCUNIQUEID = aPerson.UniqueID;  // Value in External File				            
                                    synctrans.SYNCID1 = aPerson.LinkedID ?? ""; // This is the Fenvalix LinkedID (we never change it) 
                                    synctrans.SYNCID2 = aPerson.RefNo ?? "";    // This is the Target DB ID
                                    synctrans.SYNCID3 = aPerson.AFN ?? "";      // AFN 
                                    synctrans.SYNCID4 = aPerson.FSID ?? "";     // FSID 
                                    synctrans.UIDLIST = aPerson.UID ?? "";      // UIDList 
                                    synctrans.CLOOZID = sourceSync.CLOOZID;     // ID in Fenvalix
                                    synctrans.CLOOZRECTYPE = 1;
                                    // Creator fields come from the reference link when set,
                                    // otherwise from the current researcher and the present UTC
                                    // time; the updated fields are always the current researcher
                                    // and time.
                                    synctrans.CREATEDBYID = sourceSync.CREATEDBYID ?? _DataService.GetCurrentResearcher().RESEARCHERID;
                                    synctrans.CREATEDDATE = sourceSync.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                                    synctrans.UPDATEDBYID = _DataService.GetCurrentResearcher().RESEARCHERID;
                                    synctrans.UPDATEDDATE = DateTime.Now.ToUniversalTime();

                                    // InsertRecord returns the new key, which is stored back on
                                    // the object.
                                    synctrans.SYNCID = _DataService.GetDataAccess().InsertRecord<EXTERNALSYNC>(synctrans);
                                }
                                catch (Exception ex)
                                {
                                    LogUtil.Log(String.Format("Last record type: {0}", _DataService.GetDataAccess().LastRecordType), ELogPriority.Information);
                                    LogUtil.LogException(ex);

                                    _DialogService.ShowExceptionMessage("The new external link could not be added to the database.", "Contact Fenvalix support.",
                                        ex.Message, true, null);
                                }
                            }
                        }
                    }
                }
                #endregion

                #region Sources
                if (inclSources)
                {
                    // Do a bulk load of all external people, sources, repositories first to 
                    // speed up sync - this is faster, and also avoids the potential for this
                    // bizarre performance problem someone else experienced: https://www.reddit.com/r/programming/comments/1bhndz/sqlite_is_slow/, 
                    //http://www.sqlite.org/faq.html
                    var tbl = _ExtDataService.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Source, true, false);

                    // Get a handle to the External Sync Rec associated with the sync file selected                    
                    List<Models.EXTERNALSYNC> refsyncrecs = _DataService.GetDataAccess().GetSyncsByTypeandFile(ESyncType.Source, refSyncFileID);
                    foreach (Models.EXTERNALSYNC sourceSync in refsyncrecs)
                    {
                        // Sources are matched only by the reference link's SYNCID1; the two
                        // ID-type choices affect people only.
                        CSource aSource = GetSourceBySrcID(sourceSync.SYNCID1);

                        if (aSource != null)
                        {
                            // Check to see if this is already in the local 
                            if (_DataService.GetDataAccess().GetSyncRecByLinkedID(ESyncType.Source,
                                sourceSync.SYNCID1, trgsyncfl.SYNCFILEID ?? 0, "SYNCID1") == null)
                            {
                                sourceSync.SYNCFILEID = trgsyncfl.SYNCFILEID;

                                try
                                {
                                    EXTERNALSYNC synctrans = new EXTERNALSYNC();
                                    synctrans.SYNCFILEID = trgsyncfl.SYNCFILEID;
                                    synctrans.SYNCUNIQUEID = aSource.SourceID.ToString();   // Value in External File		            
                                    synctrans.SYNCID1 = aSource.SourceID.ToString() ?? ""; // This is the Fenvalix LinkedID (we never change it)                                             
                                    synctrans.SYNCID2 = ""; synctrans.SYNCID3 = "";
                                    synctrans.SYNCID4 = ""; synctrans.UIDLIST = "";
                                    synctrans.CLOOZID = sourceSync.CLOOZID;     // ID in Fenvalix
                                    synctrans.CLOOZRECTYPE = 2;
                                    synctrans.CREATEDBYID = sourceSync.CREATEDBYID ?? _DataService.GetCurrentResearcher().RESEARCHERID;
                                    synctrans.CREATEDDATE = sourceSync.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                                    synctrans.UPDATEDBYID = _DataService.GetCurrentResearcher().RESEARCHERID;
                                    synctrans.UPDATEDDATE = DateTime.Now.ToUniversalTime();

                                    synctrans.SYNCID = _DataService.GetDataAccess().InsertRecord<EXTERNALSYNC>(synctrans);
                                }
                                catch (Exception ex)
                                {
                                    LogUtil.Log(String.Format("Last record type: {0}", _DataService.GetDataAccess().LastRecordType), ELogPriority.Information);
                                    LogUtil.LogException(ex);

                                    _DialogService.ShowExceptionMessage("The new external link could not be added to the database.", "Contact Fenvalix support.",
                                        ex.Message, true, null);
                                }
                            }
                        }
                    }
                }

                #endregion

                #region Repositories
                if (inclRepos)
                {
                    // Do a bulk load of all external people, sources, repositories first to 
                    // speed up sync - this is faster, and also avoids the potential for this
                    // bizarre performance problem someone else experienced: https://www.reddit.com/r/programming/comments/1bhndz/sqlite_is_slow/, 
                    //http://www.sqlite.org/faq.html
                    var tbl = _ExtDataService.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Repository, true, false);

                    List<Models.EXTERNALSYNC> refsyncrecs = _DataService.GetDataAccess().GetSyncsByTypeandFile(ESyncType.Repository, refSyncFileID);

                    foreach (Models.EXTERNALSYNC sourceSync in refsyncrecs)
                    {
                        // SYNCID1 is parsed as a long; empty or non-numeric text leaves 0. For
                        // example, "17" looks up repository 17 and "R17" looks up 0.
                        long idar = 0;
                        long value = 0;
                        if (long.TryParse(sourceSync.SYNCID1, out value))
                            idar = value;
                        CRepository aRepo = GetRepositoryByID(idar);
                        if (aRepo != null)
                        {
                            if (_DataService.GetDataAccess().GetSyncRecByLinkedID(ESyncType.Repository, sourceSync.SYNCID1, trgsyncfl.SYNCFILEID ?? 0, "SYNCID1") == null)
                            {
                                // This check isn't necessary - because of the way in which
                                // the foreign key links for sync things are constructed, 
                                // this relationship can't exist. But it keeps us honest
                                sourceSync.SYNCFILEID = trgsyncfl.SYNCFILEID;
                                try
                                {
                                    EXTERNALSYNC synctrans = new EXTERNALSYNC();

                                    synctrans.SYNCFILEID = trgsyncfl.SYNCFILEID;
                                    synctrans.SYNCUNIQUEID = aRepo.IDAR.ToString();   // Value in External File	
                                    synctrans.SYNCID1 = aRepo.IDAR.ToString() ?? "";  // This is the Fenvalix IDAR (we never change it)                                             
                                    synctrans.SYNCID2 = "";
                                    synctrans.SYNCID3 = "";
                                    synctrans.SYNCID4 = "";
                                    synctrans.UIDLIST = "";
                                    synctrans.CLOOZID = sourceSync.CLOOZID;     // ID in Fenvalix
                                    synctrans.CLOOZRECTYPE = 5;                 // Repository
                                    synctrans.CREATEDBYID = sourceSync.CREATEDBYID ?? _DataService.GetCurrentResearcher().RESEARCHERID;
                                    synctrans.CREATEDDATE = sourceSync.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                                    synctrans.UPDATEDBYID = _DataService.GetCurrentResearcher().RESEARCHERID;
                                    synctrans.UPDATEDDATE = DateTime.Now.ToUniversalTime();

                                    synctrans.SYNCID = _DataService.GetDataAccess().InsertRecord<EXTERNALSYNC>(synctrans);
                                }
                                catch (Exception ex)
                                {
                                    LogUtil.Log(String.Format("Last record type: {0}", _DataService.GetDataAccess().LastRecordType), ELogPriority.Information);
                                    LogUtil.LogException(ex);

                                    _DialogService.ShowExceptionMessage("The new external link could not be added to the database.", "Contact Fenvalix support.",
                                        ex.Message, true, null);
                                }
                            }
                        }
                    }
                }
                #endregion

                #region Info Recs
                if (inclDocs)
                {
                    // Info records are not looked up in the target file: every reference link that
                    // passes the duplicate check is copied, with "0" as its unique ID and SYNCID1.
                    List<Models.EXTERNALSYNC> refsyncrecs = _DataService.GetDataAccess().GetSyncsByTypeandFile(ESyncType.InfoRecord, refSyncFileID);

                    foreach (Models.EXTERNALSYNC sourceSync in refsyncrecs)
                    {
                        if (_DataService.GetDataAccess().GetSyncRecByLinkedID(ESyncType.InfoRecord, sourceSync.SYNCID1, trgsyncfl.SYNCFILEID ?? 0, "SYNCID1") == null)
                        {

                            sourceSync.SYNCFILEID = trgsyncfl.SYNCFILEID;

                            try
                            {
                                EXTERNALSYNC synctrans = new EXTERNALSYNC();

                                synctrans.SYNCFILEID = trgsyncfl.SYNCFILEID;
                                synctrans.SYNCUNIQUEID = "0";   // Value in External File
                                synctrans.SYNCID1 = "0";        // not used			                 
                                synctrans.SYNCID2 = "";
                                synctrans.SYNCID3 = "";
                                synctrans.SYNCID4 = "";
                                synctrans.UIDLIST = "";
                                synctrans.CLOOZID = sourceSync.CLOOZID;     // ID in Fenvalix
                                synctrans.CLOOZRECTYPE = 3;
                                synctrans.CREATEDBYID = sourceSync.CREATEDBYID ?? _DataService.GetCurrentResearcher().RESEARCHERID;
                                synctrans.CREATEDDATE = sourceSync.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                                // Unlike the other kinds, the updated fields are also carried over
                                // from the reference link when they are set.
                                synctrans.UPDATEDBYID = sourceSync.UPDATEDBYID ?? _DataService.GetCurrentResearcher().RESEARCHERID;
                                synctrans.UPDATEDDATE = sourceSync.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();

                                synctrans.SYNCID = _DataService.GetDataAccess().InsertRecord<EXTERNALSYNC>(synctrans);
                            }
                            catch (Exception ex)
                            {
                                LogUtil.Log(String.Format("Last record type: {0}", _DataService.GetDataAccess().LastRecordType), ELogPriority.Information);
                                LogUtil.LogException(ex);

                                _DialogService.ShowExceptionMessage("The new external link could not be added to the database.", "Contact Fenvalix support.",
                                    ex.Message, true, null);
                            }

                        }
                    }
                }
                #endregion

                // Success path: the busy indicator and wait cursor set at the start are cleared
                // here.
                Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage()
                {
                    IsBusy = false,
                    Header = "",
                    ForMainWindow = true
                });
                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                // Any exception not caught by a per-record handler ends the whole transfer here;
                // the indicator is cleared and false is returned.
                Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage()
                {
                    IsBusy = false,
                    Header = ""
                });
                Mouse.OverrideCursor = null;

                LogUtil.Log(string.Format("Perform Sync Transfer: An error occurred while transferring record link information."), ELogPriority.Information);
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while transferring record links.", "Contact Fenvalix Support.",
                    ex, true, Application.Current.MainWindow);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Sends the lookup to one of four target-file queries by ID type. Any other type returns
        /// null, and the caller then skips the record. The CPerson created first is always
        /// replaced.
        /// </summary>
        private CPerson GetPersonBySyncID(string value, ESyncIDType reffield)
        {
            CPerson aPerson = new CPerson();
            switch (reffield)
            {
                case ESyncIDType.RIN:
                    {
                        aPerson = _ExtDataService.GetExtOtherDataAccess().GetPersonByLinkedID(value);
                    }
                    break;
                case ESyncIDType.UserRef:
                    {
                        aPerson = _ExtDataService.GetExtOtherDataAccess().GetPersonByLinkedID2(value);
                    }
                    break;
                case ESyncIDType.AFN:
                    {
                        aPerson = _ExtDataService.GetExtOtherDataAccess().GetPersonByLinkedID3(value);
                    }
                    break;
                case ESyncIDType.FSID:
                    {
                        aPerson = _ExtDataService.GetExtOtherDataAccess().GetPersonByLinkedID4(value);
                    }
                    break;
                default:
                    {
                        aPerson = null;
                    }
                    break;
            }
            return aPerson;
        }
        /// <summary>
        /// Thin wrapper that needs _ExtDataService to have been initialized by PerformSyncTransfer.
        /// </summary>
        private CSource GetSourceBySrcID(string value)
        {
            return _ExtDataService.GetExtOtherDataAccess().GetSourceBySrcID(value);
        }
        private CRepository GetRepositoryByID(long value)
        {
            return _ExtDataService.GetExtOtherDataAccess().GetRepositoryByID(value);
        }
        #endregion

        #region Reset Link Path Command
        private bool CanResetLinkPathCommand()
        {
            return (SelectedExtFileItem != null);
        }

        /// <summary>
        /// Lets the user point the selected link at a new file location and writes the new path to
        /// its sync file record. Type 6 files must end up with a .ged path.
        /// </summary>
        private void ExecuteResetLinkPath()
        {
            ResetFileLocationView rflv = new ResetFileLocationView(SelectedExtFileItem.SYNCFILEPATH);

            rflv.Owner = Application.Current.MainWindow;

            if (rflv.ShowDialog() ?? false)
            {
                bool updatePath = true;

                string ChangeFilePath = ((ResetFileLocationViewModel)rflv.DataContext).FilePath;

                // Here we need to make sure that the specified file has a file type that matches the value of the ExternalFileType value in the Fenvalix Database for the record we are updating
                if (SelectedExtFileItem.SYNCFILETYPE == 6)  // 6 is the Family Historian GEDCOM value 
                {
                    // The comparison ignores case, so ".GED" is accepted as well as ".ged".
                    if (string.Compare(System.IO.Path.GetExtension(ChangeFilePath), ".ged", true) != 0)
                    {
                        if (string.Compare(System.IO.Path.GetExtension(ChangeFilePath), ".fh_proj", true) == 0)
                        {
                            // If the file type is .fh_proj, use the GEDCOM file inside the project's .fh_data folder, provided it exists
                            string projname = System.IO.Path.GetFileNameWithoutExtension(ChangeFilePath);
                            // Example: "D:\Trees\Smith.fh_proj" becomes
                            // "D:\Trees\Smith.fh_data\Smith.ged".
                            string gedcomfullname = string.Format(@"{0}\{1}.fh_data\{1}.ged", System.IO.Path.GetDirectoryName(ChangeFilePath), projname);

                            if (!System.IO.File.Exists(gedcomfullname))
                            {
                                string filename = System.IO.Path.GetFileName(gedcomfullname);
                                _DialogService.ShowErrorMessage(
                                    String.Format("Invalid Family Historian Project configuration. Try browsing for {0}",
                                        filename),
                                    "File selection failure", null);

                                updatePath = false;
                            }
                            else
                                ChangeFilePath = gedcomfullname;
                        }
                        else
                        {
                            _DialogService.ShowInfoMessage("Unexpected file type.   Select a .ged file.", "Unexpected File Type", null);
                            updatePath = false;
                        }
                    }
                }

                if (updatePath)
                {
                    // A full record is built from the selected row, keeping its ID, type and
                    // creation fields, with the new path and the current researcher and UTC time
                    // as the update stamp.
                    _DataService.GetDataAccess().UpdateRecord<EXTERNALSYNCFILE>(new EXTERNALSYNCFILE()
                    {
                        SYNCFILEID = SelectedExtFileItem.SYNCFILEID,
                        SYNCFILETYPE = SelectedExtFileItem.SYNCFILETYPE,
                        SYNCFILEPATH = ChangeFilePath,
                        CREATEDBYID = SelectedExtFileItem.CREATEDBYID,
                        CREATEDDATE = SelectedExtFileItem.CREATEDDATE,
                        UPDATEDBYID = _DataService.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    });
                }

                // Runs even when the path was rejected; the refresh also clears the selection.
                RefreshDisplay();
            }
            rflv.Owner = null;
            rflv.Close();
        }
        #endregion Reset Link Path Command Handlers						

        #region Set Primary Link Command
        private bool CanSetPrimaryLinkCommand()
        {
            return (SelectedExtFileItem != null);
        }

        /// <summary>
        /// Uses toggle mode: if the primary is file 7 and 7 is chosen again, the primary becomes
        /// null; choosing 9 makes 9 primary.
        /// </summary>
        private void ExecuteSetPrimaryLink()
        {
            long fileID = SelectedExtFileItem.SYNCFILEID;

            UpdatePrimaryValue(fileID);
        }

        private bool CanResetPrimaryLinkCommand()
        {
            return true;
        }

        #endregion Set Primary File Reference Command

        /// <summary>
        /// Acts on just the exact text "REFRESH THE EXTERNAL FILES LIST"; every other string
        /// message is ignored.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            switch (msg)
            {
                case "REFRESH THE EXTERNAL FILES LIST":
                    {
                        RefreshDisplay();
                        break;
                    }
            }
        }

        /// <summary>
        /// Loads the column strings while the custom string is empty. It builds the grid columns
        /// only the first time, while _GridColSettings is null. It then rebuilds the list, keeping
        /// the current primary, and clears the selection.
        /// </summary>
        private void RefreshDisplay()
        {
            if (string.IsNullOrEmpty(_CustomColumns))
            {
                _CustomColumns = _DataService.GetSpecialCustomColumns(ExtFileListViewID);
                _DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(ExtFileListViewID);
            }

            if (_GridColSettings == null)
            {
                // With no custom and no default layout the method stops before the list is
                // rebuilt, so the panel stays as it was.
                if (String.IsNullOrEmpty(_CustomColumns) && String.IsNullOrEmpty(_DefaultColumns))
                {
                    LogUtil.Log("There are no column settings available for the External Files list", ELogPriority.Error);
                    _DialogService.ShowErrorMessage("There are no column settings available for the External Files list", "Display Error");
                    return;
                }
                else if (string.IsNullOrEmpty(_CustomColumns))
                {
                    // With no custom layout, UpdateColumnSettings copies the defaults into
                    // _CustomColumns, so the deserialization below reads the defaults.
                    UpdateColumnSettings();
                }

                MainGridSettings gridsettings = Serializer.Deserialize<MainGridSettings>(_CustomColumns) as MainGridSettings;
                if (gridsettings == null)
                {
                    _GridColSettings = new ObservableCollection<MainGridColumnSettings>(); // We want this to be non-null - but it will be empty
                    _GridSortSettings = new List<GridSortSettings>();
                }
                else
                {
                    _GridColSettings = new ObservableCollection<MainGridColumnSettings>(gridsettings.Columns);
                    _GridSortSettings = gridsettings.SortDescriptions;
                }

                SetupGridColumns();

            }

            // Passing the stored primary with toggle mode off keeps it unchanged, and because the
            // ID equals the stored one, no change message is sent.
            UpdatePrimaryValue(_DataService.GetPrimaryExternalID(), false);

            // Select no rows, avoiding a design time error
            SelectedExtFileItem = null;
        }

        /// <summary>
        /// True only when fileID is non-null and a listed row with that ID has the Fenvalix interface
        /// type. It scans ExtFilesSet, so it relies on UpdatePrimaryValue having assigned that
        /// collection first.
        /// </summary>
        private bool IsFenvalixFileType(List<ExtFileListItemModel> extList, long? fileID)
        {
            if (fileID != null)
            {
                foreach (ExtFileListItemModel e in ExtFilesSet)
                {
                    if (e.SYNCFILEID == (long)fileID && e.SYNCFILETYPE == (long)EFileInterfaceType.Fenvalix)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Rebuilds ExtFilesSet from the service and marks the row whose SYNCFILEID equals the
        /// chosen ID as primary. In toggle mode, choosing the file that is already primary clears
        /// the primary (null). A Fenvalix-type file can never become primary: choosing one keeps the
        /// current external file ID instead and turns toggle mode off. If the service returns no
        /// list, nothing changes and no message is sent.
        /// </summary>
        public void UpdatePrimaryValue(long? newExtFileID, bool toggleMode = true)
        {

            var extFileList = _DataService.GetExternalLinksList();

            if (extFileList != null)
            {
                this.ExtFilesSet = new ObservableCollection<ExtFileListItemModel>(extFileList);

                // This is the current external file ID from the service, which can differ from the
                // stored primary ID compared below.
                long? oldExtFileID = _DataService.GetCurrentExtFileID();

                // A current external file of Fenvalix type does not count as a previous primary, so
                // it is passed on as null.
                if (IsFenvalixFileType(extFileList, oldExtFileID))
                {
                    oldExtFileID = null;
                }

                // If the ExtFile type of newExtFileID is Fenvalix, this becomes a toggle... we are going to toggle to a value of 0
                if (IsFenvalixFileType(extFileList, newExtFileID))
                {
                    newExtFileID = oldExtFileID;
                    toggleMode = false;
                }

                // Compared with the stored primary before SetPrimaryExternalID overwrites it at
                // the end of this method.
                bool isEqual = newExtFileID == _DataService.GetPrimaryExternalID();
                if (isEqual && toggleMode)
                {
                    newExtFileID = null;
                }

                string filepath = string.Empty;
                // Rows are compared as nullable longs, so when newExtFileID is null no row
                // matches, every row is marked not primary, and filepath stays empty.
                foreach (ExtFileListItemModel item in ExtFilesSet)
                {
                    if (item.SYNCFILEID == newExtFileID)
                    {
                        item.IsPrimary = true;
                        filepath = item.SYNCFILEPATH;
                    }
                    else
                        item.IsPrimary = false;
                }

                _DataService.SetPrimaryExternalID(newExtFileID);

                RaisePropertiesChanged("ExtFilesSet");

                // Note that, when the PrimaryExternalLinkChanged, we need to restore the sorting status and column widths and visiblity for this file type.
                if (!isEqual || (isEqual && toggleMode))
                {
                    Messenger.Default.Send<PrimaryExternalLinkChangeMessage>(new PrimaryExternalLinkChangeMessage()
                    {
                        NewExtFileID = newExtFileID,
                        PrevExtFileID = oldExtFileID,
                        FilePath = filepath
                    });
                }
            }
        }

        /// <summary>
        /// Hands the view a copy of the column collection and, when present, the sort settings;
        /// View must be set, as it is dereferenced without a check.
        /// </summary>
        private void SetupGridColumns()
        {
            if (string.IsNullOrEmpty(_CustomColumns))
            {
                // We should never hit this point because the _CustomColumns are initialized if they are null
                LogUtil.Log("Blank custom columns string in view in External Files View.", ELogPriority.Information);
            }

            if (_GridColSettings != null)
            {
                View.SetupGridColumns(new ObservableCollection<MainGridColumnSettings>(_GridColSettings));
                if (_GridSortSettings != null)
                    View.SetupGridSorting(_GridSortSettings);
            }
            else
            {
                LogUtil.Log("Failed column deserialization in SetupGridColumns of ExternalFilesList. ", ELogPriority.Information); ;
            }
        }

        /// <summary>
        /// Makes the custom layout consistent with the defaults. With no custom layout it copies
        /// the defaults and returns without touching _GridColSettings. Otherwise each visible
        /// default column (Width &gt; 0) missing from custom is added. Each hidden default column
        /// has its first custom match by FieldName removed. For example, defaults A(100), B(0) and
        /// custom B, C give C plus A added through AddColumn.
        /// </summary>
        public void UpdateColumnSettings()
        {
            // Done if there is nothing in Custom
            MainGridSettings defSettings = Serializer.Deserialize<MainGridSettings>(_DefaultColumns) as MainGridSettings;
            MainGridSettings customSettings;

            // The case in which there is nothing in Custom
            if (string.IsNullOrEmpty(_CustomColumns))
            {
                customSettings = Serializer.Deserialize<MainGridSettings>(_DefaultColumns) as MainGridSettings;
                _CustomColumns = Serializer.Serialize(customSettings);
                return;
            }
            else
            {
                customSettings = Serializer.Deserialize<MainGridSettings>(_CustomColumns) as MainGridSettings;
            }

            // Here we insure that columns that may have been dropped from custom settings will be reinstated if 
            // they are not present but are present in the default settings
            foreach (MainGridColumnSettings defaultcolset in defSettings.Columns)
            {
                if (defaultcolset.Width > 0) // Visible
                {
                    // look for this guy in the custom columns
                    bool found = false;
                    foreach (MainGridColumnSettings customColSet in customSettings.Columns)
                    {
                        if (customColSet.FieldName == defaultcolset.FieldName)
                        {
                            found = true;
                            break;
                        }
                    }

                    if (!found)
                    {
                        customSettings.AddColumn(defaultcolset);
                    }
                }
                else
                {
                    // Columns that are not visible in the defaults are removed from the custom settings
                    foreach (MainGridColumnSettings customColSet in customSettings.Columns)
                    {
                        if (customColSet.FieldName == defaultcolset.FieldName)
                        {
                            // The break right after Remove stops the foreach before it moves on,
                            // since moving on after changing a List during enumeration throws
                            // InvalidOperationException.
                            customSettings.Columns.Remove(customColSet);
                            break;
                        }
                    }
                }
            }

            _GridColSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
            _CustomColumns = Serializer.Serialize(customSettings);
        }

        /// <summary>
        /// Pulls the live widths, visibility and sorting from the view when one exists; the second
        /// argument tells it whether a primary file is set. It serializes only a non-empty column
        /// list, so an empty grid never replaces the stored layout.
        /// </summary>
        private void ExtractColumnDetails()
        {
            if (View != null)
            {
                _GridColSettings = View.UpdateColumnSettingsFromCurrent(_GridColSettings, _DataService.GetPrimaryExternalID() != null);
                _GridSortSettings = View.UpdateCurrentSortSettings();
            }

            // Don't save empty settings... Developers only!
            if (_GridColSettings != null && _GridColSettings.Count > 0)
            {
                MainGridSettings gridsettings = new MainGridSettings()
                {
                    Columns = _GridColSettings.ToList(),
                    SortDescriptions = _GridSortSettings
                };
                _CustomColumns = Serializer.Serialize(gridsettings);
            }
        }

        /// <summary>
        /// Order matters: the layout is extracted from the view first, then saved under the same
        /// key RefreshDisplay loads from.
        /// </summary>
        private void SaveColumnDetails()
        {
            // Ensure we have the most up-to-date custom column settings
            ExtractColumnDetails();

            // setting the value for the ExtFiles view in custom settings
            _DataService.SaveCustomColumnSettings(_CustomColumns, ExtFileListViewID);
        }

        /// <summary>
        /// Shutdown handler. When an unstable shutdown is in progress it does nothing at all, not
        /// even the reply. Otherwise it saves the layout if the database is ready, cleans up and
        /// drops the view, and replies by invoking the callback with false.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (ShutdownService.UnstableShutdownInProgress)
            {
                // Can't do anything!
                return;
            }

            if (_DataService.FenvalixDBReady())
            {
                SaveColumnDetails();
            }

            if (View != null)
            {
                View.Cleanup();
            }
            View = null;

            nMsg(false);
        }
        #endregion

        #region Column Chooser Command
        private bool CanChooseColumnsCommand()
        {
            return true;
        }

        /// <summary>
        /// The dialog binds to this view model, so it edits ColumnSettings directly.
        /// ExtractColumnDetails runs first so the dialog starts from the live layout. On OK, each
        /// IsChecked becomes Visible, the view is updated and the layout is serialized again. Since
        /// _GridColSettings is already set, the refresh only rebuilds the list.
        /// </summary>
        private void ExecuteChooseColumns()
        {
            ColumnChooserView ccv = new ColumnChooserView();

            ccv.Owner = Application.Current.MainWindow;
            ccv.DataContext = this;

            ExtractColumnDetails();

            if (ccv.ShowDialog() ?? false)
            {
                foreach (MainGridColumnSettings set in ColumnSettings)
                {
                    set.Visible = set.IsChecked;
                }

                SetupGridColumns();

                MainGridSettings gridsettings = new MainGridSettings()
                {
                    Columns = _GridColSettings.ToList(),
                    SortDescriptions = _GridSortSettings
                };
                _CustomColumns = Serializer.Serialize(gridsettings);

                RefreshDisplay();
            }
            if (ccv != null)
            {
                ccv.Close();
            }
        }
        #endregion
        /// <summary>
        /// Re-raises CanExecuteChanged for six commands; the two create commands, whose checks
        /// depend only on _DTMgrBusy, are not raised here.
        /// </summary>
        public void UpdateCommands()
        {
            OpenTransferMgrCommand.RaiseCanExecuteChanged();
            ChooseColumnsCommand.RaiseCanExecuteChanged();
            ResetLinkPathCommand.RaiseCanExecuteChanged();
            TransferSyncCommand.RaiseCanExecuteChanged();
            RemoveLinksCommand.RaiseCanExecuteChanged();
            SetPrimaryLinkCommand.RaiseCanExecuteChanged();
        }
    }
}
