/*
 * A themed dialog that scales its content and size by the application zoom factor. It closes with
 * a true result for OK or false for cancel, and only the first click sets the result.
 */
using System.Windows;
using System.Windows.Media;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for GedcomDesignationView.xaml
    /// </summary>
    public partial class GedcomDesignationView : ThemedWindow
    {
        private double _zoomScale = 1.0; // Default zoom scale is 100%
        /// <summary>
        /// Set by whichever button handler runs first, so a later OK or cancel click cannot change
        /// DialogResult again.
        /// </summary>
        private bool _closed = false;

        public GedcomDesignationView()
        {
            InitializeComponent();

            _zoomScale = ((App)App.Current).ZoomScale;

            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);

            // The window size is scaled to match the transformed content, so a 400-wide window at
            // zoom 1.25 becomes 500 wide.
            this.Height = this.Height * _zoomScale;
            this.Width = this.Width * _zoomScale;
        }

        private void gedcomOK_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = true;
            }
        }

        private void cancel_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = false;
            }
        }
    }
}
