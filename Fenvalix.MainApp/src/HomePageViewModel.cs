using System;
using System.Collections.Generic;
using DevExpress.Mvvm;
using Fenvalix.Common;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Threading;
using DevExpress.Mvvm.Native;
using Fenvalix.Models;
using WindowsInput;
using System.Linq;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Kjs.AppLife.Update.Controller;
using CommonServiceLocator;
#if USEBACKGROUND
    using System.ComponentModel;
#endif
// ReSharper disable LocalizableElement
namespace Fenvalix.MainApp
{
    public class HomePageViewModel : FenvalixPanelViewModel
    {
        #region private fields
        private IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IBackupService _BackupService;

        private readonly INewsService _NewsService;

        private ObservableCollection<string> _MRUList;
        private string _selectedMRUFile;
        private bool _showPropGridLines;
        private List<NewsItemModel> _newsItems;
        private bool _IsContentPrepared;

        private bool _openingFileInProgress;

        private bool _InitialDisplay = true;

        #endregion
        protected virtual IFolderBrowserDialogService FolderBrowserDialogService { get { return this.GetService<IFolderBrowserDialogService>(); } }
        #region Properties


        public ENavigation_Class NavClass { get; set; }

        /// <summary>
        /// Command to close the application.
        /// </summary>
        public DelegateCommand CloseApplicationCommand { get; private set; }

        public DelegateCommand ShowRecentCommand { get; set; }

        public DelegateCommand ShowInfoCommand { get; set; }

        public DelegateCommand ShowOptionsCommand { get; set; }

        public DelegateCommand ShowToolsCommand { get; set; }

        public DelegateCommand ShowHelpCommand { get; set; }
        public DelegateCommand ShowSupportCommand { get; set; }
        public DelegateCommand ShowSelfServeCommand { get; set; }

        public DelegateCommand ShowGettingStartedCommand { get; set; }
        public DelegateCommand ShowUpdateHistoryCommand { get; set; }
        public DelegateCommand ShowVideosCommand { get; set; }
        public DelegateCommand ShowTutorialsCommand { get; set; }
        public DelegateCommand EmailSupportCommand { get; set; }

        /// <summary>
        /// Command to re-open the most recently used database.
        /// </summary>
        public DelegateCommand OpenRecentDBCommand { get; set; }
        /// <summary>
        /// Command to show the external files view for the database.
        /// </summary>
        public DelegateCommand ShowExternalLinkCommand { get; set; }
        public DelegateCommand RemoveFileCommand { get; set; }

        public DelegateCommand OpenFenvalixDBCommand { get; private set; }

        public DelegateCommand ResetFenvalixDBCommand { get; private set; }

        public List<HomeViewsVM> SupportedViews { get; set; }

        public string CurrentDbPath { get => _DataService.GetDbPath(); }

        public ObservableCollection<string> MRUList
        {
            get { return _MRUList; }
            set
            {
                _MRUList = value;
                RaisePropertyChanged("MRUList");
            }
        }
        public string SelectedMRUFile
        {
            get { return _selectedMRUFile; }
            set
            {
                _selectedMRUFile = value;
                RaisePropertyChanged("SelectedMRUFile");
            }
        }

        public DelegateCommand NewFenvalixDBCommand { get; set; }

        public FenvalixOptions FenvalixOptionsSet { get { return _ConfigService.GetOptions(); } }

        /// <summary>
        /// Names of the supported themes.
        /// </summary>
        public List<String> FenvalixThemeNames
        {
            get { return ThemeManagerService.GetSupportedThemes(); }
        }

        /// <summary>
        /// Description of currently selected Fenvalix theme.
        /// </summary>
        public string Description { get; set; }



        /// <summary>
        /// getter and setter for status of show property grid lines.
        /// </summary>
        public bool ShowPropGridLines
        {
            get { return _showPropGridLines; }
            set
            {
                _showPropGridLines = value;
                RaisePropertyChanged("ShowPropGridLines");
            }
        }

