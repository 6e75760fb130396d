/*
 * Window for the bulk edit conflicts report, scaled by the application's ZoomScale; OK closes it
 * with a true DialogResult and Cancel with false.
 */
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Logic behind bulk edit conflicts report
    /// </summary>
    public partial class BulkEditConflictsView : Window
    {
        public BulkEditConflictsView()
        {
            InitializeComponent();
            double Scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)base.Content).LayoutTransform =
                       new ScaleTransform(Scale, Scale);
            base.Height *= Scale;
            base.Width *= Scale;
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            // The button is disabled before DialogResult is set, so a repeated click cannot assign
            // the result a second time.
            this.okBtn.IsEnabled = false;
            base.DialogResult = true;
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            this.cancelBtn.IsEnabled = false;
            base.DialogResult = false;
        }
    }
}
