/*
 * Inner repository form, scaled by the app zoom factor; edits in the text editor ask the view
 * model to re-check its URL launch command.
 */
using DevExpress.Xpf.Editors;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for RepositoryView.xaml
    /// </summary>
    public partial class RepositoryView : UserControl
    {
        public RepositoryView()
        {
            InitializeComponent();
            double _zoomScale = ((App)Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);
            this.Height *= _zoomScale;
            this.Width *= _zoomScale;
        }

        /// <summary>
        /// DataContext is null once the editor window has torn down, so late edit events do
        /// nothing.
        /// </summary>
        private void ClzTextEdit_EditValueChanged(object sender, EditValueChangedEventArgs e)
        {
            if (DataContext != null)
            { ((IURLLaunching)DataContext).UpdateCommands(); }
        }
    }
}
