/*
 * Shows the application's update state and lets the user check for, download and apply an update
 * through an UpdateService. UpdateCheck must run before any button is used, because it obtains the
 * service: it prefers the main window's instance and creates a new one only if that yields none.
 * Status changes arrive as UpdateStatusMessage broadcasts. UpdateStatus maps each status to the
 * text fields and to which of the four buttons are visible and enabled; several statuses read the
 * service's current information or last error. On the shutdown confirmation message the view drops
 * its service reference and answers false. The view model exposes the running version, a status
 * message, an auto-check option and an apply command.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for UpdateToolView.xaml
    /// </summary>
    public partial class UpdateToolView : UserControl
    {
        /// <summary>
        /// Null until UpdateCheck runs, and null again after the shutdown message. UpdateStatus,
        /// for several statuses, and every button handler dereference it.
        /// </summary>
        UpdateService _UpdateService = null;

        /*
         * UpdateToolView - Maintenance tasks with a specialized UI.
        */
        public UpdateToolView()
        {
            InitializeComponent();

            // To detect app close
            Messenger.Default.Register<System.Action<bool>>(this, "CONFIRMING SHUTDOWN", false, (action) => ShutdownActionMessageMonitor(action));

            // Every status broadcast reaches UpdateStatusChange, which redraws the buttons and,
            // during downloads, the progress bar.
            Messenger.Default.Register<UpdateStatusMessage>(this, this.UpdateStatusChange);
        }


        #region Field display control methods

        /// <summary>
        /// Sets initial UI values.
        /// </summary>
        private void SetTextCurrentVers()
        {
            txtCurrentVersion.Text = SystemInfo.ApplicationVersion();
        }

        /// <summary>
        /// Clears the update file properties fields.
        /// </summary>
        private void SetTextNoFile()
        {
            this.txtVersion.Text = "";
            this.txtPublished.Text = "";
            this.txtSize.Text = "";
            this.txtSummary.Text = "";
        }

        /// <summary>
        /// Sets the update file properties fields for situation where application is already most recent
        /// </summary>
        private void SetTextUptodate()
        {
            this.txtVersion.Text = "(No updates found.)";
            this.txtPublished.Text = "";
            this.txtSize.Text = "";
            this.txtSummary.Text = "There are not any more recent versions of Fenvalix.";
        }

        /// <summary>
        /// Sets the update file properties fields from the available update information
        /// </summary>
        private void SetTextUpdate(Kjs.AppLife.Update.Controller.UpdateInformation info)
        {
            this.txtVersion.Text = info.Version.ToString();
            this.txtPublished.Text = info.PostedDate.ToLongDateString();
            // The size is divided by 1024 twice to turn bytes into megabytes. With an integral
            // size of 5,767,168, the first division gives 5632 and the second gives 5, shown as "5
            // mb". Any file under one megabyte shows "0 mb".
            this.txtSize.Text = $"{(info.FileSize/1024/1024).ToString()} mb";
            this.txtSummary.Text = info.HistoricalSummary;
        }

        /// <summary>
        /// Updates the display to match the update status
        /// </summary>
        /// <param name="obj"></param>
        private void UpdateStatusChange(UpdateStatusMessage obj)
        {
            //Update the designated action button
            UpdateStatus(obj.StatusType);

            //Pad progressbar border to make it visible
            if (obj.StatusType == UpdateStatusTypes.Downloading)
            {
                // Only Downloading messages touch the bar. At 40 percent it gets a 1-pixel border
                // and Value 40; at 100 the border is removed and Value is 100, so a finished bar
                // loses its outline.
                if (obj.PercentComplete < 100)
                {
                    progressBar.BorderThickness = new Thickness(1, 1, 1, 1);
                }
                else
                {
                    progressBar.BorderThickness = new Thickness(0, 0, 0, 0);
                }

                progressBar.Value = obj.PercentComplete;
            }
        }


        /// <summary>
        /// Updates the display to match the update status
        /// </summary>
        /// <param name="statType"></param>
        private void UpdateStatus(UpdateStatusTypes statType)
        {
            // Every case sets txtStatus except UpdateStarting and the default, which leave the
            // previous status text in place. NewReleaseAvailable changes only the Check and
            // Download buttons, so Update and Cancel keep whatever state the previous status left
            // them in.
            switch (statType)
            {
                case UpdateStatusTypes.Undetermined:
                    this.SetTextNoFile();
                    this.txtStatus.Text = "Run check for available updates.";
                    this.btnCheck.IsEnabled = true;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                case UpdateStatusTypes.StartingCheck:
                    this.txtStatus.Text = "Checking for updates... ";
                    this.SetTextNoFile();
                    this.btnCheck.IsEnabled = false;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = true;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Visible;
                    break;

                case UpdateStatusTypes.UpToDate:
                    this.SetTextUptodate();
                    this.txtStatus.Text = "You are running the latest release of Fenvalix.";
                    this.btnCheck.IsEnabled = true;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                case UpdateStatusTypes.NewReleaseAvailable:
                    this.txtStatus.Text = "Update found.";
                    // Reads the service's CurrentInfo, so this status relies on _UpdateService
                    // having been set by UpdateCheck.
                    this.SetTextUpdate(_UpdateService.CurrentInfo);
                    this.btnCheck.Visibility = Visibility.Hidden;
                    this.btnDownload.Visibility = Visibility.Visible;
                    this.btnCheck.IsEnabled = false;
                    this.btnDownload.IsEnabled = true;
                    break;

                case UpdateStatusTypes.Downloading:
                    this.txtStatus.Text = "Downloading update file...";
                    // An empty published date means the update fields have not been filled yet.
                    // They are filled here on the first Downloading message, and later progress
                    // messages skip this step.
                    if (String.IsNullOrEmpty(this.txtPublished.Text))
                    {
                        //the event sometimes beats the UI update.
                        this.SetTextUpdate(_UpdateService.CurrentInfo);
                    }

                    this.btnCheck.IsEnabled = false;
                    this.btnDownload.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Hidden;
                    // During a download the Download button stays visible but disabled, with
                    // Cancel enabled beside it.
                    this.btnDownload.Visibility = Visibility.Visible;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Visible;
                    this.btnCancel.IsEnabled = true;
                    break;

                case UpdateStatusTypes.ReadyToInstall:
                    this.txtStatus.Text = "An update is ready to install.";
                    this.SetTextUpdate(_UpdateService.CurrentInfo);
                    this.btnCheck.IsEnabled = false;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = true;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Hidden;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Visible;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                // The fields are cleared, and only the disabled Update button remains visible
                // while the update is applied.
                case UpdateStatusTypes.UpdateStarting:
                    this.SetTextNoFile();
                    this.btnUpdate.IsEnabled = false;
                    this.btnCheck.IsEnabled = false;
                    this.btnDownload.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Hidden;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Visible;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                case UpdateStatusTypes.CheckingError:
                    this.txtStatus.Text = "An error occurred while checking for updates.";
                    this.txtVersion.Text = "(Error)";
                    this.txtPublished.Text = string.Empty;
                    this.txtSize.Text = string.Empty;
                    // The summary field shows the service's last error message in place of release
                    // notes; DownloadError below does the same.
                    this.txtSummary.Text = _UpdateService.LastErrorMsg;
                    this.btnCheck.IsEnabled = true;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                case UpdateStatusTypes.DownloadError:
                    this.txtStatus.Text = "An error occurred while downloading the update.";
                    this.txtVersion.Text = "(Error)";
                    this.txtPublished.Text = string.Empty;
                    this.txtSize.Text = string.Empty;
                    this.txtSummary.Text = _UpdateService.LastErrorMsg;
                    this.btnCheck.IsEnabled = true;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                case UpdateStatusTypes.OperationCancelled:
                    this.txtStatus.Text = "Cancelled by user.";
                    this.SetTextNoFile();
                    this.btnCheck.IsEnabled = true;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;

                // Any status not handled above falls back to the check-only layout, like
                // Undetermined but without changing the status text.
                default:
                    this.SetTextNoFile();
                    this.btnCheck.IsEnabled = true;
                    this.btnDownload.IsEnabled = false;
                    this.btnUpdate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    this.btnCheck.Visibility = Visibility.Visible;
                    this.btnDownload.Visibility = Visibility.Hidden;
                    this.btnUpdate.Visibility = Visibility.Hidden;
                    this.btnCancel.Visibility = Visibility.Hidden;
                    break;
            }
        }
        #endregion

        /// <summary>
        /// Called by the Tools view model right after it navigates to this view. The service is
        /// resolved only the first time and reused afterwards. This method only redraws the version
        /// and the layout from CurrentStatus; an actual check starts from btnCheck_Click.
        /// </summary>
        public void UpdateCheck()
        {
            //Obtain the update service and update the display to reflect its status.
            if (_UpdateService == null)
            {
                // The as-cast gives null when there is no main window or it is of another type,
                // which leads to the fallback below.
                var mainWindow = Application.Current.MainWindow as MainWindow;

                if (mainWindow != null)
                {
                    _UpdateService = mainWindow.GetUpdateService();
                }

                //if still null...
                if (_UpdateService == null)
                {
                    // The fallback is a separate instance from the main window's service, so
                    // status held by that service is not shared with it.
                    _UpdateService = new UpdateService();
                }
            }

            SetTextCurrentVers();
            this.UpdateStatus(_UpdateService.CurrentStatus);
        }

        #region *** Message handling

        /// <summary>
        /// Clears the service reference and invokes the callback with false. The view stays
        /// registered for status messages, and a later UpdateCheck would resolve a service again.
        /// </summary>
        private void ShutdownActionMessageMonitor(System.Action<Boolean> nMsg)
        {
            //Release the service and return the close confirmation response
            _UpdateService = null;

            nMsg.Invoke(false);
        }
        #endregion


        #region *** UI Event Handling

        private void btnCheck_Click(object sender, RoutedEventArgs e)
        {
            // Check is disabled at once so that a second click cannot start another check before a
            // status message redraws the buttons.
            this.btnCheck.IsEnabled = false;
            this.txtStatus.Text = "Checking for update...";
            _UpdateService.InitiateCheckForUpdates();
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            _UpdateService.CancelOperation();
        }

        private void btnDownload_Click(object sender, RoutedEventArgs e)
        {
            this.btnDownload.IsEnabled = false;
            this.txtStatus.Text = "Downloading update...";
            // When StartDownload returns false, only the status text changes and Download stays
            // disabled. The buttons are redrawn only when a later status message arrives.
            if (!_UpdateService.StartDownload())
            {
                this.txtStatus.Text = "The update cannot be downloaded at this time.";
            }
        }

        private void btnUpdate_Click(object sender, RoutedEventArgs e)
        {
            // The button is disabled before the call so the same update cannot be started twice
            // from this view.
            this.btnUpdate.IsEnabled = false;
            _UpdateService.ApplyUpdate();
        }
        #endregion
        
    }

    /// <summary>
    /// UpdateToolViewModel
    /// Requires a subscription from UpdateStatusMessage Messenger
    /// </summary>
    public partial class UpdateToolViewModel : FenvalixPanelViewModel
    {
        #region *** Properties

        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IConfigService _ConfigService;

        private string _currentVersion;

        /// <summary>
        /// Display version number of running app
        /// </summary>
        public string CurrentVersion
        {
            get
            {
                return _currentVersion;
            }

            set
            {
                _currentVersion = value;
                this.RaisePropertyChanged("CurrentVersion");
            }
        }

        private string _checkStatusMessage;

        /// <summary>
        /// Status message about update availability
        /// </summary>
        public string CheckStatusMessage
        {
            get
            {
                return _checkStatusMessage;
            }

            set
            {
                _checkStatusMessage = value;
                this.RaisePropertyChanged("CheckStatusMessage");
            }
        }

        /// <summary>
        /// Starts false in the constructor, and CanPerformUpdateCommand returns it, so
        /// PerformUpdateCommand stays disabled until this is set true.
        /// </summary>
        private bool _showUpdateBtn;

        /// <summary>
        /// Boolean state is true if the Update Button should be visible.
        /// </summary>
        public bool ShowUpdateBtn
        {
            get
            {
                return _showUpdateBtn;
            }

            set
            {
                _showUpdateBtn = value;
                this.RaisePropertyChanged("ShowUpdateBtn");
            }
        }

        /// <summary>
        /// Has no backing field: each access calls GetOptions and reads or writes
        /// RunAutoUpdateOnStartup on the object it returns.
        /// </summary>
        public bool AutoCheckUpdates
        {
            get
            {
                return _ConfigService.GetOptions().RunAutoUpdateOnStartup;
            }

            set
            {
                _ConfigService.GetOptions().RunAutoUpdateOnStartup=value;
                this.RaisePropertyChanged("AutoCheckUpdates");
            }
        }

        public DelegateCommand PerformUpdateCommand { get; set; }

        #endregion


        #region *** Constructors

        public UpdateToolViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            this.PerformUpdateCommand = new DelegateCommand(this.ExecutePerformUpdate, this.CanPerformUpdateCommand);

            //Determine if an update check is in order
            this.CurrentVersion = SystemInfo.ApplicationVersion();
            this.ShowUpdateBtn = false;
            // Sets only the initial message; the constructor does not start a check itself.
            this.CheckStatusMessage = "Checking for update availability...";
        }
        #endregion

        #region *** Commands

        private bool CanPerformUpdateCommand()
        {
            return this.ShowUpdateBtn;
        }

        /// <summary>
        /// Applies the update that the main window's update service has ready, as the view's
        /// Update button does.
        /// </summary>
        private void ExecutePerformUpdate()
        {
            // The null-conditional chain gives null when there is no application, no main window,
            // or a main window of another type, and then nothing happens. Otherwise the update is
            // applied only when the service reports one ready.
            UpdateService updateService = (Application.Current?.MainWindow as MainWindow)?.GetUpdateService();
            if (updateService != null && updateService.HasUpdateReady)
                updateService.ApplyUpdate();
        }
        #endregion

    }
}
