/*
 * Window for choosing a template to fill from, scaled to the application's ZoomScale, and closed
 * by its button.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Fenvalix.MainApp.TemplateEditor
{
    public partial class TemplateFillList : ThemedWindow
    {
        public TemplateFillList()
        {
            InitializeComponent();
            // Content and window size are both multiplied, so a zoom of 1.25 turns a 400 by 300
            // window into 500 by 375.
            var zoom = ((App)System.Windows.Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom, zoom);
            Height = Height * zoom;
            Width = Width * zoom;
        }

        private void ButtonAdv_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
