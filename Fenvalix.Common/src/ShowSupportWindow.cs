/*
 * A themed window that reports a problem and offers four actions: open the log file, send a
 * support report, exit the application, or continue. The constructor picks the lead text from the
 * application name, keeps the dialog service, and scales the window by the global zoom. Sending a
 * report passes that dialog service and the two message blocks to a SupportReport.
 */
using System;
using System.Windows;
using System.Windows.Input;
using DevExpress.Xpf.Core;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for ShowSupportWindow.xaml
    /// </summary>
    public partial class ShowSupportWindow : ThemedWindow
    {
        private IFenvalixDialogService _dialogService;

        private void LogBtn_Click(object sender, RoutedEventArgs e)
        {
            // An empty log path makes the button do nothing; otherwise the log file path is
            // started as a process.
            if (!string.IsNullOrEmpty(LogUtil.LogFilePath))
            {
                var p = new System.Diagnostics.Process();
                p.EnableRaisingEvents = false;
                p.StartInfo.FileName = LogUtil.LogFilePath;
                p.Start();
            }
        }

        private void SendReportBtn_Click(object sender, RoutedEventArgs e)
        {
            // The two message blocks are joined with a line break to form the report body;
            // ShowDialog blocks until the report window is dismissed.
            SupportReport report = new SupportReport(MessageBlock.Text + Environment.NewLine + ErrMessageBlock.Text, _dialogService);
            report.ShowDialog();
            report.Close();
        }

        private void ExitBtn_Click(object sender, RoutedEventArgs e)
        {
            // The unstable flag is set before the shutdown request is made.
            ShutdownService.UnstableShutdownInProgress = true;
            ShutdownService.RequestShutdown(canShutdown: true);
        }

        private void ContinueBtn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        #region Ctor
        public ShowSupportWindow(IFenvalixDialogService dSvc)
        {
            this.InitializeComponent();
            // Clears any cursor override, such as a wait cursor still set when the problem
            // occurred.
            Mouse.OverrideCursor = null;
            string _appName = SystemInfo.ApplicationName();
            // The Editor check runs first, so a name holding both words gets the editor text; a
            // name with "Fenvalix" but not "Editor" keeps the XAML lead text.
            if (_appName.Contains("Editor"))
                leadlabel.Content = "Template Editor has a problem:";
            else if (!_appName.Contains("Fenvalix"))
                leadlabel.Content = "A problem has occurred:";
            _dialogService = dSvc;

            //Dialos box Zoom //U2025
            double stdz = FenvalixGlobal.ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(stdz, stdz);
            // The window is enlarged by the same factor as its content; at zoom 1.25 a 400-wide
            // window becomes 500 wide.
            this.Height *= stdz;
            this.Width *= stdz;
        }
        #endregion

    }
}
