/*
 * Code-behind for a themed comparison window that scales its content by the application's
 * ZoomScale when it is built, and only hides when its close button is clicked.
 */
using System.Linq;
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
    /// Interaction logic for DetailComparisonView.xaml
    /// </summary>
    public partial class DetailComparisonView : DevExpress.Xpf.Core.ThemedWindow
    {
        public DetailComparisonView()
        {
            InitializeComponent();
            //Zoom is the scale from first run page
            double tempScale = ( Application.Current as App).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(tempScale, tempScale);
            // The window size is multiplied as well, so the scaled content still fits; at 1.25, a
            // 400-wide window becomes 500 wide.
            this.Height *= tempScale; this.Width *= tempScale;
        }

        private void detailsCloseBtn_Click(object sender, RoutedEventArgs e)
        {
            // Hiding keeps this instance alive, so it can be shown again.
            this.Hide();
        }
    }
}
