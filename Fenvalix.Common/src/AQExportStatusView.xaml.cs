/*
 * A themed dialog that shows an export status message with the file path in parentheses, scaled by
 * the global zoom factor. Its buttons open the transfer log or close the dialog with a false or
 * true result, so a ShowDialog caller can tell which one was chosen.
 */
using DevExpress.Xpf.Grid;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Xpf.Core;


namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for AQExportStatusView.xaml
    /// </summary>
    public partial class AQExportStatusView : ThemedWindow
    {
        public AQExportStatusView(string status, string FilePath)
        {
            this.InitializeComponent();
            // The content is scaled, and the window's height and width are multiplied by the same
            // factor, so the scaled content still fits. At a scale of 1.5, a 300-wide window
            // becomes 450.
            double scale = FenvalixGlobal.ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(scale, scale);
            this.Height *= scale; this.Width *= scale;
            this.StatusText.Text = status;
            this.filepath.Text = $"({FilePath})";
        }

        private void viewLogBtn_Click(object sender, RoutedEventArgs e)
        {
            LogUtil.ViewLog(LogUtil.XferLogFilePath);
        }

        private void importLaterBtn_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes a window opened with ShowDialog, and ShowDialog then
            // returns this value.
            DialogResult = false;
        }

        private void importDoneBtn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