        public ChangeTrackingCollection<NewsItemModelVM> NewsItems
        {
            get
            {
                return _NewsService.GetNewsItems();
            }
        }
        #endregion
        #region Constructors and Destructors
        public HomePageViewModel(IDataService dataService, IFenvalixDialogService dialogService,
            IConfigService configService, IBackupService backupService, INewsService newsService)
        {
            NavClass = ENavigation_Class.ncHome;

            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _BackupService = backupService;
            _NewsService = newsService;


            _DataService.SetDatabaseType(EDatabaseType.SQLiteClz4);
            _MRUList = _DataService.GetMostRecentFiles();
            _IsContentPrepared = false;
            #region commands defined here
            NewFenvalixDBCommand = new DelegateCommand(ExecuteNewFenvalixDB, () => true);
            OpenFenvalixDBCommand = new DelegateCommand(ExecuteOpenFenvalixDB, CanExecuteOpenFenvalixDB);
            ResetFenvalixDBCommand = new DelegateCommand(ExecuteResetDB, () => _DataService.FenvalixDBReady() );
            CloseApplicationCommand = new DelegateCommand(ExecuteCloseApplication, () => true);

            #region HomePage Commands

            ShowRecentCommand = new DelegateCommand(ExecuteRecentCommand, () => true);

            ShowHelpCommand = new DelegateCommand(ExecuteHelpCommand, () => true);
            ShowSupportCommand = new DelegateCommand(ExecuteSupportCommand, () => true);

            ShowOptionsCommand = new DelegateCommand(ExecuteOptionsCommand, () => true);

            ShowToolsCommand = new DelegateCommand(ExecuteToolsCommand, () => true);

            ShowInfoCommand = new DelegateCommand(ExecuteInfoCommand, CanExecuteInfoCommand);

            OpenRecentDBCommand = new DelegateCommand(ExecuteOpenRecentDBCommand, CanExecuteOpenRecentDBCommand);

            ShowExternalLinkCommand = new DelegateCommand(ExecuteExternalLinkCommand, () => _DataService.FenvalixDBReady());
            RemoveFileCommand = new DelegateCommand(ExecuteRemoveFileCommand, CanRemoveFileCommand);

            /************ Support Links *************/
            ShowSelfServeCommand = new DelegateCommand(ExecuteSelfServeCommand, () => true);
            ShowGettingStartedCommand = new DelegateCommand(ExecuteGettingStartedCommand, () => true);
            ShowUpdateHistoryCommand = new DelegateCommand(ExecuteUpdHistoryCommand, () => true);
            ShowVideosCommand = new DelegateCommand(ExecuteVideosCommand, () => true);
            ShowTutorialsCommand = new DelegateCommand(ExecuteTutorialsCommand, () => true);
            EmailSupportCommand = new DelegateCommand(ExecuteEmailSupportCommand, () => true);
            #endregion
            #endregion


            Messenger.Default.Register<UpgradeRequiredMessage>(this, DisplayUpgradeStatusView);
            Messenger.Default.Register<ScreenChangeMessage>(this, OnScreenChange);

            Messenger.Default.Register<OpenDBMessage>(this, OpenDBMessageHandler);

            Messenger.Default.Register<string>(this, action => { MsgMonitor(action); });

            Messenger.Default.Register<BackupSvcResultMessage>(this, BackupOperationCompleted);


            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);

            SupportedViews = new List<HomeViewsVM>();
            UpdateVisualSettings();
            InvalidateCommands();
            _BackupService = backupService;
            _newsItems = new List<NewsItemModel>();
        }




        #region Commands
        private void ExecuteEmailSupportCommand()
        {
            if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
            {
                SupportReport reporter = new SupportReport("Message for Fenvalix Support", "Log file for Fenvalix Support", _DialogService);
                reporter.ShowDialog();
                reporter.Close();
            }
            else
            {
                System.Diagnostics.Process.Start("mailto:support@vendor.example");
            }
        }

        private void ExecuteTutorialsCommand()
        {
            Process.Start("https://support.vendor.example/HelpPortal5/Content/T_Tutorials/Tutorials%20and%20Videos.htm");
        }

        private void ExecuteVideosCommand()
        {
            Process.Start("https://support.vendor.example/HelpPortal5/Content/T_Tutorials/Tutorials%20and%20Videos.htm");
        }

