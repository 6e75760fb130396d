/*
 * Sets up a themed alert window: its content is scaled by the application-wide zoom factor, and
 * the designed height and width are multiplied by the same factor so the enlarged content still
 * fits.
 */
using DevExpress.Xpf.Core;
using System.Windows;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DBUpgradeAlert.xaml
    /// </summary>
    public partial class DBUpgradeAlert : ThemedWindow
    {
        public DBUpgradeAlert()
        {
            InitializeComponent();
            double _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(_zoomScale, _zoomScale);
            // At zoom 1.5, a window designed 300 high opens 450 high.
            this.Height *= _zoomScale;
            this.Width *= _zoomScale;
        }
    }
}
