/*
 * Code-behind for the event location editor, driven by the default messenger: a main-display
 * refresh aimed at the event list editor refreshes the grid's data only when RefreshDataNeeded is
 * set, and a record change rebuilds the view model's list or marks it dirty.
 */
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System.Windows.Controls;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
	public partial class EventLocationEditorView : UserControl
	{
		public EventLocationEditorView()
		{
			InitializeComponent();

			Messenger.Default.Register<RefreshMainDisplayMessage>(this, RefreshEventListView);
			Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);
		}


		private void TreeViewControl_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
		}

		/// <summary>
		/// if the event grid has been built and the messaging
		/// component says there is an edit, refresh
		/// </summary>
		/// <param name="msg"></param>
		private void RefreshEventListView(RefreshMainDisplayMessage msg)
		{
			if (msg.ScreenType != EClzScreenTypes.EventListEditor)
			{
				return;
			}

			if (eventListGrid != null)
			{
				if (msg.RefreshDataNeeded)
				{
					eventListGrid.RefreshData();
				}
			}
		}


		private void RecordChangeOccurred(RecordChangeMessage obj)
		{
			// A change while the view is hidden, or from any screen other than the sent detail
			// view, only sets DirtyContent. DataContext must be an EventLocationEditorViewModel,
			// or the cast throws.
			if (this.IsVisible && (obj.ScreenType == EClzScreenTypes.SentDetailView))
				{
				((EventLocationEditorViewModel)this.DataContext).BuildEventLocationList();
			}
			else
			{
				((EventLocationEditorViewModel)this.DataContext).DirtyContent = true;
			}
		}
	}
}
