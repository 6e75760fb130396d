/*
 * Code-behind for a WPF user control that shows source records as a navigation tree beside a frame
 * whose content is swapped between a grid view and a tree-grid view. The constructor takes its
 * SourcesViewModel from the application's Locator resource and subscribes to DevExpress Messenger
 * broadcasts for tree selection, view navigation, record changes, Excel export and a closing
 * string. Each handler first checks that the message targets the Sources screen and then works
 * through the view model. A plain "APPLICATION CLOSING" string runs ShuttingDown, which undoes the
 * subscriptions and clears the frame.
 */
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Xpf.Accordion;
using DevExpress.Xpf.Grid;
using ExportType = DevExpress.Export.ExportType;
using LayoutMode = DevExpress.Export.LayoutMode;
using UnboundExpressionExportMode = DevExpress.Export.UnboundExpressionExportMode;
using XlsxExportOptions = DevExpress.XtraPrinting.XlsxExportOptions;
using XlsxExportOptionsEx = DevExpress.XtraPrinting.XlsxExportOptionsEx;
using XlsxExportMode = DevExpress.XtraPrinting.XlsxExportMode;
using XlExportOptionsBase = DevExpress.XtraPrinting.XlExportOptionsBase;
using Microsoft.Win32;

namespace Fenvalix.MainApp
{
	public partial class SourcesView : UserControl
	{
		public SourcesView()
		{
			InitializeComponent();

			// Each registration here has a matching Unregister in ShuttingDown, so adding a
			// channel needs a teardown line there too.
			Messenger.Default.Register<SelectNavTreeItemMessage>(this, SelectTreeItem);

			//Channel to allow ViewModels to request Control UI be swapped to present other User Controls
			Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));

			//Monitor Messages for received strings.
			Messenger.Default.Register<string>(this, (action) => MsgMonitor(action));

