/*
 * Code-behind for a grid view that works through a PlaceFormatViewModel taken from DataContext.
 * New grid rows come from the view model, and closing a cell editor calls its LinkValueChanged.
 * Cleanup clears DataContext.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;
using System.ComponentModel;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for PlaceFormatView.xaml
    /// </summary>
    public partial class PlaceFormatView : UserControl
    {
        public PlaceFormatView()
        {
            InitializeComponent();
        }

        private void TableView_AddingNewRow(object sender, AddingNewEventArgs e)
        {
            if (this.DataContext != null)
                e.NewObject = ((PlaceFormatViewModel)this.DataContext).NewPlaceFormat();
        }

        private void TableView_HiddenEditor(object sender, EditorEventArgs e)
        {
            // Both handlers do nothing when DataContext is null, for example after Cleanup; any
            // other DataContext type makes the cast throw.
            if (this.DataContext != null)
                ((PlaceFormatViewModel)this.DataContext).LinkValueChanged();
        }

        #region Cleanup

        public void Cleanup()
        {
            // Clear references to the ViewModel to help avoid memory leaks.
            this.DataContext = null;
        }

        #endregion // Cleanup




    }
}
