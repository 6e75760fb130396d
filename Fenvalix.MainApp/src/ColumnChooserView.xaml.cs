/*
 * Code-behind for a themed modal column chooser. The constructor scales the content and the window
 * size by the app-wide zoom, Escape and Return map to Cancel and OK, and the buttons close the
 * dialog by setting DialogResult. The key handler is unhooked when the window closes.
 */
using Fenvalix.Common;
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ColumnChooserView.xaml
    /// </summary>
    public partial class ColumnChooserView : ThemedWindow
    {
        /// <summary>
        /// Set on the first OK or Cancel, so DialogResult is assigned only once even if a key press
        /// and a click both arrive.
        /// </summary>
        private bool _closed;

        public ColumnChooserView()
        {
            InitializeComponent();

            //Windows Key Processing
            PreviewKeyDown += CloseOnEscape;
            double _scale = ((App)Application.Current).ZoomScale;
            var cv = this.Content as FrameworkElement;
            cv.LayoutTransform = new ScaleTransform(_scale, _scale);
            // The window size is multiplied as well, so a zoom of 1.25 turns a window 400 wide
            // into one 500 wide.
            Height *= _scale;
            Width *= _scale;
        }

        void CloseOnEscape(object sender, KeyEventArgs e)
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

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = true;
            }
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = false;
            }
        }

        private void ThemedWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            LogUtil.Log("Closing ColumnChooser");
            this.PreviewKeyDown -= CloseOnEscape;
        }
    }
}
