/*
 * Drives the main window: it holds the title, status, tab, progress and overlay state the window
 * binds to, and answers messenger messages from the rest of the program. Startup runs the
 * constructor, then Setup (overlay stack, remaining handlers, licence check), then
 * SetupDataContext (database open), and the "DISPLAY STARTUP PANEL" message then picks the first
 * screen and the researcher. RecordEditRequested pushes reusable editor layers on
 * _OverlayScreenStack, and RemoveOverlay pops them and clears the matching current record. Closing
 * goes through OnWindowClosing and RequestShutdownProcess, and BackupOperationCompleted requests
 * shutdown again after a backup on exit.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Text;
using System.Windows.Controls;
using DevExpress.Mvvm.Native;
using DevExpress.XtraReports.UI;
using DevExpress.XtraPrinting.Caching;
using Fenvalix.Models;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using Fenvalix.ReportService;
using Fenvalix.MainApp.TemplateEditor;
using System.Configuration;
using System.Windows.Threading;
using Fenvalix.AccessSupport;
using DevExpress.Mvvm;
using DevExpress.Utils;

using Fenvalix.DataAccess;
using RESEARCHER = Fenvalix.Models.RESEARCHER;

namespace Fenvalix.MainApp
    {
        /// <summary>
        /// Inherits DevExpress ViewModelBase. Properties that use SetValue raise change
        /// notification only when the stored value actually changes. Those with hand-written
        /// setters, such as IsBusy and the progress bar values, raise it on every assignment, even
        /// when the value is the same.
        /// </summary>
        public class MainViewModel : DevExpress.Mvvm.ViewModelBase
        {
            /// <summary>
            /// Stays null until Setup builds it. InitializeCurrentResearcher calls CanExecute and
            /// Execute on it for a legacy user name, so it must run only after Setup. Executing it
            /// looks up the researcher named in CurrentUserName and makes that one current.
            /// </summary>
            public DelegateCommand UserNameEntryCommand { get; set; }

            #region Private Members

            /// <summary>
            /// Services handed in by the constructor and never replaced afterwards. In design mode
            /// the constructor returns before they are set, so every member that uses them assumes
            /// a running program.
            /// </summary>
            private readonly IDataService _DataService;
            private readonly IFenvalixDialogService _DialogService;
            private readonly IConfigService _ConfigService;
            private readonly IBackupService _BackupService;
            private readonly ILicenseService _LicenseService;
            private readonly IReportService _ReportService;

            /// <summary>
            /// Title pieces. SetupDataContext fills _versionTitle, and BuildCurrentStatus joins it
            /// with _statusDbTitle to form the status bar text. _primaryExternalTitle backs the
            /// primary external file line.
            /// </summary>
            private string _statusTitle = "";
            private string _versionTitle = "";
            private string _primaryExternalTitle = "";
            /// <summary>
            /// Both screens start hidden. SetInitialTabIndex shows the main screen once the first
            /// tab is picked. Opening an editor swaps the two, making the overlay visible and the
            /// main screen hidden, until RemoveOverlay empties the stack.
            /// </summary>
            private Visibility _MainScreenVisibility = Visibility.Hidden;
            private Visibility _OverlayScreenVisibility = Visibility.Hidden;
            /// <summary>
            /// Backing field for SelectedTabIndex. SetupDataContext writes 0 and SetInitialTabIndex
            /// writes -1 straight into it, bypassing the setter, so no screen-change message goes
            /// out for those writes.
            /// </summary>
            private int _SelectedMainTabIndex;

            //Database
            private string _dbTitle;
            /// <summary>
            /// Status-bar form of the database name: the full path of the open database, or the
            /// no-file text. DatabaseTitle holds only the file name. This field stays null until
            /// the first DbPathChange message.
            /// </summary>
            private string _statusDbTitle;

            //Media File Explorer
            private bool _MediaFileExplorerIsOpen;

            //Progress Bar
            private bool _progressBarVis;
            /// <summary>
            /// Progress value for the main window bar, driven by BusyIndicatorStatusMessage. This
            /// class never changes the maximum below from its default of 100.
            /// </summary>
            private double _progressBarVal;
            private double _progressBarMax = 100;

            //Menu Strip
            private string _filterStatusToolTip = "";

            /// <summary>
            /// Default tooltip text for the help button. HelpTooltip can replace it.
            /// </summary>
            private string _helpToolTip = "Fenvalix Help";

            //Overlay Screens
            private OverlayScreenLayer DocumentEditorOverlay;
            /// <summary>
            /// One cached layer per editor kind. Each is created on the first request for that kind
            /// and then reused with a new RecordID, so each editor view is built once. The catch in
            /// RecordEditRequested sets the field back to null, which makes the next request build
            /// a fresh view.
            /// </summary>
            private OverlayScreenLayer SubjectEditorOverlay;
            private OverlayScreenLayer RepositoryEditorOverlay;
            private OverlayScreenLayer SourceEditorOverlay;
            private OverlayScreenLayer ProjectEditorOverlay;
            private OverlayScreenLayer ResearchObjEditorOverlay;
            private OverlayScreenLayer ResearchTaskEditorOverlay;
            private OverlayScreenLayer ReportDesignerOverlay;
            /// <summary>
            /// Open editors, with the topmost one visible. Created in Setup. FilterStatusVisibility
            /// and RemoveOverlay read its Count directly, so Setup must run before the window reads
            /// the filter indicator or an overlay is removed.
            /// </summary>
            private Stack<OverlayScreenLayer> _OverlayScreenStack;

            //Toolbar Strip
            private EListControlTypes _CurrentListType;
            /// <summary>
            /// Toolbar strings. _historyStr and _titleToolTip are outputs of UpdateTitleStrings and
            /// are read right after each call, so they describe the stack as it was at the last
            /// rebuild.
            /// </summary>
            private string _leftTitleText = "";
            private string _titleToolTip = "";
            private string _historyStr = "";

            /// <summary>
            /// The upgrade alert window shown between the "DB Upgrade has started" and "DB Upgrade
            /// has completed" string messages. It is null when no alert is shown.
            /// </summary>
            private DBUpgradeAlert DBUpdWindow;

            /// <summary>
            /// Starts true and turns false only when Setup's licence check fails. Setup returns it
            /// to its caller, and RequestShutdownProcess then lets the window close with no backup
            /// and no prompts.
            /// </summary>
            private bool _programSetupOK = true;

            //Tabs
            private bool _planningTabEnabled;
            /// <summary>
            /// Tab enable flags. EnableMainTabs sets them all to one value, except the templates
            /// tab flag, which it leaves unchanged.
            /// </summary>
            private bool _reposTabEnabled;
            private bool _sourcesTabEnabled;
            private bool _informationTabEnabled;
            private bool _subjectsTabEnabled;
            private bool _reportsTabEnabled;
            private bool _templatesTabEnabled;
            private bool _analysisTabEnabled;
            /// <summary>
            /// Raw filter flag from the last FilterStatusMessage. The FilterStatusVisibility getter
            /// combines it with the overlay and tab state, so the indicator can hide while this
            /// flag stays true.
            /// </summary>
            private bool _filterStatusVisibility;

            /// <summary>
            /// Set before the first backup attempt on exit. The wait-for-backup handler therefore
            /// tries the backup at most once per session, even when shutdown is requested again
            /// afterwards.
            /// </summary>
            private bool _backupOnShudownAttempted;

            //Processes
            private bool _reportDesignerLoaded;

            //Remote Requests
            private bool _recordEditorRequestInProgress;

            /// <summary>
            /// Remembers a confirmed close, so ShutdownActionMessageMonitor does not ask again when
            /// the close is retried, for example after a backup finishes.
            /// </summary>
            private bool _closeConfirmed;

            //Selection
            private int _LastLinkOptionID;
            /// <summary>
            /// Last link-search criteria. SaveLastLinkSettings stores them and
            /// LastLinkRequestMonitor hands a copy back, so a search can start from the previous
            /// choice. They begin as the person subject type, ids of 0 and empty text.
            /// </summary>
            private int _LastLinkConditionID;
            private ESubjectType _LastLinkSubjectType = ESubjectType.Person;
            private string _LastLinkSearchText = string.Empty;

            //Primary Researcher
            private bool _UserNameSet = false;
            /// <summary>
            /// Non-null only while a report preview is open. RunReportRequest refuses a second
            /// report while it is set, and clears it after the modal preview closes.
            /// </summary>
            private ReportPreviewView reportPreview;

            /// <summary>
            /// Drive list cached by LogCurrentDiskInfo. It is refreshed at most once per call, when
            /// the database drive is not found in it.
            /// </summary>
            private DriveInfo[] _AllDrives;
         #endregion


         #region PUBLIC PROPERTIES
         private bool _IsBusy;
         /// <summary>
         /// Raises change notification on every set, even when the value is unchanged.
         /// </summary>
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
            /// Driven by UpdateProgressBarStatus from BusyIndicatorStatusMessage.
            /// </summary>
            public bool ProgressBarVis
            {
               get { return _progressBarVis; }
               set
               {
                  _progressBarVis = value;
                  RaisePropertyChanged("ProgressBarVis");
               }
            }

            public double ProgressBarVal
            {
               get { return _progressBarVal; }
               set
               {
                  _progressBarVal = value;
                  RaisePropertyChanged("ProgressBarVal");
               }
            }

            public double ProgressBarMax
            {
               get { return _progressBarMax; }
               set
               {
                  _progressBarMax = value;
                  RaisePropertyChanged("ProgressBarMax");
               }
            }

            /// <summary>
            /// Read from the options on each access, so a changed zoom setting takes effect at the
            /// next export dialog without any notification. RecordExportRequested multiplies stored
            /// sizes by it when opening the dialog and divides by it when saving them.
            /// </summary>
            public double ZoomScaling
            {
                get { return _ConfigService.GetOptions().ZoomScalingFactor; }
            }

            private string _busyIndicatorHeader;
            /// <summary>
            /// Header for the busy indicator. The constructor sets it to the loading text.
            /// </summary>
            public string BusyIndicatorHeader
            {
                get { return _busyIndicatorHeader; }
                set
                {
                    _busyIndicatorHeader = value;
                    RaisePropertyChanged("BusyIndicatorHeader");
                }
            }

            /// <summary>
            /// When true, WaitForBackupActionMessageMonitor answers false and no backup is
            /// attempted on exit. Setup resets it to false.
            /// </summary>
            public bool IsShuttingDownForUpdate
            {
                get;
                set;
            }

            public string HelpTooltip
            {
                get { return _helpToolTip; }
                set { SetValue(ref _helpToolTip, value); }
            }

            /// <summary>
            /// Left part of the title bar. DbPathChange and CheckTitleWidth build it from
            /// DatabaseTitle.
            /// </summary>
            public string LeftTitleText
            {
                get { return _leftTitleText; }
                set { SetValue(ref _leftTitleText, value); }
            }

            public bool PlanningTabEnabled
            {
                get{ return _planningTabEnabled; }
                set { SetValue(ref _planningTabEnabled, value); }
            }

            public bool ReposTabEnabled
            {
                get { return _reposTabEnabled; }
                set { SetValue(ref _reposTabEnabled, value); }
            }

            public bool SourcesTabEnabled
            {
                get { return _sourcesTabEnabled; }
                set { SetValue(ref _sourcesTabEnabled, value); }
            }

            public bool InformationTabEnabled
            {
                get { return _informationTabEnabled; }
                set { SetValue(ref _informationTabEnabled, value); }
            }

            public bool SubjectsTabEnabled
            {
                get { return _subjectsTabEnabled; }
                set { SetValue(ref _subjectsTabEnabled, value); }
            }

            public bool ReportsTabEnabled
            {
                get { return _reportsTabEnabled; }
                set { SetValue(ref _reportsTabEnabled, value); }
            }

            public bool TemplatesTabEnabled
            {
                get { return _templatesTabEnabled; }
                set { SetValue(ref _templatesTabEnabled, value); }
            }

            public bool AnalysisTabEnabled
            {
                get { return _analysisTabEnabled; }
                set { SetValue(ref _analysisTabEnabled, value); }
            }

            public bool FilterStatusVisibility
            {
                // The filter indicator shows only when a filter is set, no overlay is open, and a
                // list screen (index 1 to 5) is selected.
                get { return _filterStatusVisibility && _OverlayScreenStack.Count == 0 && _SelectedMainTabIndex > 0 && _SelectedMainTabIndex < 6; }
                set { SetValue(ref _filterStatusVisibility, value); }
            }

            /// <summary>
            /// Tooltip text from the last FilterStatusMessage.
            /// </summary>
            public string FilterStatusToolTip
            {
               get { return _filterStatusToolTip; }
               set{ SetValue(ref _filterStatusToolTip, value); }
            }

            /// <summary>
            /// Read from the options each time. Nothing caches it.
            /// </summary>
            public bool DoUpdateCheck
            {
                get
                {
                    return _ConfigService.GetOptions().RunAutoUpdateOnStartup;
                }
            }

            public Visibility MainScreenVisibility
            {
               get { return _MainScreenVisibility; }
               set
               {
                   SetValue(ref _MainScreenVisibility, value);
               }
            }

            public Visibility OverlayScreenVisibility
            {
               get { return _OverlayScreenVisibility; }
               set
               {
                   SetValue(ref _OverlayScreenVisibility, value);
               }
            }

            /// <summary>
            /// Plain auto-properties: setting them in code raises no change notification.
            /// </summary>
            public double Width { get; set; }

            public double Height { get; set; }

            /// <summary>
            /// Index range is 0..8; any other value is logged and ignored. When no database is
            /// open, or during the first display, the screen is forced to 0 (the start screen) and
            /// the requested value is dropped.
            /// </summary>
            public int SelectedTabIndex
            {
               get { return _SelectedMainTabIndex; }
               set
               {
                  if (value < 0 || value > 8)
                  {
                     LogUtil.Log(string.Format("Attempt to set main tab index out of range: {0}", value.ToString()), ELogPriority.Information);
                     return;
                  }

                  // The screen-change message goes out only when leaving a non-zero screen. If the
                  // index is already 0 nothing is sent, which prevents repeated messages.
                  if (_DataService.FenvalixDBReady() == false || FenvalixMain.InitialDisplay)
                     {
                        if (_SelectedMainTabIndex != 0)
                        {
                            ScreenChangeMessage msgObj = new ScreenChangeMessage();
                            msgObj.OldValue = (EClzScreenTypes)_SelectedMainTabIndex;
                            // NewValue carries the requested screen even though the index is
                            // stored as 0 below.
                            msgObj.NewValue = (EClzScreenTypes)value;
                            msgObj.OldListType = _CurrentListType;
                            LogUtil.Log(string.Format("SCREEN CHANGE to {0} due to no open database", msgObj.NewValue.ToString()), ELogPriority.Information);
                            // An empty database path means no file has ever been chosen, so help
                            // is shown on the start screen.
                            if (string.IsNullOrEmpty(_DataService.GetDbPath()))
                                msgObj.ShowHelp = true;
                            MessengerExtensions.Send(Messenger.Default, msgObj);
                            SetValue(ref _SelectedMainTabIndex, 0);
                        }
                     return;
                  }
                  // Setting the current index again does nothing: no message, no log entry and no
                  // notification.
                  if (value != _SelectedMainTabIndex)
                  {
                    ScreenChangeMessage msgObj = new ScreenChangeMessage();
                    msgObj.OldValue = (EClzScreenTypes)_SelectedMainTabIndex;
                    msgObj.NewValue = (EClzScreenTypes)value;
                    msgObj.OldListType = _CurrentListType;
                    LogUtil.Log(string.Format("SCREEN CHANGE to {0} from {1}; List type: {2}", msgObj.NewValue.ToString(), msgObj.OldValue.ToString(), msgObj.OldListType.ToString()), ELogPriority.Information);
                    // Listeners get the message while _SelectedMainTabIndex still holds the old
                    // index. It is updated only after they have been told.
                    MessengerExtensions.Send(Messenger.Default, msgObj);
                    SetValue(ref _SelectedMainTabIndex, value);
                    // The FilterStatusVisibility getter depends on the tab index, so its
                    // notification is raised here even though its own field did not change.
                    RaisePropertyChanged("FilterStatusVisibility");
                    LogUtil.Log("SCREEN CHANGE completed.", ELogPriority.Information);
                  }
               }
            }

            //Database 
            public string DatabaseTitle
            {
               // Set by DbPathChange to the file name or the no-file text.
               get { return _dbTitle; }
               set { SetValue(ref _dbTitle, value); }
            }

            public string StatusTitle
            {
               get { return _statusTitle; }
               set { SetValue(ref _statusTitle, value); }
            }

            public string PrimaryExternalTitle
            {
               get { return _primaryExternalTitle; }
               set { SetValue(ref _primaryExternalTitle, value); }
            }

            private string _CurrentUserName;
            /// <summary>
            /// Name typed or picked in the researcher dialog. UserNameEntryCommand can run only
            /// while this is non-empty, and it looks up the researcher by this exact text.
            /// </summary>
            public string CurrentUserName
            {
                get { return _CurrentUserName; }
                set
                {
                      SetValue(ref _CurrentUserName, value);
                      
                }
            }

            private List<RESEARCHER> _researchers;
            /// <summary>
            /// Researcher list shown by the picker. The setter raises no change notification, so
            /// callers assign it before the dialog is shown.
            /// </summary>
            public List<RESEARCHER> UserNameCollection
            {
                get { return _researchers; }
                set
                {
                    _researchers = value;
                }
            }

            #endregion


         #region CONSTRUCTOR
         /// <summary>
         /// Prepares ViewModel for use.  Called from OnLoad event function.
         /// </summary>
         public MainViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IBackupService backupService, ILicenseService licenseService, IReportService reportService)
            {
               // In the designer the constructor stops here, so the services stay null and no
               // messenger handler is registered.
               if (DesignerProperties.GetIsInDesignMode(new DependencyObject()))
                  return;
               LogUtil.Log("MainViewModel: Starting Constructor.", ELogPriority.Information);

               _DataService = dataService;
               _DialogService = dialogService;
               _ConfigService = configService;
               _BackupService = backupService;
               _LicenseService = licenseService;
               _ReportService = reportService;

               // Handlers registered at construction; Setup registers the rest later. Token-keyed
               // registrations receive only messages sent with the same token string. For the
               // Action registrations, the sender passes a callback that this class calls with its
               // answer.
               Messenger.Default.Register<LastLinkSearchSettings>(this, SaveLastLinkSettings);

               Messenger.Default.Register<RemoveTopOverlayMessage>(this, RemoveOverlayMonitor);
               Messenger.Default.Register<Action<LastLinkSearchSettings>>(this, "REQUEST FOR LAST LINK SETTINGS", LastLinkRequestMonitor);

               Messenger.Default.Register<DisplayMediaUseViewMessage>(this, DisplayMediaUseView);
               Messenger.Default.Register<Action < bool >>(this, "EDITOR ACTIVE CHECK", EditorActiveCheck);

               Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
               Messenger.Default.Register<BusyIndicatorStatusMessage>(this, UpdateProgressBarStatus);

               // Initial busy state for the main window: not busy, with the loading header ready
               // for the next busy period.
               IsBusy = false;
               BusyIndicatorHeader = "Loading...";
            }

         #endregion

         #region MAIN WINDOW

         /// <summary>
         /// Handles only messages marked for the main window. The bar shows when IsBusy and
         /// ShowProgress are both true. Its value changes only when UpdateProgress is also set, so
         /// a message can show the bar and keep its last value. Any other main-window message hides
         /// the bar.
         /// </summary>
         private void UpdateProgressBarStatus(BusyIndicatorStatusMessage obj)
         {
            if (obj.ForMainWindow)
            {
               if (obj.IsBusy && obj.ShowProgress)
               {
                  ProgressBarVis = true;
                  if (obj.UpdateProgress)
                     ProgressBarVal = obj.Progress;
               }
               else
                  ProgressBarVis = false;
            }
         }

         /// <summary>
         /// Finds the current researcher when a database is open: first from the stored id, then by
         /// the stored name if the id's record is missing (-1) or its name differs
         /// (case-insensitive). The startup option then decides whether to ask the user. Any change
         /// is written back to the configuration.
         /// </summary>
         public void InitializeCurrentResearcher()
         {
            if (_DataService.FenvalixDBReady() == true)
            { 
               // Clears the wait cursor that Setup set, since the researcher dialog may follow.
               Mouse.OverrideCursor = null;
               if (_ConfigService.GetOptions().LastUserID > 0)
               {
                  _DataService.SetCurrentResearcherID(_ConfigService.GetOptions().LastUserID);
                  if (!string.IsNullOrEmpty(_ConfigService.GetOptions().LastUser))
                  {
                     // Example: stored id 7 and name "Ann". If record 7 is named "ann ", the
                     // trimmed, case-insensitive names match and id 7 stays. If record 7 is named
                     // "Bob" or is missing, the researcher named "Ann" is looked up and made
                     // current.
                     if (_DataService.GetCurrentResearcher().RESEARCHERID == -1 || String.Compare(_DataService.GetCurrentResearcher().NAME.Trim(), _ConfigService.GetOptions().LastUser.Trim(), true) != 0)
                        _DataService.SetCurrentResearcherID(_DataService.GetResearcherByName(_ConfigService.GetOptions().LastUser).RESEARCHERID);
                  }
                  else
                  {
                      // A stored id with no stored name keeps the id and only blanks the name.
                      _ConfigService.GetOptions().LastUser = "";
                  }
               }
               else
               {
                  // With no stored id, the stored name, when present, is the only way to find the
                  // researcher. With neither, both stored values are reset.
                  if (!string.IsNullOrEmpty(_ConfigService.GetOptions().LastUser))
                     _DataService.SetCurrentResearcherID(_DataService.GetResearcherByName(_ConfigService.GetOptions().LastUser).RESEARCHERID);
                  else
                  {
                     _ConfigService.GetOptions().LastUserID = 0;
                     _ConfigService.GetOptions().LastUser = "";
                  }
               }
               switch (_ConfigService.GetOptions().UserAtStartup)
               {
                  case EUserStartup.Previous:
                     // For "use last", a prompt or a legacy user name is needed only when no valid
                     // id was stored.
                     if (_ConfigService.GetOptions().LastUserID <= 0)
                     {
                         string V3UserName = _ConfigService.GetVersion3UserName();
                         if (!string.IsNullOrEmpty(V3UserName))
                         {
                             CurrentUserName = V3UserName;
                             UserNameCollection = _DataService.GetResearchersList();
                             // The legacy name is applied through the same command as the entry
                             // dialog. CanExecute needs a non-empty CurrentUserName, which was set
                             // just before.
                             if (UserNameEntryCommand.CanExecute(null))
                                 UserNameEntryCommand.Execute(null);
                         }
                         else
                             UserNameInquiry("");
                     }
                     break;
                  case EUserStartup.Ask:
                      // Ask always shows the picker, whatever was stored.
                      UserNameInquiry("");
                      break;
                  case EUserStartup.WinUser:
                        // WinUser looks up the researcher whose name matches the signed-in account
                        // name returned by Environment.UserName.
                        string userName = System.Environment.UserName;
                        RESEARCHERVM rsch = _DataService.GetResearcherByName(userName);
                        _DataService.SetCurrentResearcherID(rsch.RESEARCHERID);
                     break;
               }

               // The configuration is written only when the researcher in use differs from the
               // stored one, so an unchanged start does not write it.
               if (_DataService.GetCurrentResearcher() != null && _ConfigService.GetOptions().LastUserID != _DataService.GetCurrentResearcher().RESEARCHERID)
               {
                  _ConfigService.GetOptions().LastUserID = _DataService.GetCurrentResearcher().RESEARCHERID;
                  _ConfigService.GetOptions().LastUser = _DataService.GetCurrentResearcher().NAME;
                  _ConfigService.WriteConfiguration();
               }
               // Marks the researcher as chosen, so PerformStartupActions skips this method until
               // DbPathChange clears the flag.
               _UserNameSet = true;
            }
            else
               _DataService.SetCurrentResearcherID(0);

            LogUtil.Log("MainViewModel:  Current Researcher Initialized.", ELogPriority.Information);

         }

         /// <summary>
         /// Shows the modal researcher picker, seeded with the current name and the full researcher
         /// list. Returns the stored last user id; the argument is not used.
         /// </summary>
         public long UserNameInquiry(string username = "")
         {
             // A new picker window is built on every call. It is owned by the main window, so it
             // stays above it while modal.
             UserNameView nameInquiry = new UserNameView();
             nameInquiry.Owner = Application.Current.MainWindow;
             // Seeds the picker with the current researcher's name and the full list before it
             // opens.
             CurrentUserName = _DataService.GetCurrentResearcher().NAME;
             UserNameCollection = _DataService.GetResearchersList();
             // Blocks until the picker closes. The id returned below is read from the options,
             // which InitializeCurrentResearcher updates only after this call returns.
             nameInquiry.ShowDialog();
             // Owner is cleared before Close, so the closed window keeps no link to the main
             // window.
             nameInquiry.Owner = null;
             nameInquiry.Close();
             return _ConfigService.GetOptions().LastUserID;
         }

         private bool CanExecuteUserNameEntry()
         {
             return !String.IsNullOrEmpty(CurrentUserName);
         }

         /// <summary>
         /// A lookup that returns null leaves the current researcher unchanged.
         /// </summary>
         private void ExecuteUserNameEntryCommand()
         {
             RESEARCHERVM researcher = _DataService.GetResearcherByName(CurrentUserName);
             if (researcher != null)
                 _DataService.SetCurrentResearcherID(researcher.RESEARCHERID);
         }

         /// <summary>
         /// One-time startup: creates the overlay stack, registers messenger handlers and checks
         /// the licence. Returns false when the licence fails, and a shutdown has then already been
         /// requested.
         /// </summary>
         public bool Setup()
            {
               // Reset here so a repeated Setup starts from a passing state. Only a failed licence
               // check below turns it false.
               _programSetupOK = true;
               // The stack must exist before any edit request or overlay removal arrives; both
               // handlers are registered below.
               _OverlayScreenStack = new Stack<OverlayScreenLayer>();

               // The database type starts as not specified, before SetupDataContext opens any
               // file.
               _DataService.SetDatabaseType(EDatabaseType.NotSpecified);
               IsShuttingDownForUpdate = false;

               // The last database path is cleared, so shutdown backup only targets a database
               // opened in this session.
               _ConfigService.GetOptions().LastDBPath = "";

               // Built here rather than in the constructor, which is why any researcher
               // initialisation must wait until Setup has run.
               UserNameEntryCommand = new DelegateCommand(ExecuteUserNameEntryCommand, CanExecuteUserNameEntry);

               // MsgMonitor dispatches plain string messages and ignores any string it does not
               // recognise.
               Messenger.Default.Register<string>(this, MsgMonitor);

               Messenger.Default.Register<Action<bool>>(this, "DELAY SHUTDOWN FOR BACKUP", WaitForBackupActionMessageMonitor);

               Messenger.Default.Register<DbPathChangeMessage>(this, DbPathChange);

               Messenger.Default.Register<EditRecordRequestMessage>(this, RecordEditRequested);

               Messenger.Default.Register<ExportRecordRequestMessage>(this, RecordExportRequested);

               Messenger.Default.Register<RefreshMainDisplayMessage>(this, OnDisplayRefresh);
               Messenger.Default.Register<EnableMainTabsMessage>(this, EnableMainTabs);
               Messenger.Default.Register<PrimaryExternalLinkChangeMessage>(this, PrimaryExternalLinkChange);

               Messenger.Default.Register<FilterStatusMessage>(this, FilterStatusChange);

               Messenger.Default.Register<BackupSvcResultMessage>(this, BackupOperationCompleted);

               Messenger.Default.Register<PrintRecordMessage>(this, PrintRecord);

               Messenger.Default.Register<RunReportMessage>(this, RunReportRequest);

               // We never want to Hide the cursor!
               Mouse.OverrideCursor = null;
               // A failed licence check shows an alert, closes the splash screen and requests
               // shutdown. The rest of Setup still runs before the method returns false.
               if (!_LicenseService.LicenseCheck())
               {
                   _DialogService.ShowAlertMessage("The serial number you entered does not support Fenvalix 5." + Environment.NewLine
                                                        + "If you believe this is an error, try running Fenvalix again or go to support.fenvalix.example to locate you latest serial number." + Environment.NewLine + Environment.NewLine
                                                        + "Fenvalix will now exit.", "Invalid Serial Number");
                   LogUtil.Log("INVALID LICENSE", ELogPriority.Error);
                   _programSetupOK = false;
                   // The splash screen is closed before shutdown so it does not sit over the
                   // licence alert or the shutdown prompt.
                   if (Application.Current != null && ((App)Application.Current).ClzSplashScrnMgr != null)
                   {
                       if (((App)Application.Current).ClzSplashScrnMgr.State == SplashScreenState.Active || ((App)Application.Current).ClzSplashScrnMgr.State == SplashScreenState.ActivePipelining)
                       {
                           ((App)Application.Current).ClzSplashScrnMgr.Close();
                           ((App)Application.Current).ClzSplashScrnMgr = null;
                       }
                   }
                   ShutdownService.RequestShutdown(canShutdown: true, requestBackup: false);
               }

               // The QC report is sent only when the licence is valid.
               if (_programSetupOK)
                   _LicenseService.SendQCReport();

               // Tells listeners whether template editors may be active, based on the
               // report-editing permission check.
               MessengerExtensions.Send(Messenger.Default, new TemplateStatusActionMessage { ActivateTemplateEditors = _ConfigService.CanEditReports(true) });


                ((GlobalFontSettings)Application.Current.Resources["GlobalFontSettings"]).GlobalFontSize = _ConfigService.GetOptions().ContextMenuFontSize;

                // The wait cursor is set here and cleared later when the current researcher is
                // initialized.
                Mouse.OverrideCursor = Cursors.Wait;

                return _programSetupOK;
            }

         /// <summary>
         /// Applies one enable value to the main tabs. TemplatesTabEnabled is not touched here.
         /// </summary>
         private void EnableMainTabs(EnableMainTabsMessage obj)
         {
            PlanningTabEnabled = obj.EnableMainTabs;
            ReposTabEnabled = obj.EnableMainTabs;
            SourcesTabEnabled = obj.EnableMainTabs;
            InformationTabEnabled = obj.EnableMainTabs;
            SubjectsTabEnabled = obj.EnableMainTabs;
            ReportsTabEnabled = obj.EnableMainTabs;
            AnalysisTabEnabled = obj.EnableMainTabs;
         }

            /// <summary>
            /// Runs on the "DISPLAY STARTUP PANEL" message. The first screen is chosen before the
            /// researcher, and the researcher is looked up only if no earlier call has set it.
            /// </summary>
            public void PerformStartupActions()
            {
                SetInitialTabIndex();
               if (!_UserNameSet)
                  InitializeCurrentResearcher();

            }

            /// <summary>
            /// Opens the start database and sets the status and title strings. The private field is
            /// set directly, so no screen-change message is sent before SetInitialTabIndex runs.
            /// </summary>
            public void SetupDataContext(string openParameter = "")
            {
                // StartupOpenFenvalixDB shows open failures, and they do not stop the rest of this
                // method, so titles are still set when no database is open.
                StartupOpenFenvalixDB(openParameter);
                // The current template is cleared so no earlier template carries into the new
                // session.
                _DataService.ClearCurrentTemplate();
                _SelectedMainTabIndex = 0;
                _CurrentListType = (EListControlTypes)_ConfigService.GetOptions().GridTreeStartup;   // Grid = Grid, Composite_View = Tree (the composite tree grid)
                // Beta builds get the starred version text. Other builds get a plain v-prefixed
                // version with a trailing space.
                if (FenvalixGlobal.IsBeta)
                    _versionTitle = string.Format("***BETA v{0}***", SystemInfo.ApplicationVersion());
                else
                    _versionTitle = string.Format("v{0} ", SystemInfo.ApplicationVersion());
                // Uses _statusDbTitle, which is null until a DbPathChange message arrives.
                // string.Format writes a null argument as empty text.
                StatusTitle = BuildCurrentStatus();

                // A null id means no primary external file is designated. Otherwise its path is
                // shown.
                long? primeFileID = _DataService.GetPrimaryExternalID();
                if (primeFileID != null)
                    PrimaryExternalTitle = string.Format("Primary External File: {0}", _DataService.GetExtFilePath((long)primeFileID));
                else
                    PrimaryExternalTitle = "Primary External File: None designated";
            }

            #region MENU BAR
         #endregion //Menu Bar Commands
         #region Panel Visibility
         /// <summary>
         /// True exactly when the report-editing permission check passes.
         /// </summary>
         public bool AllowTemplateManagement()
            {
               if (_ConfigService.CanEditReports(true))
                  return true;
               return false;
            }
         #endregion


            #region STATUS BAR
            public string GetUserSelectedThemeName()
            {
                return _ConfigService.GetOptions().ThemeName;
            }
            #endregion //Status Bar Commands


            #region TOOLBAR  SEARCHBOX
            #endregion


            #region Overlay Screen Controllers
            #endregion  //Overlay Screen Management

         #endregion //MAIN WINDOW



         #region SELECTION LINK COMMANDS
       #endregion //Command Executions for Selection Links

       #region CONVENIENCE CONTROL 

       #endregion


         #region PRIVATE METHODS

            /// <summary>
            /// WasSaved tells RemoveOverlay whether the parent editor should reload after its child
            /// closes.
            /// </summary>
            private void RemoveOverlayMonitor(RemoveTopOverlayMessage obj)
            {
                RemoveOverlay(obj.WasSaved);
            }

            /// <summary>
            /// Answers through the callback with a new settings object, so the caller cannot change
            /// the stored values by editing what it receives.
            /// </summary>
            private void LastLinkRequestMonitor(Action<LastLinkSearchSettings> obj)
            {
                obj(new LastLinkSearchSettings()
                {
                    PrevSubjectType = _LastLinkSubjectType,
                    OptionID = _LastLinkOptionID,
                    ConditionID = _LastLinkConditionID,
                    SearchText = _LastLinkSearchText
                });
            }

            /// <summary>
            /// A null settings object is ignored, and the previous values are kept.
            /// </summary>
            private void SaveLastLinkSettings(LastLinkSearchSettings obj)
            {
                if (obj != null)
                {
                    this._LastLinkSubjectType = obj.PrevSubjectType;
                    this._LastLinkOptionID = obj.OptionID;
                    this._LastLinkConditionID = obj.ConditionID;
                    this._LastLinkSearchText = obj.SearchText;
                }
            }

         #endregion PRIVATE METHODS


         #region MESSAGING

            /// <summary>
            /// Only the list type is kept. It becomes OldListType in the next screen-change
            /// message.
            /// </summary>
            private void OnDisplayRefresh(RefreshMainDisplayMessage msg)
            {
               _CurrentListType = msg.ListType;
            }

            /// <summary>
            /// Builds the breadcrumb and tooltip from the overlay stack. ToArray lists the top
            /// first, so index 0 is the current editor.
            /// </summary>
            private void UpdateTitleStrings()
            {
               // With a null or empty stack, both strings end up empty, which gives a title with
               // no history.
               StringBuilder hist = new StringBuilder();
               StringBuilder title = new StringBuilder();

               if (_OverlayScreenStack != null)
               {
                  if (_OverlayScreenStack.Count > 0)
                  {
                     // This is the count, not the top index: layerList[0] is the top layer and
                     // layerList[Count-1] the bottom one.
                     int topOfStack = _OverlayScreenStack.Count;
                     OverlayScreenLayer[] layerList = _OverlayScreenStack.ToArray();

                     // Goes from the bottom layer up to, but not including, the top. Example with
                     // a stack [Task(top), Objective, Project] gives "Project >  Objective >  ".
                     for (int s = topOfStack - 1; s > 0; s--)
                        hist.Append(layerList[s].ShortTitle + " >  ");

                     // The tooltip lists every layer's full title from top to bottom, one per
                     // line, with no trailing newline.
                     for (int s = 0; s < topOfStack; s++)
                     {
                        title.Append(layerList[s].Title);
                        if (s < topOfStack - 1)
                           title.Append(Environment.NewLine);
                     }
                  }
               }
               _historyStr = hist.ToString();
               _titleToolTip = title.ToString();
            }

         /// <summary>
         /// Picks the first screen. InitialDisplay, the first run after an update, stays true only
         /// when the option to show help after an update is on and the stored version differs from
         /// the running one.
         /// </summary>
         public void SetInitialTabIndex()
         {
            // Setting -1 first makes the SelectedTabIndex setter treat any startup value as a
            // change, so the screen-change message is always sent.
            _SelectedMainTabIndex = -1;

            // With the show-help-after-update option off, the first-display flag is cleared at
            // once.
            FenvalixMain.InitialDisplay &= _ConfigService.GetOptions().ShowHelpAfterUpdate;
            string runningVersion = SystemInfo.ApplicationVersion();
            // An exact string match between the stored and running versions means no update has
            // happened since the last run, so the first-display state ends.
            if (_ConfigService.GetOptions().LastClzVersion == runningVersion)
            {
               FenvalixMain.InitialDisplay = false;
            }

            // The running version is saved now, so the post-update help appears only once per
            // version.
            _ConfigService.GetOptions().LastClzVersion = runningVersion;

            if ((_DataService.FenvalixDBReady() && !FenvalixMain.InitialDisplay))
            {
                // Assigned through the property. With the field at -1, any valid startup screen
                // counts as a change and sends a screen-change message.
                SelectedTabIndex = (int)_ConfigService.GetOptions().MainScreenStartup;
                // List screens 1 to 5 load data in the background, so the busy indicator is raised
                // for them.
                if(SelectedTabIndex > 0 && SelectedTabIndex < 6)
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = true, Header = "Loading...", ForMainWindow = true });
            }
            else
            {
               if (FenvalixMain.InitialDisplay)
                  SelectedTabIndex = 0;
               // When the setter took its forced-to-0 path nothing was sent if the index had been
               // 0, so the start-screen message is sent here. It also carries the ShowHelp flag.
               if (SelectedTabIndex == 0)
               {
                    ScreenChangeMessage msgObj = new ScreenChangeMessage();
                    msgObj.OldValue = (EClzScreenTypes)_SelectedMainTabIndex;
                    msgObj.NewValue = EClzScreenTypes.Home;
                    msgObj.OldListType = _CurrentListType;
                    msgObj.ShowHelp = FenvalixMain.InitialDisplay;
                    LogUtil.Log(string.Format("SCREEN set to {0} due to no open database", msgObj.NewValue.ToString()), ELogPriority.Information);
                    MessengerExtensions.Send(Messenger.Default, msgObj);
                }
                // With no database and no first display, the index is still -1 here. This
                // assignment then takes the setter's no-database path, which sends one message and
                // stores 0. When the index is already 0, nothing is sent.
                SelectedTabIndex = 0;
            }
            // The main screen is made visible only after the first screen is chosen.
            MainScreenVisibility = Visibility.Visible;
            LogUtil.Log(string.Format("Initial Tab Index set to {0}", SelectedTabIndex.ToString()), ELogPriority.Information);

            if (FenvalixMain.InitialDisplay && SelectedTabIndex != 0)
            {
                ScreenChangeMessage msgObj = new ScreenChangeMessage();
                msgObj.OldValue = (EClzScreenTypes)_SelectedMainTabIndex;
                msgObj.NewValue = EClzScreenTypes.Home;
                msgObj.OldListType = _CurrentListType;
                msgObj.ShowHelp = true;
                LogUtil.Log(string.Format("SCREEN set to {0} due to no open database", msgObj.NewValue.ToString()), ELogPriority.Information);
                MessengerExtensions.Send(Messenger.Default, msgObj);
            }
            // The first-display state ends here, so later tab changes are no longer forced to the
            // start screen.
            FenvalixMain.InitialDisplay = false;
         }

            /// <summary>
            /// Pops the top overlay and clears the data-service "current" record that belongs to
            /// its editor kind. It is safe to call on an empty stack: only the visibility update
            /// below runs then.
            /// </summary>
            private void RemoveOverlay(bool oldSaved = false)
            {
                if (_OverlayScreenStack.Count > 0)
                {
                // The popped layer object stays cached in its field for reuse; only its place on
                // the stack is removed.
                OverlayScreenLayer layer = _OverlayScreenStack.Pop();
                LogUtil.Log(string.Format("MainView.RemoveOverlay: {0}", layer.Title));

                // Releases any mouse, touch or stylus capture the outgoing view still holds, so
                // input goes back to the screen beneath it.
                layer.OverlayScreenView.ReleaseMouseCapture();
                    layer.OverlayScreenView.ReleaseAllTouchCaptures();
                    layer.OverlayScreenView.ReleaseStylusCapture();

                    // The data service keeps a current record per editor kind, and closing an
                    // editor clears that kind's record. Report layers have no case here, so
                    // closing the designer clears nothing in the data service.
                    switch (layer.ScreenType)
                    {
                        case EOverlayScreenType.Repository:
                            _DataService.ClearCurrentRepository();
                            if (_ConfigService.GetOptions().AutoRefreshMediaExplorer)
                                MessengerExtensions.Send(Messenger.Default, new DisplayMediaUseViewMessage { ForceRefreshOnly = true });
                            break;
                        case EOverlayScreenType.Source:
                            _DataService.ClearCurrentSource();
                            if (_ConfigService.GetOptions().AutoRefreshMediaExplorer)
                                MessengerExtensions.Send(Messenger.Default, new DisplayMediaUseViewMessage { ForceRefreshOnly = true });
                            break;
                        // Closing an information record also clears the current template it was
                        // shown with.
                        case EOverlayScreenType.Document:
                            _DataService.ClearCurrentDocument();
                            _DataService.ClearCurrentTemplate();
                            if (_ConfigService.GetOptions().AutoRefreshMediaExplorer)
                                MessengerExtensions.Send(Messenger.Default, new DisplayMediaUseViewMessage { ForceRefreshOnly = true });
                            break;
                        case EOverlayScreenType.Subject:
                            _DataService.ClearCurrentSubject();
                            break;
                        case EOverlayScreenType.Project:
                            _DataService.ClearCurrentProject();
                            break;
                        case EOverlayScreenType.Objective:
                            _DataService.ClearCurrentObjective();
                            break;
                        case EOverlayScreenType.Task:
                            _DataService.ClearCurrentTask();
                            break;
                    }
                }

                // When no overlay is left, the main screen comes back and the window title is
                // reset.
                if (_OverlayScreenStack.Count == 0)
                {
                    MainScreenVisibility = Visibility.Visible;
                    OverlayScreenVisibility = Visibility.Hidden;
                    // A null user control with the default title tells the window that no overlay
                    // remains.
                    MessengerExtensions.Send(Messenger.Default, new OverlayDocumentScreenMessage { UserControl = null, Title = "Fenvalix 5", TitleToolTip = "", ShortTitle = "", InitialDisplay = false });

                    RaisePropertyChanged("FilterStatusVisibility");
                }
                else
                {
                    // During an unstable shutdown, the editor that is uncovered is not reloaded or
                    // retitled.
                    if (!ShutdownService.UnstableShutdownInProgress)
                    {
                        // The newly uncovered layer becomes the visible editor again.
                        OverlayScreenLayer layer = _OverlayScreenStack.Peek();
                        // oldSaved means the editor just closed saved its data. The uncovered
                        // parent editor then reloads its data or its child lists so they show that
                        // change.
                        if (layer.ScreenType == EOverlayScreenType.Subject && oldSaved)
                        {
                            ((SubjectEditorViewModel)layer.OverlayScreenView.DataContext).ReLoadData();
                        }
                        // Titles are rebuilt from the smaller stack before the message is sent.
                        // The subject reload above runs before the title message, while the
                        // project, objective and task refreshes below run after it.
                        UpdateTitleStrings();
                        MessengerExtensions.Send(Messenger.Default, new OverlayDocumentScreenMessage { UserControl = layer.OverlayScreenView, Title = _historyStr + layer.Title, TitleToolTip = _titleToolTip, ShortTitle = layer.ShortTitle, InitialDisplay = false });
                        if (layer.ScreenType == EOverlayScreenType.Project && oldSaved)
                            ((ProjectEditorViewModel)layer.OverlayScreenView.DataContext).RefreshChildList();
                        if (layer.ScreenType == EOverlayScreenType.Objective && oldSaved)
                        {
                            ((ObjectiveEditorViewModel)layer.OverlayScreenView.DataContext).RefreshTargetSubjects();
                            ((ObjectiveEditorViewModel)layer.OverlayScreenView.DataContext).RefreshChildList();
                        }
                        if (layer.ScreenType == EOverlayScreenType.Task && oldSaved)
                            ((TaskEditorViewModel)layer.OverlayScreenView.DataContext).RefreshChildList();
                    }
                }

                // Forces a full collection with finalizers after each overlay closes so the
                // resources of the released editor are reclaimed.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                // The second collection, after the finalizer wait, reclaims objects whose
                // finalizers have just run.
                GC.Collect(2);
            }


            private void FilterStatusChange(FilterStatusMessage obj)
            {
                // Setting the raw flag raises a change for FilterStatusVisibility only if the flag
                // itself changed.
                FilterStatusVisibility = obj.FilterSet;
                FilterStatusToolTip = obj.ToolTip;
            }


            /// <summary>
            /// Handles the plain string messages registered in Setup. The switch matches exact
            /// text, and any other string returns without action.
            /// </summary>
            private void MsgMonitor(string nMsg)
            {

                // ReSharper disable PossibleNullReferenceException
                switch (nMsg)
                {
                    case "KILL SPLASH SCREEN":
                        // The splash screen is closed only while it is active, and the reference
                        // is cleared so later checks skip it.
                        if (Application.Current != null && ((App)Application.Current).ClzSplashScrnMgr != null && (((App)Application.Current).ClzSplashScrnMgr.State == SplashScreenState.Active || ((App)Application.Current).ClzSplashScrnMgr.State == SplashScreenState.ActivePipelining))
                        {
                            ((App)Application.Current).ClzSplashScrnMgr.Close();
                            ((App)Application.Current).ClzSplashScrnMgr = null;
                        }
                        break;
                    // Any earlier upgrade alert is closed and replaced, so only one is shown.
                    // DoEvents lets it draw while the upgrade blocks the UI thread.
                    case "DB Upgrade has started":
                            if(DBUpdWindow != null)
                            {
                                if (DBUpdWindow.IsActive)
                                    DBUpdWindow.Close();
                                DBUpdWindow = null;
                            }
                            DBUpdWindow = new DBUpgradeAlert();
                            DBUpdWindow.Show();
                            DBUtils.DoEvents();
                            break;
                    case "DB Upgrade has completed":
                            if (DBUpdWindow != null)
                            {
                                if (DBUpdWindow.IsActive)
                                    DBUpdWindow.Close();
                                DBUpdWindow = null;
                            }
                            // Pumps the dispatcher once more so the closed alert disappears from
                            // the screen.
                            DBUtils.DoEvents();
                            break;
                    case "DISPLAY STARTUP PANEL":
                            // This message is what triggers the choice of first screen and
                            // researcher.
                            PerformStartupActions();
                            break;
                    case "REPORT DESIGNER WINDOW LOADED":
                            // Once the designer reports that it has loaded, later report-editor
                            // requests skip the busy header.
                            _reportDesignerLoaded = true;
                            break;

                    default:
                        return;
                }
                // ReSharper restore PossibleNullReferenceException
            }

            #region EDITORS
            /// <summary>
            /// Opens the modal export dialog for a record. When the record was exported before, it
            /// first warns whether it changed since then. A record id of 0 (or null) does nothing.
            /// </summary>
            private void RecordExportRequested(ExportRecordRequestMessage msg)
            {
                // A null type or id is read as 0, and the id check below then ends the request.
                long recType = msg.RecordType.GetValueOrDefault();
                long recID = msg.RecordID.GetValueOrDefault();
                EOverlayScreenType recClass = (EOverlayScreenType)msg.RecordClass;
                string recName = string.Empty;

                bool goToEditor = false;

                if (recID == 0) return;

                // The previous-export warning needs both timestamps. A record with no export date
                // goes straight to the dialog.
                if (msg.LastUpdate != null && msg.LastExport != null)
                {
                    // When the last update is no later than the last export, the record has not
                    // changed since it was exported.
                    if (msg.LastUpdate <= msg.LastExport)
                    {
                        // Both warnings show the dates formatted by DateTimeUtils, and the export
                        // continues in either case.
                        _DialogService.ShowWarningMessage(string.Format("This record was exported on {0}, and has not been updated since {1}.", DateTimeUtils.DateTimeString(msg.LastExport), DateTimeUtils.DateTimeString(msg.LastUpdate))
                                                                + Environment.NewLine + "Be sure to carefully review all data being exported to avoid duplication of events, families, sources and repositories.", "Record Previously Exported"); 

                    }
                    else
                    {
                        _DialogService.ShowWarningMessage(string.Format("This record was exported on {0}, but was later updated on {1}.", DateTimeUtils.DateTimeString(msg.LastExport), DateTimeUtils.DateTimeString(msg.LastUpdate))
                                                            + Environment.NewLine + "Be sure to carefully review all data being exported to avoid duplication of events, families, sources and repositories.", "Record Previously Exported");
                    }
                }

                ExtTransferView dataExportView = new ExtTransferView(recClass, recType, recID);
                if (Application.Current == null) return;
                // The export view can mark itself cancelled while it is being constructed. It is
                // then never shown, and the saved position is left untouched.
                if (!dataExportView.Canceled)
                {
                    dataExportView.Owner = Application.Current.MainWindow;
                    // A stored top of 0 means no position was saved. The dialog is then placed 75
                    // units below and to the right of the main window.
                    if (Properties.Settings.Default.ExporterTop == 0.0)
                    {
                        Properties.Settings.Default.ExporterTop = Application.Current.MainWindow.Top + 75;
                        Properties.Settings.Default.ExporterLeft = Application.Current.MainWindow.Left + 75;
                    }
                    // Stored sizes are unscaled. Example: a stored height of 400 with zoom 1.25
                    // opens at 500, and on close 500 / 1.25 saves 400 again.
                    dataExportView.Top = Properties.Settings.Default.ExporterTop; dataExportView.Height = Properties.Settings.Default.ExporterHeight * ZoomScaling;
                    dataExportView.Left = Properties.Settings.Default.ExporterLeft; dataExportView.Width = Properties.Settings.Default.ExporterWidth * ZoomScaling;
                    dataExportView.WindowState = WindowState.Normal;
                    AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(dataExportView, 0.3); //when opened and repositions, it opens again

                    dataExportView.ShowDialog();

                    // Read after the dialog closes, because the user's choice is only known then.
                    goToEditor = dataExportView.GoToEditor;

                    Properties.Settings.Default.ExporterTop = dataExportView.Top; Properties.Settings.Default.ExporterHeight = dataExportView.Height / ZoomScaling;
                    Properties.Settings.Default.ExporterLeft = dataExportView.Left; Properties.Settings.Default.ExporterWidth = dataExportView.Width / ZoomScaling;

                }
                // Cleanup and Close run even when the dialog cancelled during construction and was
                // never shown.
                dataExportView.Cleanup();
                dataExportView.Close();

                // Only information records offer a jump from the export dialog to their editor.
                if (goToEditor && msg.RecordClass == EOverlayScreenType.Document)
                    RecordEditRequested(new EditRecordRequestMessage { RecordClass = EOverlayScreenType.Document, RecordID = msg.RecordID, RecordType = msg.RecordType, IsNewItem = false });

            }

            /// <summary>
            /// Answers the shutdown confirmation. The callback receives true to cancel the close. A
            /// recovery in progress always blocks it, and any other backup asks whether to cancel.
            /// </summary>
            private void ShutdownActionMessageMonitor(Action<bool> nMsg)
            {
                if (_BackupService.IsBackupServiceBusy())
                {
                    // Checks run in order: recovery, then no operation, then any other backup
                    // operation.
                    if (_BackupService.GetCurrentBackupOperation() == EBackupSvcOperation.Recovery)
                    {
                        LogUtil.Log("MainVM Shutdown Confirm Cancelled due to ongoing recovery operation.", ELogPriority.Information);
                        nMsg(true);
                    }
                    else if (_BackupService.GetCurrentBackupOperation() == EBackupSvcOperation.None)
                    {
                        // A busy service with no operation named lets the close go ahead.
                        nMsg(false);
                    }
                    else
                    {
                        // Yes cancels a running backup and lets the close go ahead. No keeps the
                        // backup and blocks the close while it is still running.
                        if (_DialogService.ShowYesNoMessage("A backup operation is in progress.  Cancel it?", "Backup in Progress", MessageBoxButtonDefault.Button3) == true)
                        {
                            // The backup may have ended while the dialog was open, so the busy
                            // state is checked again before cancelling or blocking.
                            if (_BackupService.IsBackupServiceBusy())
                                _BackupService.CancelCurrentOperation();
                            nMsg(false);
                        }
                        else
                        {
                            if (_BackupService.IsBackupServiceBusy())
                                nMsg(true);
                            else
                                nMsg(false);
                        }
                    }
                }
                else
                {
                    // Once the user has confirmed a close, they are not asked again on later close
                    // attempts in this session.
                    if (_ConfigService.GetOptions().ConfirmAppClose && !_closeConfirmed)
                    {
                        // The answer is stored. OK allows this close and suppresses the prompt
                        // next time; Cancel stores false and blocks the close.
                        _closeConfirmed = _DialogService.ShowOKCancelMessage("Close Fenvalix?", "Application Close Confirmation");
                        nMsg(!_closeConfirmed);
                    }
                    else
                        nMsg(false);
                }
            }

            /// <summary>
            /// The callback gets true to hold shutdown until the backup finishes. The backup is
            /// tried only once per session, and never during an update shutdown.
            /// </summary>
            private void WaitForBackupActionMessageMonitor(Action<bool> nMsg)
            {
                // With backup on exit turned off, shutdown is never held.
                if (_ConfigService.GetOptions().BackupDBonAppExit != EBackupOnDBClose.None)
                {
                    if (_backupOnShudownAttempted == false && IsShuttingDownForUpdate == false)
                    {
                        // Marked before the attempt, so a failed or refused backup is not retried
                        // on the next shutdown request.
                        _backupOnShudownAttempted = true;
                        // True means a backup was started, so shutdown should wait for its result
                        // message.
                        if (BackupLastDatabase() == true)
                        {
                            nMsg(true); // Want to wait for Backup to complete!
                        }
                        else
                            nMsg(false);
                    }
                    else nMsg(false);
                }
                else nMsg(false);

            }

            /// <summary>
            /// Handles a request to open a record editor as a stacked overlay. Each editor kind has
            /// one reusable layer, so a kind already on the stack is refused with a warning. A
            /// layer is pushed before its view is initialized, so every path that fails after the
            /// push must call RemoveOverlay to pop it again.
            /// </summary>
            private void RecordEditRequested(EditRecordRequestMessage msg)
            {
                // Re-entrancy guard: a second request that arrives while one is being handled is
                // dropped rather than queued.
                if (_recordEditorRequestInProgress) return;

                _recordEditorRequestInProgress = true;
                // This early return leaves _recordEditorRequestInProgress set to true, so every
                // later edit request is ignored after a null message or before Setup has created
                // the stack.
                if (msg == null || _OverlayScreenStack == null) return;

                // Nullable values are copied locally. The repository, objective and task cases
                // replace recType with 0 below.
                long? recType = msg.RecordType;
                long? recID = msg.RecordID;
                long? projID = msg.ProjectID;
                long? researchObjID = msg.ResearchObjectiveID;
                long? sourceID = msg.SourceID;
                bool isNewItem = msg.IsNewItem;
                string recName;
                string recDescr;
                UserControl recView = null;
                string activeDataType = string.Empty;
                // Template code from the message. The document editor uses it, and it also decides
                // whether a failed open shows a dialog.
                long? newTemplateCode = (long?)msg.NewTemplateCode;

                // Result of the open, sent later in the editor status message.
                bool editorSuccesful = false;

                // Each editor case follows the same steps. It refuses a kind already on the stack,
                // builds or reuses its layer, pushes it, and records the view and the names used
                // in titles and warnings. No title is set yet; that happens once the view has
                // loaded its record.
                switch (msg.RecordClass)
                {
            // # ------------  EDIT REPOSITORY  ------#   #-------------------- REPOSITORIES ---------------------------
                    case EOverlayScreenType.Repository:
                        // Repository editors have no record type, so any type carried by the
                        // message is replaced with 0 to let the new-item branch run Initialize.
                        recType = 0;
                        // Stack.Contains compares by reference. While the cached layer is still
                        // null this is false, and the layer is created just below.
                        if (_OverlayScreenStack.Contains(this.RepositoryEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage( "Repository Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.RepositoryEditorOverlay == null)
                        {
                            // On first use of the kind, the view is constructed here. This is the
                            // costly step that reuse avoids.
                            this.RepositoryEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new RepositoryEditorView(), ShortTitle = "Repository", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.RepositoryEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        // Pushed before the view is initialised, so UpdateTitleStrings later finds
                        // it on top.
                        _OverlayScreenStack.Push(this.RepositoryEditorOverlay);
                        recView = this.RepositoryEditorOverlay.OverlayScreenView;
                        recDescr = "Repository";
                        recName = "repository";
                        break;

            // # ------------  EDIT SOURCE   ------  #  #------------------ SOURCES ---------------------------------      
                    case EOverlayScreenType.Source:
                        if (_OverlayScreenStack.Contains(this.SourceEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage("Source Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.SourceEditorOverlay == null)
                        {
                            this.SourceEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new SourceEditorView(), ShortTitle = "Source", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.SourceEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.SourceEditorOverlay);
                        recView = this.SourceEditorOverlay.OverlayScreenView;
                        recDescr = "Source";
                        recName = "source";
                        break;

            // # ------------  EDIT DOCUMENT  ------ #  #-------------------- INFORMATION ---------------------------
                    case EOverlayScreenType.Document:
                        if (_OverlayScreenStack.Contains(this.DocumentEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage("Document Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.DocumentEditorOverlay == null)
                        {
                            this.DocumentEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new DocumentEditorView(), ShortTitle = "Information Record", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.DocumentEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.DocumentEditorOverlay);
                        recView = this.DocumentEditorOverlay.OverlayScreenView;
                        recDescr = "Information Record";
                        recName = "information";
                        
                        break;

            // # ------------  EDIT SUBJECT   -----  #  #-----------------------  SUBJECTS  -------------------------
                    case EOverlayScreenType.Subject:
                        if (_OverlayScreenStack.Contains(this.SubjectEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage("Subject Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.SubjectEditorOverlay == null)
                        {
                            this.SubjectEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new SubjectEditorView(), ShortTitle = "Subject", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.SubjectEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.SubjectEditorOverlay);
                        recView = this.SubjectEditorOverlay.OverlayScreenView;
                        recDescr = "Subject";
                        recName = "subject";
                        break;

            // # ------------  EDIT PROJECT   -------#  #--------------------------- PLAN -------------------------
                    case EOverlayScreenType.Project:
                        // The planning mode is read from RecordType with an explicit cast. A null
                        // RecordType is read as 0.
                        EEditorPlanningModes planningModeNew = (EEditorPlanningModes)msg.RecordType.GetValueOrDefault();
                        if (_OverlayScreenStack.Contains(this.ProjectEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage("Project Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.ProjectEditorOverlay == null)
                        {
                            this.ProjectEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new ProjectEditorView(), ShortTitle = "Project", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.ProjectEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.ProjectEditorOverlay);
                        recView = this.ProjectEditorOverlay.OverlayScreenView;
                        recDescr = "Project";
                        recName = "project";
                        break;

            // # ------------  EDIT OBJECTIVE  -------#  #-------------------- OBJECTIVE ----------------------
                    case EOverlayScreenType.Objective:
                        // Objectives and tasks also force recType to 0, so the new-item branch
                        // always proceeds for them.
                        recType = 0;
                        if (_OverlayScreenStack.Contains(this.ResearchObjEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage("Research Objective Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.ResearchObjEditorOverlay == null)
                        {
                            this.ResearchObjEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new ObjectiveEditorView(), ShortTitle = "Objective", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.ResearchObjEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.ResearchObjEditorOverlay);
                        recView = this.ResearchObjEditorOverlay.OverlayScreenView;
                        recDescr = "Research Objective";
                        recName = "research objective";
                        break;

            // # ------------  EDIT TASK  ------------- #  #--------------------------PLAN ------------------------
                    case EOverlayScreenType.Task:
                        recType = 0;
                        if (_OverlayScreenStack.Contains(this.ResearchTaskEditorOverlay))
                        {
                            _DialogService.ShowWarningMessage("Research Task Editor is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        if (this.ResearchTaskEditorOverlay == null)
                        {
                            this.ResearchTaskEditorOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new TaskEditorView(), ShortTitle = "Task", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.ResearchTaskEditorOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.ResearchTaskEditorOverlay);
                        recView = this.ResearchTaskEditorOverlay.OverlayScreenView;
                        recDescr = "Task";
                        recName = "research task";
                        break;

            // # ------------  EDIT REPORT  --- -------# --------------------- TEMPLATES ---------------------------
                    case EOverlayScreenType.Report:
                        if (_OverlayScreenStack.Contains(this.ReportDesignerOverlay))
                        {
                            _DialogService.ShowWarningMessage("Report Designer is already in use.", "Editor In Use");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        // The report-editing permission check comes after the in-use check, so a
                        // refusal never touches the stack.
                        if (_ConfigService.CanEditReports(false) == false)
                        {
                            _DialogService.ShowWarningMessage("Creating or editing reports not permitted under your license.", "Report Designer Not Available");
                            _recordEditorRequestInProgress = false;
                            return;
                        }
                        // The busy indicator is shown only until the designer window reports it
                        // has loaded, that is until "REPORT DESIGNER WINDOW LOADED" sets
                        // _reportDesignerLoaded.
                        if (!_reportDesignerLoaded)
                            MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { ForMainWindow = true, Header="Loading Report Designer", IsBusy=true });
                        // The wait cursor is cleared by ResetCursor at the end of the request, or
                        // directly on a failed open.
                        Mouse.OverrideCursor = Cursors.Wait;
                        // Pumps the dispatcher so the wait cursor and the busy header are drawn
                        // before the designer view is built, which can take some time.
                        DBUtils.DoEvents();
                        // The designer view is built only on the first report request. Later
                        // requests reuse it with a new RecordID.
                        if (this.ReportDesignerOverlay == null)
                        {
                            this.ReportDesignerOverlay = new OverlayScreenLayer { ScreenType = msg.RecordClass, OverlayScreenView = new ReportEditorView(), ShortTitle = "Report", RecordID = recID.GetValueOrDefault() };
                        }
                        else
                        {
                            this.ReportDesignerOverlay.RecordID = recID.GetValueOrDefault();
                        }
                        _OverlayScreenStack.Push(this.ReportDesignerOverlay);
                        recView = this.ReportDesignerOverlay.OverlayScreenView;
                        recDescr = "Report";
                        recName = "report";
                        break;

                     // No layer is pushed for the transfer manager, so recView stays null and the
                     // try block returns at once. Only the request flag is reset.
                     case EOverlayScreenType.Links:
                         recDescr = "Data Transfer Manager";
                         recName = "Data Transfer Manager";
                         break;
                     default:
                         // Unknown record classes also leave recView null and end in the try block
                         // with no stack change.
                         recName = "";
                         recDescr = "";
                        break;
                }

                #region RECORD EDIT CALL
                try
                {
                    // Record classes with no editor view leave recView null. Returning here,
                    // before anything is pushed, keeps the stack unchanged.
                    if (recView == null)
                    {
                        _recordEditorRequestInProgress = false;
                        return;
                    }

                    // Three paths follow: a new item, a copy, or an existing record. Each sets
                    // activeDataType, which decides between showing the editor and removing its
                    // layer.
                    if (isNewItem)
                    {
                        // A new item with a null record type does nothing: the layer stays pushed
                        // but is never shown or titled.
                        if (recType != null)
                        {

                            Mouse.OverrideCursor = Cursors.Wait;

                            switch (msg.RecordClass)
                            {
                                case EOverlayScreenType.Repository:
                                    // A single space makes the title check below pass for
                                    // repositories. Because its length is not over 2, no " --- "
                                    // suffix is added.
                                    activeDataType = " ";
                                    ((RepositoryEditorView)recView).Initialize((long)recType);
                                    break;
                                // A new source uses record id 0, and its title is the source
                                // template name for the given type. No template means no title,
                                // which leads to a failed open.
                                case EOverlayScreenType.Source:
                                    ((SourceEditorView)recView).Initialize((long)recType, 0);
                                    if (_DataService.GetSourceTemplate((long)recType) != null)
                                        activeDataType = _DataService.GetSourceTemplate((long)recType).SOURCETEMPLATENAME;
                                    break;
                                // A new information record opens with id 0 and no template code.
                                // Its title needs both a loaded document and a current template.
                                case EOverlayScreenType.Document:
                                    ((DocumentEditorView)recView).Initialize((long)recType, 0, researchObjID, 0);
                                    if (_DataService.GetCurrentDocument() == null)
                                       activeDataType = "";
                                    else
                                    {
                                       // A null id compares false with > 0. The initial source
                                       // message therefore goes out only for positive source or
                                       // repository ids, or when a parent task is given.
                                       if (msg.SourceID > 0 || msg.RepositoryID > 0 || msg.ParentTask != null)
                                       {
                                          MessengerExtensions.Send(Messenger.Default, new SetInitialSourceMessage
                                          {
                                             SourceID = msg.SourceID,
                                             RepositoryID = msg.RepositoryID,
                                             IsNewDoc = true,
                                             ParentTask = msg.ParentTask
                                          });
                                       }

                                       // recID > 0 is tested before the inner ternary, so the
                                       // ternary's "NEW" arm cannot be reached from here. Ids of 0
                                       // or below fall to the else and show "NEW".
                                       if (_DataService.GetCurrentTemplate() != null)
                                                if (recID > 0)
                                                activeDataType = string.Format("{0} /  Document ID: {1}", _DataService.GetCurrentTemplate().TITLE, recID == 0 ? "NEW" : recID.ToString());
                                            else
                                                activeDataType = string.Format("{0} /  Document ID: {1}", _DataService.GetCurrentTemplate().TITLE, "NEW");
                                    }

                                    break;
                                // The parent objective is set or cleared on every open, because
                                // the reused view model would otherwise keep the parent from an
                                // earlier request.
                                case EOverlayScreenType.Subject:
                                    if(msg.ParentResearchObjective != null)
                                        ((SubjectEditorViewModel)recView.DataContext).ParentResearchObjectiveData = msg.ParentResearchObjective;
                                    else ((SubjectEditorViewModel)recView.DataContext).ParentResearchObjectiveData = null;
                                    ((SubjectEditorView)recView).BeginInit();
                                    ((SubjectEditorView)recView).Initialize((long)recType, recID.GetValueOrDefault()); ((SubjectEditorView)recView).EndInit();
                                    // New subjects are titled with the label of their subject
                                    // type, taken from recType.
                                    if (_DataService.GetCurrentSubject() != null)
                                        activeDataType = ((ESubjectType)recType).GetLabel();
                                    break;
                                // The project editor gets the message id, or 0 when it is null.
                                // Example: recID 42 gives "Project ID: 42", while a null or 0 id
                                // gives "Project ID: NEW".
                                case EOverlayScreenType.Project:
                                    ((ProjectEditorView)recView).Initialize(recID.GetValueOrDefault());
                                        if (_DataService.GetCurrentProject() != null)
                                            if (recID > 0)
                                                activeDataType = string.Format("Project ID: {0}", recID == 0 ? "NEW" : recID.ToString());
                                            else
                                                activeDataType = string.Format("Project ID: {0}", "NEW");
                                    break;
                                case EOverlayScreenType.Objective:
                                    // A parent project object takes precedence over the ProjectID
                                    // field.
                                    if (msg.ParentProject != null)
                                        ((ObjectiveEditorView)recView).Initialize(msg.ParentProject.PROJECTID, recID.GetValueOrDefault());
                                    else ((ObjectiveEditorView)recView).Initialize(projID.GetValueOrDefault(), recID.GetValueOrDefault());

                                    if (_DataService.GetCurrentResearchObjective() != null)
                                            if (recID > 0)
                                                activeDataType = string.Format("Research Objective ID: {0}", recID == 0 ? "NEW" : recID.ToString());
                                            else
                                                activeDataType = string.Format("Research Objective ID: {0}", "NEW");
                                    break;
                                case EOverlayScreenType.Task:
                                    // A parent objective with a project supplies both ids.
                                    // Otherwise the message's project and objective ids are used,
                                    // with 0 for a null value.
                                    if(msg.ParentResearchObjective != null && msg.ParentResearchObjective.Project != null)
                                        ((TaskEditorView)recView).Initialize(msg.ParentResearchObjective.Project.PROJECTID, msg.ParentResearchObjective.RESEARCHOBJECTIVEID, sourceID, recID.GetValueOrDefault());
                                    else ((TaskEditorView)recView).Initialize(projID.GetValueOrDefault(), researchObjID.GetValueOrDefault(), sourceID, recID.GetValueOrDefault());
                                    
                                    if (_DataService.GetCurrentResearchTask() != null)
                                            if (recID > 0)
                                                activeDataType = string.Format("Research Task ID: {0}", recID == 0 ? "NEW" : recID.ToString());
                                            else
                                                activeDataType = string.Format("Research Task ID: {0}", "NEW");
                                    break;
                                case EOverlayScreenType.Report:
                                        // Initialize returns false when the report cannot be
                                        // loaded. That leaves activeDataType empty and leads to
                                        // the failure path.
                                        if (((ReportEditorView)recView).Initialize(recID.GetValueOrDefault(), (long)recType))
                                        {
                                            if (recID > 0)
                                                activeDataType = string.Format("Report ID: {0}", recID == 0 ? "NEW" : recID.ToString());
                                            else
                                                activeDataType = string.Format("Report ID: {0}", "NEW");
                                        }
                                    break;
                            }

                            // An empty activeDataType means the record or its type could not be
                            // loaded. Only a non-empty value shows the overlay and hides the main
                            // screen.
                            if (!string.IsNullOrEmpty(activeDataType))
                            {
                                // Example: a new information record with the template title
                                // "Letters" and no id becomes "Information Record Editor ---
                                // Letters /  Document ID: NEW".
                                string newTitle = string.Format("{0} Editor", recDescr);
                                // Values of two characters or fewer, such as the single space used
                                // for repositories, are left out of the title. Example: "Source
                                // Editor --- Census".
                                if (activeDataType.Length > 2) newTitle += string.Format(" --- {0}", activeDataType);

                                // The title goes to the cached layer pushed above, which is now
                                // the top of the stack.
                                switch (msg.RecordClass)
                                {
                                    case EOverlayScreenType.Repository:
                                        this.RepositoryEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Source:
                                        this.SourceEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Document:
                                        this.DocumentEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Subject:
                                        this.SubjectEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Project:
                                        this.ProjectEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Objective:
                                        this.ResearchObjEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Task:
                                        this.ResearchTaskEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Report:
                                        this.ReportDesignerOverlay.Title = newTitle;
                                        break;
                                }
                                
                                // The history strings are rebuilt from the stack, whose top is the
                                // layer just pushed and titled, before the title message is sent.
                                UpdateTitleStrings();
                                // InitialDisplay marks this as a first showing, unlike the
                                // re-showing sent by RemoveOverlay.
                                MessengerExtensions.Send(Messenger.Default, new OverlayDocumentScreenMessage { UserControl = recView, Title = _historyStr + newTitle, TitleToolTip = _titleToolTip, ShortTitle = recDescr, InitialDisplay = true });
                                OverlayScreenVisibility = Visibility.Visible;
                                MainScreenVisibility = Visibility.Hidden;
                                editorSuccesful = true;
                                
                            }
                            else
                            {
                                MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { ForMainWindow = true, Header = "", IsBusy = false });
                                Mouse.OverrideCursor = null;
                                // Example: recName "source" gives "The source or source type is
                                // not available."
                                MessageBox.Show(string.Format("The {0} or {0} type is not available.", recName), string.Format("{0} Editor Warning", recDescr));
                                // Pops the layer pushed above so a failed open leaves no invisible
                                // editor on the stack.
                                RemoveOverlay();
                                editorSuccesful = false;
                            }
                        }
                    }
                    else
                        if (msg.IsNewCopy && recID != null)  // Do Copy
                    {
                        ((SourceEditorView)recView).InitializeCopy((long)recID);
                        if (_DataService.GetSourceTemplate(recType.GetValueOrDefault()) != null)
                            activeDataType = _DataService.GetSourceTemplate(recType.GetValueOrDefault()).SOURCETEMPLATENAME;
                        if (!string.IsNullOrEmpty(activeDataType))
                        {
                            string newTitle = string.Format("{0} Editor", recDescr);
                            if (activeDataType.Length > 2) newTitle += string.Format(" --- {0}", activeDataType);

                            this.SourceEditorOverlay.Title = newTitle;

                            UpdateTitleStrings();
                            MessengerExtensions.Send(Messenger.Default, new OverlayDocumentScreenMessage { UserControl = recView, Title = _historyStr + newTitle, TitleToolTip = _titleToolTip, ShortTitle = recDescr, InitialDisplay = true });
                            OverlayScreenVisibility = Visibility.Visible;
                            MainScreenVisibility = Visibility.Hidden;
                            editorSuccesful = true;
                        }
                        else
                        {
                            // A failed copy clears the busy state and the cursor, then pops the
                            // layer without a warning dialog.
                            MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { ForMainWindow = true, Header = "", IsBusy = false });
                            Mouse.OverrideCursor = null;
                            RemoveOverlay();
                        }
                    }
                    else  // Not New ... Not Copy
                    {
                        if (recID != null)
                        {
                            // Wait cursor for loading an existing record. It is cleared by the
                            // dispatcher callback at the end, or directly on a failed open.
                            Mouse.OverrideCursor = Cursors.Wait;

                            switch (msg.RecordClass)
                            {
                                // Repositories fall back to "Unnamed", so an existing repository
                                // that loads always gets a title.
                                case EOverlayScreenType.Repository:
                                    ((RepositoryEditorView)recView).Initialize((long)recID);
                                    activeDataType = _DataService.GetCurrentRepository().REPOSITORYNAME;
                                    if (string.IsNullOrEmpty(activeDataType))
                                        activeDataType = "Unnamed";
                                    break;
                                // Existing sources are titled with their template name. A missing
                                // template leaves the title empty and ends in the failure path.
                                case EOverlayScreenType.Source:
                                    ((SourceEditorView)recView).Initialize(recType.GetValueOrDefault(), (long)recID);
                                    if (_DataService.GetSourceTemplate(recType.GetValueOrDefault()) != null)
                                        activeDataType = _DataService.GetSourceTemplate(recType.GetValueOrDefault()).SOURCETEMPLATENAME;
                                    break;
                                // The supplied template code goes to the document editor, or 0
                                // when none was given.
                                case EOverlayScreenType.Document:
                                    ((DocumentEditorView)recView).Initialize(recType.GetValueOrDefault(), (long)recID, researchObjID, newTemplateCode.GetValueOrDefault());
                                    if (_DataService.GetCurrentDocument() == null)
                                        activeDataType = "";
                                    else
                                    {
                                        if (msg.SourceID > 0 || msg.RepositoryID > 0 || msg.ParentTask != null)
                                        {
                                            MessengerExtensions.Send(Messenger.Default, new SetInitialSourceMessage
                                            {
                                                SourceID = msg.SourceID,
                                                RepositoryID = msg.RepositoryID,
                                                IsNewDoc = false,
                                                ParentTask = msg.ParentTask
                                            });
                                        }

                                        if (_DataService.GetCurrentTemplate() != null)
                                    {
                                            activeDataType = "";
                                            if (recID > 0)
                                                activeDataType = string.Format("{0} /  Document ID: {1}", _DataService.GetCurrentTemplate().TITLE, recID == 0 ? "NEW" : recID.ToString());
                                            else
                                                activeDataType = string.Format("{0} /  Document ID: {1}", _DataService.GetCurrentTemplate().TITLE, "NEW");
                                        }
                                    }
                                    break;
                                // Existing subjects are titled with Name2, a space, then Name1.
                                // Example: Name2 "Mary" and Name1 "Smith" give "Mary Smith".
                                case EOverlayScreenType.Subject:
                                    if(msg.ParentResearchObjective != null)
                                        ((SubjectEditorViewModel)recView.DataContext).ParentResearchObjectiveData = msg.ParentResearchObjective;
                                    else((SubjectEditorViewModel)recView.DataContext).ParentResearchObjectiveData = null;
                                    ((SubjectEditorView)recView).BeginInit();
                                    ((SubjectEditorView)recView).Initialize(recType.GetValueOrDefault(), (long)recID); ((SubjectEditorView)recView).EndInit();
                                    if (_DataService.GetCurrentSubject() != null)
                                        activeDataType = string.Format("{0} {1}", _DataService.GetCurrentSubject().SUBJECT.Name2, _DataService.GetCurrentSubject().SUBJECT.Name1);
                                    break;
                                case EOverlayScreenType.Project:
                                ((ProjectEditorView)recView).Initialize((long)recID);
                                // An untitled project shows "Untitled", so a loaded project always
                                // gets a title.
                                if (_DataService.GetCurrentProject() != null)
                                {
                                    activeDataType = _DataService.GetCurrentProject().TITLE;
                                    if (string.IsNullOrEmpty(activeDataType))
                                        activeDataType = "Untitled";
                                }
                                break;
                            case EOverlayScreenType.Objective:
                                if(msg.ParentProject != null)
                                    ((ObjectiveEditorView)recView).Initialize(msg.ParentProject.PROJECTID, (long)recID);
                                else ((ObjectiveEditorView)recView).Initialize(projID.GetValueOrDefault(), (long)recID);
                                
                                if (_DataService.GetCurrentResearchObjective() != null)
                                    {
                                        activeDataType = _DataService.GetCurrentResearchObjective().TITLE;
                                        if (string.IsNullOrEmpty(activeDataType))
                                            activeDataType = "Untitled";
                                    }
                                    break;
                                case EOverlayScreenType.Task:
                                    if(msg.ParentResearchObjective != null)
                                        ((TaskEditorView)recView).Initialize(msg.ParentResearchObjective.Project.PROJECTID, msg.ParentResearchObjective.RESEARCHOBJECTIVEID, sourceID, (long)recID);
                                    else ((TaskEditorView)recView).Initialize(projID.GetValueOrDefault(), researchObjID.GetValueOrDefault(), sourceID, (long)recID);
                                    
                                    if (_DataService.GetCurrentResearchTask() != null)
                                    {
                                        activeDataType = _DataService.GetCurrentResearchTask().TITLE;
                                        if (string.IsNullOrEmpty(activeDataType))
                                            activeDataType = "Untitled";
                                    }
                                    break;
                                case EOverlayScreenType.Report:
                                        // Report titles come from the report service after a
                                        // successful load, with "Untitled" as the fallback.
                                        if (((ReportEditorView)recView).Initialize((long)recID, 0))
                                        {
                                            activeDataType = _ReportService.GetReportName();
                                            if (string.IsNullOrEmpty(activeDataType))
                                                activeDataType = "Untitled";
                                        }
                                    break;
                            }

                            if (!string.IsNullOrEmpty(activeDataType))
                            {
                                // Unlike the new-item path, the suffix is always added here,
                                // whatever the length of activeDataType.
                                string newTitle = string.Format("{0} Editor --- {1}", recDescr, activeDataType);

                                switch (msg.RecordClass)
                                {
                                    case EOverlayScreenType.Repository:
                                        this.RepositoryEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Source:
                                        this.SourceEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Document:
                                        this.DocumentEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Subject:
                                        this.SubjectEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Project:
                                        this.ProjectEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Objective:
                                        this.ResearchObjEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Task:
                                        this.ResearchTaskEditorOverlay.Title = newTitle;
                                        break;
                                    case EOverlayScreenType.Report:
                                        this.ReportDesignerOverlay.Title = newTitle;
                                        break;
                                }

                                UpdateTitleStrings();
                                MessengerExtensions.Send(Messenger.Default, new OverlayDocumentScreenMessage { UserControl = recView, Title = _historyStr + newTitle, TitleToolTip = _titleToolTip, ShortTitle = recDescr, InitialDisplay = true });
                                OverlayScreenVisibility = Visibility.Visible;
                                MainScreenVisibility = Visibility.Hidden;
                                editorSuccesful = true;
                            }
                            else
                            {
                                // Clears the busy header that the report designer may have raised
                                // before its view loaded.
                                MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { ForMainWindow = true, Header = "", IsBusy = false });
                                Mouse.OverrideCursor = null;
                                // When a template code was supplied, the failure is not reported
                                // with a dialog, but the layer is still removed.
                                if(newTemplateCode == null || newTemplateCode == 0)
                                    MessageBox.Show(string.Format("The {0} editor could not be opened.", recName), string.Format("{0} Editor Warning", recDescr));
                                RemoveOverlay();
                                editorSuccesful = false;
                            }
                        }
                    }
                    // Raised after any stack change, because the filter indicator hides while an
                    // overlay is open.
                    RaisePropertyChanged("FilterStatusVisibility");
                }
                catch (Exception ex)
                {
                    // Any exception during the open is logged and shown, and the busy indicator is
                    // cleared.
                    LogUtil.LogException(ex);
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { ForMainWindow = true, Header = "", IsBusy = false });
                    _DialogService.ShowExceptionMessage(string.Format("An error occurred in the {0} editor.", recDescr), string.Format("Contact Fenvalix support to report the issue."), ex);
                    // Only the layer this request pushed is removed: the top of the stack must
                    // hold this request's view.
                    if (recView != null && _OverlayScreenStack.Count > 0 && _OverlayScreenStack.Peek().OverlayScreenView == recView)
                        RemoveOverlay();
                    // The cached layer is dropped, so the next request builds a new view instead
                    // of reusing one that failed.
                    switch (msg.RecordClass)
                    {
                        case EOverlayScreenType.Repository:
                            RepositoryEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Source:
                            SourceEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Document:
                            DocumentEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Subject:
                            SubjectEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Project:
                            ProjectEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Objective:
                            ResearchObjEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Task:
                            ResearchTaskEditorOverlay = null;
                            break;
                        case EOverlayScreenType.Report:
                            ReportDesignerOverlay = null;
                            break;
                    }
                }
                #endregion  // record REQUEST

                // Editor-status messages are sent whether the open worked or failed, with IsOpen
                // carrying the result.
                switch (msg.RecordClass)
                {
                        case EOverlayScreenType.Repository:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Repository, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Source:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Source, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Document:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Document, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Subject:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Subject, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Project:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Project, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Objective:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Objective, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Task:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Task, IsOpen = editorSuccesful });
                            break;
                        case EOverlayScreenType.Report:
                            MessengerExtensions.Send(Messenger.Default, new EditorStatusMessage { EditorContext = EEditorContext.Report, IsOpen = editorSuccesful });
                            break;
                    }
                    // The cursor is cleared at Background priority, after pending layout and
                    // render work. This keeps the wait cursor showing while the editor draws.
                    Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        ResetCursor();
                    }, DispatcherPriority.Background);

                    // Cleared last, after the status messages, so a request arriving while they
                    // are handled is still refused.
                    _recordEditorRequestInProgress = false;

                    return;
            }

            private void ResetCursor()
            {
                // Restores the default cursor by removing any override.
                Mouse.OverrideCursor = null;
            }

            /// <summary>
            /// Exports the current record of the given editor to a spreadsheet. Excel output is
            /// forced on, so the no-destination warning cannot be reached. Each record kind sets
            /// its own options for child data.
            /// </summary>
            private void PrintRecord(PrintRecordMessage msg)
            {
                try
                {
                    Mouse.OverrideCursor = Cursors.Wait;
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = true, Header="Preparing to export record...", ForMainWindow = true });
                    // Output options start from the report service's settings for this editor.
                    // Most of them are then overwritten per record kind below.
                    RecordOutputOptions options = _ReportService.GetOutputOptions(msg.EditorContext);
                    switch (msg.EditorContext)
                    {
                        case EEditorContext.Repository:
                            RepositoryEditorView context = null;
                            if (RepositoryEditorOverlay.OverlayScreenView != null)
                                context = (RepositoryEditorView)RepositoryEditorOverlay.OverlayScreenView;
                            REPOSITORYVM repository = _DataService.GetCurrentRepository();

                            // Repository export: a landscape workbook with no source or child
                            // data.
                            options.ExportToExcel = true;
                            options.IncludeSource = false;
                            options.IncludeChildMedia = false;
                            options.IncludeChildEvents = false;
                            options.IncludeChildFamilies = false;
                            options.IncludeChildInfoRecs = false;
                            options.IncludeChildTasks = false;
                            options.IncludeChildRepository = false;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";

                                _ReportService.OutputRepositoryWorkbook(repository, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled",Application.Current.MainWindow);
                            break;
                        case EEditorContext.Source:
                            SourceEditorView sourceContext = null;
                            if (SourceEditorOverlay.OverlayScreenView != null)
                                sourceContext = (SourceEditorView)SourceEditorOverlay.OverlayScreenView;
                            SOURCEVM source = _DataService.GetCurrentSource();

                            // Sources include their own source data and their repository, but no
                            // other child data.
                            options.ExportToExcel = true;
                            options.IncludeSource = true;
                            options.IncludeChildMedia = false;
                            options.IncludeChildEvents = false;
                            options.IncludeChildFamilies = false;
                            options.IncludeChildInfoRecs = false;
                            options.IncludeChildTasks = false;
                            options.IncludeChildRepository = true;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";
                                _ReportService.OutputSourceWorkbook(source, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled", Application.Current.MainWindow);
                            break;

                        case EEditorContext.Document:
                            DocumentEditorView documentContext = null;
                            if (DocumentEditorOverlay.OverlayScreenView != null)
                                documentContext = (DocumentEditorView)DocumentEditorOverlay.OverlayScreenView;
                            // The information export needs the editor view's sorted grid records.
                            // It is the only kind that reads data from the view itself.
                            DynDataSet standardGridDataSet = documentContext.GetSortedListRecords();
                            DocumentDataModelVM document = _DataService.GetCurrentDocument();
                            TEMPLATEVM template = _DataService.GetCurrentTemplate();

                            // Information records include source, media, events, families,
                            // information records, tasks and repository data.
                            options.ExportToExcel = true;
                            options.IncludeSource = true;
                            options.IncludeChildMedia = true;
                            options.IncludeChildEvents = true;
                            options.IncludeChildFamilies = true;
                            options.IncludeChildInfoRecs = true;
                            options.IncludeChildTasks = true;
                            options.IncludeChildRepository = true;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";
                                _ReportService.OutputInfoRecWorkbook(document, standardGridDataSet, template, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled", Application.Current.MainWindow);
                            break;
                        case EEditorContext.Subject:
                            SubjectEditorView subjectContext = null;
                            if (SubjectEditorOverlay.OverlayScreenView != null)
                                subjectContext = (SubjectEditorView)SubjectEditorOverlay.OverlayScreenView;
                            // Subjects, projects and objectives pass no grid data set, only the
                            // current record from the data service.
                            DynDataSet subjectStandardDataSet = null;
                            SubjectDataModelVM subject = _DataService.GetCurrentSubject();

                            options.ExportToExcel = true;
                            options.IncludeSource = false;
                            options.IncludeChildMedia = false;
                            options.IncludeChildEvents = false;
                            options.IncludeChildFamilies = false;
                            options.IncludeChildInfoRecs = false;
                            options.IncludeChildTasks = false;
                            options.IncludeChildRepository = false;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";
                                _ReportService.OutputSubjectWorkbook(subject, subjectStandardDataSet, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled", Application.Current.MainWindow);
                            break;
                        case EEditorContext.Project:
                            ProjectEditorView projectContext = null;
                            if (ProjectEditorOverlay.OverlayScreenView != null)
                                projectContext = (ProjectEditorView)ProjectEditorOverlay.OverlayScreenView;
                            DynDataSet projectStandardDataSet = null;
                            PROJECTVM project = _DataService.GetCurrentProject();

                            options.ExportToExcel = true;
                            options.IncludeSource = false;
                            options.IncludeChildMedia = false;
                            options.IncludeChildEvents = false;
                            options.IncludeChildFamilies = false;
                            options.IncludeChildInfoRecs = false;
                            options.IncludeChildTasks = false;
                            options.IncludeChildRepository = false;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";
                                _ReportService.OutputProjectWorkbook(project, projectStandardDataSet, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled", Application.Current.MainWindow);
                            break;
                        case EEditorContext.Objective:
                            ObjectiveEditorView objectiveContext = null;
                            if (ResearchObjEditorOverlay.OverlayScreenView != null)
                                objectiveContext = (ObjectiveEditorView)ResearchObjEditorOverlay.OverlayScreenView;
                            DynDataSet objectiveStandardDataSet = null;

                            RESEARCHOBJECTIVEVM objective = _DataService.GetCurrentResearchObjective();

                            options.ExportToExcel = true;
                            options.IncludeSource = false;
                            options.IncludeChildMedia = false;
                            options.IncludeChildEvents = false;
                            options.IncludeChildFamilies = false;
                            options.IncludeChildInfoRecs = false;
                            options.IncludeChildTasks = false;
                            options.IncludeChildRepository = false;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";

                                _ReportService.OutputObjectiveWorkbook(objective, objectiveStandardDataSet, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled", Application.Current.MainWindow);
                            break;
                        case EEditorContext.Task:
                            // Tasks use only the current record; no editor view is looked up.
                            RESEARCHTASKVM task = _DataService.GetCurrentResearchTask();
                            options.ExportToExcel = true;
                            options.IncludeSource = false;
                            options.IncludeChildMedia = false;
                            options.IncludeChildEvents = false;
                            options.IncludeChildFamilies = false;
                            options.IncludeChildInfoRecs = false;
                            options.IncludeChildTasks = false;
                            options.IncludeChildRepository = false;
                            options.IsLandscape = true;

                            if (options.ExportToExcel || options.ExportToPdf || options.OutputToPrinter)
                            {
                                options.ReportTitle = "";

                                _ReportService.OutputTaskWorkbook(task, options);
                            }
                            else
                                _DialogService.ShowWarningMessage("No output destination was selected.", "Report Request Cancelled", Application.Current.MainWindow);
                            break;
                    }
                    // The cursor and busy state are reset after any context, including one with no
                    // case, where nothing is exported.
                    Mouse.OverrideCursor = null;
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = false, Header = string.Empty, ForMainWindow=true });

                }
                catch (Exception ex)
                {
                    // On failure, the same reset runs before the error is logged and shown.
                    Mouse.OverrideCursor = null;
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = false, Header = string.Empty, ForMainWindow = true });
                    LogUtil.LogException(ex);
                    _DialogService.ShowExceptionMessage("An error occurred while exporting the record.", "Contact Fenvalix Support", ex);
                }
            }

            /// <summary>
            /// Runs one report at a time in a modal preview. With no report id, it selects
            /// automatically when exactly one report exists, or shows a selector for several.
            /// Viewer position and size are saved after the preview closes.
            /// </summary>
            private void RunReportRequest(RunReportMessage obj)
            {
                try
                {
                    if(reportPreview != null)
                    {
                        _DialogService.ShowInfoMessage("Only one report can be active at a time.  Close the previous report window before running another report.", "Report Viewer Already in Use");
                        return;
                    }

                    // Local copies that the selector may replace with the chosen report's type and
                    // groups.
                    EReportTypes rptType = obj.ReportType;
                    long rptTGroup = obj.ReportTemplateGroup;
                    long spcTGroup = obj.SpecialTemplateGroup;

                    // The custom-subject groups are listed under the all-subjects group in the
                    // selector.
                    if (spcTGroup == (long)ESpecialTemplateGroup.CustomSubject || spcTGroup == (long)ESpecialTemplateGroup.CustomSubjectCriteria
                                                                               || spcTGroup == (long)ESpecialTemplateGroup.CustomSubjectDateRange
                                                                               || spcTGroup == (long)ESpecialTemplateGroup.CustomSubjectSummary)
                        spcTGroup = (long)ESpecialTemplateGroup.AllSubjects;
                    
                    // With no positive report id, the choice comes from the reports available for
                    // the given groups and type.
                    if (obj.ReportID == null || obj.ReportID <= 0)
                    {
                        ReportSelectorView rptSelector = new ReportSelectorView(obj.ReportTemplateGroup, spcTGroup, rptType);
                        rptSelector.Owner = Application.Current.MainWindow;
                        // The count is read from the selector's view model before the window is
                        // shown, so with zero or one report the selector never opens.
                        int rptCount = ((ReportSelectorViewModel)rptSelector.DataContext).ReportItemsSet.Count;
                        // With no reports the id stays unset, so the steps below only show and
                        // then clear the busy state.
                        if (rptCount == 0)
                            _DialogService.ShowAlertMessage("No reports are available for this data type.", "Report Request Cancelled");
                        else if (rptCount == 1)
                        {
                            obj.ReportID = ((ReportSelectorViewModel)rptSelector.DataContext).ReportItemsSet[0].ID;
                            // Reading SelectedReportItem here assumes the selector view model
                            // preselects the single item.
                            rptType = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.ReportType;
                            rptTGroup = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.TEMPLATEGROUPCODE;
                            spcTGroup = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.SpecialTemplateGroup;
                        }
                        else
                        {
                            // A null dialog result counts as cancelled.
                            bool result = rptSelector.ShowDialog().GetValueOrDefault();
                            if(result && ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem != null)
                            {
                                obj.ReportID = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.ID;
                                rptType = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.ReportType;
                                rptTGroup = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.TEMPLATEGROUPCODE;
                                spcTGroup = ((ReportSelectorViewModel)rptSelector.DataContext).SelectedReportItem.SpecialTemplateGroup;
                            }
                        }

                        // The selector is closed on every branch, whether it was shown or not.
                        rptSelector.Owner = null;
                        rptSelector.Close();
                    }

                    Mouse.OverrideCursor = Cursors.Wait;
                    // The busy header is shown even when no report was chosen. It is cleared below
                    // in either case.
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = true, Header = "Preparing to display report viewer...", ForMainWindow = true });

                    if (obj.ReportID != null && obj.ReportID > 0)
                    {
                        // The data spec carries the id, the record scope, the filter choice and
                        // the groups chosen above.
                        ReportDataSpecModel spec = new ReportDataSpecModel((long)obj.ReportID, obj.ForceAllRecords, rptType, rptTGroup, obj.ApplyFilter, spcTGroup);
                        spec.EnableSelections = obj.EnableSelections;
                        // Record selections are passed only when the message has at least one.
                        if(obj.RecordSelections != null && obj.RecordSelections.Count() > 0)
                            spec.RecordSelections = obj.RecordSelections;

                        // A null report skips the viewer but still clears the current report
                        // below.
                        XtraReport report = _ReportService.InitReportForDisplay(spec);
                        if (report != null)
                        {
                            LogUtil.Log(string.Format("Setting up viewer for report type: {0}, spcTGroup: {1},  rptTGroup: {2}  {3}", rptType.ToString(), spcTGroup.ToString(), rptTGroup.ToString(), obj.UseCachedMode ? "Cached" : ""));

                            bool useCachedReport = false;
                            // A negative index means the report has no such parameter.
                            int cachedstoragepreference = _ReportService.GetParameterIndex("UseCachedStorage", report);
                            // A report asks for cached rendering through a "UseCachedStorage"
                            // parameter; without that parameter it renders directly.
                            if (cachedstoragepreference >= 0) useCachedReport = (bool)report.Parameters[cachedstoragepreference].Value;
                            if (useCachedReport)
                            {
                                // Cached mode wraps the report in a DevExpress CachedReportSource
                                // backed by file storage, so generated pages are kept in that
                                // storage.
                                CachedReportSource cachedReport = new CachedReportSource();
                                cachedReport.Report = report;
                                _ReportService.DesignateCachedSource(cachedReport);
                                
                                cachedReport.AllowSingleFileExport = false;

                                cachedReport.Storage = ReportDbDocStorageHelper.CreateFileStorage();
                                // Assigning the preview also blocks any other report request until
                                // the field is cleared below.
                                reportPreview = new ReportPreviewView(cachedReport);
                                reportPreview.Owner = Application.Current.MainWindow;
                                // The viewer uses the stored position and size without zoom
                                // scaling, unlike the export dialog.
                                reportPreview.Top = Properties.Settings.Default.RptViewerTop; reportPreview.Height = Properties.Settings.Default.RptViewerHgt;
                                reportPreview.Left = Properties.Settings.Default.RptViewerLeft; reportPreview.Width = Properties.Settings.Default.RptViewerWidth;
                                reportPreview.WindowState = WindowState.Normal;
                                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(reportPreview, 0.3);
                                reportPreview.ShowDialog();

                                // The storage is disposed before the report and the cached source,
                                // and only after the modal preview has closed.
                                if (cachedReport.Storage != null)
                                {
                                    cachedReport.Storage.Dispose();
                                    cachedReport.Storage = null;
                                }
                                if(report != null)
                                {
                                    report.Dispose();
                                    report = null;
                                }
                                if(cachedReport != null)
                                {
                                    cachedReport.Dispose();
                                    cachedReport = null;
                                }

                                // Position and size are read after the report objects are disposed
                                // but before the window is closed, so the window still holds its
                                // values.
                                Properties.Settings.Default.RptViewerTop = reportPreview.Top; Properties.Settings.Default.RptViewerHgt = reportPreview.Height;
                                Properties.Settings.Default.RptViewerLeft = reportPreview.Left; Properties.Settings.Default.RptViewerWidth = reportPreview.Width;
                                reportPreview.Owner = null;
                                reportPreview.Close();
                                reportPreview = null;
                            }
                            else 
                            {
                                reportPreview = new ReportPreviewView(report);
                                reportPreview.Owner = Application.Current.MainWindow;
                                reportPreview.Top = Properties.Settings.Default.RptViewerTop; reportPreview.Height = Properties.Settings.Default.RptViewerHgt;
                                reportPreview.Left = Properties.Settings.Default.RptViewerLeft; reportPreview.Width = Properties.Settings.Default.RptViewerWidth;
                                reportPreview.WindowState = WindowState.Normal;
                                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(reportPreview, 0.3);

                                reportPreview.ShowDialog();
                                Properties.Settings.Default.RptViewerTop = reportPreview.Top; Properties.Settings.Default.RptViewerHgt = reportPreview.Height;
                                Properties.Settings.Default.RptViewerLeft = reportPreview.Left; Properties.Settings.Default.RptViewerWidth = reportPreview.Width;
                                reportPreview.Owner = null;
                                reportPreview.Close();
                                reportPreview = null;

                                // The directly rendered report is disposed only after its viewer
                                // has closed.
                                if (report != null)
                                    report.Dispose();
                            }
                        }

                        // Runs for every request with a report id, whether or not a report was
                        // built.
                        _ReportService.ClearCurrentReport();
                    }

                    Mouse.OverrideCursor = null;
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = false, Header = string.Empty, ForMainWindow = true });

                }
                catch(Exception ex)
                {
                    Mouse.OverrideCursor = null;
                    MessengerExtensions.Send(Messenger.Default, new BusyIndicatorStatusMessage { IsBusy = false, Header = string.Empty, ForMainWindow = true });
                    LogUtil.LogException(ex);
                    _DialogService.ShowExceptionMessage("An error occurred during report generation.", "Contact Fenvalix Support", ex);
                }
            }

            
            /// <summary>
            /// Opens at most one media explorer; a closing notice clears the flag. Setting Topmost
            /// on and then off brings the new window to the front without keeping it on top.
            /// </summary>
            private void DisplayMediaUseView(DisplayMediaUseViewMessage message)
            {
                // Refresh-only messages are not handled here. This handler only opens the explorer
                // window or tracks that it has closed.
                if (message.ForceRefreshOnly == false)
                {
                    if (message.IsClosing)
                    {
                        _MediaFileExplorerIsOpen = false;
                        return;
                        
                    }

                    // A second open request while the explorer is open does nothing.
                    if (!_MediaFileExplorerIsOpen)
                    {
                        _MediaFileExplorerIsOpen = true;
                        Mouse.OverrideCursor = Cursors.Wait;
                        var window = new MediaExplorerView(message.RequestingDataType){ Owner = Application.Current.MainWindow};
                        // Shown modeless, so the cursor is restored right after showing rather
                        // than when the window closes.
                        window.Show();
                        window.Topmost = true;
                        window.Topmost = false;
                        window.Activate();
                        Mouse.OverrideCursor = null;
                    }
                }
            }
            #endregion //Editor Actions


            #region Support
            public DelegateCommand HelpCommand
            {
                // A new command object is returned on every read of the property.
                get { return new DelegateCommand(HelpCommandAction); }
            }

            private void HelpCommandAction()
            {
                // Starts the system's default handler for the help address.
                Process.Start("https://support.fenvalix.example/FenvalixHelpPortal");
            }

            #endregion

            /// <summary>
            /// Reports true only when the top overlay is the document, source or repository editor.
            /// </summary>
            private void EditorActiveCheck(Action<bool> action)
            {
                // Peek runs only while the overlay is visible, and RemoveOverlay ends that state
                // once the stack is empty.
                if(_OverlayScreenVisibility == Visibility.Visible)
                    if (_OverlayScreenStack.Peek() == DocumentEditorOverlay || _OverlayScreenStack.Peek() == SourceEditorOverlay || _OverlayScreenStack.Peek() == RepositoryEditorOverlay)
                    {
                        action(true);
                        return;
                    }
                action(false);
            }

            private void PrimaryExternalLinkChange(PrimaryExternalLinkChangeMessage msg)
            {
                // An empty path shows the none-designated text. NewExtFileID is not used here.
                if (String.IsNullOrEmpty(msg.FilePath))
                    PrimaryExternalTitle = "Primary External File: None designated";
                else
                    PrimaryExternalTitle = string.Format("Primary External File: {0}", msg.FilePath);
            }

            /// <summary>
            /// Refreshes titles and disk logging after the database path changes. An empty path
            /// means the database was closed, so the researcher is reset to 0.
            /// </summary>
            private void DbPathChange(DbPathChangeMessage msg)
            {
                // The explorer is asked to close before the titles change.
                // _MediaFileExplorerIsOpen is cleared only when its closing notice comes back
                // through DisplayMediaUseView.
                if(this._MediaFileExplorerIsOpen)
                    Messenger.Default.Send(new DisplayMediaUseViewMessage { ForceExplorerClose = true });
                try
                {
                    // Disk logging failures are logged and never stop the title updates below.
                    LogCurrentDiskInfo(msg.DbPath);
                }
                catch (Exception sysex)
                {
                    LogUtil.Log("Failed logging of disk info", ELogPriority.Error);
                    LogUtil.LogException(sysex);
                }

                if (string.IsNullOrEmpty(msg.DbPath))
                {
                    // The status line uses the same no-file text. The primary external file is
                    // reset through the same handler used for its message.
                    DatabaseTitle = "No file is currently open.";
                    _statusDbTitle = DatabaseTitle;
                    long newExtID = -1;
                    string extFilePath = "";
                    PrimaryExternalLinkChange(new PrimaryExternalLinkChangeMessage { FilePath = extFilePath, NewExtFileID = newExtID });

                    _DataService.SetCurrentResearcherID(0);
                }
                else
                {
                    // The title shows only the file name, while the status line keeps the full
                    // path.
                    DatabaseTitle = "Database: " + Path.GetFileName(msg.DbPath);
                    _statusDbTitle = msg.DbPath;
                    long? primeFileID = _DataService.GetPrimaryExternalID();
                    string extFilePath = "";

                    if (primeFileID != null)
                        extFilePath = _DataService.GetExtFilePath((long)primeFileID);

                    long lastUser;
                    // Read before the external link update. A negative id triggers the researcher
                    // lookup below.
                    lastUser = _DataService.GetCurrentResearcher().RESEARCHERID;

                    PrimaryExternalLinkChange(new PrimaryExternalLinkChangeMessage { FilePath = extFilePath, NewExtFileID = primeFileID });
                    // A negative researcher id means none is valid for the newly opened database.
                    if (lastUser < 0)
                        InitializeCurrentResearcher();
                }

                 // Asks the window to rebuild its title from the new values.
                 MessengerExtensions.Send(Messenger.Default, "UPDATE MAIN WINDOW TITLE");

                // The researcher is looked up again at the next startup-panel display, after the
                // database has changed.
                _UserNameSet = false;

               // Full title text. CheckTitleWidth may shorten it when the window is narrow.
               LeftTitleText = string.Format("{0} - {1}   ", DatabaseTitle, "Fenvalix by Northgate Labs");
               StatusTitle = BuildCurrentStatus();
            }

         /// <summary>
         /// Below 620 units the long title does not fit, so only the program name is shown.
         /// </summary>
         public void CheckTitleWidth(double currentWidth)
         {
            if (currentWidth < 620)
               LeftTitleText = "Fenvalix";
            else
               LeftTitleText = string.Format("{0} - {1}   ", DatabaseTitle, "Fenvalix by Northgate Labs");
         }

            private string BuildCurrentStatus()
            {
                // Example: with no file open, the status reads the version text, then " - ", then
                // "No file is currently open."
                return string.Format("{0} - {1}", _versionTitle, _statusDbTitle);
            }

            private void WriteDiskInfoToLog(DriveInfo driveInfo)
            {
                LogUtil.Log(string.Format("Drive {0}", driveInfo.Name), ELogPriority.Information);
                LogUtil.Log(string.Format("  Drive type: {0}", driveInfo.DriveType), ELogPriority.Information);
                // Label, format and space figures are read only for a ready drive, because
                // DriveInfo throws for those properties on a drive that is not ready.
                if (driveInfo.IsReady == true)
                {
                    LogUtil.Log(string.Format("  Volume label: {0}", driveInfo.VolumeLabel), ELogPriority.Information);
                    LogUtil.Log(string.Format("  File system: {0}", driveInfo.DriveFormat), ELogPriority.Information);
                    // {0, 15} right-aligns each byte count in a 15-character field, so the figures
                    // line up in the log.
                    LogUtil.Log(string.Format("  Available space to current user:{0, 15} bytes", driveInfo.AvailableFreeSpace), ELogPriority.Information);
                    LogUtil.Log(string.Format("  Total available space:          {0, 15} bytes", driveInfo.TotalFreeSpace), ELogPriority.Information);
                    LogUtil.Log(string.Format("  Total size of drive:            {0, 15} bytes ", driveInfo.TotalSize), ELogPriority.Information);
                }
                else
                    LogUtil.Log("Drive is not ready.", ELogPriority.Information);
            }

            private void GetDriveInfo()
            {
                _AllDrives = DriveInfo.GetDrives();
            }

            /// <summary>
            /// Logs details of the drive holding the database. The first two characters are used as
            /// the drive prefix, for example "C:". If no drive matches, the cached list is
            /// refreshed once, since drives can be added after it was cached.
            /// </summary>
            private void LogCurrentDiskInfo(string dbPath)
            {
                if (string.IsNullOrEmpty(dbPath))
                    return;
                // Paths shorter than three characters are skipped; "C:" on its own returns here.
                if (dbPath.Length < 3)
                    return;
                bool refreshed = false;
                if(_AllDrives == null)
                {
                    _AllDrives = DriveInfo.GetDrives();
                    refreshed = true;
                }

                // Example: "D:\Data\file" gives "D:", which matches the drive name "D:\". A
                // network path gives two backslashes, which match no drive, so the call ends with
                // the not-found entry.
                string targetDrive = dbPath.Substring(0, 2);
                foreach (DriveInfo drive in _AllDrives)
                {
                    if (drive.Name.StartsWith(targetDrive))
                    {
                        WriteDiskInfoToLog(drive);
                        return;
                    }
                }
                
                // Only a cached list is refreshed here. A list already fetched in this call is not
                // fetched again.
                if (!refreshed)
                {
                    _AllDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive in _AllDrives)
                    {
                        if (drive.Name.StartsWith(targetDrive))
                        {
                            WriteDiskInfoToLog(drive);
                            return;
                        }
                    }
                }
                LogUtil.Log(string.Format("Drive info for {0} could not be found.", targetDrive), ELogPriority.Information);
                return;
            }


         #endregion

         #region BACKUP
         private void DatabaseShutdown()
         {
            // Closes only an open database; otherwise nothing happens.
            if (_DataService.FenvalixDBReady()) 
               _DataService.CloseFenvalixDatabase();
         }

         /// <summary>
         /// Closes the last database if it is open, waits until no other program holds the file,
         /// applies the backup count limit and starts the zip. False means no backup was started.
         /// Exceptions are reported but still return true.
         /// </summary>
         private bool BackupLastDatabase()
         {
            try
            {
               string dbPath = _ConfigService.GetOptions().LastDBPath;
               string backupFolder = _ConfigService.GetOptions().BackupFolderPath;

               // An empty last-path option returns false with no message, so shutdown is not held.
               if (String.IsNullOrEmpty(dbPath))
                  return false;
                if (!File.Exists(dbPath))
               {
                  _DialogService.ShowWarningMessage("The last database in use could not be found.  Backup on Exit aborted.", "File not found");
                  return false;
               }
               // The open database must be closed before zipping so the file is not locked and its
               // contents are complete.
               if (_DataService.FenvalixDBReady() && String.Compare(dbPath, _DataService.GetDbPath(), true) == 0)
               {
                  _DataService.CloseFenvalixDatabase();
               }

               string dbFile;
               // Loops until the file can be opened or the user cancels. Each OK checks the file
               // again.
               while (true)
               {
                   string fileAccessMsg;
                   if (!DBUtils.CanAccessFile(dbPath, out fileAccessMsg))
                   {
                       // OK retries the access check; Cancel skips the backup and returns false.
                       if (!(_DialogService.ShowOKCancelMessage("The data file appears to be in use by another instance of Fenvalix or another program.  To continue with backup, close the other program and select OK. Otherwise, select Cancel to skip the backup.",
                           "Backup File in Use")))
                       {
                           return false;
                       }
                       else
                           continue;
                   }
                   break;
               }
               
               // The backup name starts from the database file name without its extension.
               dbFile = Path.GetFileNameWithoutExtension(dbPath);
               
               string fileName2 = dbFile;
               // addedChars is the length the backup name adds to the base name. Example: a
               // 6-character stamp plus ".clzbu" gives 12, which lets the count check match older
               // backups of the same database.
               int addedChars = 0;
               if (_ConfigService.GetOptions().AppendDateToBUFilename)
               {
                  fileName2 = _BackupService.StampFilename(dbFile);
                  // addedChars counts only the characters the stamp adds.
                  addedChars = (fileName2.Length - dbFile.Length);
               }

               char c = Path.DirectorySeparatorChar;
               // A trailing separator is added so the folder and file name below join into one
               // path. Example: "D:\Backups" becomes "D:\Backups\".
               if(!backupFolder.EndsWith(c.ToString()))
                  backupFolder += c.ToString();

              // A missing folder aborts the backup with a warning and returns false.
              if (!Directory.Exists(backupFolder))
              {
                   _DialogService.ShowWarningMessage("The archive folder designated in user options does not exist.  Backup on Exit aborted.", "Archive Folder Does Not Exist");
                   return false;
                }

               LogUtil.Log("Backup on Exit: ", dbPath);

                fileName2 += ".clzbu";
               addedChars += ".clzbu".Length;

               LogUtil.Log(string.Format("Backing up {0} to {1}   Folder: {2}", dbFile, fileName2, backupFolder));

               // The count limit is applied before the new zip starts. The base name, the added
               // length and the extension are used to find earlier backups.
               _BackupService.CheckBackupCount(_ConfigService.GetOptions().MaxBackups, backupFolder, dbFile, addedChars, ".clzbu");
               // The zip is only started here. BackupOperationCompleted reacts when a backup
               // result message arrives.
               _BackupService.StartZipAction(dbPath, backupFolder + fileName2, EBackupSvcOperation.Backup);
            }

            catch (Exception ex)
            {
               // Errors are logged and shown, and the method still reaches the true return below.
               LogUtil.LogException(ex);
               _DialogService.ShowExceptionMessage("An error occurred during the backup operation.", "Contact Fenvalix support.", ex.Message);
            }
            LogUtil.Log("Backup on Exit Completed.");
            return true;
         }

            /// <summary>
            /// When a backup operation finishes, it marks the database unmodified on success and
            /// reports failure. It then asks for shutdown again, since closing was held for the
            /// backup.
            /// </summary>
            private void BackupOperationCompleted(BackupSvcResultMessage obj)
         {
            // Results of other operation types are ignored here.
            if (obj.OperationType == EBackupSvcOperation.Backup)
            {
               if (obj.IsSuccessful)
               {
                  // Marking the last database as unmodified lets the next exit skip the backup
                  // prompt when nothing has changed since and a backup exists.
                  _DataService.SetDatabaseStatus(_ConfigService.GetOptions().LastDBPath, false);
                  LogUtil.Log("Backup completed successfully.");
               }
               else if (obj.Exception != null)
               {
                  LogUtil.LogException(obj.Exception);

                  // A file-in-use failure is recognised by its message text and gets a plain error
                  // instead of the exception dialog.
                  if (obj.Exception.Message.Contains("used by another process"))
                  {
                        _DialogService.ShowErrorMessage("Backup could not be completed.  File in use by another program or another instance of Fenvalix.", "Backup Failure");
                  }
                  else
                     _DialogService.ShowExceptionMessage("An error occurred while attempting the backup operation.", "Contact Fenvalix Support", obj.Exception.Message);
               }
               else LogUtil.Log("Backup cancelled by user.");
                // Shutdown is requested again after success, failure or cancellation.
                ShutdownService.RequestShutdown(canShutdown: true, requestBackup: false);
            }
         }
        //END BACKUP --------------------
        #endregion

        private void StartupOpenFenvalixDB(string openParameter = "")
        {
            try
            {
                // Failures are reported and swallowed, so startup carries on without a database.
                _DataService.OpenExistingDatabase(true, openParameter);
                if (_DataService.FenvalixDBReady())
                {
                    LogUtil.Log("Database context was setup at startup. File: ", _DataService.GetDbPath());
                }
                
            }
            catch (Exception ex)
            {
                _DialogService.ShowExceptionMessage("The Fenvalix database was not opened.", "", ex);
            }
        }

    
        public void UnregisterEvents()
        {
            // Called by RequestShutdownProcess once shutdown goes ahead, so these handlers stop
            // receiving messages while the program closes.
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<DbPathChangeMessage>(this, DbPathChange);
            Messenger.Default.Unregister<EditRecordRequestMessage>(this, RecordEditRequested);
            Messenger.Default.Unregister<ExportRecordRequestMessage>(this, RecordExportRequested);
            Messenger.Default.Unregister<RefreshMainDisplayMessage>(this, OnDisplayRefresh);
            Messenger.Default.Unregister<EnableMainTabsMessage>(this, EnableMainTabs);
            Messenger.Default.Unregister<PrimaryExternalLinkChangeMessage>(this, PrimaryExternalLinkChange);
            Messenger.Default.Unregister<FilterStatusMessage>(this, FilterStatusChange);
            Messenger.Default.Unregister<BackupSvcResultMessage>(this, BackupOperationCompleted);
            Messenger.Default.Unregister<PrintRecordMessage>(this, PrintRecord);
            Messenger.Default.Unregister<DisplayMediaUseViewMessage>(this, DisplayMediaUseView);
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<Action<bool>>(this, "DELAY SHUTDOWN FOR BACKUP", WaitForBackupActionMessageMonitor);
        }

         /// <summary>
         /// Event Handler for Window Closing
         /// </summary>
         /// <param name="sender"></param>
         /// <param name="e"></param>
         public void OnWindowClosing(object sender, CancelEventArgs e)
         {

            // Clears any wait cursor left from earlier work before prompts may appear.
            Mouse.OverrideCursor = null;
            // The licence service is closed on every close attempt, including attempts that are
            // cancelled below.
            if (_LicenseService != null)
                _LicenseService.Close();

            // The single-instance mutex is released before the checks below, even when the close
            // is later cancelled.
            FenvalixMain.ReleaseMutex();

                    // With an editor open, the close is cancelled and the top editor is asked to
                    // confirm its own closing. The window must then be closed again to reach the
                    // checks below.
                    if (OverlayScreenVisibility == Visibility.Visible) //Kill Overlay Screens that are open
                    {
                        switch (_OverlayScreenStack.Peek().ScreenType)
                        {
                            case EOverlayScreenType.Repository:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING REPOSITORY CLOSING");
                                break;
                            case EOverlayScreenType.Source:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING SOURCE CLOSING");
                                break;
                            case EOverlayScreenType.Document:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING DOCUMENT CLOSING");
                                break;
                            case EOverlayScreenType.Subject:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING SUBJECT CLOSING");
                                break;
                            case EOverlayScreenType.Project:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING PROJECT CLOSING");
                                break;
                            case EOverlayScreenType.Objective:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING OBJECTIVE CLOSING");
                                break;
                            case EOverlayScreenType.Task:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING ACTIVITY CLOSING");
                                break;
                            case EOverlayScreenType.Report:
                                MessengerExtensions.Send(Messenger.Default, "CONFIRMING REPORT CLOSING");
                                break;
                        }
                        e.Cancel = true;
                        return;
                    }

                    // The configuration is written on each close attempt that gets this far,
                    // before any backup or shutdown decision.
                    _ConfigService.WriteConfiguration();

                

                if (_BackupService.IsBackupServiceBusy())  //  --------------------  BACKUP IS BUSY ----------
               {
                  LogUtil.Log("OnWindowClosing...  Backup service is busy", ELogPriority.Information);
                  // The close is cancelled while a backup runs, and the shutdown request is queued
                  // to run after this handler returns.
                  e.Cancel = true;

                   // Input priority lets the running close handler finish first; the shutdown
                   // request then runs again.
                   Application.Current.Dispatcher.InvokeAsync(() =>
                   {
                       RequestShutdownProcess();
                   }, DispatcherPriority.Input);
               }

                else
                {
                    // RequestShutdownProcess returns true when the close should be cancelled.
                    e.Cancel = RequestShutdownProcess();
                    DBUtils.DoEvents();
                }
         }

            /// <summary>
            /// Returns true to cancel the close. A backup is requested only when the database
            /// changed or has no backup yet, depending on the backup-on-exit option. Unregistering
            /// and the closing broadcast happen only once shutdown goes ahead.
            /// </summary>
            private bool RequestShutdownProcess()
            {
                bool bkupNeeded = true;
                bool bkupRequest = false;

                // The splash screen is closed first so it cannot cover the backup prompt.
                if (Application.Current != null && ((App)Application.Current).ClzSplashScrnMgr != null)
                {
                    if (((App)Application.Current).ClzSplashScrnMgr.State == SplashScreenState.Active || ((App)Application.Current).ClzSplashScrnMgr.State == SplashScreenState.ActivePipelining)
                    {
                        ((App)Application.Current).ClzSplashScrnMgr.Close();
                        ((App)Application.Current).ClzSplashScrnMgr = null;
                    }
                }
                // After a failed setup, for example an invalid licence, the close is allowed with
                // no backup or prompts.
                if (_programSetupOK == false)
                    return false;

                string backupFolder = _ConfigService.GetOptions().BackupFolderPath;

                if (String.IsNullOrEmpty(backupFolder))
                {
                    // An empty folder option falls back to the default backup folder for the
                    // existence check. BackupLastDatabase still reads the option itself.
                    backupFolder = SystemInfo.DefaultFenvalixBackupPath(true);
                }
                string backupStamped;
                // The name checked is that of the open database, or of the last one when none is
                // open.
                if (_DataService.FenvalixDBReady())
                    backupStamped = Path.GetFileName(_DataService.GetDataAccess().GetDbPath());
                else
                backupStamped = Path.GetFileName(_ConfigService.GetOptions().LastDBPath);

                // A backup is considered only when the last database was modified or no backup of
                // it is found in the folder.
                if (_DataService.WasDatabaseModified(_ConfigService.GetOptions().LastDBPath) || !_BackupService.BackupExists(backupStamped, backupFolder))
                {
                    switch (_ConfigService.GetOptions().BackupDBonAppExit)
                    {
                        case EBackupOnDBClose.None:
                            bkupRequest = false;
                            break;
                        case EBackupOnDBClose.Ask:
                            if (_DialogService.ShowYesNoMessage(string.Format("Backup the {0} database file?", backupStamped), "Backup Requested", MessageBoxButtonDefault.Button2))
                                bkupRequest = true;
                            break;
                        case EBackupOnDBClose.Always:
                            // bkupNeeded stays true throughout, so Always requests a backup.
                            bkupRequest = bkupNeeded;
                            break;
                    }
                }

                // RequestShutdown returns true when shutdown may go ahead, and its result is
                // inverted into the cancel flag.
                bool cancelShutdown = !ShutdownService.RequestShutdown(canShutdown: false, requestBackup: bkupRequest);

                if (!cancelShutdown)
                {
                    // Only when shutdown proceeds are the database closed, the handlers removed
                    // and the closing broadcast sent, in that order.
                    DatabaseShutdown();
                    UnregisterEvents();
                    MessengerExtensions.Send(Messenger.Default, "APPLICATION CLOSING");
                }
                return cancelShutdown;
            }
        }
    }