        private void ExecuteUpdHistoryCommand()
        {
            if(FenvalixGlobal.IsBeta)
                Process.Start("https://support.vendor.example/HelpPortal5/Content/I_Installation/Beta%20Update%20History.htm");
            else
                Process.Start("https://support.vendor.example/HelpPortal5/Content/I_Installation/Update%20History.htm");
        }

        private void ExecuteGettingStartedCommand()
        {
            Process.Start("https://support.vendor.example/HelpPortal5/Content/A_Introduction%20Topics/GettingStarted.htm");
        }

        private void ExecuteSelfServeCommand()
        {
            Process.Start("https://support.vendor.example");
        }

        private bool CanExecuteInfoCommand()
        {
            return _DataService.FenvalixDBReady();
        }

        /// <summary>
        /// Brings up the Info panel
        /// </summary>
        private void ExecuteInfoCommand()
        {
            LogUtil.Log("HomePageViewModel Db Info Command executing");
            SupportedViews[1].NavigateExecute();

        }



        private void ExecuteExternalLinkCommand()
        {
            LogUtil.Log("HomePageViewModel External Links Command - refreshing data");
            Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");
            LogUtil.Log("HomePageViewModel External Links Command executing");
            SupportedViews[2].NavigateExecute();
        }

        /// <summary>
        /// Executes when user presses the Tools button.
        /// </summary>
        private void ExecuteToolsCommand()
        {

            LogUtil.Log("HomePageViewModel Tools Command executing");
            SupportedViews[4].NavigateExecute();
        }
        /// <summary>
        /// Executes when user presses the Help button.
        /// </summary>
        private void ExecuteHelpCommand()
        {
            SupportedViews[5].NavigateExecute();
        }

        private void ExecuteSupportCommand()
        {
            Process.Start("https://support.vendor.example/HelpPortal5");
        }
        /// <summary>
        /// Executes when user presses the Options button.
        /// </summary>
        private void ExecuteOptionsCommand()
        {

            LogUtil.Log("HomePageViewModel Options Command executing");
            SupportedViews[3].NavigateExecute();
        }
        /// <summary>
        /// Executes when user presses the Recent button.
        /// </summary>
        private void ExecuteRecentCommand()
        {

            LogUtil.Log("HomePageViewModel Recent files Command executing");
            MRUList = _DataService.GetMostRecentFiles();
            SupportedViews[0].NavigateExecute();
        }

        private bool CanRemoveFileCommand()
        {
            return SelectedMRUFile != null;
        }

        private void ExecuteRemoveFileCommand()
        {
            _DataService.RemoveMRUFileFromList(SelectedMRUFile);
            SelectedMRUFile = null;
            MRUList = _DataService.GetMostRecentFiles();
        }


        private void ExecuteCloseApplication()
        {
            bool doBackupConfirmed = true;
            bool performBackup = false;

            string backupPath = _ConfigService.GetOptions().BackupFolderPath;
            if (String.IsNullOrEmpty(backupPath))
                backupPath = SystemInfo.DefaultFenvalixBackupPath(true);

            string currentFileName = System.IO.Path.GetFileName(_ConfigService.GetOptions().LastDBPath);

            //
            //  BackupOnClose options: 
            //      0 - Do not prompt (declined), don't perform on exit
            //      1 - Prompt, perform if requested.
            //      2 - Automatically, do not prompt.

            
            if (_DataService.WasDatabaseModified(_ConfigService.GetOptions().LastDBPath) 
                || !_BackupService.BackupExists(currentFileName, backupPath))
            {
                switch (_ConfigService.GetOptions().BackupDBonAppExit)
                {
                    case EBackupOnDBClose.None:
                        performBackup = false;
                        break;
                    case EBackupOnDBClose.Ask:
                        if (_DialogService.ShowYesNoMessage(
                            $"Backup the {currentFileName} database file?", "Backup Requested",
                            MessageBoxButtonDefault.Button1))
                        {
                            performBackup = true;
                        }
                        break;
                    case EBackupOnDBClose.Always:
                        performBackup |= doBackupConfirmed;
                        break;
                    default:
                        break;
                }
            }

            Fenvalix.Common.ShutdownService.RequestShutdown(true, performBackup);

        }
        #endregion  // Commands


