/*
 * Code-behind for the Planning screen. It takes its PlanningViewModel from the "Locator" resource
 * and listens on the DevExpress Messenger for nav-tree selection, view navigation, hidden-row
 * filtering, record changes and Excel export. Navigation puts a grid or composite tree view into
 * PlanningListFrame. Later handlers cast that frame content, or entries of SupportedViews, back to
 * MainGridView or CompositeView to filter, select or export rows. The string message "APPLICATION
 * CLOSING" runs ShuttingDown, which detaches the search handler, cleans up the view model and
 * unregisters the six message types registered here.
 */
using Fenvalix.Common;
using DevExpress.Export;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for PlanningView.xaml
    /// </summary>
    public partial class PlanningView : UserControl
    {
        public PlanningView()
        {
            InitializeComponent();

            Messenger.Default.Register<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));
            // Every string message sent through the default Messenger arrives here, and MsgMonitor
            // ignores all but the closing text.
            Messenger.Default.Register<string>(this, (action) => MsgMonitor(action));
            Messenger.Default.Register<SetShowHiddenMessage>(this, SetHiddenRows);
            Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Register<ExcelExportMessage>(this, ExportToExcel);

            // DataContext must be assigned before the next line, because that line casts
            // DataContext to PlanningViewModel to reach its search handler.
            this.DataContext = ((ViewModelLocator)App.Current.Resources["Locator"]).PlanningPage;

            ViewToolPanel.SearchRequested += ((PlanningViewModel)DataContext).tb_SearchRequested;
        }

        //---------------------------------------------------------------------------------

        #region === Events ===
        private void SelectTreeItem(SelectNavTreeItemMessage msg)
        {
            // Only selection messages tagged for the Planning screen change the nav tree; messages
            // for other screens are ignored.
            if (msg.ScreenType == EClzScreenTypes.Planning)
            {
                PlanningNavTree.SelectedItem = msg.SelectItem;
                if (PlanningNavTree.SelectedItem == null)
                    PlanningNavTree.SelectedItem = msg.SelectItem;
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
                ShuttingDown();
        }

        private void SetHiddenRows(SetShowHiddenMessage msg)
        {
            // Only Generic child-list messages are handled. A view whose grid has no
            // "RowData.Row.HIDDEN" column is left unchanged.
            if (msg.ChildListType == EChildListTabType.Generic)
            {
                foreach (ViewVM view in ((PlanningViewModel)DataContext).SupportedViews)
                {
                    // Showing hidden rows clears the filter on that one column. Hiding them
                    // assigns the whole FilterString, which replaces any other filter already set
                    // on the grid.
                    if (string.Equals(view.ViewDisplay, "ProjectGridView"))
                    {
                        DevExpress.Xpf.Grid.GridControl grid = ((MainGridView)view.View).MainGrid;
                        DevExpress.Xpf.Grid.GridColumn col = grid.Columns["RowData.Row.HIDDEN"];
                        if (msg.ShowHidden && col != null)
                            grid.ClearColumnFilter("RowData.Row.HIDDEN");
                        else if (col != null)
                            grid.FilterString = "([RowData.Row.HIDDEN] = False)";
                    }
                    else if (string.Equals(view.ViewDisplay, "ProjectCompositeView"))
                    {
                        // Same rule as the grid branch, applied to the composite view's tree grid.
                        DevExpress.Xpf.Grid.GridControl tree = ((CompositeView)view.View).TreeGrid;
                        DevExpress.Xpf.Grid.GridColumn col = tree.Columns["RowData.Row.HIDDEN"];
                        if (msg.ShowHidden && col != null)
                            tree.ClearColumnFilter("RowData.Row.HIDDEN");
                        else if (col != null)
                            tree.FilterString = "([RowData.Row.HIDDEN] = False)";
                    }
                }
            }
        }

        private void ShowUserControl(NavigateMessage nm)
        {
            if (DataContext != null)
            {
                // A message is shown only if some supported view matches on both ViewType and
                // ViewDisplay. The view displayed is the one carried by the message, not the
                // SupportedViews entry, and the loop stops at the first match.
                for (int i = 0; i < ((PlanningViewModel)DataContext).SupportedViews.Count; i++)
                {
                    if (nm.ViewType == ((PlanningViewModel)DataContext).SupportedViews[i].ViewType &&
                        nm.ViewDisplay == ((PlanningViewModel)DataContext).SupportedViews[i].ViewDisplay)
                    {
                        PlanningListFrame.Content = nm.View;
                        // The new view takes the frame's Height so it fills the frame.
                        nm.View.Height = PlanningListFrame.Height;
                        break;
                    }
                }
            }
        }

        private void NavTree_PreviewMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            var item = PlanningNavTree.SelectedItem;
            // A double-click runs NewItemCommand with a null parameter, but only while a nav-tree
            // item is selected.
            if (item != null)
                ((PlanningViewModel)DataContext).NewItemCommand.Execute(null);
        }

        private void RecordChangeOccurred(RecordChangeMessage obj)
        {
            // Hidden views skip this. Selection is posted to the dispatcher at Input priority, so
            // it runs after this handler returns rather than inline.
            if (IsVisible && obj.ScreenType == EClzScreenTypes.Planning)
            {
                Application.Current.Dispatcher.InvokeAsync(() => SelectItemByID(obj.ID), System.Windows.Threading.DispatcherPriority.Input);
            }
        }

        public void SelectItemByID(long id)
        {
            // Any frame content that is not a MainGridView is treated as a CompositeView.
            if (PlanningListFrame.Content.GetType() == typeof(MainGridView))
            {
                var items = ((PlanningViewModel)DataContext).GridItemsSet;
                foreach (PlanningListItemModel item in items)
                {
                    if (item.ID == id)
                    {
                        ((MainGridView)PlanningListFrame.Content).SelectRow(items.IndexOf(item));
                        break;
                    }
                }
            }
            else
            {
                // This loop does not stop at a match, so if several items share the ID, the last
                // one ends up selected.
                foreach (PlanningListItemModel item in ((PlanningViewModel)DataContext).GridItemsSet)
                {
                    if (item.ID == id)
                    {
                        DataControlBase tree = ((CompositeView)PlanningListFrame.Content).TreeGrid;
                        tree.SelectedItem = item;
                    }
                }
            }
        }

        private void ExportToExcel(ExcelExportMessage message)
        {
            if (message.ScreenType == EClzScreenTypes.Planning)
            {
                // Grid exports use SupportedViews[0] and tree exports use SupportedViews[1], and
                // the count checks guard those indexes. With only one supported view, a Tree
                // export message does nothing.
                if (message.ControlType == EListControlTypes.Grid && ((PlanningViewModel)DataContext).SupportedViews.Count > 0)
                {
                    MainGridView currentGridView = ((PlanningViewModel)DataContext).SupportedViews[0].View as MainGridView;
                    ((PlanningViewModel)DataContext).OutputGridListToExcel(currentGridView, message.ExportSelectedRecordsOnly, "Planning Records");
                }
                else if (message.ControlType == EListControlTypes.Tree && ((PlanningViewModel)DataContext).SupportedViews.Count > 1)
                {
                    CompositeView thisView = ((PlanningViewModel)DataContext).SupportedViews[1].View as CompositeView;

                    // Data-aware xlsx export to a single file, with unbound column expressions
                    // written as Excel formulas.
                    DevExpress.XtraPrinting.XlsxExportOptionsEx options = new DevExpress.XtraPrinting.XlsxExportOptionsEx
                    {
                        UnboundExpressionExportMode = DevExpress.Export.UnboundExpressionExportMode.AsFormula,
                        ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFile,
                        ExportType = DevExpress.Export.ExportType.DataAware,
                        LayoutMode = DevExpress.Export.LayoutMode.Standard,
                        RawDataMode = true
                    };

                    // Whether only selected rows are exported follows the message; column headers
                    // are always included.
                    thisView.tRView.PrintSelectedRowsOnly = message.ExportSelectedRecordsOnly;
                    thisView.tRView.PrintColumnHeaders = true;

                    Microsoft.Win32.SaveFileDialog saveFileDialog = new Microsoft.Win32.SaveFileDialog()
                    {
                        Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx",
                        Title = "Enter location and file name for where to output the Excel file.",
                        AddExtension = true,
                        CheckPathExists = true,
                        OverwritePrompt = true
                    };

                    // The dialog opens in the folder supplied by the view model's stored export
                    // path.
                    saveFileDialog.InitialDirectory = ((PlanningViewModel)DataContext).GetExcelExportPath();

                    // Cancelling the dialog skips the export, the file launch and the path update.
                    if (saveFileDialog.ShowDialog() == true)
                    {
                        // The table-style handler is attached only for this export and detached
                        // right after, so it styles just this file.
                        options.BeforeExportTable += options_BeforeExportTable;
                        thisView.tRView.ExportToXlsx(saveFileDialog.FileName, options);
                        // Path.Combine returns its second argument when that argument is rooted.
                        // SaveFileDialog.FileName is a full path, so the saved file itself is
                        // opened with its associated program.
                        System.Diagnostics.Process.Start(Path.Combine(((PlanningViewModel)DataContext).GetFenvalixOptions().StartingExcelExportFolderPath, saveFileDialog.FileName));
                        options.BeforeExportTable -= options_BeforeExportTable;
                        ((PlanningViewModel)DataContext).SetExcelExportPath(saveFileDialog.FileName);
                    }
                }
            }
        }

        void options_BeforeExportTable(BeforeExportTableEventArgs e)
        {
            // Names a built-in Excel table style for the exported table.
            e.Table.Style.Name = "TableStyleMedium4";
        }

        #endregion === Events ===

        #region === Methods ===
        /// <summary>
        /// The search handler is detached before the view model is cleaned up, while DataContext
        /// still refers to it.
        /// </summary>
        private void ShuttingDown()
        {
            // unregister events
            ViewToolPanel.SearchRequested -= ((PlanningViewModel)DataContext).tb_SearchRequested;
            ((PlanningViewModel)DataContext).UnregisterEvents();
            ((PlanningViewModel)DataContext).Cleanup();

            // Unregister from recieving Messenger messages.
            Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, SelectTreeItem);
            // These two were registered as lambdas, so they are removed by recipient and type
            // alone, which drops every handler of that type for this view.
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<string>(this);
            Messenger.Default.Unregister<SetShowHiddenMessage>(this, SetHiddenRows);
            Messenger.Default.Unregister<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Unregister<ExcelExportMessage>(this, ExportToExcel);

            // Clearing the frame releases the view it was displaying.
            PlanningListFrame.Content = null;
        }
        #endregion === Methods ===

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            LogUtil.Log("PlanningView usercontrol Loaded - Start", ELogPriority.Information);

            // The tool panel is pointed at the same view model as this view, so its bindings and
            // commands reach PlanningViewModel.
            if (ViewToolPanel.DataContext != DataContext)
                ViewToolPanel.DataContext = DataContext;

            // The nav-tree selection is reset only when the view model reports its content as
            // prepared. The reset is queued at Input priority so it runs after Loaded finishes.
            if (((PlanningViewModel)DataContext).IsContentPrepared)
            {
                LogUtil.Log("PlanningView InvokeAsync of ResetNavTreeSelection", ELogPriority.Information);

                this.Dispatcher.InvokeAsync(() =>
                {
                    ((PlanningViewModel)DataContext).ResetNavTreeSelection();
                }, System.Windows.Threading.DispatcherPriority.Input);
            }

            LogUtil.Log("PlanningView usercontrol Loaded Completed.", ELogPriority.Information);
        }
    }
}
