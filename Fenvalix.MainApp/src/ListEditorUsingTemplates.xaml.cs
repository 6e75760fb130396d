/*
 * A themed window whose content is scaled through a layout transform and whose height and width
 * are multiplied by the application's zoom factor, so 1.5 turns a 400-wide window into 600.
 */
namespace Fenvalix.MainApp
{
    using System.Windows;

    using DevExpress.Xpf.Core;
    using System.Windows.Media;


    /// <summary>
    /// Interaction logic for ListEditorUsingTemplates.xaml
    /// </summary>
    public partial class ListEditorUsingTemplates : ThemedWindow
    {
        public ListEditorUsingTemplates()
        {
            this.InitializeComponent();
            double zoom = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom, zoom);
            Height *= zoom;
            Width *= zoom;
        }
    }
}