        /// <summary>
        /// Method that ensures command is in current (proper) state.
        /// </summary>
        private void InvalidateCommands()
        {
            NewFenvalixDBCommand.RaiseCanExecuteChanged();
            OpenFenvalixDBCommand.RaiseCanExecuteChanged();
            ResetFenvalixDBCommand.RaiseCanExecuteChanged();
            OpenRecentDBCommand.RaiseCanExecuteChanged();
            ShowExternalLinkCommand.RaiseCanExecuteChanged();
        }

        private void ExecuteOpenRecentDBCommand()
        {
            if (!_openingFileInProgress)
            {
                _openingFileInProgress = true;
                string filePath = _selectedMRUFile;
                OpenFenvalixDB(filePath);
                _openingFileInProgress = false;
                if (Application.Current != null)
                    Application.Current.Dispatcher.InvokeAsync(() =>
                            {
                                Messenger.Default.Send(new BusyIndicatorStatusMessage
                                    { IsBusy = false, ForMainWindow = true});
                            },
                        DispatcherPriority.Input);

            }
        }

        private bool CanExecuteOpenRecentDBCommand()
        {
            return _MRUList.Count > 0 && !string.IsNullOrEmpty(_selectedMRUFile);
        }


        private void ExecuteNewFenvalixDB()
        {

            try
            {
                if (_DataService.FenvalixDBReady() && !String.IsNullOrEmpty(_DataService.GetDbPath()))
                    ExecuteResetDB();

                _DataService.CreateNewDatabase("", true);

                if (_DataService.FenvalixDBReady())
                {
                    LogUtil.Log("Database context was setup. File: ",
                        _DataService.GetDbPath());
                    var data = "DB OPEN";
                    Messenger.Default.Send(data);
                    MRUList = _DataService.GetMostRecentFiles();
                    SupportedViews[1].NavigateExecute();
                    Messenger.Default.Send("DISPLAY STARTUP PANEL");
                }

                InvalidateCommands();
                Application.Current.Dispatcher.InvokeAsync(() =>
                        {
                            Messenger.Default.Send(new BusyIndicatorStatusMessage
                                { IsBusy = false, ForMainWindow = true});
                        },
                    DispatcherPriority.Input);
            }
            catch (Exception ex)
            {
                _DialogService.ShowExceptionMessage("The new Fenvalix database was not created.",
                    "", ex);
            }
        }


        private bool CanExecuteOpenFenvalixDB()
        {
            return true;
        }
        private void ExecuteOpenFenvalixDB()
        {
            if (!_openingFileInProgress)
            {
                _openingFileInProgress = true;
                OpenFenvalixDB("");
                _openingFileInProgress = false;
                if (Application.Current != null)
                    Application.Current.Dispatcher.InvokeAsync(() =>
                        {
                            Messenger.Default.Send(new BusyIndicatorStatusMessage
                            { IsBusy = false, ForMainWindow = true});
                        },
                    DispatcherPriority.Input);

            }
        }

        private void OpenFenvalixDB(string dbPath)
        {

            try
            {

                //
                //   More complicated.
                //      If db path = "" from above, always want to reset.
                //      If db path is some other valid path, only reset if current db path (if any) is different from new path.
                bool IsDifferentDB = false;
                if (String.IsNullOrEmpty(_DataService.GetDbPath()) ||
                    string.Compare(dbPath, _DataService.GetDbPath(), true) != 0)
                    //  i.e. 'not the same'
                    IsDifferentDB = true;

                if (IsDifferentDB && _DataService.SetupOpenExistingDatabase(dbPath, false))
                {
                    if (_DataService.FenvalixDBReady() && !String.IsNullOrEmpty(_DataService.GetDbPath()))
                        if (String.Compare(_DataService.GetFileToOpen(), _DataService.GetDbPath(), true) != 0)
                            ExecuteResetDB();
                }

                if (_DataService.OpenExistingDatabase())
                {
                    if (_DataService.FenvalixDBReady())
                    {
                        LogUtil.Log("Database context was setup. File: ",
                            _DataService.GetDbPath());

                        var data = "DB OPEN";
                        Messenger.Default.Send(data);
                        MRUList = _DataService.GetMostRecentFiles();
                        SupportedViews[1].NavigateExecute();   //  Sets it to the Info
                        Messenger.Default.Send("DISPLAY STARTUP PANEL");
                    }
                }

                InvalidateCommands();
            }
            catch (Exception ex)
            {
                _DialogService.ShowExceptionMessage("The Fenvalix database was not opened.",
                    "", ex);
            }
        }


