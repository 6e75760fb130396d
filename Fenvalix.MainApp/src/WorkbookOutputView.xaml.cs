/*
 * Shows a themed window whose content and size follow the application's zoom, and closes it with
 * DialogResult true from its button.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for WorkbookOutputView.xaml
    /// </summary>
    public partial class WorkbookOutputView : ThemedWindow
    {
        public WorkbookOutputView()
        {
            this.InitializeComponent();

            double _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);
            // The size set by InitializeComponent is multiplied in place, so a height of 600 at
            // ZoomScale 1.5 opens at 900.
            this.Height *= _zoomScale;
            this.Width *= _zoomScale;
        }

        private void SimpleButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
