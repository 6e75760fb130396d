/*
 * Hosts a form view for the Source template level of one editor context inside SourcePanelFrame,
 * with a view model fetched from SimpleIoc under a key built from that context. Messenger messages
 * for load and refresh are acted on only when their context matches this panel's: a load reuses
 * the hosted view, and a refresh replaces it. A destroy string unregisters everything and drops
 * the view model. A click on a tab header sets a flag that makes the override text editor give up
 * the next keyboard focus it receives.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using DevExpress.Mvvm.UI;
using Fenvalix.Models;
using DevExpress.Xpf.Editors;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for SourcePanelView.xaml
	/// </summary>
	public partial class SourcePanelView : UserControl
	{
		private FormStyleView sourceView;
		private EEditorContext _editorContext;
		string vmKey = "";

		bool IsLoaded;

		public SourcePanelView(EEditorContext editorContext)
		{
			InitializeComponent();

			// Each distinct context string gets its own view model instance, and the same key is
			// needed at teardown to unregister it.
			vmKey = "Key" + editorContext.ToString();
			DataContext = SimpleIoc.Default.GetInstance<SourcePanelViewModel>(vmKey);

			((SourcePanelViewModel)DataContext).EditorContext = editorContext;

			_editorContext = editorContext;

			sourceView = new FormStyleView(ETemplateLevelType.Source, editorContext);

			SourcePanelFrame.Content = sourceView;

			// These registrations stay active until MsgMonitor receives the destroy message.
			Messenger.Default.Register<string>(this, MsgMonitor);
			Messenger.Default.Register<EditorDataLoadedMessage>(this, action => FillContentFrames(action));
			Messenger.Default.Register<EditorRefreshMessage>(this, action => RefreshEditor(action));

			var typeface = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);

			IsLoaded = false;
		}
		private void RefreshEditor(EditorRefreshMessage msg)
		{
			if (msg.EditorContext == this._editorContext)
			{
				IsLoaded = false;
				if (sourceView != null)
				{
					sourceView.Cleanup();
					sourceView = null;
				}
				// The old view is cleaned up before a fresh one is created and loaded straight
				// away.
				sourceView = new FormStyleView(ETemplateLevelType.Source, this._editorContext);
				SourcePanelFrame.Content = sourceView;
				sourceView.LoadData(ETemplateLevelType.Source, msg.EditorContext);
			}
		}
		private void FillContentFrames(EditorDataLoadedMessage msg)
		{
			if (msg.EditorContext != this._editorContext)
				return;

			IsLoaded = false;
			Initialize(msg.EditorContext);
		}
		/// <summary>
		/// Relies on sourceView being non-null, which the constructor and RefreshEditor ensure.
		/// </summary>
		public void Initialize(EEditorContext editorContext)
		{
			sourceView.LoadData(ETemplateLevelType.Source, editorContext);
		}
		void MsgMonitor(string msg)
		{
			if (msg == "DOCUMENT BEING DESTROYED")
			{
				Messenger.Default.Unregister<string>(this, MsgMonitor);
				Messenger.Default.Unregister<EditorDataLoadedMessage>(this);
				Messenger.Default.Unregister<EditorRefreshMessage>(this);
				((SourcePanelViewModel)this.DataContext).Cleanup();
				SimpleIoc.Default.Unregister<SourcePanelViewModel>(vmKey);
				this.DataContext = null;
			}
		}

		private void mediaList_DragEnter(object sender, DragEventArgs e)
		{
			((SourcePanelViewModel)DataContext).ProcessDragEnter(e);
		}
		private void mediaList_DragOver(object sender, DragEventArgs e)
		{
			((SourcePanelViewModel)DataContext).ProcessDragOver(e);
		}
		private void mediaList_Drop(object sender, DragEventArgs e)
		{
			((SourcePanelViewModel)DataContext).ProcessDragDrop(e);
		}
		private void ClzAutoCompleteEdit_LostFocus(object sender, RoutedEventArgs e)
		{
			// DataContext is null after the destroy message, so nothing is forwarded then.
			if (this.DataContext != null)
			{
				// Focus may only have moved between parts inside the edit, so the update runs once
				// focus has left the whole control.
				if (((ClzAutoCompleteEdit)sender).IsKeyboardFocusWithin == false)
				{
					((SourcePanelViewModel)DataContext).ProcessQuickURLUpdate();
				}
			}
		}
		bool _suppressNextEditorFocus = false;
		private void overrideTextEditor_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
		{
			if (_suppressNextEditorFocus)
			{
				_suppressNextEditorFocus = false;
				Keyboard.ClearFocus();
			}
		}
		private void detailTab_PreviewMouseDown(object sender, MouseButtonEventArgs e)
		{
			var tabItem = (TabItem)sender;

			// Only if user actually clicked the header
			DependencyObject original = e.OriginalSource as DependencyObject;

			bool clickedHeader = false;

			// Walks up from the clicked element: reaching the TabItem first means the header was
			// clicked, while reaching a presenter of the tab's content means the click was in the
			// body.
			while (original != null)
			{
				// reached the TabItem itself
				if (original == tabItem)
				{
					clickedHeader = true;
					break;
				}

				// reached content presenter (header content)
				if (original is ContentPresenter cp &&
					object.Equals(cp.Content, tabItem.Content))
				{
					clickedHeader = false;
					break;
				}

				original = System.Windows.Media.VisualTreeHelper.GetParent(original);
			}

			// The click itself is not handled, so the tab still switches normally.
			if (clickedHeader)
			{
				_suppressNextEditorFocus = true;
			}
		}
	}
}
