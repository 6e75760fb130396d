/*
 * Dialog window scaled by the application's ZoomScale; its button reports a positive DialogResult
 * once and then hides the window.
 */
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    public partial class AdvancedFilterView : DevExpress.Xpf.Core.ThemedWindow
    {
        private bool _closed;
        public AdvancedFilterView()
        {
            InitializeComponent();
            double Scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)base.Content).LayoutTransform =
                       new ScaleTransform(Scale, Scale);
            // The window frame grows by the same factor as the scaled content, e.g. 400 wide at
            // ZoomScale 1.25 becomes 500.
            base.Height *= Scale;
            base.Width *= Scale;
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                DialogResult = true;
            }
            this.Hide();
        }
    }
    
}
