/*
 * Code-behind for a control with three grids: when a grid raises AddingNewRow, the matching
 * handler asks the SourceTemplateViewModel in DataContext to build the new row object. Cleanup
 * detaches that view model by clearing DataContext.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Fenvalix.MainApp.TemplateEditor {
  /// <summary>
  /// Interaction logic for CitationCategoriesView.xaml
  /// </summary>
  public partial class SourceCategoriesView : UserControl {

    public SourceCategoriesView() {
      InitializeComponent();
    }

    private void srcTypeView_AddingNewRow(object sender, AddingNewEventArgs e) {
      // With no DataContext, NewObject is left unset and the grid falls back to its default
      // new-row handling.
      if (DataContext != null) {
        e.NewObject = ((SourceTemplateViewModel)DataContext).NewSourceType();
      }
    }

    private void categView_AddingNewRow(object sender, AddingNewEventArgs e) {
      if (DataContext != null) {
        e.NewObject = ((SourceTemplateViewModel)DataContext).NewCategory();
      }
    }

    private void catFormView_AddingNewRow(object sender, AddingNewEventArgs e) {
      if (DataContext != null) {
        e.NewObject = ((SourceTemplateViewModel)DataContext).NewCatForm();
      }
    }

    public void Cleanup() {
      DataContext = null;
    }
  }
}
