/*
 * Code-behind for a themed summary window that applies the application's ZoomScale to its content
 * when it is built, and only hides when its close button is clicked.
 */
using System.Windows;
using System.Windows.Media.Converters;
using DevExpress.Xpf.Grid;
using LogUtil = Fenvalix.Common.LogUtil;
using ELogPriority = Fenvalix.Common.ELogPriority;
using Fenvalix.DataService.Wrappers;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DetailedSummaryView.xaml
    /// </summary>
    public partial class DetailedSummaryView : DevExpress.Xpf.Core.ThemedWindow
    {
        private double _zoomScale = 1;
        public DetailedSummaryView()
        {
            InitializeComponent();
            // Only the content is scaled here; the window's own Height and Width are left
            // unchanged.
            _zoomScale = (Application.Current as App).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);
        }

        private void detailsCloseBtn_Click(object sender, RoutedEventArgs e)
        {
            // Hide keeps the instance, so it can be shown again.
            this.Hide();
        }
    }
}
