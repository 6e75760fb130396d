/*
 * Dialog window scaled by the application's ZoomScale; its button reports a positive DialogResult
 * once and then hides the window.
 */
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    public partial class AdvancedSearchView : DevExpress.Xpf.Core.ThemedWindow
    {
        private bool _closed;
        public AdvancedSearchView()
        {
            InitializeComponent();
            double Scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)base.Content).LayoutTransform =
                       new ScaleTransform(Scale, Scale);
            base.Height *= Scale;
            base.Width *= Scale;
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                // The flag keeps later clicks from assigning DialogResult again; those clicks only
                // hide the window.
                _closed = true;
                DialogResult = true;
            }
            this.Hide();
        }
    }
    
}
