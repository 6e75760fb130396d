/*
 * Code-behind for the template group edit view, which only loads its XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for TemplateGroupEditView.xaml
    /// </summary>
    public partial class TemplateGroupEditView : UserControl
    {
        public TemplateGroupEditView()
        {
            InitializeComponent();
        }
    }
}
