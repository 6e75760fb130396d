using DevExpress.Xpf.Grid;
using System.ComponentModel;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor {
  /// <summary>
  /// Interaction logic for SourceTemplateView.xaml
  /// </summary>
  public partial class SourceTemplateView : UserControl {
    public SourceTemplateView() {
      InitializeComponent();
    }

    /// <summary>
    /// This handler also serves the fields grid, which then receives a new source template; the
    /// citation link grid gets its descriptors from the Add Field button.
    /// </summary>
    private void srcTypeView_AddingNewRow(object sender, AddingNewEventArgs e) {
      if (DataContext != null) {
        e.NewObject = ((SourceTemplateViewModel)DataContext).NewSourceTemplate();
      }
    }

    /// <summary>
    /// Fires when a cell editor closes, so the view model can recheck pending description changes.
    /// </summary>
    private void srcTypesView_HiddenEditor(object sender, EditorEventArgs e) {
      if (DataContext != null) {
        ((SourceTemplateViewModel)DataContext).DescValueChanged();
      }
    }

    public void Cleanup() {
      if (DataContext != null) {
        DataContext = null;
      }
    }

  } // end SourceTemplateView
}
