using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Xpf.Core;

namespace Fenvalix.Common
{
    /// <summary>
    /// For producing the import export utility message window
    /// </summary>
    public partial class ShowImpExpCompletionWindow : ThemedWindow
    {
        private IFenvalixDialogService _dialogService;

        public ShowImpExpCompletionWindow(IFenvalixDialogService dSvc)
        {
            InitializeComponent();
            // "Editor" is tested first, so a name containing both words gets the editor text.
            // Names containing "Fenvalix" but not "Editor" keep the XAML text.
            string appName = SystemInfo.ApplicationName();
            if (appName.Contains("Editor")) { leadlabel.Content = "Template Editor has a problem:"; }
            else if (!appName.Contains("Fenvalix")) { leadlabel.Content = "The import/export operation has completed with issues:"; }
            _dialogService = dSvc;
            double zoomScale = FenvalixGlobal.ZoomScale;
            ((FrameworkElement)Content).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            Height *= zoomScale;
            Width *= zoomScale;
        }

        private void LogBtn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Does nothing when no transfer log path is set. Otherwise the file is opened by the
            // program associated with its type.
            if (!string.IsNullOrEmpty(LogUtil.XferLogFilePath))   // if we made and used a log file
            {
                Process impexprtlog = new Process { EnableRaisingEvents = false, StartInfo = { FileName = LogUtil.XferLogFilePath } };
                impexprtlog.Start();        //open the log file
            }
        }

        private void SendReportBtn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // The support report gets the message and error text joined by a newline. The report
            // window is closed once its modal loop returns.
            SupportReport sr = new SupportReport(MessageBlock.Text + System.Environment.NewLine + ErrMessageBlock.Text, _dialogService);
            sr.ShowDialog();
            sr.Close();

        }
        /// <summary>
        /// allows user to exit system
        /// </summary>
        private void ExitBtn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            ShutdownService.UnstableShutdownInProgress = true;          // Avoids opening Report Picker
            ShutdownService.RequestShutdown(true, false);
        }
        private void ContinueBtn_Click(object sender, System.Windows.RoutedEventArgs e) { Close(); }    //allows user to continue

    }
}
