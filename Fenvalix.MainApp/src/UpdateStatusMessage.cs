namespace Fenvalix.MainApp
{
    using Kjs.AppLife.Update.Controller;
    using Kjs.AppLife.Update.Wpf;

    /// <summary>
    /// Defaults describe an up-to-date state: full progress, no error, no cancel. A message sent
    /// without overrides reports nothing pending.
    /// </summary>
    public class UpdateStatusMessage
    {
        // The update controller object that will perform the update control
        public UpdateController UpdateController { get; set; }

        // The status message that will be displayed on the update popup
        public UpdateStatusTypes StatusType { get; set; } = UpdateStatusTypes.UpToDate;

        // The error message that is to be displayed if there is a problem with the update process
        public string ErrorMsg { get; set; } = string.Empty;

        // The update status message text
        public string StatusText { get; set; } = string.Empty;

        /// <summary>
        /// Holds 0 to 100; it defaults to 100 so an unset message shows a finished bar.
        /// </summary>
        public int PercentComplete { get; set; } = 100;

        // Indicates Cancel button was selected and process should be terminated
        public bool CancelAction { get; set; } = false;
    }
}
