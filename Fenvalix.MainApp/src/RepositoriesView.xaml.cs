/*
 * Hosts the repository list screen: the constructor takes its view model from the application's
 * "Locator" resource and subscribes to messenger messages for tree selection, navigation, record
 * changes, Excel export and an application-closing string. Navigation swaps the view placed in
 * ReposListFrame, and record-change and export handlers act on whichever grid or tree view that
 * frame or the view model's SupportedViews hold. Every handler casts DataContext to
 * RepositoriesViewModel, so that model must stay in place until ShuttingDown detaches the search
 * handler, cleans up the model, drops the messenger subscriptions and empties the frame.
 */
using Fenvalix.Common;
using DevExpress.XtraPrinting;
using DevExpress.Xpf.Grid;
using DevExpress.Mvvm;
using System.Windows.Controls;
using System.Windows;
using DevExpress.Export;
using DevPi = DevExpress.XtraPrinting;
using Microsoft.Win32;
using System.Windows.Threading;
using System.IO;
using System.Diagnostics;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for RepositoriesView.xaml
    /// </summary>
    public partial class RepositoriesView : UserControl
    {
        public RepositoriesView()
        {
            InitializeComponent();
            Messenger.Default.Register<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));
            Messenger.Default.Register<string>(this, action => MsgMonitor(action));
            Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Register<ExcelExportMessage>(this, ExportToExcel);

            // The cast at the next line throws if the locator's RepositoriesPage is not a
            // RepositoriesViewModel, and every later handler relies on the same cast.
            this.DataContext = (Application.Current.Resources["Locator"] as ViewModelLocator).RepositoriesPage;
            ViewToolPanel.SearchRequested += ((RepositoriesViewModel)(this.DataContext)).tb_SearchRequested;
        }
        private void SelectTreeItem(SelectNavTreeItemMessage msg)
        {
            // Selection messages for other screens are ignored, so one message type can serve
            // several views.
            if (msg.ScreenType == EClzScreenTypes.Repositories)
            {
                ReposNavTree.SelectedItem = msg.SelectItem;
                if (ReposNavTree.SelectedItem == null)
                {
                    ReposNavTree.SelectedItem = msg.SelectItem;
                }
            }
            return;
        }

        private void MsgMonitor(string msg)
        {
            // Only this exact string starts teardown; any other string message sent through the
            // messenger passes through with no effect.
            if (msg == "APPLICATION CLOSING")
            {
                ShuttingDown();
            }
        }

        private void ShowUserControl(NavigateMessage nm)
        {
            if (this.DataContext != null)
            {
                // Scans SupportedViews in order and shows the first entry whose ViewType and
                // ViewDisplay both match; if none match, the frame keeps its current content. The
                // view's height is copied from the frame so it fills the same space.
                for (int i = 0; i < ((RepositoriesViewModel)this.DataContext).SupportedViews.Count; i++)
                {
                    if (nm.ViewType == ((RepositoriesViewModel)this.DataContext).SupportedViews[i].ViewType && nm.ViewDisplay == ((RepositoriesViewModel)this.DataContext).SupportedViews[i].ViewDisplay)
                    {
                        ReposListFrame.Content = nm.View;
                        nm.View.Height = ReposListFrame.Height;
                        break;
                    }
                }
            }
            return;
        }

        private void NavTree_PreviewMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // A double-click with nothing selected in the navigation tree does nothing; otherwise
            // it runs the view model's new-item command with no parameter.
            if (ReposNavTree.SelectedItem != null)
            {
                ((RepositoriesViewModel)this.DataContext).NewItemCommand.Execute(null);
            }
        }
        private void RecordChangeOccurred(RecordChangeMessage obj)
        {
            // Hidden instances skip the message, so only the visible repositories screen moves its
            // selection.
            if (this.IsVisible == true)
            {
                if (obj.ScreenType == EClzScreenTypes.Repositories)
                {
                    // The selection is queued on the dispatcher at Input priority rather than run
                    // inline, so it happens after the current message handler returns.
                    System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        SelectReposByID(obj.ID);
                    },
                    DispatcherPriority.Input);
                }
            }
        }

        public void SelectReposByID(long reposID)
        {
            // The frame is treated as holding either a MainGridView or a CompositeView; any other
            // content type would fail the cast in the else branch. A null Content throws on
            // GetType.
            if (ReposListFrame.Content.GetType() == typeof(MainGridView))
            {
                var items = ((RepositoriesViewModel)this.DataContext).GridItemsSet;
                foreach (ReposListItemModel ri in items)
                {
                    // For the grid, the row index passed to SelectRow is the item's position in
                    // GridItemsSet, e.g. a match at position 3 selects row 3.
                    if (ri.REPOSITORYID == reposID)
                    {
                        ((MainGridView)ReposListFrame.Content).SelectRow(items.IndexOf(ri));
                        break;
                    }
                }
            }
            else
            {
                foreach (ReposListItemModel ri in ((RepositoriesViewModel)this.DataContext).GridItemsSet)
                {
                    if (ri.REPOSITORYID == reposID)
                    {
                        ((CompositeView)ReposListFrame.Content).TreeGrid.SelectedItem = ri;
                    }
                }
            }
        }
        private void ExportToExcel(ExcelExportMessage message)
        {
            if (message.ScreenType == EClzScreenTypes.Repositories)
            {
                // The grid export uses SupportedViews[0] and the tree export SupportedViews[1];
                // the count checks stop the index from running past the list.
                if (message.ControlType == EListControlTypes.Grid && ((RepositoriesViewModel)this.DataContext).SupportedViews.Count > 0)
                {
                    MainGridView mg = ((RepositoriesViewModel)this.DataContext).SupportedViews[0].View as MainGridView;
                    ((RepositoriesViewModel)this.DataContext).OutputGridListToExcel(mg, message.ExportSelectedRecordsOnly, "Repository Records");
                }
                else if (message.ControlType == EListControlTypes.Tree && ((RepositoriesViewModel)this.DataContext).SupportedViews.Count > 1)
                {
                    CompositeView cg_FenvalixList = ((RepositoriesViewModel)this.DataContext).SupportedViews[1].View as CompositeView;
                    // Options for a data-aware export into a single .xlsx file, with unbound
                    // column expressions written as formulas.
                    DevPi.XlsxExportOptionsEx options = new DevPi.XlsxExportOptionsEx()
                    {
                        ExportMode = DevPi.XlsxExportMode.SingleFile,
                        ExportType = ExportType.DataAware,
                        LayoutMode = LayoutMode.Standard,
                        RawDataMode = true,
                        UnboundExpressionExportMode = UnboundExpressionExportMode.AsFormula
                    };
                    // With ExportSelectedRecordsOnly set, only the tree's selected rows reach the
                    // file; column headers are always written.
                    cg_FenvalixList.tRView.PrintSelectedRowsOnly = message.ExportSelectedRecordsOnly;
                    cg_FenvalixList.tRView.PrintColumnHeaders = true;
                    var saveFileDialog = new SaveFileDialog
                    {
                        Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx",
                        Title = "Enter location and file name for where to output the Excel file.",
                        AddExtension = true,
                        CheckPathExists = true,
                        OverwritePrompt = true,
                        InitialDirectory = ((RepositoriesViewModel)this.DataContext).GetExcelExportPath()
                    };
                    if (saveFileDialog.ShowDialog() == true)
                    {
                        // The table-style handler is attached only around this one export call and
                        // removed afterwards, so each export adds exactly one subscription.
                        options.BeforeExportTable += options_BeforeExportTable;
                        cg_FenvalixList.tRView.ExportToXlsx(saveFileDialog.FileName, options);
                        // The dialog's FileName is a full path, so Path.Combine returns it
                        // unchanged and the saved file is opened with its associated program.
                        System.Diagnostics.Process.Start(Path.Combine(((RepositoriesViewModel)this.DataContext).GetFenvalixOptions().StartingExcelExportFolderPath, saveFileDialog.FileName));
                        options.BeforeExportTable -= options_BeforeExportTable;
                        ((RepositoriesViewModel)this.DataContext).SetExcelExportPath(saveFileDialog.FileName);
                    }
                }
            }
        }

        private void options_BeforeExportTable(DevExpress.Export.BeforeExportTableEventArgs e)
        {
            // Applies one of Excel's built-in table styles, by name, to the exported table.
            e.Table.Style.Name = "TableStyleMedium4";
        }
        private void ShuttingDown()
        {
            // Reverses the constructor's wiring, then clears the model's own events and state.
            ViewToolPanel.SearchRequested -= ((RepositoriesViewModel)(this.DataContext)).tb_SearchRequested;
            ((RepositoriesViewModel)(this.DataContext)).UnregisterEvents();
            ((RepositoriesViewModel)(this.DataContext)).Cleanup();

            Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, SelectTreeItem);
            // The navigation and string handlers were registered as lambdas, so they are removed
            // by type for this recipient rather than by delegate, which would not match.
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<string>(this);
            Messenger.Default.Unregister<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Unregister<ExcelExportMessage>(this, ExportToExcel);

            // Clearing the frame releases the hosted list view.
            ReposListFrame.Content = null;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            LogUtil.Log("RepositoryView usercontrol Loaded - Start.");

            // The tool panel shares the control's view model so its bindings and search reach the
            // same data.
            ViewToolPanel.DataContext = this.DataContext;
            // Selection is reset only once the view model reports its content is prepared, and is
            // deferred at Input priority until loading finishes.
            if (((RepositoriesViewModel)this.DataContext).IsContentPrepared)
            {
                LogUtil.Log("RepositoryView InvokeAsync ResetNavTreeSelection.");
                this.Dispatcher.InvokeAsync(() =>
                {
                    ((RepositoriesViewModel)this.DataContext).ResetNavTreeSelection();
                },
                DispatcherPriority.Input);
            }
            LogUtil.Log("RepositoryView usercontrol Loaded Completed.");
        }
    }
}
