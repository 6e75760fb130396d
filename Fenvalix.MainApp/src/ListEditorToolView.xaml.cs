/*
 * Code-behind for the list editor tool panel, which forwards user actions to the view model held
 * in the data context and keeps the results grid read-only. It listens on the default messenger
 * for grid-selection move requests. Focus changes switch the editor mode between text search and
 * template selection. The Enter key and row double-clicks run the view model's commands only when
 * they can execute.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;
using DevExpress.Mvvm;
using Fenvalix.Common;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for ListEditorToolView.xaml
	/// </summary>
	public partial class ListEditorToolView : UserControl
	{
		public ListEditorToolView()
		{
			InitializeComponent();
            // Starts with the "all" radio option selected.
            allRButton.IsChecked = true;
            DevExpress.Mvvm.MessengerExtensions.Register<MoveGridSelectionMessage>(Messenger.Default, this, MoveGridSelection);
        }

        /// <summary>
        /// Only requests for the content grid with a non-negative index are acted on. The move is
        /// queued at render priority, so higher-priority queued work such as binding updates runs
        /// before the focused row changes.
        /// </summary>
        private void MoveGridSelection(MoveGridSelectionMessage obj)
        {
            if (obj.GridName == "contentGridControl" && obj.MoveIndex >= 0)
            {
                Dispatcher.BeginInvoke(new System.Action(() => tblview.MoveFocusedRow(obj.MoveIndex)), System.Windows.Threading.DispatcherPriority.Render);
            }
        }

        /// <summary>
        /// Enter runs the search with the current box text, but only if the command accepts that
        /// text; otherwise the key goes on unhandled.
        /// </summary>
        private void searchTextBox_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Return && ((ListEditorToolViewModel)DataContext).SearchTextCommand.CanExecute(searchTextBox.Text))
            {
                ((ListEditorToolViewModel)DataContext).SearchTextCommand.Execute(searchTextBox.Text);
                e.Handled = true;
            }
        }

		private void searchTextBox_GotFocus(object sender, RoutedEventArgs e)
		{
			((ListEditorToolViewModel)DataContext).ListEditorMode = EListEditorMode.SEARCHTEXT;
		}
		private void templatesCombo_GotFocus(object sender, RoutedEventArgs e)
		{
			((ListEditorToolViewModel)DataContext).ListEditorMode = EListEditorMode.SELECTEDTEMPLATE;
		}

		/// <summary>
		/// Cancelling every editor activation keeps all grid cells read-only.
		/// </summary>
		private void tblview_ShowingEditor(object sender, ShowingEditorEventArgs e)
		{
			e.Cancel = true;
		}

		/// <summary>
		/// A row double-click displays records through the view model's command, which is given a
		/// null parameter.
		/// </summary>
		private void tblview_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
		{
			if(((ListEditorToolViewModel)DataContext).DisplayRecordsCommand.CanExecute(null))
				((ListEditorToolViewModel)DataContext).DisplayRecordsCommand.Execute(null);
		}

        /// <summary>
        /// A double-click toggles the current node's whole subtree: an expanded node collapses with
        /// all descendants, a collapsed one expands fully. Leaf nodes and an empty selection are
        /// ignored.
        /// </summary>
        private void TreeViewControl_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (fieldsTreeview != null && fieldsTreeview.CurrentNode != null && fieldsTreeview.CurrentNode.HasChildren)
            {
                if (fieldsTreeview.CurrentNode.IsExpanded)
                {
                    fieldsTreeview.CurrentNode.CollapseAll();
                }
                else
                {
                    fieldsTreeview.CurrentNode.ExpandAll();
                }
            }
        }
    }
}
