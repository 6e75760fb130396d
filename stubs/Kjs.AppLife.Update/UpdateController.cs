// Stands in for Kjs.AppLife.Update (not served here): an updater whose update server cannot be had. It keeps the update location it is given and never contacts it; every check and download ends with an error.
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Kjs.AppLife.Update.Controller
{
    public enum ControllerDisplayMode { Simple, Details }
    public enum UpdateStartingResponse { Allow, Cancel }

    public class UpdateInformation
    {
        public Version Version { get; set; }
        public DateTime PostedDate { get; set; }
        public long FileSize { get; set; }
        public string HistoricalSummary { get; set; }
    }

    public class CheckForUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        public CheckForUpdateCompletedEventArgs(Exception error, bool cancelled) : base(error, cancelled, null) { }
        public bool Result { get; set; }
        public IList<UpdateInformation> AvailableUpdates { get; set; } = new List<UpdateInformation>();
    }

    public class UpdateFoundEventArgs : EventArgs
    {
        public IList<UpdateInformation> AvailableUpdates { get; set; } = new List<UpdateInformation>();
    }

    public class DownloadUpdateProgressChangedEventArgs : ProgressChangedEventArgs
    {
        public DownloadUpdateProgressChangedEventArgs(int progressPercentage) : base(progressPercentage, null) { }
    }

    public class UpdateStartingEventArgs : EventArgs
    {
        public UpdateStartingResponse Response { get; set; }
    }

    public class UpdateController : Component
    {
        AsyncOperation operation;
        bool cancel;
        public string PublicKeyToken { get; set; }
        public string UpdateLocation { get; set; }
        public Guid ApplicationId { get; set; }
        public UpdateInformation CurrentUpdate { get; private set; }
        public bool IsBusy => operation != null;
        /// <summary>
        /// UpdateFound, DownloadUpdateProgressChanged and UpdateStarting are never raised and
        /// CurrentUpdate stays null in this stub, unlike the real controller, which raises these
        /// events as it finds and downloads an update.
        /// </summary>
        public event EventHandler<UpdateFoundEventArgs> UpdateFound;
        public event EventHandler<CheckForUpdateCompletedEventArgs> CheckForUpdateCompleted;
        public event EventHandler<DownloadUpdateProgressChangedEventArgs> DownloadUpdateProgressChanged;
        public event AsyncCompletedEventHandler DownloadUpdateCompleted;
        public event EventHandler<UpdateStartingEventArgs> UpdateStarting;

        Exception Unreachable() => new InvalidOperationException($"The update location {UpdateLocation} cannot be reached from this build.");

        void Start(Action<bool> complete)
        {
            if (IsBusy) throw new InvalidOperationException("An update operation is already in progress.");
            operation = AsyncOperationManager.CreateOperation(null);
            operation.PostOperationCompleted(_ => { bool c = cancel; operation = null; cancel = false; complete(c); }, null);
        }

        public void CheckForUpdateAsync() => Start(cancelled => CheckForUpdateCompleted?.Invoke(this, new CheckForUpdateCompletedEventArgs(cancelled ? null : Unreachable(), cancelled)));
        public void DownloadUpdateAsync() => Start(cancelled => DownloadUpdateCompleted?.Invoke(this, new AsyncCompletedEventArgs(cancelled ? null : Unreachable(), cancelled, null)));
        public void CancelAsync() => cancel = IsBusy;
        /// <summary>
        /// ApplyUpdate always throws in this stub, whereas the real controller applies a downloaded
        /// update.
        /// </summary>
        public void ApplyUpdate() => throw new InvalidOperationException("No update has been downloaded.");
    }
}
