/*
 * Code-behind for a themed window that scales its content and size by the application's ZoomScale
 * when it is built.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for EventsFamiliesMissingView.xaml
    /// </summary>
    public partial class EventsFamiliesMissingView : DevExpress.Xpf.Core.ThemedWindow
    {
        public EventsFamiliesMissingView()
        {
            InitializeComponent();

            double tempScale = ( Application.Current as App).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(tempScale, tempScale);
            this.Height *= tempScale; this.Width *= tempScale;
            // Clears any cursor override set elsewhere, so the normal pointer shows while this
            // window is open.
            Mouse.OverrideCursor = null;
        }
    }
}
