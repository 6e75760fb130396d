/*
 * Code-behind for a documents screen that pairs a navigation accordion with a frame showing either
 * a grid view or a composite tree view, and turns Messenger messages into view actions. The
 * constructor registers five message handlers and hooks the tool panel's search to the view model
 * taken from the application's "Locator" resource. ShuttingDown, triggered by an "APPLICATION
 * CLOSING" string message, reverses those hooks. Navigation and record-change messages swap the
 * frame content or reselect a row by document ID, with the UI work queued on the dispatcher at
 * Input priority. Excel export goes through the view model in grid mode, and through a save dialog
 * and xlsx export in tree mode.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using DevExpress.Mvvm;
    using DevExpress.Spreadsheet;
    using DevExpress.Utils;
    using DevExpress.Xpf.Accordion;
    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Editors;
    using DevExpress.Xpf.Grid;
    using DevExpress.XtraPrinting;
    using Microsoft.Win32;
    using System;
    using System.IO;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Threading;

    public partial class DocumentsView : UserControl
    {
        /// <summary>
        /// Only ExportToExcel assigns this field, with the grid view taken from SupportedViews[0]
        /// during a grid export.
        /// </summary>
        MainGridView gridView = null;


        public DocumentsView()
        {
            InitializeComponent();
            // Each registration here has a matching Unregister in ShuttingDown. The string
            // registration receives every string message, so MsgMonitor must filter by exact text.
            Messenger.Default.Register<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Register<NavigateMessage>(this, action => { ShowUserControl(action); });
            Messenger.Default.Register<string>(this, action => { MsgMonitor(action); });
            Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Register<ExcelExportMessage>(this, ExportToExcel);

            //Get the View's Data Context wired up
            DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).DocumentsPage;
            // The handler belongs to the view model, so ShuttingDown can only remove it while
            // DataContext still refers to the same DocumentsViewModel.
            ViewToolPanel.SearchRequested += ((DocumentsViewModel)DataContext).tb_SearchRequested;
        }

        /// <summary>
        /// Messages for other screen types are ignored, so several screens can share one message
        /// type.
        /// </summary>
        private void SelectTreeItem(SelectNavTreeItemMessage msg)
        {
            if (msg.ScreenType == EClzScreenTypes.Information_Records)
            {
                DocNavTree.SelectedItem = msg.SelectItem;
                // If SelectedItem is still null after the first assignment, the same item is
                // assigned a second time.
                if (DocNavTree.SelectedItem == null)
                {
                    DocNavTree.SelectedItem = msg.SelectItem;
                }
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                //UnRegister the messages being received
                ShuttingDown();
            }

            // Closing only applies when the accordion is collapsed and shown as a popup. The close
            // is queued at Input priority, so it runs after pending higher-priority work such as
            // data binding and rendering.
            if (msg == "CLOSE NAV TREE POPUP" && !DocNavTree.IsExpanded)
            {
                Dispatcher.InvokeAsync(() =>
                {
                    DocNavTree.ClosePopup();
                }, DispatcherPriority.Input);
            }
        }

        /// <summary>
        /// The message's view is shown only if its ViewType and ViewDisplay pair matches an entry
        /// in SupportedViews. If nothing matches, or DataContext is null, the frame keeps its
        /// current content.
        /// </summary>
        private void ShowUserControl(NavigateMessage nm)
        {
            if (DataContext != null)
            {
                for (var i = 0; i < ((DocumentsViewModel)DataContext).SupportedViews.Count; i++)
                {
                    if (nm.ViewType == ((DocumentsViewModel)DataContext).SupportedViews[i].ViewType &&
                        nm.ViewDisplay == ((DocumentsViewModel)DataContext).SupportedViews[i].ViewDisplay)
                    {
                        DocListFrame.Content = nm.View;

                        //If I don't do this, the rendering of the grid is wrong
                        nm.View.Height = DocListFrame.Height;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Only a selected leaf item starts a new record through NewItemCommand. Double-clicking a
        /// group item, or with nothing selected, does nothing.
        /// </summary>
        private void NavTree_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (DataContext is DocumentsViewModel docVM)
            {
                if (docVM.SelectedTreeItem != null)
                {
                    if (!docVM.SelectedTreeItem.IsGroupItem)
                    {
                        docVM.NewItemCommand.Execute(null);
                    }
                }
            }
        }

        /// <summary>
        /// Hidden views skip the message. The lookup is queued on the dispatcher at Input priority,
        /// so it runs after this handler returns and after pending binding and render work.
        /// </summary>
        private void RecordChangeOccurred(RecordChangeMessage obj)
        {
            //The message was sent from the NewRecordViewModel when a new doc is cancelled, deleted, or saved.
            //Evaluate it and find the doc, select it, and bring it into view.
            if (IsVisible && obj.ScreenType == EClzScreenTypes.Information_Records)
            {
                Application.Current.Dispatcher.InvokeAsync(() =>
                {
                    SelectInfoRecByID(obj.ID);
                }, DispatcherPriority.Input);
            }
        }

        /// <summary>
        /// The frame content must be either a MainGridView or a CompositeView, since any other type
        /// reaches the CompositeView cast. The match is found by a linear scan of GridItemsSet on
        /// DOCUMENTID.
        /// </summary>
        public void SelectInfoRecByID(long docID)
        {
            //Look inside the gridview and see if the new record ID Is in the collection
            if (DocListFrame.Content.GetType() == typeof(MainGridView))
            {
                var items = ((DocumentsViewModel)this.DataContext).GridItemsSet;
                foreach (DocListItemModel listDoc in items)
                {
                    if (listDoc.DOCUMENTID == docID)
                    {
                        ((MainGridView)DocListFrame.Content).SelectRow(items.IndexOf(listDoc));
                        break;
                    }
                }
            }
            else
            {
                // This loop has no break, so when several items share the ID, the last one stays
                // selected.
                foreach (DocListItemModel listDoc in ((DocumentsViewModel)this.DataContext).GridItemsSet)
                {
                    if (listDoc.DOCUMENTID == docID)
                    {
                        ((CompositeView)DocListFrame.Content).TreeGrid.SelectedItem = listDoc;
                    }
                }
            }
        }

        /// <summary>
        /// The target views come from fixed positions: index 0 must be the grid and index 1 the
        /// composite tree. If SupportedViews has too few entries, the export does nothing.
        /// </summary>
        private void ExportToExcel(ExcelExportMessage message)
        {
            if (message.ScreenType == EClzScreenTypes.Information_Records)
            {
                if (message.ControlType == EListControlTypes.Grid)
                {
                    if (((DocumentsViewModel)this.DataContext).SupportedViews.Count > 0)
                    {
                        gridView = ((DocumentsViewModel)this.DataContext).SupportedViews[0].View as MainGridView;
                        ((DocumentsViewModel)this.DataContext).OutputGridListToExcel(gridView, message.ExportSelectedRecordsOnly, "Information Records");
                    }
                }
                else
                {
                    if (message.ControlType == EListControlTypes.Tree)
                    {
                        if (((DocumentsViewModel)this.DataContext).SupportedViews.Count > 1)
                        {
                            CompositeView tree = ((DocumentsViewModel)this.DataContext).SupportedViews[1].View as CompositeView;

                            // Data-aware export into a single .xlsx file. Unbound columns are
                            // written as formulas, and raw values are kept without display
                            // formatting.
                            XlsxExportOptionsEx options = new XlsxExportOptionsEx
                            {
                                ExportType = DevExpress.Export.ExportType.DataAware,
                                ExportMode = XlsxExportMode.SingleFile,
                                UnboundExpressionExportMode = DevExpress.Export.UnboundExpressionExportMode.AsFormula,
                                RawDataMode = true,
                                LayoutMode = DevExpress.Export.LayoutMode.Standard,
                            };

                            // The user's "selected records only" choice carries over to the tree's
                            // print settings, which decide which rows the export writes.
                            tree.tRView.PrintSelectedRowsOnly = message.ExportSelectedRecordsOnly;
                            tree.tRView.PrintColumnHeaders = true;

                            var saveFileDialog1 = new SaveFileDialog
                            {
                                Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx",
                                Title = "Enter location and file name for where to output the Excel file.",
                                AddExtension = true,
                                CheckPathExists = true,
                                OverwritePrompt = true
                            };
                            saveFileDialog1.InitialDirectory = ((DocumentsViewModel)this.DataContext).GetExcelExportPath();

                            // If the dialog is cancelled, nothing is exported and the stored
                            // export folder stays unchanged.
                            if (saveFileDialog1.ShowDialog() == true)
                            {
                                // The table-style handler is attached only for this one export and
                                // detached right after it.
                                options.BeforeExportTable += options_BeforeExportTable;
                                tree.tRView.ExportToXlsx(saveFileDialog1.FileName, options);
                                // SaveFileDialog.FileName is a full path, and Path.Combine returns
                                // its second argument when that argument is rooted. For example,
                                // combining a start folder with a full path under another drive
                                // gives that full path, so the file just written is opened with
                                // its associated program.
                                System.Diagnostics.Process.Start(Path.Combine(((DocumentsViewModel)this.DataContext).GetFenvalixOptions().StartingExcelExportFolderPath, saveFileDialog1.FileName));
                                options.BeforeExportTable -= options_BeforeExportTable;
                                ((DocumentsViewModel)this.DataContext).SetExcelExportPath(saveFileDialog1.FileName);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Every table written by the export gets the built-in TableStyleMedium4 style, set by its
        /// name.
        /// </summary>
        void options_BeforeExportTable(DevExpress.Export.BeforeExportTableEventArgs e)
        {
            e.Table.Style.Name = BuiltInTableStyleId.TableStyleMedium4.ToString();
        }

        /// <summary>
        /// The search handler is detached first, while DataContext is still the view model. The
        /// generic Unregister calls for NavigateMessage and string remove every handler of that
        /// type for this view, including the lambdas. Clearing the frame releases the hosted view.
        /// </summary>
        private void ShuttingDown()
        {
            //Clean up all Messenger messages wired to this View
            ViewToolPanel.SearchRequested -= ((DocumentsViewModel)this.DataContext).tb_SearchRequested;
            ((DocumentsViewModel)DataContext).UnregisterEvents();
            ((DocumentsViewModel)DataContext).Cleanup();
            Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<string>(this);
            Messenger.Default.Unregister<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Unregister<ExcelExportMessage>(this, ExportToExcel);
            DocListFrame.Content = null;
        }

        /// <summary>
        /// Loaded can fire again each time the control re-enters the visual tree, so the tool
        /// panel's DataContext is only reassigned when it differs.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            LogUtil.Log("DocumentsView usercontrol Loaded - Start.");

            // Get the view tool panel's data context so that search results show up
            if (ViewToolPanel.DataContext != DataContext)
            {
                ViewToolPanel.DataContext = DataContext;
            };

            // A nav tree reset is queued only when the view model reports its content is ready. It
            // runs at Input priority, after loading finishes.
            if (((DocumentsViewModel)DataContext).IsContentPrepared == true)
            {
                LogUtil.Log("DocumentsView InvokeAsync ResetNavTreeSelection.");
                Dispatcher.InvokeAsync(() =>
                {
                    ((DocumentsViewModel)DataContext).ResetNavTreeSelection();
                }, DispatcherPriority.Input);
            }
            LogUtil.Log("DocumentsView usercontrol Loaded Completed.");
        }

        /// <summary>
        /// Matching is a case-insensitive substring test: the search "inv" accepts the caption
        /// "Invoices". Captions that don't match leave the event unhandled, so the accordion's
        /// default filter decides.
        /// </summary>
        private void NavTree_CustomItemFilter(object sender, AccordionCustomItemFilterEventArgs e)
        {
            if (((NavTreeModel)e.Item).Caption.ToLower().Contains(e.SearchText.ToLower()))
            {
                e.Accepted = true;
                e.Handled = true;
            }
        }

        /// <summary>
        /// Once an item has expanded, its last subgroup is scrolled into view when that subgroup is
        /// a leaf. For example, with three subgroups it checks and shows SubGroups[2]. This is
        /// queued so it runs after layout.
        /// </summary>
        private void DocNavTree_ItemExpanded(object sender, AccordionItemExpandedEventArgs e)
        {
            if (sender is AccordionControl ctrl)
            {
                if (e.Item is NavTreeModel ntm)
                {
                    if (ntm.SubGroups != null)
                    {
                        if (ntm.SubGroups.Count > 0)
                        {
                            // Bring the ending group's items into view
                            if (!ntm.SubGroups[ntm.SubGroups.Count - 1].IsGroupItem)
                            {
                                Dispatcher.InvokeAsync(() =>
                                {
                                    ctrl.BringItemIntoView(ntm.SubGroups[ntm.SubGroups.Count - 1]);
                                }, DispatcherPriority.Input);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// In the collapsed popup, a left click on an item's icon passes only the image source's
        /// file name to the view model, which maps it to a tree selection.
        /// </summary>
        private void DocNavTree_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            if (DocNavTree.IsExpanded == false && sender.GetType() == typeof(AccordionControl))
            {
                if (e.OriginalSource.GetType() == typeof(DXImage))
                {
                    if (e.ChangedButton == MouseButton.Left)
                    {
                        ((DocumentsViewModel)DataContext).SetNavTreeSelectionFromImage(Path.GetFileName(((DXImage)e.OriginalSource).Source.ToString()));
                    }
                }
            }
        }

        /// <summary>
        /// Enter on a list item in the collapsed popup selects the NavTreeModel bound to that
        /// item's AccordionItem content, then closes the popup.
        /// </summary>
        private void DocNavTree_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            if (DocNavTree.IsExpanded == false && sender.GetType() == typeof(AccordionControl))
            {
                if (e.OriginalSource.GetType() == typeof(ListBoxEditItem))
                {
                    if (e.Key == Key.Enter)
                    {
                        ((DocumentsViewModel)DataContext).SelectedTreeItem = ((AccordionItem)(((ListBoxEditItem)e.OriginalSource).Content)).DataContext as NavTreeModel; ;
                        ((AccordionControl)sender).ClosePopup();
                    }
                }
            }
        }
    }
}
