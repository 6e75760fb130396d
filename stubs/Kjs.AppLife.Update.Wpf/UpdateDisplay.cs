// Stands in for Kjs.AppLife.Update.Wpf (not served here): the update display control, holding an UpdateController with the settings it is given.
using System;
using System.Windows;
using System.Windows.Controls;
using Kjs.AppLife.Update.Controller;

namespace Kjs.AppLife.Update.Wpf
{
    public class UpdateDisplay : Control
    {
        public UpdateController UpdateController { get; } = new UpdateController();
        public string PublicKeyToken { get => UpdateController.PublicKeyToken; set => UpdateController.PublicKeyToken = value; }
        public string UpdateLocation { get => UpdateController.UpdateLocation; set => UpdateController.UpdateLocation = value; }
        public Guid ApplicationId { get => UpdateController.ApplicationId; set => UpdateController.ApplicationId = value; }
        public string ApplicationName { get; set; }
        /// <summary>
        /// AutoHideDelaySeconds, RecheckDelayMinutes, DisplayMode and IsDetailsOpen are only stored
        /// here and change nothing, unlike the real control's display.
        /// </summary>
        public int AutoHideDelaySeconds { get; set; }
        public int RecheckDelayMinutes { get; set; }
        public ControllerDisplayMode DisplayMode { get; set; }
        public bool IsDetailsOpen { get; set; }
        public event RoutedEventHandler UpdateReady;
        public void StartUpdateCheck() { if (!UpdateController.IsBusy) UpdateController.CheckForUpdateAsync(); }
    }
}
