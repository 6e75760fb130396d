/*
 * Shows a status message and the related file path in parentheses, scaled by the global zoom with
 * the window size grown to match. The caller reads DialogResult, which is false for import later
 * and true for import done. Viewing the log opens the transfer log file and leaves the dialog
 * open.
 */
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for RMExportStatusView.xaml
    /// </summary>
    public partial class RMExportStatusView : ThemedWindow
    {
        public RMExportStatusView( string status, string FilePath)
        {
            InitializeComponent();
            double scale = FenvalixGlobal.ZoomScale;
            ((FrameworkElement)this.Content).LayoutTransform = new System.Windows.Media.ScaleTransform(scale, scale);
            this.Height = this.Height * scale;
            this.Width = this.Width * scale;
            this.StatusText.Text = status;
            this.filepath.Text = "(" + FilePath + ")";
        }

        // "View Log File" clicked
        private void viewLogBtn_Click(object sender, RoutedEventArgs e)
        {
            LogUtil.ViewLog(LogUtil.XferLogFilePath);
        }

        /// <summary>
        /// Setting DialogResult closes a window that was shown with ShowDialog.
        /// </summary>
        private void importLaterBtn_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

        private void importDoneBtn_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
