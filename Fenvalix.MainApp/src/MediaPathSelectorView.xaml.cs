/*
 * A zoom-scaled themed dialog that ends with true through its OK button or Return and with false
 * through Cancel or Escape; a shared flag lets only the first of these set the result, and the key
 * handler is removed as the window closes.
 */
namespace Fenvalix.MainApp
{
    using System.Windows;
    using System.Windows.Input;
    using System.ComponentModel;

    using DevExpress.Xpf.Core;
    using System.Windows.Media;
    using Fenvalix.Common;


    /// <summary>
    /// Interaction logic for MediaPathSelectorView.xaml
    /// </summary>
    public partial class MediaPathSelectorView : ThemedWindow
    {
        public MediaPathSelectorView()
        {
            this.InitializeComponent();
            // PreviewKeyDown tunnels, so Escape and Return are caught here before the focused
            // control can handle them.
            this.PreviewKeyDown += this.CloseOnEscape;
            double zoom = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom, zoom);
            Height *= zoom;
            Width *= zoom;
        }

        private void CloseOnEscape(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                cancelBtn_Click(sender, e);
                e.Handled = true;
            }
            if (e.Key == Key.Return)
            {
                okBtn_Click(sender, e);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Shared by OK and Cancel: whichever runs first decides DialogResult, and later calls do
        /// nothing.
        /// </summary>
        private bool _closed;
        private void okBtn_Click(object sender, RoutedEventArgs e)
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

        private void ThemedWindow_Closing(object sender, CancelEventArgs e)
        {
            LogUtil.Log("Closing FolderChooser");
            // Detaching matches the subscription made in the constructor.
            this.PreviewKeyDown -= this.CloseOnEscape;
        }
    }
}
