/*
 * A dialog that receives a file path, scales itself to the application's zoom, and closes with
 * true once the view model confirms that the file exists, or with false on cancel.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using DevExpress.Xpf.Core;
    using System.Windows;
    using System.Windows.Media;

    /// <summary>
    /// Interaction logic for ResetFileLocationView.xaml
    /// </summary>
    public partial class ResetFileLocationView : ThemedWindow
    {
        /// <summary>
        /// Ensures that DialogResult is assigned at most once across both buttons.
        /// </summary>
        private bool _closed = false;

        public ResetFileLocationView(string filePath)
        {
            InitializeComponent();
            // Apply the zoom factor so that it fits the owner.
            var zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            // Size is scaled by the same factor as the layout transform; at a zoom of 1.25, a
            // width of 400 becomes 500.
            this.Height *= zoomScale;
            this.Width *= zoomScale;

            (this.DataContext as ResetFileLocationViewModel).FilePath = filePath;
        }

        private void okButton_Click(object sender, RoutedEventArgs e)
        {
            // If user made incorrect local path selection, stop right here.
            if (!(this.DataContext as ResetFileLocationViewModel).CheckSavePath())
            {
                // A failed check leaves the window open, and CheckSavePath has already warned the
                // user.
                return;
            }

            if (!_closed)
            {
                _closed = true;

                this.DialogResult = true;
            }
        }

        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;

                this.DialogResult = false;
            }
        }

    }
}
