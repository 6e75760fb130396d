/*
 * Shows a themed dialog scaled by the application's zoom factor, which closes with a true dialog
 * result when OK is pressed.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Fenvalix.Common;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for UpdatePageView.xaml
    /// </summary>
    public partial class UpdatePageView : ThemedWindow
    {
        public UpdatePageView()
        {
            InitializeComponent();
            var zoomscale = ((App)System.Windows.Application.Current).ZoomScale;

            (Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(zoomscale, zoomscale);
            // The content is scaled by a layout transform, so the window size grows by the same
            // factor; at zoom 1.25 a window 400 wide becomes 500 wide.
            Height *= zoomscale;
            Width *= zoomscale;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }
    }
}
