/*
 * Code-behind for a user control whose constructor only loads its XAML markup; it holds no state
 * or logic of its own.
 */
using DevExpress.Mvvm.UI;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for InfoTypeEditorView.xaml
    /// </summary>
    public partial class InfoTypeEditorView : UserControl
    {
        public InfoTypeEditorView()
        {
            InitializeComponent();            
        }
    }
}
