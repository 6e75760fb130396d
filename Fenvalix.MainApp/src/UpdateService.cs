/*
 * Runs a software update check, download and install through an update controller, and keeps the
 * outcome in public state for callers to read. Either constructor subscribes the same five
 * handlers to the controller. Those handlers update NewReleaseFound, CheckWasCompleted,
 * HasUpdateReady, CurrentStatus, LastErrorMsg and CurrentInfo on the application dispatcher, and
 * then broadcast an UpdateStatusMessage through Messenger.Default. A caller starts work with
 * InitiateCheckForUpdates, then StartDownload, then ApplyUpdate, and can poll OperationInProgress
 * or call CancelOperation in between. Dispose removes the five handler subscriptions before it
 * disposes the controller.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.PropertyGrid;
using Kjs.AppLife.Update.Controller;
using System;
using System.Text;
using System.Windows;

namespace Fenvalix.MainApp
{
    public class UpdateService : IDisposable
    {
        private bool disposedValue;
        /// <summary>
        /// Starts at 100 so that the first progress event of a download, being below 100, always
        /// passes the throttle in the progress handler and is reported.
        /// </summary>
        private int lastPercentage = 100;
        /// <summary>
        /// Null until a constructor assigns it, and null again after Dispose. The public methods
        /// that check for null then do nothing or return false.
        /// </summary>
        private UpdateController mController = null;

        public bool NewReleaseFound { get; set; }

        public bool HasUpdateReady { get; set; }

        public bool CheckWasCompleted { get; set; }

        public UpdateStatusTypes CurrentStatus { get; set; }

        public string LastErrorMsg { get; set; }  

        public UpdateInformation CurrentInfo { get; set; }   

        /// <summary>
        /// This constructor subscribes to the controller events, so status messages,
        /// progress and completion state come from an instance built this way.
        /// </summary>
        public UpdateService()
        {
            // The field is still null at this point, so this branch always runs and builds a
            // controller with a fixed key token, update location and the application id taken from
            // MainWindow.
            if (mController == null)
            {                

                mController
                    = new UpdateController();
                mController.PublicKeyToken = "<RSAKeyValue><Modulus>YOUR_UPDATE_PUBLIC_KEY_MODULUS</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
                mController.UpdateLocation = "http://updates.example/updates5";

                mController.ApplicationId = MainWindow.AppUpdID;

                mController.UpdateFound += MController_UpdateFound;
                mController.CheckForUpdateCompleted += mController_CheckForUpdateCompleted;
                mController.DownloadUpdateProgressChanged += MController_DownloadUpdateProgressChanged;
                mController.DownloadUpdateCompleted += mController_DownloadCompleted;
                mController.UpdateStarting += mController_UpdateStarting;

            }

            // Only CurrentStatus and CurrentInfo are set here; the boolean flags keep their
            // default of false.
            this.CurrentStatus = UpdateStatusTypes.Undetermined;

            this.CurrentInfo = null;
        }

        /// <summary>
        /// Uses a controller supplied by the caller and subscribes the same handlers as the
        /// parameterless constructor. If controller is null, nothing is subscribed and the service
        /// stays inert: InitiateCheckForUpdates does nothing, StartDownload returns false and
        /// OperationInProgress returns false.
        /// </summary>
        public UpdateService(UpdateController controller)
        {
            if (controller != null)
            {
                mController = controller;

                mController.UpdateFound += MController_UpdateFound;
                mController.CheckForUpdateCompleted += mController_CheckForUpdateCompleted;
                mController.DownloadUpdateProgressChanged += MController_DownloadUpdateProgressChanged;
                mController.DownloadUpdateCompleted += mController_DownloadCompleted;
                mController.UpdateStarting += mController_UpdateStarting;
            }

            this.CheckWasCompleted = false;

            this.NewReleaseFound = false;

            this.HasUpdateReady = false;

            this.LastErrorMsg = String.Empty;

            // Takes whatever update the supplied controller already holds, so a controller that
            // has already checked or downloaded shows its update at once.
            this.CurrentInfo = mController?.CurrentUpdate;
        }


        public void InitiateCheckForUpdates()
        {
            if (mController != null)
            {
                // The IsBusy guard keeps check, download and install operations from overlapping.
                // A call made while busy is ignored without any message or status change.
                if (!mController.IsBusy)
                {
                    mController.CheckForUpdateAsync();
                    // These flags are reset after the asynchronous check is started. The completed
                    // handler marshals onto the dispatcher, so when it runs on the UI thread these
                    // resets have already happened.
                    this.LastErrorMsg = String.Empty;
                    this.CheckWasCompleted = false;
                    this.NewReleaseFound = false;

                    UpdateStatusMessage updStatusMsg
                        = new UpdateStatusMessage()
                        {
                            UpdateController = mController,
                            ErrorMsg = string.Empty,
                            StatusText = "Checking for updates...",
                            StatusType = UpdateStatusTypes.StartingCheck
                        };
                    Messenger.Default.Send(updStatusMsg);

                    this.CurrentStatus = UpdateStatusTypes.StartingCheck;
                }             
            }

        }

        private void mController_CheckForUpdateCompleted(object sender,
            CheckForUpdateCompletedEventArgs e)
        {
            // Invoke is synchronous, so the controller's thread waits until the state has been
            // updated and the message has been sent on the dispatcher thread.
            Application.Current.Dispatcher.Invoke(() =>
            {

                this.CurrentInfo = mController.CurrentUpdate;

                UpdateStatusMessage updStatusMsg = new UpdateStatusMessage()
                {
                    UpdateController = mController
                };

                this.LastErrorMsg = String.Empty;

                if (e.Error != null)
                {
                    Fenvalix.Common.LogUtil.LogException(e.Error);

                    updStatusMsg.StatusType
                        = UpdateStatusTypes.CheckingError;

                    updStatusMsg.ErrorMsg = e.Error.Message;

                    // Builds LastErrorMsg as the outer message, a newline, and the inner message
                    // when there is one. For example, "Check failed" wrapping "Host unreachable"
                    // gives "Check failed", a line break and "Host unreachable". With no inner
                    // exception the text ends in the newline.
                    StringBuilder sb = new StringBuilder();

                    sb.Append(e.Error.Message);
                    sb.Append(Environment.NewLine);

                    if (e.Error.InnerException != null)
                    {
                        sb.Append(e.Error.InnerException.Message);
                    }
                    this.LastErrorMsg = sb.ToString();

                    this.CheckWasCompleted = false;
                    updStatusMsg.StatusType = UpdateStatusTypes.CheckingError;

                    this.CurrentStatus = UpdateStatusTypes.CheckingError;                    
                }
                else if (!e.Cancelled)
                {
                    // The operation completed with no exceptions or cancellation.

                    if (e.Result)
                    {
                        // A true Result means a newer release exists, so this branch sets both
                        // NewReleaseFound and CheckWasCompleted, and the status becomes
                        // NewReleaseAvailable.
                        Common.LogUtil.Log("Updated version of Fenvalix found.",
                            Common.ELogPriority.Information);
                        updStatusMsg.StatusType = UpdateStatusTypes.NewReleaseAvailable;
                        updStatusMsg.StatusText = "An updated version has been found.";
                        NewReleaseFound = true;
                        CheckWasCompleted = true;
                        this.CurrentStatus = UpdateStatusTypes.NewReleaseAvailable;
                    }
                    else
                    {
                        Common.LogUtil.Log("Fenvalix software version is current.",
                            Common.ELogPriority.Information);
                        updStatusMsg.StatusType = UpdateStatusTypes.UpToDate;
                        updStatusMsg.StatusText = "Fenvalix is up to date.";
                        this.CheckWasCompleted = true;
                        this.CurrentStatus = UpdateStatusTypes.UpToDate;
                    }
                }
                else
                {
                    // The operation was cancelled.
                    Common.LogUtil.Log("Fenvalix software version check was cancelled.",
                            Common.ELogPriority.Information);
                    updStatusMsg.StatusType = UpdateStatusTypes.OperationCancelled;
                    updStatusMsg.StatusText = "The update check was cancelled.";

                    // On cancel, the status becomes NewReleaseAvailable only if CheckWasCompleted
                    // was still true from an earlier successful check. Otherwise it becomes
                    // Undetermined, and the flag is cleared in both cases.
                    if (CheckWasCompleted)
                    {
                        this.CurrentStatus = UpdateStatusTypes.NewReleaseAvailable;
                    }
                    else
                    {
                        this.CurrentStatus = UpdateStatusTypes.Undetermined;
                    }
                    CheckWasCompleted = false;
                }

                // A single message is sent for all three outcomes. Its StatusType and the texts
                // set in the branch above say which outcome it was.
                Messenger.Default.Send(updStatusMsg);

            });

        } // mController_CheckForUpdateCompleted

        private void MController_UpdateFound(object sender, UpdateFoundEventArgs e)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                CurrentStatus = UpdateStatusTypes.NewReleaseAvailable;
                this.NewReleaseFound = true;
                this.LastErrorMsg = String.Empty;

                // Message
                UpdateStatusMessage updStatusMsg = new UpdateStatusMessage()
                {
                    UpdateController = mController,
                    ErrorMsg = String.Empty,
                    StatusText = "An updated version has been found.",
                    StatusType = UpdateStatusTypes.NewReleaseAvailable,
                    CancelAction = false
                };

                // The first available update is preferred. When the list is null or empty, the
                // handler falls back to the controller's CurrentUpdate, so CurrentInfo may still
                // be null.
                if ( e.AvailableUpdates != null && e.AvailableUpdates.Count > 0)
                {                    
                    this.CurrentInfo =  e.AvailableUpdates[0];
                }
                else
                {
                    this.CurrentInfo =  mController.CurrentUpdate;              
                }
                       
                Messenger.Default.Send(updStatusMsg);

                // CurrentStatus was already set at the start of this block. Setting it again after
                // Send means any recipient that changed it while handling the message is
                // overwritten.
                this.CurrentStatus = UpdateStatusTypes.NewReleaseAvailable;

            });
        }

        /// <summary>
        /// Returns true only when a download was actually started. It returns false when there is
        /// no controller or the controller is busy. LastErrorMsg and CurrentInfo are refreshed in
        /// every case.
        /// </summary>
        public bool StartDownload()
        {
            this.LastErrorMsg = String.Empty;
            this.CurrentInfo = mController?.CurrentUpdate;

            if (mController != null)
            {
                if (!mController.IsBusy)
                {
                    mController.DownloadUpdateAsync();
                    UpdateStatusMessage updStatusMsg = new UpdateStatusMessage()
                    {
                        UpdateController = mController,
                        ErrorMsg = String.Empty,
                        StatusText = "Starting download...",
                        StatusType = UpdateStatusTypes.Downloading,
                        CancelAction = false
                    };

                    Messenger.Default.Send(updStatusMsg);

                    this.CurrentStatus = UpdateStatusTypes.Downloading;

                    return true;                   
                }              

            }

            return false;
        } // StartDownload

        public void ApplyUpdate()
        {
            this.LastErrorMsg = String.Empty;          
            
            // Only asks the controller to apply the update. The controller's UpdateStarting event
            // then reaches mController_UpdateStarting, which decides whether to allow or cancel.
            mController.ApplyUpdate();
        }

        private void MController_DownloadUpdateProgressChanged(object sender, DownloadUpdateProgressChangedEventArgs e)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                this.CurrentStatus = UpdateStatusTypes.Downloading;

                this.LastErrorMsg = String.Empty;

                this.CurrentInfo = mController.CurrentUpdate;

                // Throttles progress messages to steps of at least five points. A drop below the
                // last value, as when a new download starts, or reaching 100, always sends.
                // Example: after 0 is reported, 3 is skipped, 5 is sent and becomes the new
                // baseline, 9 is skipped, and 100 is sent.
                if ((e.ProgressPercentage < lastPercentage)
                    || ((e.ProgressPercentage >= lastPercentage + 5) || (e.ProgressPercentage >= 100)))
                {
                    lastPercentage = e.ProgressPercentage;

                    UpdateStatusMessage updStatusMsg = new UpdateStatusMessage() {
                        UpdateController = mController,
                        ErrorMsg = String.Empty,
                        StatusText = "Downloading...",
                        StatusType = UpdateStatusTypes.Downloading,
                        PercentComplete = e.ProgressPercentage,
                        CancelAction = false
                    };

                    Messenger.Default.Send(updStatusMsg);

                }
                
                // Status and CurrentInfo are refreshed on every progress event, including the
                // throttled ones. Only the message is skipped.
                this.CurrentStatus = UpdateStatusTypes.Downloading;
            });

        } // MController_DownloadUpdateProgressChanged        


        private void mController_DownloadCompleted(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                this.CurrentInfo = mController.CurrentUpdate;

                // Every completion message carries PercentComplete 100, whether the download
                // succeeded, failed or was cancelled.
                UpdateStatusMessage updStatusMsg = new UpdateStatusMessage() {
                    UpdateController = mController,
                    PercentComplete = 100,                    
                };

                this.LastErrorMsg = String.Empty;
                // Cleared before the branches so that only a successful download leaves
                // HasUpdateReady true.
                this.HasUpdateReady = false;

                if (e.Error != null)
                {
                    Fenvalix.Common.LogUtil.LogException(e.Error);

                    updStatusMsg.StatusType
                        = UpdateStatusTypes.DownloadError;

                    updStatusMsg.ErrorMsg = e.Error.Message;

                    StringBuilder sb = new StringBuilder();

                    sb.Append(e.Error.Message);
                    sb.Append(Environment.NewLine);

                    if (e.Error.InnerException != null)
                    {
                        sb.Append(e.Error.InnerException.Message);
                    }
                    this.LastErrorMsg = sb.ToString();

                    // After a download error, the status goes back to NewReleaseAvailable instead
                    // of an error status, so state-based logic still sees a release on offer. The
                    // failure detail is in LastErrorMsg and the message.
                    this.CheckWasCompleted = false;

                    this.CurrentStatus = UpdateStatusTypes.NewReleaseAvailable;

                }
                else if (!e.Cancelled)
                {
                    Common.LogUtil.Log("Updated version of Fenvalix downloaded.",
                            Common.ELogPriority.Information);
                    updStatusMsg.StatusType = UpdateStatusTypes.ReadyToInstall;
                    updStatusMsg.StatusText = "An updated version is ready to install.";


                    // A finished download sets all three flags, since a ready update implies both
                    // a found release and a completed check.
                    NewReleaseFound = true;
                    CheckWasCompleted = true;
                    HasUpdateReady = true;

                    this.CurrentStatus = UpdateStatusTypes.ReadyToInstall;
                }
                else
                {
                    Common.LogUtil.Log("Fenvalix software download was cancelled.",
                            Common.ELogPriority.Information);

                    updStatusMsg.StatusType = UpdateStatusTypes.OperationCancelled;
                    updStatusMsg.StatusText = "The update download was cancelled.";

                    // A cancelled download also returns the status to NewReleaseAvailable, but
                    // clears CheckWasCompleted.
                    this.CurrentStatus = UpdateStatusTypes.NewReleaseAvailable;

                    CheckWasCompleted = false;
                  
                }

                Messenger.Default.Send(updStatusMsg);

            });

        } // mController_DownloadCompleted

        private void mController_UpdateStarting(object sender,
            UpdateStartingEventArgs e)
        {
            // Invoke is synchronous, so e.Response is set before the controller's event call
            // returns.
            Application.Current.Dispatcher.Invoke(() =>
            {
                this.CurrentStatus = UpdateStatusTypes.UpdateStarting;

                this.LastErrorMsg = String.Empty;
                this.CurrentInfo = mController.CurrentUpdate;

                UpdateStatusMessage updStatusMsg = new UpdateStatusMessage()
                {
                    UpdateController = mController,
                    ErrorMsg = String.Empty,
                    StatusText = "Updating Fenvalix Software...",
                    StatusType = this.CurrentStatus,
                    CancelAction = false
                };

                Messenger.Default.Send(updStatusMsg);

                this.CurrentStatus = UpdateStatusTypes.UpdateStarting;

                // CancelAction is read back after Send. When it is true, the controller is told to
                // cancel and the status becomes OperationCancelled; otherwise the update is
                // allowed.
                if (updStatusMsg.CancelAction)
                {
                    e.Response = UpdateStartingResponse.Cancel;
                    this.CurrentStatus = UpdateStatusTypes.OperationCancelled;
                }
                else
                {
                    e.Response = UpdateStartingResponse.Allow;
                }

            });

        } // mController_UpdateStarting

        /// <summary>
        /// Exposes the owned controller, or null when none was set or after Dispose.
        /// </summary>
        public UpdateController GetUpdateController()
        {
            return mController;
        }

        public bool OperationInProgress()
        {
            if (mController == null)
            {
                return false;
            }

            // Mirrors the controller's IsBusy, and reports false rather than throwing when no
            // controller is present.
            return mController.IsBusy;
        }

        public void CancelOperation()
        {
            // Cancels only when an operation is running. The outcome then arrives through the
            // matching completed handler, with its cancelled flag set.
            if (mController.IsBusy)
            {
                mController.CancelAsync();
            }  

        }

        /// <summary>
        /// The disposedValue guard makes repeated Dispose calls do nothing. A running operation is
        /// cancelled first, then all five handlers are removed before the controller is disposed,
        /// so none of them are called by this controller afterwards.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (mController != null)
                    {
                        if (mController.IsBusy)
                        {
                            mController.CancelAsync();
                        }

                        mController.CheckForUpdateCompleted -= mController_CheckForUpdateCompleted;
                        mController.UpdateStarting -= mController_UpdateStarting;
                        mController.UpdateFound -= MController_UpdateFound;
                        mController.DownloadUpdateProgressChanged -= MController_DownloadUpdateProgressChanged;
                        mController.DownloadUpdateCompleted -= mController_DownloadCompleted;
                        mController.Dispose();
                        mController = null;
                    }
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
           // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
           Dispose(disposing: true);
           // There is no finalizer here; this keeps the standard pattern in place for derived
           // classes that add one.
           GC.SuppressFinalize(this);
        }
    }
}
