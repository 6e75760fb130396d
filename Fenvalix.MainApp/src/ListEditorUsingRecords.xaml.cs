/*
 * A themed window that scales its content and size by the application's zoom factor and, when a
 * shutdown-confirmation message arrives, unregisters, cleans up its view model and replies to the
 * sender.
 */
namespace Fenvalix.MainApp
{
    using System;
    using System.Windows;
    using DevExpress.Xpf.Core;
    using DevExpress.Mvvm;
    using System.Windows.Media;

    /// <summary>
    /// Interaction logic for ListEditorUsingRecords.xaml
    /// </summary>
    public partial class ListEditorUsingRecords : ThemedWindow
    {
        public ListEditorUsingRecords()
        {
            this.InitializeComponent();
            double zoom = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom, zoom);
            Height *= zoom;
            Width *= zoom;
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
        }

        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            Messenger.Default.Unregister(this);
            if (this.DataContext != null)
                ((ListEditorToolViewModel)this.DataContext).Cleanup();
            this.DataContext = null;
            // The reply comes last, after the view model has been cleaned up and detached, and it
            // always passes false.
            nMsg.Invoke(false);
        }
    }
}
