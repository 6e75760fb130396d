/*
 * Yes/no confirmation dialog whose size follows the application zoom scale and which sets its
 * dialog result at most once.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class ListEditorConfirmView
    {
        /// <summary>
        /// Set by the first button click so later clicks do not reassign the dialog result.
        /// </summary>
        bool _closed;

        public ListEditorConfirmView()
        {
            InitializeComponent();
            // The zoom scale is applied to both content and window size, e.g. a 300-wide window at
            // scale 1.5 becomes 450 wide so scaled content still fits.
            double scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)this.Content).LayoutTransform = new System.Windows.Media.ScaleTransform(scale, scale);
            this.Height *= scale;
            this.Width *= scale;
        }

        private void yesBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                DialogResult = true;
            }
        }
        private void noBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                DialogResult = false;
            }
        }
    }
}
