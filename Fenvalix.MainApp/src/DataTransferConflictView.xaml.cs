using DevExpress.Xpf.Core;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DataTranserConflictView.xaml.
    /// The viewmodel for this view is the DataTransferMgrViewModel.
    /// </summary>
    public partial class DataTransferConflictView : ThemedWindow
    {
        private bool SelectionMade;
        private bool _closed;

        public DataTransferConflictView()
        {
            InitializeComponent();
            // SelectionMade tells Window_Closing whether a button closed the window or the user
            // did.
            SelectionMade = false;

            //
            // Zoom the window
            //
            double z = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(z, z);
            // The layout is scaled by the zoom factor, so the window grows by the same factor to
            // keep the content from being clipped. At zoom 1.5 the 600x450 window becomes 900x675.
            this.Height *= z;
            this.Width *= z;
        }

        private void overwriteButton_Click(object sender, RoutedEventArgs e)
        {
            // The command runs only if it can execute, but the dialog still closes with a result
            // either way.
            if (((DataTransferMgrViewModel)DataContext).OverwriteExistingCommand.CanExecute(null))
            {
                ((DataTransferMgrViewModel)DataContext).OverwriteExistingCommand.Execute(null);
            }
            // This must be set before DialogResult is assigned, because that assignment closes the
            // window and raises Closing, which must not query the view model again.
            SelectionMade = true;
            // _closed makes sure DialogResult is assigned only once, even if the button is clicked
            // again.
            if (!_closed) { _closed = true; DialogResult = true; }
        }

        private void keepexistingButton_Click(object sender, RoutedEventArgs e)
        {
            if (((DataTransferMgrViewModel)DataContext).KeepExistingCommand.CanExecute(null))
            {
                ((DataTransferMgrViewModel)DataContext).KeepExistingCommand.Execute(null);
            }
            SelectionMade = true;
            // False means keep the existing data. The caller reads the same false value if the
            // close was not cancelled.
            if (!_closed) { _closed = true; DialogResult = false; }
        }

        /// <summary>
        /// This event is invoked by Windows when the closing X of the right to left arrow
        /// is invoked. This is used as one way to close the window.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // A close that no button started, such as the title bar X, asks the view model, which
            // may cancel it.
            if (!SelectionMade)
            {
                
                e.Cancel = ((DataTransferMgrViewModel)DataContext).CloseConflictQuery(this);
            }
        }
    }
}