        /// <summary>
        /// Opens the requested database
        /// </summary>
        /// <param name="obj"></param>
        private void OpenDBMessageHandler(OpenDBMessage obj)
        {
            OpenFenvalixDB(obj.DBPath);
            Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage
                { IsBusy = false, Header = "", ForMainWindow = true });
        }

        private void DisplayUpgradeStatusView(UpgradeRequiredMessage msg)
        {
            var view = new V3to4UpgradeView(msg.FromDBFilePath) { Owner = Application.Current.MainWindow};
            view.ShowDialog();
            view.Close();
        }

        private void ExecuteResetDB()
        {
            if (ShutdownService.UnstableShutdownInProgress)
                return;
            string _currentDbPath = _DataService.GetDbPath();

            _DataService.CloseFenvalixDatabase();

            var data = "DB CLOSE";
            Messenger.Default.Send(data);

            MRUList = _DataService.GetMostRecentFiles();

            string backupPath = _ConfigService.GetOptions().BackupFolderPath;
            if (String.IsNullOrEmpty(backupPath))
                backupPath = SystemInfo.DefaultFenvalixBackupPath(true);

            //
            //  BackupOnClose options: 
            //      0 - Declined, don't perform on exit
            //      1 - Prompt, perform if requested.
            //      2 - Automatically, do not prompt.
            if (_DataService.WasDatabaseModified(_currentDbPath) 
                || !_BackupService.BackupExists(System.IO.Path.GetFileName(_currentDbPath), backupPath))
            {
                switch (_ConfigService.GetOptions().BackupDBonClose)
                {
                    case EBackupOnDBClose.None:
                        break;
                    case EBackupOnDBClose.Ask:
                        if (_DialogService.ShowYesNoMessage(
                            $"Backup the {_currentDbPath} database file?", "Backup Requested",
                            MessageBoxButtonDefault.Button1))
                        {
                            PerformBackup(_currentDbPath);
                        }
                        break;
                    case EBackupOnDBClose.Always:
                        PerformBackup(_currentDbPath);
                        break;
                    default:
                        break;
                }
            }

            InvalidateCommands();

            SupportedViews[0].NavigateExecute();

        }



        /// <summary>
        /// This performs the backup if the user selected YES or if backup OnDBClose is 'PERFORM', and
        /// executes any general conditional backup protocol followed.
        /// 
        /// NOTE - Backup on close is the only type currently executed.
        /// 
        /// NOTE-  WizardBackupUpdate  ExecuteBackup does not make this check AND error will occur as we
        /// cannot create a proper context with a read-only connection.  So test for that again, and notify
        /// the user w/ this file name and full path that the file is in use and a dataabse connection
        /// cannot be established.  Might be because the data file is being used by another application
        /// or another instance of Fenvalix at the moment.
        /// </summary>
        /// <param name="dbPath"></param>
        /// <returns></returns>
        private bool PerformBackup(string dbPath)
        {
            try
            {
                _BackupService.SetBackupFromTools(true);
                string backupPath = _ConfigService.GetOptions().BackupFolderPath;
                if (String.IsNullOrEmpty(backupPath))
                    backupPath = SystemInfo.DefaultFenvalixBackupPath(true);
                string origFilename = System.IO.Path.GetFileNameWithoutExtension(dbPath);
                string destFilename = origFilename;
                int dateStampLength = 0;

                if (_ConfigService.GetOptions().AppendDateToBUFilename)
                {
                    destFilename = _BackupService.StampFilename(origFilename);
                    dateStampLength = destFilename.Length - origFilename.Length;
                }
                char lastChar = Path.DirectorySeparatorChar;
                if (!backupPath.EndsWith(lastChar.ToString()))
                    backupPath += lastChar;

                if (!Directory.Exists(backupPath))
                {
                    if (_DialogService.ShowYesNoMessage("The archive folder does not exist, create it?",
                            "Archive Folder Does Not Exist", MessageBoxButtonDefault.Button2))
                        Directory.CreateDirectory(backupPath);
                    else
                        return false;
                }

                LogUtil.Log("Backup requested for: ", dbPath);
                destFilename += ".clzbu";
                dateStampLength += ".clzbu".Length;
                LogUtil.Log($"Backing up {origFilename} to {destFilename}   Folder: {backupPath}");

                string outMsg;
                while (!DBUtils.CanAccessFile(dbPath, out outMsg))
                {
                    if (_DialogService.ShowOKCancelMessage(
                        "The data file appears to be in use by another instance of Fenvalix or another program." +
                        "  To continue with backup, close the other program and select OK." +
                        " Otherwise, select Cancel to skip the backup.", "Backup File in Use"))
                        continue;
                    return false;
                }

                _BackupService.CheckBackupCount(_ConfigService.GetOptions().MaxBackups, backupPath,
                    origFilename, dateStampLength, ".clzbu");
                //   Check the number of backups, delete oldest if necessary.


                _BackupService.StartZipAction(dbPath, backupPath + destFilename, EBackupSvcOperation.Backup);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred during the backup operation.",
                    "Contact Fenvalix support.", e.Message);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Mostly the ZipPromoter handler for the BackupSvcResultMessage.  Coordinates the result back to the 
        /// caller.
        /// Will not recieve this unless the HomePageVM has requested the backup service.
        /// </summary>
        /// <param name="obj"></param>
        private void BackupOperationCompleted(BackupSvcResultMessage obj)
        {
            if (obj.OperationType != EBackupSvcOperation.Backup)
                return;

            try
            {
                if (obj.IsSuccessful)
                {
                    _DataService.SetDatabaseStatus(_ConfigService.GetOptions().LastDBPath, false);
                    Messenger.Default.Send(new UserMessage
                        { Message = "Backup completed successfully." });//Update status bar text.
                    LogUtil.Log("Backup completed successfully.");
                }
                else
                {
                    if (obj.Exception != null)
                    {
                        LogUtil.LogException(obj.Exception);
                        if (obj.Exception.Message.Contains("used by another process"))
                            _DialogService.ShowErrorMessage(
                                "Backup could not be completed." +
                                "  File in use by another program or another instance of Fenvalix.",
                                "Backup Failure");
                        else
                        {
                            _DialogService.ShowExceptionMessage(
                                "An error occurred while attempting the backup operation.",
                                "Contact Fenvalix Support", obj.Exception.Message);
                        }

                        Messenger.Default.Send(new UserMessage
                            { Message = "Backup failed." });//Update status bar text.
                    }
                    else
                    {
                        Messenger.Default.Send(new UserMessage
                            { Message = "Backup cancelled by user." });//Update status bar text.
                        LogUtil.Log("Backup cancelled by user.");
                    }
                }
            }
            catch (Exception e)
            {
                LogUtil.Log($"BackupVM.BackupOperationCompleted: {obj.OperationType.ToString()}  " +
                            $"{obj.IsSuccessful.ToString()}  " );
                _DialogService.ShowExceptionMessage("An error occurred during post-backup/recovery operations.",
                "Contact Fenvalix Support", e);
            }
            
        }
        /// <summary>
        /// Populate list that will be used to toggle between the various views displayed in the main content
        /// area.
        /// Adding a view here, must make sure that the appopriate navigation elements are also
        /// there in the MainWindow and in this View Model under
        /// the SwitchViewCommand.
        /// </summary>
        public void SetupSupportedViews()
        {
            SupportedViews.Add(new HomeViewsVM { ViewDisplay = "RecentsView",
                ViewType = typeof(RecentsView), ViewModelType = typeof(HomePageViewModel), UseHomeMsgType = true });
            SupportedViews.Add(new HomeViewsVM { ViewDisplay = "InfoView",
                ViewType = typeof(InfoView), ViewModelType = typeof(HomePageViewModel), UseHomeMsgType = true });
            SupportedViews.Add(new HomeViewsVM { ViewDisplay = "ExternalLinksView",
                ViewType = typeof(ExternalFilesView), ViewModelType = typeof(ExternalFilesViewModel), UseHomeMsgType = true });
            SupportedViews.Add(new HomeViewsVM { ViewDisplay = "OptionsView",
                ViewType = typeof(OptionsView), ViewModelType = typeof(HomePageViewModel), UseHomeMsgType = true });
            SupportedViews.Add(new HomeViewsVM { ViewDisplay = "ToolsView",
                ViewType = typeof(ToolsView), ViewModelType = typeof(HomePageViewModel), UseHomeMsgType = true });
            SupportedViews.Add(new HomeViewsVM { ViewDisplay = "HelpView",
                ViewType = typeof(HelpView), ViewModelType = typeof(HomePageViewModel), UseHomeMsgType = true });
        }







        private void OnScreenChange(ScreenChangeMessage msg)
        {
            if (msg.NewValue == EClzScreenTypes.Home)
            {
                if (!_IsContentPrepared)
                {
                    Messenger.Default.Send(new BusyIndicatorStatusMessage
                        { IsBusy = true, Header = "Please wait...", ForMainWindow = true});
                }

                if (_InitialDisplay)
                {
                    _InitialDisplay = false;
                    Messenger.Default.Send(new InitialDisplayMessage
                        { ScreenType = EClzScreenTypes.Home });
                }



                if (!_IsContentPrepared)
                {
                    SetInitialPanel();
                    _IsContentPrepared = true;
                    DBUtils.DoEvents();
                   

                }

                if (msg.ShowHelp)
                {
                    SupportedViews[5].NavigateExecute();        //  Help/Info 
                }

                Messenger.Default.Send(new BusyIndicatorStatusMessage
                    { IsBusy = false, ForMainWindow = true});
            }
        }

        protected virtual void MsgMonitor(string action)
        {
            if (action == "OPTION PROPERTY CHANGED")
                UpdateVisualSettings();
        }


        #region Methods

        #region Visual Settings
        /// <summary>
        /// updates the visual settings from the options XML file
        /// </summary>
        public void UpdateVisualSettings()
        {
            ShowPropGridLines = _ConfigService.GetOptions().ShowPropGridLines;

        }
        #endregion

        #endregion
        public void InitializeNewsItems()
        {
            _NewsService.SetupNewsTracker();
        }
        public void UpdateNewsItems()
        {
            LogUtil.Log("HomePageVM: Update news items.");
            _NewsService.WriteNewsSettings();

        }

        public TextRange LoadRtfContent(TextRange range, String url)
        {
            return _NewsService.GetRichTextContent(range, url);
        }

        public void DeleteNewsItem(long itemID)
        {
            foreach(NewsItemModelVM item in _NewsService.GetNewsItems())
            {
                if (item.ID == itemID)
                {
                    LogUtil.Log("HomePageVM: Deleting news item.");
                    _NewsService.DeleteNewsItem(item);
                    _NewsService.WriteNewsSettings();
                    return;
                }
            }
        }



        /// <summary>
        /// Based on whether or not there is a currently defined database, decides which panel the  user
        /// is brought to after startup.
        /// </summary>
        public void SetInitialPanel()
        {
            if (_DataService.FenvalixDBReady())
                SupportedViews[1].NavigateExecute();     //  This is what the Info button does (when Db Exists).
            else
                SupportedViews[0].NavigateExecute();    //  This is what the Recents button does.
        }



        public void FolderSelection(ref string currFldrEntry)
        {
            if (Directory.Exists(currFldrEntry))
                FolderBrowserDialogService.StartPath = currFldrEntry;
            if (FolderBrowserDialogService.ShowDialog())
                currFldrEntry = FolderBrowserDialogService.ResultPath;
        }
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            _NewsService.CancelAsyncRequest();
            nMsg.Invoke(false);
        }
        #endregion
    }
}
