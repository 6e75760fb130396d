/*
 * A themed dialog, scaled by the application's zoom factor, that closes with a true result when
 * its close button is clicked.
 */
namespace Fenvalix.MainApp
{
    using System.Windows;

    using DevExpress.Xpf.Core;
    using System.Windows.Media;

    /// <summary>
    /// Interaction logic for MediaInfoView.xaml
    /// </summary>
    public partial class MediaInfoView : ThemedWindow
    {
        public MediaInfoView()
        {
            this.InitializeComponent();
            double zoom = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom, zoom);
            Height *= zoom;
            Width *= zoom;
        }
        /// <summary>
        /// Set on the first click, so DialogResult is assigned only once even if clicks repeat.
        /// </summary>
        private bool _closed;
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                DialogResult = true;
            }
        }
    }
}
