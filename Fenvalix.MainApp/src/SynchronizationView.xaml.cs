namespace Fenvalix.MainApp
{
    using DevExpress.Xpf.Core;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    /// <summary>
    /// Interaction logic for SynchronizationView.xaml
    /// </summary>
    public partial class SynchronizationView : ThemedWindow
    {
        private bool _closed = false;

        public SynchronizationView(string refFile, long refSFID)
        {
            InitializeComponent();
            (this.DataContext as SynchronizationViewModel).RefPath = refFile;
            (this.DataContext as SynchronizationViewModel).RefSyncFileID = refSFID;
            (this.DataContext as SynchronizationViewModel).TargetPath = "";
            (this.DataContext as SynchronizationViewModel).TransferReady = false;

            (this.DataContext as SynchronizationViewModel).Reset();

            // Apply the zoom factor so that it fits the owner.
            var zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            this.Height *= zoomScale;
            this.Width *= zoomScale;

            // Resets the guard each time the window is built, so OK/Cancel style closing works per
            // instance.
            _closed = false;
        }

        private void actionButton_Click(object sender, RoutedEventArgs e)
        {
            // There are two phases to this task.  First, the button label is "Select Target File".  This will open the dialog for that.  When that is complete,
            // the button label is "Perform Transfer".  In that state, the command's "can execute" check validates that the ref and target files are not the same
            // before the command is run.

            if (!_closed)
            {
                _closed = true;

                // Clearing DialogResult first leaves a null result if neither phase below
                // succeeds.
                this.DialogResult = null;
            }
            if((this.DataContext as SynchronizationViewModel).TransferReady)
            {
                if ((this.DataContext as SynchronizationViewModel).SyncActionCommand.CanExecute(null))
                {
                    // Setting the DialogResult closes the window before the transfer runs, so the sync
                    // work does not run behind a visible dialog, and the DialogResult of true is what
                    // the caller reads.
                    _closed = true;

                    this.DialogResult = true;

                    if (this.IsVisible)
                    {
                        this.Hide();
                    }

                    (this.DataContext as SynchronizationViewModel).SyncActionCommand.Execute(null);
                }
            }
            else
            {
                // In phase one the window stays open; running the command opens the file picker
                // and, if a file is chosen, moves to phase two.
                if ((this.DataContext as SynchronizationViewModel).SyncActionCommand.CanExecute(null))
                {
                    (this.DataContext as SynchronizationViewModel).SyncActionCommand.Execute(null);
                }
            }
        }
    }
}
