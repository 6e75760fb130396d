/*
 * A grid view of target subjects that sorts two ID columns with a numeric-aware text comparer,
 * opens the selected target for editing on double-click, and trims the grid's column header menu.
 * The constructor builds the comparer list that OnCustomColumnSort reads each time the grid
 * compares two rows. The double-click handler hands the edit to whichever of two editor view
 * models is the DataContext.
 */
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for TargetSubjectsView.xaml
    /// </summary>
    public partial class TargetSubjectsView : UserControl
    {
        /// <summary>
        /// Looked up by column field name on every comparison, so only columns with an entry here
        /// get the custom ordering.
        /// </summary>
        public SortComparers GridSortComparers { get; set; }

        public TargetSubjectsView(object dataContext)
        {
            InitializeComponent();
            // A null argument leaves DataContext unset, so the control keeps whatever value it
            // inherits from its parent element.
            if (dataContext != null) this.DataContext = dataContext;

            GridSortComparers = new SortComparers();
            GridSortComparers.Add(new SortComparer() { Comparer = new NumericTextAComparer(), PropertyName = "ALTERNATEID" });
            GridSortComparers.Add(new SortComparer() { Comparer = new NumericTextAComparer(), PropertyName = "LinkAltID" });
        }

        public void Cleanup()
        {
            targetsGrid = null;
        }

        private void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            // A column with no comparer leaves e.Handled false, so the grid falls back to its own
            // default comparison.
            var comparer = GridSortComparers.GetComparer(e.Column.FieldName);
            if (comparer != null)
            {
                e.Result = comparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }
        }

        private void targetView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            if (targetsGrid.SelectedItem != null)
            {
                // The event is marked handled whenever a row is selected, even if the DataContext
                // matches neither view model below.
                e.Handled = true;
                // This is an exact type comparison, so a subclass of either view model runs no
                // command.
                if (this.DataContext.GetType() == typeof(ObjectiveEditorViewModel))
                {
                    ((ObjectiveEditorViewModel)DataContext).EditTargetCommand.Execute(null);
                }
                else if (this.DataContext.GetType() == typeof(SubjectEditorViewModel))
                {
                    ((SubjectEditorViewModel)DataContext).EditTargetCommand.Execute(null);
                }
            }
        }

        private void targetView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (e.Customizations != null)
            {
                var menuTypeValue = e.MenuType;
                if (menuTypeValue != null && menuTypeValue == GridMenuType.Column)
                {
                    // Only column header menus are changed; the grouping, best-fit and column
                    // chooser items are removed.
                    e.Customizations.Clear();
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemColumnChooser" });
                }
            }
        }
    }
}
