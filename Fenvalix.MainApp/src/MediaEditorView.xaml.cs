/*
 * A themed dialog window that scales its content and its own size by the application's ZoomScale
 * and closes with a DialogResult from its OK or Cancel button. OK asks the SourcePanelViewModel in
 * DataContext to check the file, and only sets DialogResult true when that check passes. A shared
 * _closed flag keeps the two buttons from closing the dialog twice.
 */
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Mvvm.UI;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for MediaEditorView.xaml
    /// </summary>
    public partial class MediaEditorView : ThemedWindow
    {
        private Typeface MyTypeface;

        public MediaEditorView()
        {
            InitializeComponent();
            var zoomScale = ((App)Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            // The layout transform enlarges only the content, so the window size is scaled as
            // well; for example, a height of 400 at zoom 1.5 becomes 600.
            Height *= zoomScale;
            Width *= zoomScale;

            // Edit Source Controls
            MyTypeface = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);
        }

        /// <summary>
        /// This is set before DialogResult is assigned so that later clicks are ignored. It is
        /// reset when CheckFile fails so that OK can be pressed again.
        /// </summary>
        private bool _closed;
        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            if (_closed==false)
            {
                _closed = true;

                if (( this.DataContext as SourcePanelViewModel).CheckFile())
                {

                    this.DialogResult = true;
                }
                else
                {
                    _closed = false;
                }
            }
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if(_closed==false)
            {
                _closed = true;
                this.DialogResult = false;
            }
        }
    }
}
