/*
 * Collects media export settings in a themed dialog: a target folder, typed or picked with a
 * folder browser, and a choice between reference and copy. The constructor seeds both from its
 * arguments and enlarges the window by the global zoom scale. The caller reads the result from
 * DialogResult.
 */
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Fenvalix.Common
{
    public partial class MediaExportOptionsView : ThemedWindow
    {
        public MediaExportOptionsView(string defaultLoc, bool byRef)
        {
            this.InitializeComponent();

            MediaLoc.Text = defaultLoc;
            // Exactly one of the two radio buttons is checked from the start, so the dialog never
            // opens with no mode chosen.
            if (byRef)
                refBtn.IsChecked = true;
            else
                copyBtn.IsChecked = true;

            // Scale the window size and content by the current ZoomScale
            double zoomScale = FenvalixGlobal.ZoomScale;
            (base.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            // The layout transform enlarges only the content, so the window itself is grown by the
            // same factor to keep the scaled content from being clipped.
            base.Height *= zoomScale;
            base.Width *= zoomScale;
        }
        
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult on a window opened with ShowDialog also closes it.
            this.DialogResult = false;
        }

        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }

        private void Browse_Click(object sender, RoutedEventArgs e)
        {
            using (System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog())
            {
                dialog.Description = "Choose the folder where the media copy is to be saved.";
                // The path box changes only when the user confirms; cancelling keeps the previous
                // text.
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    MediaLoc.Text = dialog.SelectedPath;
                }
            }
        }
    }
}
