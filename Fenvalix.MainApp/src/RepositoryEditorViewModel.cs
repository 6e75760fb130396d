/*
 * Drives the editor panel for a single repository record. It loads or creates the record through
 * the data service and exposes it, with city, state and country lookup lists, for binding. Save,
 * cancel, report, export and URL launch run through DelegateCommands. It talks to the editor
 * window and media viewer over the default Messenger: string messages signal window load, data
 * update, closing and close confirmation, while typed messages carry media and data-loaded events.
 * Command availability depends on the shared _CommandInProgress and _MediaActivityInProgress
 * flags, so each change to them is followed by UpdateCommands. Splitter height and tab width are
 * read from application settings at construction and written back by SaveHgtSettings.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp.Properties;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Linq;

using _Models = Fenvalix.Models;

namespace Fenvalix.MainApp
{
    public class RepositoryEditorViewModel : FenvalixPanelViewModel, IURLLaunching
    {
        #region Fields

        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IMediaService _MediaService;
        /// <summary>
        /// Per-instance identifier used only in log lines, so that entries from separate editor
        /// instances can be told apart.
        /// </summary>
        private Guid _ReposEditVMGuid;
        /// <summary>
        /// Backing values for the layout properties. They are loaded from settings strings in the
        /// constructor and written back only by SaveHgtSettings.
        /// </summary>
        private GridLength _ReposEditViewHgt;
        private GridLength _ReposTabCtrlWidth;
        /// <summary>
        /// Id passed to OpenRepository. A value of 0 or less means a new record was created, and
        /// ExecuteSaveRepository uses that to set IsNew in its RecordChangeMessage.
        /// </summary>
        long _OriginalID;
        /// <summary>
        /// Re-entrancy guard shared by every Execute method. While it is set, the Can methods for
        /// save, cancel, report and export return false, but CanLaunchURL does not.
        /// </summary>
        private bool _CommandInProgress;
        /// <summary>
        /// Mirrors the last MediaActivityInProgressMessage. It blocks only the save and cancel
        /// commands.
        /// </summary>
        private bool _MediaActivityInProgress;
        #endregion

        #region Public Properties

        /// <summary>
        /// Typeface, TypeFontSize and DpiScale supply the font and pixels-per-dip that
        /// MeasureString passes to FormattedText, so set them before measuring.
        /// </summary>
        public Typeface Typeface
        {
            get;
            set;
        }

        public double TypeFontSize
        {
            get;
            set;
        }

        public double DpiScale
        {
            get;
            set;
        }

        public DelegateCommand SaveRepositoryCommand { get; set; }
        public DelegateCommand<bool> CancelRepositoryEditCommand { get; set; }

        public DelegateCommand<int> ExportRecordCommand { get; set; }

        public DelegateCommand RunReportCommand { get; set; }

        public DelegateCommand LaunchURLCommand { get; set; }

        public REPOSITORYVM RepositoryData { get; set; }
        public List<string> DropListCity { get; set; }
        public List<string> DropListState { get; set; }
        public List<string> DropListCountry { get; set; }

        /// <summary>
        /// Null when no record is loaded in the view model, otherwise the loaded record's
        /// REPOSITORYID.
        /// </summary>
        public long? CurrentRepositoryId
        {
            get
            {
                if (this.RepositoryData == null)
                    return null;
                return this.RepositoryData.REPOSITORYID;
            }
        }

        /// <summary>
        /// The setter also stores the mode as an int in Settings, so the AsLast startup option in
        /// Initialize can restore it. It raises no property change.
        /// </summary>
        public EMediaViewerUseModes CurrentMediaViewerUseMode
        {
            get
            {
                return _CurrentViewerUseMode;
            }
            set
            {
                this._CurrentViewerUseMode = value;
                Settings.Default.ViewerUseMode = (int)value;
            }
        }

        /// <summary>
        /// Set by the two layout setters and cleared by SaveHgtSettings, so it shows whether layout
        /// sizes changed since they were last written to settings.
        /// </summary>
        public bool DirtyHgtSettings { get; set; }
        /// <summary>
        /// SetupMediaViewer does nothing while this is below 0.5. Viewer setup therefore waits
        /// until a content height has been assigned.
        /// </summary>
        public double FullContentHgt { get; set; }

        public GridLength ReposEditViewHgt
        {
            get
            {
                return _ReposEditViewHgt;
            }
            set
            {
                _ReposEditViewHgt = value;
                DirtyHgtSettings = true;
                this.RaisePropertyChanged("ReposEditViewHgt");
            }
        }

        public GridLength ReposTabCtrlWidth
        {
            get
            {
                return _ReposTabCtrlWidth;
            }
            set
            {
                _ReposTabCtrlWidth = value;
                DirtyHgtSettings = true;
                this.RaisePropertyChanged("ReposTabCtrlWidth");
            }
        }

        /// <summary>
        /// Internal is the mode in effect until Initialize applies the configured startup option.
        /// </summary>
        private EMediaViewerUseModes _CurrentViewerUseMode = EMediaViewerUseModes.Internal;
        #endregion Public Properties

        #region Constructor
        public RepositoryEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService)
        {

            _ReposEditVMGuid = Guid.NewGuid();
            LogUtil.Log(String.Format("RepositoryEditorViewModel {0}: Starting Constructor.", _ReposEditVMGuid.ToString()), ELogPriority.Information);
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;

            // Layout sizes are stored in settings as strings and converted to GridLength here. The
            // backing fields are assigned directly so DirtyHgtSettings stays false at startup.
            _ReposEditViewHgt = XTools.ConvertSettingsStrToGL(Settings.Default.ReposEditViewHgt);
            _ReposTabCtrlWidth = XTools.ConvertSettingsStrToGL(Settings.Default.ReposTabCtrlWidth);

            // The String registration receives every string message sent on the default Messenger,
            // and MsgMonitor filters them by exact text.
            Messenger.Default.Register<String>(this, MsgMonitor);
            Messenger.Default.Register<ShowMediaItemMessage>(this, ShowMedia);
            Messenger.Default.Register<EditorDataLoadedMessage>(this, DataLoadedMonitor);
            Messenger.Default.Register<MediaActivityInProgressMessage>(this, MediaActionUpdate);

            SaveRepositoryCommand = new DelegateCommand(ExecuteSaveRepository, CanSaveRepository);
            CancelRepositoryEditCommand = new DelegateCommand<bool>(ExecuteCancelRepository, CanCancelRepository);
            ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecord, CanExportRecord);
            RunReportCommand = new DelegateCommand(ExecuteRepositoryReport, CanRepositoryReport);
            LaunchURLCommand = new DelegateCommand(ExecuteLaunchURL, CanLaunchURL);
        }//EO Constructor
        #endregion Constructor

        #region Command helpers

        /// <summary>
        /// Requires a loaded record with a non-empty home page URL. The in-progress flags are not
        /// consulted.
        /// </summary>
        private bool CanLaunchURL()
        {
            return ((RepositoryData != null) && (!string.IsNullOrEmpty(RepositoryData.HOMEPAGEURL)));
        }
        private void ExecuteLaunchURL()
        {
            _MediaService.DisplayFile(RepositoryData.HOMEPAGEURL, EMediaType.URL);
        }

        /// <summary>
        /// Returns the rendered width and height of candidate in device-independent units, using
        /// the current culture, left-to-right flow, and the Typeface, TypeFontSize and DpiScale
        /// properties.
        /// </summary>
        public Size MeasureString(string candidate)
        {
            var formattedText = new FormattedText(
                candidate,
                System.Globalization.CultureInfo.CurrentCulture,
                System.Windows.FlowDirection.LeftToRight,
                Typeface,
                TypeFontSize,
                System.Windows.Media.Brushes.Black,
                DpiScale);

            return new Size(formattedText.Width, formattedText.Height);
        }
        #endregion Command helpers

        #region Public Methods

        /// <summary>
        /// Resets the command guard and chooses the viewer mode from the configured startup option.
        /// MediaDisabled and Internal both give Internal, and AsLast restores the int last stored
        /// in settings. Any other value leaves the current mode unchanged.
        /// </summary>
        public void Initialize()
        {
            LogUtil.Log(String.Format("RepositoryEditorViewModel {0}: Initialize.", _ReposEditVMGuid.ToString()), ELogPriority.Information);
            _CommandInProgress = false;
            switch (_ConfigService.GetOptions().MediaViewerStartup)
            {
                case EMediaViewerStartup.MediaDisabled:
                    CurrentMediaViewerUseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerStartup.Internal:
                    CurrentMediaViewerUseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerStartup.AsLast:
                    // The stored int is cast straight back to the enum, so it must hold a value
                    // that CurrentMediaViewerUseMode's setter previously wrote.
                    CurrentMediaViewerUseMode = (EMediaViewerUseModes)Settings.Default.ViewerUseMode;
                    break;
                default:
                    break;
            }
        }//EO Initialize


        /// <summary>
        /// Reacts only to data-loaded messages for the repository editor context and rebuilds the
        /// viewer state for the new data.
        /// </summary>
        private void DataLoadedMonitor(EditorDataLoadedMessage obj)
        {
            if ((obj.EditorContext == EEditorContext.Repository) && (obj.EditorContext == EEditorContext.Repository))
            {
                SetupMediaViewer();
            }
        }

        /// <summary>
        /// Answers show-media requests addressed to the repository owner. In Internal mode it
        /// reports ViewerIdle, otherwise ViewerBusy. Because this instance is registered for the
        /// same message type, it also receives the ShowMediaItemMessage that SetupMediaViewer
        /// sends.
        /// </summary>
        private void ShowMedia(ShowMediaItemMessage obj)
        {
            if (obj.OwnerType == EMediaOwnerType.REPOSITORY)
            {
                if (this._CurrentViewerUseMode == EMediaViewerUseModes.Internal)
                {
                    Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage() { EditorType = EMediaOwnerType.REPOSITORY, ViewerAction = EViewerActions.ViewerIdle });
                }
                else
                {
                    Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage() { EditorType = EMediaOwnerType.REPOSITORY, ViewerAction = EViewerActions.ViewerBusy });
                }
            }
        }

        /// <summary>
        /// Handles the window lifecycle protocol. A window load refreshes commands and the viewer,
        /// and a data update refreshes commands only. Closing stores the layout and clears the data
        /// service's current record. Confirming a close asks CanCloseEditor and, on true, replies
        /// with the saved or unsaved close message; on false nothing is sent, so the window is not
        /// told to close.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "REPOSITORY WINDOW LOADED")
            {
                UpdateCommands();
                SetupMediaViewer();
            }
            else if (msg == "REPOSITORY DATA UPDATE")
            {
                UpdateCommands();
            }
            else if (msg == "REPOSITORY CLOSING")
            {
                SaveHgtSettings();
                _DataService.ClearCurrentRepository();
            }
            else if (msg == "CONFIRMING REPOSITORY CLOSING")
            {
                bool savedChanges = false;
                if (CanCloseEditor(out savedChanges))
                {
                    if (savedChanges)
                        Messenger.Default.Send<string>("CLOSE SAVED REPOS WINDOW");
                    else
                        Messenger.Default.Send<string>("CLOSE REPOS WINDOW");
                    SaveHgtSettings();
                }
            }
        }


        /// <summary>
        /// Announces the viewer mode first, then looks among ReposMediaLinks for media whose
        /// MEDIAID equals DISPLAYONEDIT. For example, with DISPLAYONEDIT = 12 and a link to media
        /// 12, a ShowMediaItemMessage for that link is sent. With no match, a null or zero value,
        /// or no current record, HideViewer is sent instead.
        /// </summary>
        public void SetupMediaViewer()
        {
            if (this.FullContentHgt < 0.5)
                return;
            Messenger.Default.Send<ViewerUseModeMessage>(new ViewerUseModeMessage() { OwnerType = EMediaOwnerType.REPOSITORY, ViewerUseMode = CurrentMediaViewerUseMode });
            REPOSITORYVM repos = _DataService.GetCurrentRepository();
            if (repos != null)
            {
                if (repos.DISPLAYONEDIT.HasValue && (repos.DISPLAYONEDIT.Value > 0))
                {
                    bool displayed = false;
                    // The loop does not stop at the first match, so every link whose media has
                    // that id gets its own show message.
                    foreach (var mlink in repos.ReposMediaLinks)
                    {
                        if (mlink.Media.MEDIAID == repos.DISPLAYONEDIT.Value)
                        {
                            ShowMediaItemMessage showMsg = new ShowMediaItemMessage()
                            {
                                OwnerType = EMediaOwnerType.REPOSITORY,
                                MediaItemVM = mlink
                            };
                            Messenger.Default.Send<ShowMediaItemMessage>(showMsg);
                            displayed = true;
                        }
                    }
                    if (!displayed)
                        Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage() { EditorType = EMediaOwnerType.REPOSITORY, ViewerAction = EViewerActions.HideViewer });
                }
                else
                    Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage() { EditorType = EMediaOwnerType.REPOSITORY, ViewerAction = EViewerActions.HideViewer });
            }
            else
                Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage() { EditorType = EMediaOwnerType.REPOSITORY, ViewerAction = EViewerActions.HideViewer });
        }//EO SetupMediaViewer


        /// <summary>
        /// Stores the media flag, then re-queries commands so save and cancel are enabled or
        /// disabled right away.
        /// </summary>
        private void MediaActionUpdate(MediaActivityInProgressMessage obj)
        {
            _MediaActivityInProgress = obj.CriticalActionInProgress;
            UpdateCommands();
        }

        /// <summary>
        /// Calls RaiseCanExecuteChanged on all five commands so bound controls re-query their Can
        /// methods. It must be called after any change to the flags or to the current record.
        /// </summary>
        public void UpdateCommands()
        {
            this.SaveRepositoryCommand.RaiseCanExecuteChanged();
            this.CancelRepositoryEditCommand.RaiseCanExecuteChanged();
            this.ExportRecordCommand.RaiseCanExecuteChanged();
            this.RunReportCommand.RaiseCanExecuteChanged();
            this.LaunchURLCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// An id above 0 loads that record; 0 or a negative value creates a new one. The id is kept
        /// in _OriginalID for the later IsNew decision. Lookup lists are filled after the record is
        /// published and commands are refreshed.
        /// </summary>
        public void OpenRepository(long repositoryID = 0)
        {
            _OriginalID = repositoryID;
            LogUtil.Log(String.Format("Opening Repository  ID: {0}", repositoryID.ToString()), ELogPriority.Information);
            if (repositoryID > 0)
            {
                RepositoryData = _DataService.LoadCurrentRepository(repositoryID);
            }
            else
            {
                RepositoryData = _DataService.CreateNewRepository();
            }
            this.RaisePropertyChanged("RepositoryData");
            UpdateCommands();

            DropListCity = _DataService.PlacePartLookupList(Constants.PLACE_INFOTYPE_CITY);
            this.RaisePropertiesChanged("DropListCity");
            DropListState = _DataService.PlacePartLookupList(Constants.PLACE_INFOTYPE_1STADMIN);
            this.RaisePropertiesChanged("DropListState");
            DropListCountry = _DataService.PlacePartLookupList(Constants.PLACE_INFOTYPE_COUNTRY);
            this.RaisePropertiesChanged("DropListCountry");

            LogUtil.Log(String.Format("Opening Repository File...  Completed"), ELogPriority.Information);
        }//EO OpenRepository

        /// <summary>
        /// Stores the layout first, then decides whether the editor may close. The prompt is
        /// skipped when the data service has no current record or an unstable shutdown is in
        /// progress. If the record changed and the user answers No, it returns true with
        /// savedChanges false. If the user answers Yes and the record is valid, it saves and
        /// returns true with savedChanges true. If the record is invalid, it shows an error and
        /// returns false.
        /// </summary>
        public bool CanCloseEditor(out bool savedChanges)
        {
            SaveHgtSettings();
            savedChanges = false;
            if ((_DataService.GetCurrentRepository() != null) && !ShutdownService.UnstableShutdownInProgress)
            {
                if (this.RepositoryData.IsChanged)
                {
                    if (_DialogService.ShowYesNoMessage("Do you want to save your changes to this repository record?", "Exiting Repository Editor", MessageBoxButtonDefault.No))
                    {
                        if (CanSaveRepository())
                        {
                            // Sends the same pre-save notice as ExecuteSaveRepository, so
                            // listeners can react before the data service saves.
                            Messenger.Default.Send<string>("SAVING CURRENT REPOSITORY");
                            _DataService.SaveCurrentRepository();
                            savedChanges = true;
                            UpdateCommands();
                        }
                        else
                        {
                            _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                            return false;
                        }
                    }
                }
            }

            return true;
        }
        #endregion Public Methods

        #region Save Repository Command
        /// <summary>
        /// Runs under the shared guard, with commands refreshed so the UI disables them during the
        /// save. Any exception is logged and shown in a dialog; because it is caught, the guard is
        /// still cleared at the end.
        /// </summary>
        private void ExecuteSaveRepository()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                LogUtil.Log(String.Format("RepositoryEditorViewModel {0}: Saving Repository.", _ReposEditVMGuid.ToString()), ELogPriority.Information);

                Messenger.Default.Send<string>("SAVING CURRENT REPOSITORY");
                // Taken before saving, so the close message reflects whether there were edits at
                // the moment the user saved.
                bool changed = _DataService.CurrentRepositoryIsChanged();

                _DataService.SaveCurrentRepository();

                // Read after SaveCurrentRepository, so it is whatever id the data service's
                // current record holds once the save has run.
                long updatedID = _DataService.GetCurrentRepository().REPOSITORYID;

                if (changed)
                {
                    Messenger.Default.Send<string>("CLOSE SAVED REPOS WINDOW");
                }
                else
                {
                    Messenger.Default.Send<string>("CLOSE REPOS WINDOW");
                }
                // IsNew comes from the id given to OpenRepository. For example, opening with 0 and
                // saving gives IsNew true for the id read above.
                Messenger.Default.Send<RecordChangeMessage>(new RecordChangeMessage() { ID = updatedID, IsNew = (_OriginalID <= 0), ScreenType = EClzScreenTypes.Repositories });

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while saving the document. ", "Contact Fenvalix support for assistance.", ex, true);
            }

            // Reached on both success and a caught exception, so the editor is never left with its
            // commands locked.
            _CommandInProgress = false;
            UpdateCommands();

        }//EO ExecuteSaveRepository

        /// <summary>
        /// Save is refused while media activity is in progress, when there is no current record,
        /// when that record reports errors, or while another command runs.
        /// </summary>
        private bool CanSaveRepository()
        {
            if (_MediaActivityInProgress)
                return false;
            if ((_DataService.GetCurrentRepository() == null) || _DataService.GetCurrentRepository().HasErrors || (_CommandInProgress))
                return false;
            return true;
        }//CanSaveRepository
        #endregion Save Repository Command

        #region Cancel Repository
        /// <summary>
        /// When verify is true and the data changed, the user is asked to confirm; declining
        /// releases the guard and returns. Because a single &amp; is used,
        /// CurrentRepositoryIsChanged is called even when verify is false. Otherwise view-model and
        /// data-service state are cleared and the window is told to close.
        /// </summary>
        private void ExecuteCancelRepository(bool verify)
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            if ((_DataService.CurrentRepositoryIsChanged() & verify) && (!_DialogService.ShowYesNoMessage("Are you sure you want to cancel changes to this Repository Record?", "Cancel Requested", MessageBoxButtonDefault.No, Application.Current.MainWindow)))
            {
                _CommandInProgress = false;
                UpdateCommands();
                return;
            }

            try
            {
                LogUtil.Log(String.Format("RepositoryEditorViewModel {0}: Cancel Repository.", _ReposEditVMGuid.ToString()), ELogPriority.Information);
                Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Repository editing cancelled by user." });
                this.RepositoryData = null;
                DropListCity = null;
                DropListState = null;
                DropListCountry = null;
                _DataService.ClearCurrentRepository();
                Messenger.Default.Send<string>("CLOSE REPOS WINDOW");
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while closing the Repository Editor. ", "Contact Fenvalix support for assistance.", ex, true);
            }

            _CommandInProgress = false;
            UpdateCommands();

        }//EO ExecuteCancelRepository

        /// <summary>
        /// The verify argument does not affect availability; only the flags and the presence of a
        /// current record do.
        /// </summary>
        private bool CanCancelRepository(bool verify)
        {
            if (_CommandInProgress || _MediaActivityInProgress)
                return false;
            if (_DataService.GetCurrentRepository() == null)
                return false;
            return true;
        }//CanCancelRepository

        #endregion Cancel Repository

        #region Report and export record commands
        /// <summary>
        /// Builds a single-record report request for the current record only. If no record is
        /// loaded, it releases the guard and returns without sending anything.
        /// </summary>
        private void ExecuteRepositoryReport()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                List<long> selects = new List<long>();
                if (CurrentRepositoryId != null)
                    selects.Add((long)CurrentRepositoryId);
                else
                {
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;
                }

                // Requests a record-type report from the repository template group. Filtering,
                // cached mode and user selection are all turned off, so only the passed id is
                // reported.
                Messenger.Default.Send<RunReportMessage>(new RunReportMessage() { ForceAllRecords = false, RecordSelections = selects.ToArray(), ReportID = null, EnableSelections = false, ReportType = EReportTypes.Record, ReportTemplateGroup = Constants.REPOS_REPORTS_GROUP, SpecialTemplateGroup = 0, ApplyFilter = false, UseCachedMode = false });
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while running repository report. ", "Contact Fenvalix support for assistance.", ex, true);
            }

            _CommandInProgress = false;
            UpdateCommands();

        }//EO ExecuteRepositoryReport

        /// <summary>
        /// Checks only the guard and does not require a loaded record; ExecuteRepositoryReport
        /// handles the missing id itself.
        /// </summary>
        private bool CanRepositoryReport()
        {
            if (_CommandInProgress)
                return false;
            return true;
        }
        /// <summary>
        /// The int parameter is not used. The request always asks for an Excel export of the
        /// current record, named by its REPOSITORYNAME, with printing and PDF turned off.
        /// </summary>
        private void ExecuteExportRecord(int param)
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                Messenger.Default.Send<PrintRecordMessage>(new PrintRecordMessage() { EditorContext = EEditorContext.Repository, ItemName = this._DataService.GetCurrentRepository().REPOSITORYNAME, PrintRecord = false, ExportToExcel = true, ExportToPdf = false });
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while exporting record. ", "Contact Fenvalix support for assistance.", ex, true);
            }

            _CommandInProgress = false;
            UpdateCommands();

        }//EO ExecuteExportRecord

        /// <summary>
        /// The parameter is ignored; export needs only an idle guard and a current record in the
        /// data service.
        /// </summary>
        private bool CanExportRecord(int param)
        {
            if (_CommandInProgress)
                return false;
            if (_DataService.GetCurrentRepository() == null)
                return false;
            return true;
        }

        #endregion Report and export record commands

        /// <summary>
        /// Converts both layout sizes to strings in Settings.Default and clears DirtyHgtSettings.
        /// It runs on closing, on a confirmed close and inside CanCloseEditor, so on a confirmed
        /// close it runs more than once.
        /// </summary>
        public void SaveHgtSettings()
        {
            Settings.Default.ReposEditViewHgt = XTools.ConvertGLToSettingsStr(_ReposEditViewHgt);
            Settings.Default.ReposTabCtrlWidth = XTools.ConvertGLToSettingsStr(_ReposTabCtrlWidth);
            DirtyHgtSettings = false;
        }

        /// <summary>
        /// Drops the record, the lookup lists and all command references. UpdateCommands and the
        /// bound commands cannot be used after this call.
        /// </summary>
        public void Cleanup()
        {
            RepositoryData = null;
            DropListCity = null;
            DropListState = null;
            DropListCountry = null;

            //disposal...
            SaveRepositoryCommand = null;
            CancelRepositoryEditCommand = null;
            ExportRecordCommand = null;
            RunReportCommand = null;
            LaunchURLCommand = null;
        }
    }//EO RepositoryEditorViewModel
}//EO namespace
