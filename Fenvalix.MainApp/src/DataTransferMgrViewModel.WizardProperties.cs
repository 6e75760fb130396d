/*
 * Wizard-facing state and setup for the data transfer manager view model. The task text properties
 * read and write straight through to _ResearchImportParams, while the Enable flags are recomputed
 * from the selected wizard page and the project choice on every read. The constructor stores the
 * injected services, creates one command per action, and subscribes to transfer, conflict, backup
 * and advanced-option messages. InitExternalDataService then builds the external data service and
 * copies its resolved file type, file path and export-only mode back onto this view model.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;

using DevExpress.Mvvm;
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Spreadsheet;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
        private string _exportBtnText = "Export";

        private string _LinksLabelText = string.Empty;
        private string _LLinksLabelText = string.Empty;
        private string _RLinksLabelText = string.Empty;

        /// <summary>
        /// Has no backing field of its own, so _ResearchImportParams must already be non-null when
        /// a binding first reads or writes this property; otherwise the access throws.
        /// </summary>
        public string TaskDescription
        {
            get { return _ResearchImportParams.TaskDescription; }
            set
            {
                _ResearchImportParams.TaskDescription = value;
                RaisePropertyChanged("TaskDescription");
            }
        }

        public string TaskComment
        {
            get { return _ResearchImportParams.TaskComment; }
            set
            {
                _ResearchImportParams.TaskComment = value;
                RaisePropertyChanged("TaskComment");
            }
        }

        public bool EnableBack
        {
            // Back is available only after the first page: a null page or PageNo 1 gives false,
            // and PageNo 2 gives true.
            get { return (SelectedWizardPage != null && SelectedWizardPage.PageNo > 1); }
        }

        public bool EnableNext
        {
            // The getter raises no change notification of its own, so the value is recomputed on
            // each read from the page number and the project choice.
            get
            {
                // Both conditions must hold: the user either asked for a new project or picked an
                // existing one, and the wizard is before page 4. For example, with SelectedProject
                // set, PageNo 3 gives true and PageNo 4 gives false; with no page selected yet,
                // Next depends only on the project choice.
                return (
                    (CreateNewProject || (SelectedProject != null)) &&
                    (SelectedWizardPage == null || SelectedWizardPage.PageNo < 4)
                );
            }
        }

        public bool EnableFinish
        {
            get
            {
                // Unlike EnableNext, this ignores the wizard page, so Finish turns on from any
                // page as soon as a project choice exists.
                return CreateNewProject || (null != SelectedProject);
            }
        }

        public string SelectedCountText
        {
            get { return _SelectedCountText; }

            set
            {
                _SelectedCountText = value;
                // Each text setter raises PropertyChanged by a string name even when the value is
                // unchanged, so renaming a property means updating that string as well.
                RaisePropertyChanged("SelectedCountText");
            }
        }

        public string LinkedCountText
        {
            get { return _LinkedCountText; }

            set
            {
                _LinkedCountText = value;
                RaisePropertyChanged("LinkedCountText");
            }
        }

        public string ProjectText
        {
            get { return _ProjectText; }

            set
            {
                _ProjectText = value;
                RaisePropertyChanged("ProjectText");
            }
        }

        public string ObjectiveCountText
        {
            get
            {
                return _ObjectiveCountText;
            }

            set
            {
                _ObjectiveCountText = value;
                RaisePropertyChanged("ObjectiveCountText");
            }
        }

        public string SubjectText
        {
            get
            {
                return _SubjectText;
            }

            set
            {
                _SubjectText = value;
                RaisePropertyChanged("SubjectText");
            }
        }

        public string WarningText1
        {
            get { return _WarningText1; }

            set
            {
                _WarningText1 = value;
                RaisePropertyChanged("WarningText1");
            }
        }

        public string WarningText6
        {
            get { return _WarningText6; }

            set
            {
                _WarningText6 = value;
                RaisePropertyChanged("WarningText6");
            }
        }

        public ObservableCollection<ResearchImportPageModel> Pages
        {
            get { return _Pages; }

            set
            {
                _Pages = value;
                RaisePropertyChanged("Pages");
            }
        }
        public bool IsBusy
        {
            get { return _IsBusy; }
            // Raised on every set, which lets the busy indicator bound to it show or hide at once.
            set { _IsBusy = value; RaisePropertyChanged("IsBusy"); }
        }
        public string BusyIndicatorHeader
        {
            get { return _busyIndicatorHeader; }
            set
            { _busyIndicatorHeader = value; RaisePropertyChanged("BusyIndicatorHeader"); }
        }
        public DataTransferMgrViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IBackupService backupService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
            _BackupService = backupService;

            // Each instance gets a fresh identifier, and it is written to the log so that entries
            // from separate managers can be told apart.
            DTM_Guid = Guid.NewGuid();
            LogUtil.Log(string.Format("Data Transfer Manager: Constructed  {0}", DTM_Guid.ToString()), ELogPriority.Information);

            // The icon dictionary is filled only when it is still empty, so later instances reuse
            // the icons already assembled.
            if (ExtFiletypeIcons.IconsDict.Count == 0)
            {
                ExtFiletypeIcons.AssembleIcons();
            }

            // Each command pairs an Execute handler with a CanExecute predicate, so a button's
            // enabled state follows its predicate.
            OtherRefreshCommand = new DelegateCommand(ExecuteOtherRefreshCommand, CanOtherRefreshCommand);
            FenvalixFilterCommand = new DelegateCommand(ExecuteFenvalixFilterCommand, CanFenvalixFilterCommand);
            MergeAllToFenvalixCommand = new DelegateCommand(ExecuteMergeAllCommand, CanMergeAllCommand);
            SelectedMergeToFenvalixCommand = new DelegateCommand(ExecuteSelectedMergeCommand, CanSelectedMergeCommand);
            ImportCommand = new DelegateCommand(ExecuteImportCommand, CanImportCommand);
            ExportCommand = new DelegateCommand(ExecuteExportCommand, CanExportCommand);
            CloseCommand = new DelegateCommand(ExecuteCloseCommand, CanCloseCommand);
            ShowRightDetailsCommand = new DelegateCommand<object>(ExecuteShowRightDetailsCommand, CanShowRightDetailsCommand);
            ShowLeftDetailsCommand = new DelegateCommand<object>(ExecuteShowLeftDetailsCommand, CanShowLeftDetailsCommand);
            ShowDetailsComparisonCommand = new DelegateCommand<object>(ExecuteShowDetailsComparisonCommand, CanShowDetailsComparisonCommand);
            DeleteRightItemCommand = new DelegateCommand<object>(ExecuteDeleteRightItemCommand, CanDeleteRightItemCommand);
            AdvancedOptionsCommand = new DelegateCommand(ExecuteAdvancedOptionsCommand, CanAdvancedOptionsCommand);
            OverwriteExistingCommand = new DelegateCommand(ExecuteOverwriteExistingCommand, CanOverwriteExistingCommand);
            KeepExistingCommand = new DelegateCommand(ExecuteKeepExistingCommand, CanKeepExistingCommand);
            EditSYNCIDCommand = new DelegateCommand(ExecuteEditSyncIDCommand, CanEditSyncIDCommand);
            SaveExternalLinksComand = new DelegateCommand(ExecuteSaveExtLinksCommand, CanSaveExtLinksCommand);
            AutoUIDMatchCommand = new DelegateCommand(ExecuteAutoUIDMatchCommand, CanAutoUIDMatchCommand);
            UpdateMatchedIDsCommand = new DelegateCommand(ExecuteUpdateMatchedIDsCommand, CanUpdateMatchedIDsCommand);
            UpdateVitalsCommand = new DelegateCommand(ExecuteUpdateVitalsCommand, CanUpdateVitalsCommand);
            LinkButtonCommand = new DelegateCommand(ExecuteLinkButtonCommand, CanLinkButtonCommand);
            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumns, CanChooseColumnsCommand);

            // Registering with this as the recipient routes status, conflict, backup result and
            // advanced-option messages to the handlers below while the registration lasts.
            Messenger.Default.Register<TransferStatusMessage>(this, UpdateTransferStatus);
            Messenger.Default.Register<TransferConflictMessage>(this, TransferConflictHandler);
            Messenger.Default.Register<BackupSvcResultMessage>(this, BackupOperationCompleted);
            Messenger.Default.Register<UpdateAdvanceOptionsMessage>(this, UpdateAdvancedOptions);
            Messenger.Default.Register<AdvancedOptionsMessage>(this, ShowAdvancedOptions);

            // The backup preference is read once, when the instance is built, so a later change to
            // the options does not reach this instance unless DoBackup is set again.
            DoBackup = _ConfigService.GetOptions().BackupPriorToImports;
        }

        /// <summary>
        /// Returns true only when the external service initialized. Both a failed Initialize and a
        /// thrown exception give false, and only the exception path also shows a dialog.
        /// </summary>
        public bool InitExternalDataService()
        {
            try
            {
                LogUtil.Log("DataTransferMgr.InitExternalDataService  Initializing external data service.", ELogPriority.Information);

                // A new service is built on every call and replaces any earlier one held in
                // _ExtDataService.
                _ExtDataService = new ExtDataService(_DialogService, _DataService, _ConfigService, _MediaService);

                // The current type, export-only flag and file name go in, and the service reports
                // back what it actually settled on through its getters.
                if (!_ExtDataService.Initialize(this, _otherType, null, ExportOnlyMode, _otherFilename))
                {
                    // Even on failure, the type and path are read back so the view model shows
                    // what the service resolved, but ExportOnlyMode is left unchanged on this
                    // path.
                    _otherType = _ExtDataService.GetExternalFileType();
                    OtherFilename = _ExtDataService.GetExternalFilePath();
                    LogUtil.Log(string.Format("DTM.InitExternalDataService: ExtDataService.Initialize failed. Type: {0}  File: {1}", _otherType, _otherFilename), ELogPriority.Information);
                    return false;
                }
                else
                {
                    // On success the export-only flag is taken from the service first, and then
                    // the type and path, so all three match the service's final state.
                    ExportOnlyMode = _ExtDataService.GetExportOnlyMode();
                    _otherType = _ExtDataService.GetExternalFileType();
                    OtherFilename = _ExtDataService.GetExternalFilePath();
                    LogUtil.Log(string.Format("DTM.InitExternalDataService: ExtDataService.Initialize completed. Export Only: {0}  Type: {1}  File: {2}", ExportOnlyMode.ToString(), _otherType, OtherFilename), ELogPriority.Information);
                }

                return true;
            }
            catch (Exception exp)
            {
                LogUtil.Log("DTM.InitExternalDataService. An error occurred while initializing the DataTransferMgr viewmodel.", ELogPriority.Information);
                LogUtil.LogException(exp);
                // The error dialog is shown over OwnerWindow, and the exception is not rethrown,
                // so the caller only sees the false return value.
                _DialogService.ShowExceptionMessage("An error occurred while initializing the transfer manager", "Contact Fenvalix Support.", exp, true, OwnerWindow);
                return false;
            }
        }
    }
}
