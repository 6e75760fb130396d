using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Controls.Primitives;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for UserNameView.xaml
    /// </summary>
    public partial class UserNameView : DevExpress.Xpf.Core.ThemedWindow
    {
        #region Initialization

        public UserNameView()
        {
            InitializeComponent();

            // Persist data context.
            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).MainVM;

            // The preview key down event handler will eat the escape key and
            // trigger the control that called it to close.
            this.PreviewKeyDown += CloseOnEscape;

            // Get zoom ratio from main app.
            double zoomRatio = ((App)Application.Current).ZoomScale;
            // Apply zoom transform to latest display
            ((FrameworkElement)this.Content).LayoutTransform = new ScaleTransform(zoomRatio, zoomRatio);
            // Height and Width are scaled together with the content so the zoomed layout is not
            // clipped; at a zoom ratio of 1.5 a 200 by 300 window becomes 300 by 450.
            this.Height = this.Height * zoomRatio;
            this.Width = this.Width * zoomRatio;

        }

        #endregion  // Initialization
        #region Control Events

        private void CloseOnEscape(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                // Escape goes through the same path as the Cancel button, so the _closed guard
                // also covers it.
                cancelBtn_Click(sender, e);
                // Marking the key handled stops Escape from reaching other handlers once the
                // dialog has started to close.
                e.Handled = true;
            }
        }


        /// <summary>
        /// Set once DialogResult has been assigned; a second assignment would close the window
        /// again.
        /// </summary>
        private bool _closed = false;
        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            // The command decides whether a name is chosen; when it refuses, the dialog stays open
            // and only shows a warning.
            if (((MainViewModel)DataContext).UserNameEntryCommand.CanExecute(null))
            {
                ((MainViewModel)DataContext).UserNameEntryCommand.Execute(null);

                //  Close without activating twice.
                if (!_closed)
                {
                    _closed = true;
                    // Setting DialogResult closes a window shown with ShowDialog and returns true
                    // to the caller.
                    this.DialogResult = true;
                }
            }
            else
            {
                MessageBox.Show("No user name has been selected.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                // A false DialogResult tells the caller the user cancelled; no command runs on
                // this path.
                this.DialogResult = false;
            }
        }

        /// <summary>
        /// The handler is removed on Closing so the escape handler stops running for a window that
        /// is going away.
        /// </summary>
        private void loginView_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Already loaded and don't need it hanging around.
            PreviewKeyDown -= CloseOnEscape;
        }

        #endregion
    }
}
