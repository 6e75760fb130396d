/*
 * Merge confirmation dialog scaled to the application zoom level, with merge and cancel each
 * setting the dialog result at most once.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class ListEditorMergeView
    {
        bool _closed;

        public ListEditorMergeView()
        {
            InitializeComponent();
            // Width and height are multiplied by the same scale as the content transform, so a
            // 1.25 scale turns 400 by 200 into 500 by 250.
            double scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)this.Content).LayoutTransform = new System.Windows.Media.ScaleTransform(scale, scale);
            this.Height *= scale;
            this.Width *= scale;
        }

        /// <summary>
        /// Setting a true dialog result closes the dialog and reports the merge choice to the
        /// caller.
        /// </summary>
        private void mergeBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                DialogResult = true;
            }
        }
        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                DialogResult = false;
            }
        }
    }

}
