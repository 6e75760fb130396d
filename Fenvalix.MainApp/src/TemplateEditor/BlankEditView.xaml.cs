/*
 * Pairs an empty user control with a panel view model that adds nothing to its base, giving a
 * blank editor panel.
 */
using System.Windows.Controls;
using Fenvalix.Common;

namespace Fenvalix.MainApp.TemplateEditor;
/// <summary>
/// Interaction logic for BlankEditView.xaml
/// </summary>

public partial class BlankEditView : UserControl
{
    public BlankEditView()
    {
        InitializeComponent();
    }
}

public class BlankEditViewModel : FenvalixPanelViewModel
{

    public BlankEditViewModel()
        : base()
    {
    }

}