			//Monitor Messages for Record Changes
			Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);

			//Monitor Messages for Excel Export
			Messenger.Default.Register<ExcelExportMessage>(this, ExportToExcel);

			// Every handler below casts DataContext to SourcesViewModel, so this assignment must
			// keep that type.
			DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).SourcesPage;
			ViewToolPanel.SearchRequested += ((SourcesViewModel)DataContext).tb_SearchRequested;
		}

		private void SelectTreeItem(SelectNavTreeItemMessage msg)
		{
			// All screens receive the same broadcast, so messages for other screens are ignored.
			if (msg.ScreenType == EClzScreenTypes.Sources)
			{
				SrcNavTree.SelectedItem = msg.SelectItem;
				if (SrcNavTree.SelectedItem == null)
					SrcNavTree.SelectedItem = msg.SelectItem;
			}
		}

		private void MsgMonitor(string msg)
		{
			// Any sender can post strings on this channel; only this exact text starts teardown.
			if (msg == "APPLICATION CLOSING") { ShuttingDown(); }
		}

		private void ShowUserControl(NavigateMessage nm)
		{
			if (this.DataContext != null)
			{
				// The requested view is shown only if a SupportedViews entry matches both ViewType
				// and ViewDisplay; otherwise the frame keeps its current content.
				for (int i = 0; i < ((SourcesViewModel)this.DataContext).SupportedViews.Count; i++)
				{
					if (nm.ViewType == ((SourcesViewModel)this.DataContext).SupportedViews[i].ViewType && nm.ViewDisplay == ((SourcesViewModel)this.DataContext).SupportedViews[i].ViewDisplay)
					{
						SourceListFrame.Content = nm.View;
						// The frame's height is copied so the swapped-in view fills it.
						nm.View.Height = this.SourceListFrame.Height;
						return;
					}
				}
			}
		}

		private void SrcNavTree_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			// A double-click on a group node does nothing; on a leaf node it runs NewItemCommand.
			if (this.SrcNavTree.SelectedItem != null && !((NavTreeModel)this.SrcNavTree.SelectedItem).IsGroupItem)
				((SourcesViewModel)this.DataContext).NewItemCommand.Execute(null);
		}

		private void RecordChangeOccurred(RecordChangeMessage obj)
		{
			// Only a visible control reacts, and the selection is queued on the dispatcher at
			// Input priority instead of running inside the message callback.
			if (IsVisible && obj.ScreenType == EClzScreenTypes.Sources)
			{
				Application.Current.Dispatcher.InvokeAsync(() =>
				{
					SelectSourceByID(obj.ID);

				}, System.Windows.Threading.DispatcherPriority.Input);
			}
		}

		public void SelectSourceByID(long sourceID)
		{
			// The frame's content type decides how to select. For a MainGridView the match's index
			// in GridItemsSet becomes the row, so an ID found at index 3 gives SelectRow(3). Any
			// other content is cast to CompositeView.
			if (this.SourceListFrame.Content.GetType() == typeof(MainGridView))
			{
				var items = ((SourcesViewModel)this.DataContext).GridItemsSet;
				foreach (SourceListItemModel ci in items)
				{
					if (ci.SOURCEID == sourceID)
					{
						((MainGridView)this.SourceListFrame.Content).SelectRow(items.IndexOf(ci));
						break;
					}
				}
			}
			else
			{
				foreach (SourceListItemModel li in ((SourcesViewModel)this.DataContext).GridItemsSet)
				{
					// There is no break here, so if several items share the ID, the last one stays
					// selected.
					if (li.SOURCEID == sourceID)
						((CompositeView)this.SourceListFrame.Content).TreeGrid.SelectedItem = li;
				}
			}
		}

		private void ExportToExcel(ExcelExportMessage message)
		{
			if (message.ScreenType == EClzScreenTypes.Sources)
			{
				// Export relies on fixed positions: SupportedViews[0] is the grid and
				// SupportedViews[1] is the tree-grid. The count checks keep the index in range.
				if (message.ControlType == EListControlTypes.Grid && ((SourcesViewModel)this.DataContext).SupportedViews.Count > 0)  //Grid View
				{
					var view = ((SourcesViewModel)this.DataContext).SupportedViews[0].View as MainGridView;
					((SourcesViewModel)this.DataContext).OutputGridListToExcel(view, message.ExportSelectedRecordsOnly, "Source Records");
				}
				else if (message.ControlType == EListControlTypes.Tree && ((SourcesViewModel)this.DataContext).SupportedViews.Count > 1)  //TreeGrid View
				{
					var view = ((SourcesViewModel)this.DataContext).SupportedViews[1].View as CompositeView;

					// The options give a data-aware, single-file xlsx, with unbound expression
					// columns written as formulas.
					var options = new XlsxExportOptionsEx()
					{
						UnboundExpressionExportMode = UnboundExpressionExportMode.AsFormula,
						ExportMode = XlsxExportMode.SingleFile,
						ExportType = ExportType.DataAware,
						LayoutMode = LayoutMode.Standard,
						RawDataMode = true
					};
					view.tRView.PrintSelectedRowsOnly = message.ExportSelectedRecordsOnly;
					view.tRView.PrintColumnHeaders = true;

					var dialog = new SaveFileDialog
					{
						Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx",
						Title = "Enter location and file name for where to output the Excel file.",
						AddExtension = true,
						CheckPathExists = true,
						OverwritePrompt = true
					};
					// The dialog opens in the folder the view model remembers from the last
					// export, which SetExcelExportPath updates after a save.
					dialog.InitialDirectory = ((SourcesViewModel)this.DataContext).GetExcelExportPath();

					if (dialog.ShowDialog() == true)
					{
						// The style handler is attached only around this one export and detached
						// right after it.
						options.BeforeExportTable += options_BeforeExportTable;
						view.tRView.ExportToXlsx(dialog.FileName, options);
						// Process.Start opens the written workbook with the shell's default
						// application.
						Process.Start(Path.Combine(((SourcesViewModel)DataContext).GetFenvalixOptions().StartingExcelExportFolderPath, dialog.FileName));
						options.BeforeExportTable -= options_BeforeExportTable;
						((SourcesViewModel)this.DataContext).SetExcelExportPath(dialog.FileName);
					}
				}
			}
		}

		//BeforeExportTable event handler
		void options_BeforeExportTable(DevExpress.Export.BeforeExportTableEventArgs e)
		{
			// Applies one of Excel's built-in table styles, chosen by name, to the exported table.
			e.Table.Style.Name = "TableStyleMedium4";
		}

		//Close down Events and Remove content object.
		private void ShuttingDown()
		{
			// This reverses the SearchRequested hookup and messenger registrations from the
			// constructor, then lets the view model release its own events.
			ViewToolPanel.SearchRequested -= ((SourcesViewModel)this.DataContext).tb_SearchRequested;
			((SourcesViewModel)this.DataContext).UnregisterEvents();
			((SourcesViewModel)this.DataContext).Cleanup();
			Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, SelectTreeItem);
			Messenger.Default.Unregister<NavigateMessage>(this);
			Messenger.Default.Unregister<string>(this);
			Messenger.Default.Unregister<RecordChangeMessage>(this, RecordChangeOccurred);
			Messenger.Default.Unregister<ExcelExportMessage>(this, ExportToExcel);
			SourceListFrame.Content = null;
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			LogUtil.Log("SourceView usercontrol Loaded - Start.");
			ViewToolPanel.DataContext = this.DataContext;

			// The nav tree selection is reset only after the view model reports its content
			// prepared, and the reset is queued at Input priority.
			if (((SourcesViewModel)this.DataContext).IsContentPrepared)
			{
				LogUtil.Log("SourceView InvokeAsync ResetNavTreeSelection.");
				this.Dispatcher.InvokeAsync(() =>
				{
					((SourcesViewModel)this.DataContext).ResetNavTreeSelection();

				}, System.Windows.Threading.DispatcherPriority.Input);
			}
			LogUtil.Log("SourceView usercontrol Loaded Completed.");
		}
	}
}
