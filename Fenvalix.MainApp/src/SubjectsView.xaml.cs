/*
 * Hosts the subjects list screen and reacts to application-wide messenger broadcasts. The
 * constructor subscribes to navigation, tree-selection, record-change, Excel-export, analysis and
 * plain string messages, and each handler only acts when the message is aimed at the Subjects
 * screen. Navigation messages swap the shown list view into SubjectListFrame, and record changes
 * then select the matching row in whichever view is shown. The view model comes from the "Locator"
 * application resource and must be assigned before anything reads ViewModel. The "APPLICATION
 * CLOSING" string tears down the handlers and the view model.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Xpf.Accordion;
using DevExpress.Xpf.Gantt;
using Microsoft.Win32;
using DevExpress.XtraPrinting;
using System.IO;
using System.Windows.Threading;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for SubjectsView.xaml
    /// </summary>
    public partial class SubjectsView : UserControl
    {
        /// <summary>
        /// Per-instance identifier, used only in log lines so that entries from different
        /// SubjectsView instances can be told apart.
        /// </summary>
        private Guid svGuid;

        /// <summary>
        /// Casts DataContext on each read, so it returns null before DataContext is set and throws
        /// if DataContext holds a different type.
        /// </summary>
        private SubjectsViewModel ViewModel
        {
            get { return (SubjectsViewModel)DataContext; }
        }

        public SubjectsView()
        {
            InitializeComponent();
            svGuid = Guid.NewGuid();
            // The default messenger is shared, so every open instance receives every message of
            // these types, and the handlers filter by screen type themselves.
            Messenger.Default.Register<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));
            // Every string broadcast on the default messenger reaches MsgMonitor, and only one
            // exact value is acted on.
            Messenger.Default.Register<string>(this, (action) => MsgMonitor(action));
            Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Register<ExcelExportMessage>(this, ExportToExcel);
            Messenger.Default.Register<RequestAnalysisMessage>(this, PerformAnalysis);

            // Must come before the next statement, since ViewModel reads DataContext and
            // subscribing through a null view model would throw.
            DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).SubjectsPage;
            LogUtil.Log(string.Format("SubjectView constructed:  {0}", svGuid.ToString()), ELogPriority.Information);

            // This subscription is removed again in ShuttingDown, through the same view model
            // instance.
            ViewToolPanel.SearchRequested += this.ViewModel.tb_SearchRequested;
        }


        private void PerformAnalysis(RequestAnalysisMessage message)
        {
            if (message.ScreenType == EClzScreenTypes.Subjects)
            {
                if (message.ControlType == EListControlTypes.Tree)
                {
                    if (ViewModel.SupportedViews.Count > 0)
                    {
                        var selectedContext = ViewModel.SupportedViews[0].View;
                    }
                }
                else if (message.ControlType == EListControlTypes.Tree)
                {
                    if (ViewModel.SupportedViews.Count > 1)
                    {
                        var selectedContext = ViewModel.SupportedViews[1].View;
                    }
                }
            }

        }

        private void SelectTreeItem(SelectNavTreeItemMessage msg)
        {
            if (msg.ScreenType == EClzScreenTypes.Subjects)
            {
                LogUtil.Log("SubjectView:   SelectTree Item", ELogPriority.Information);
                SubjNavTree.SelectedItem = msg.SelectItem;

                if (SubjNavTree.SelectedItem == null)
                {
                    SubjNavTree.SelectedItem = msg.SelectItem;
                }
            }
        }

        /// <summary>
        /// Acts only for the Subjects screen with the Tree control type, and only when at least one
        /// supported view exists.
        /// </summary>
        private void ExportToExcel(ExcelExportMessage message)
        {
            if (message.ScreenType == EClzScreenTypes.Subjects)
            {
                if (message.ControlType == EListControlTypes.Tree)
                {
                    if (ViewModel.SupportedViews.Count > 0)
                    {
                        // The `as` cast yields null if the first supported view is not a
                        // MainGridView, and that null is passed on to the view model.
                        MainGridView selectedContext = ViewModel.SupportedViews[0].View as MainGridView;

                        ViewModel.OutputGridListToExcel(selectedContext, message.ExportSelectedRecordsOnly, "Subject Records");
                    }
                }
                else if (message.ControlType == EListControlTypes.Tree)
                {
                    if (ViewModel.SupportedViews.Count > 1)
                    {
                        CompositeView selectedContext = ViewModel.SupportedViews[1].View as CompositeView;

                        var options = new XlsxExportOptionsEx()
                        {
                            UnboundExpressionExportMode = DevExpress.Export.UnboundExpressionExportMode.AsFormula
                        };

                        options.ExportMode = XlsxExportMode.SingleFile;
                        options.ExportType = DevExpress.Export.ExportType.DataAware;
                        options.LayoutMode = DevExpress.Export.LayoutMode.Standard;
                        options.RawDataMode = true;

                        selectedContext.tRView.PrintSelectedRowsOnly = message.ExportSelectedRecordsOnly;
                        selectedContext.tRView.PrintColumnHeaders = true;

                        // Configure the dialog box.
                        SaveFileDialog dlg = new SaveFileDialog();
                        dlg.Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx";
                        dlg.Title = "Enter location and file name for where to output the Excel file.";
                        dlg.AddExtension = true;
                        dlg.CheckPathExists = true;
                        dlg.OverwritePrompt = true;
                        dlg.InitialDirectory = ViewModel.GetExcelExportPath();

                        // Show the dialog box and process the result.
                        if (dlg.ShowDialog() == true)
                        {
                            options.BeforeExportTable += this.options_BeforeExportTable;
                            selectedContext.tRView.ExportToXlsx(dlg.FileName, options);

                            System.Diagnostics.Process.Start(System.IO.Path.Combine(ViewModel.GetFenvalixOptions().StartingExcelExportFolderPath, dlg.FileName));

                            options.BeforeExportTable -= this.options_BeforeExportTable;

                            ViewModel.SetExcelExportPath(dlg.FileName);

                        }
                    }
                }
            }

        }
        /// <summary>
        /// Applies a named built-in Excel table style to each table written during export.
        /// </summary>
        private void options_BeforeExportTable(DevExpress.Export.BeforeExportTableEventArgs e)
        {
            e.Table.Style.Name = "TableStyleMedium4";
        }

        /// <summary>
        /// The comparison is exact and case-sensitive, so any other string is ignored.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                ShuttingDown();
            }
        }

        /// <summary>
        /// The DataContext check keeps ViewModel from being dereferenced as null.
        /// </summary>
        private void ShowUserControl(NavigateMessage nm)
        {
            if (DataContext != null)
            {
                /// Validate if this view is the intended target
                /// to view based on the given ViewType and ViewDisplay
                /// contained in the NavigateMessage, 'nm'
                /// 
                for (int i = 0; i < ViewModel.SupportedViews.Count; i++)
                {
                    // The first supported view whose ViewType and ViewDisplay both match wins. If
                    // none matches, the frame keeps its current content.
                    if (nm.ViewType == ViewModel.SupportedViews[i].ViewType && nm.ViewDisplay == ViewModel.SupportedViews[i].ViewDisplay)
                    {
                        SubjectListFrame.Content = nm.View;

                        // Copies the frame's Height property, which is NaN in WPF when no explicit
                        // height is set.
                        nm.View.Height = SubjectListFrame.Height;

                        LogUtil.Log(string.Format("SubjectView... ShowUserControl...   {0}", svGuid.ToString()), ELogPriority.Information);
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Double-clicking with a tree item selected runs the view model's NewItemCommand with a
        /// null parameter. With nothing selected it does nothing.
        /// </summary>
        private void NavTree_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (SubjNavTree.SelectedItem != null)
            {
                ViewModel.NewItemCommand.Execute(null);
            }
        }

        private void RecordChangeOccurred(RecordChangeMessage obj)
        {
            // Hidden instances ignore record changes, so only the visible subjects screen moves
            // its selection.
            if (this.IsVisible)
            {
                if (obj.ScreenType == EClzScreenTypes.Subjects)
                {
                    // Selection is queued on the application dispatcher at Input priority rather
                    // than run inline, letting pending work on that thread run first.
                    Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        SelectSubjectByID(obj.ID);

                    }, DispatcherPriority.Input);
                }
            }
        }

        /// <summary>
        /// Chooses the search by the exact runtime type of the frame content and throws if the
        /// frame is empty. Any content that is not exactly MainGridView is treated as a
        /// CompositeView.
        /// </summary>
        public void SelectSubjectByID(Int64 subjectID)
        {
            if (SubjectListFrame.Content.GetType() == typeof(MainGridView))
            {
                foreach (SubjListItemModel item in ViewModel.GridItemsSet)
                {
                    if (item.SUBJECTID == subjectID)
                    {
                        ((MainGridView)SubjectListFrame.Content).SelectRow(ViewModel.GridItemsSet.IndexOf(item));
                        break;
                    }
                }
            }
            else
            {
                // This loop does not stop at a match, so if several items share the ID, the last
                // one ends up selected.
                foreach (SubjListItemModel treeItem in ViewModel.GridItemsSet)
                {
                    if (treeItem.SUBJECTID == subjectID)
                    {
                        ((CompositeView)SubjectListFrame.Content).TreeGrid.SelectedItem = treeItem;
                    }
                }
            }
        }

        /// <summary>
        /// Teardown order: detach the tool panel handler, let the view model unregister and clean
        /// up, drop the messenger subscriptions, then clear the frame.
        /// </summary>
        private void ShuttingDown()
        {
            ViewToolPanel.SearchRequested -= this.ViewModel.tb_SearchRequested;
            ViewModel.UnregisterEvents();
            ViewModel.Cleanup();
            Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, SelectTreeItem);
            // These overloads remove all of this instance's handlers of the type, since the
            // registered lambdas cannot be referenced to remove them one by one.
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<string>(this);
            Messenger.Default.Unregister<RecordChangeMessage>(this, RecordChangeOccurred);
            Messenger.Default.Unregister<ExcelExportMessage>(this, ExportToExcel);
            SubjectListFrame.Content = null;
        }


        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // The tool panel binds to the same view model as this control.
            ViewToolPanel.DataContext = this.DataContext;

            /// This is to make sure that the I am only resetting the tree selection only 
            /// if the the records are populated in the DataContext object. The LoadView event
            /// can be raised before Content will be made available. Which would cause
            /// an annoying error message on load to occur preventing the application running 
            /// as intended when it reports such error.
            ///
            if (this.ViewModel.IsContentPrepared)
            {
                LogUtil.Log(string.Format("Subjects View Loaded Event - DataContext Content Prepared     {0}", svGuid.ToString()), ELogPriority.Information);
                // Queued at Input priority so the tree reset runs after the load pass, not during
                // it.
                Dispatcher.InvokeAsync(() =>
                {
                    ViewModel.ResetNavTreeSelection();
                }, DispatcherPriority.Input);
            }
            else
            {
                LogUtil.Log(string.Format("Subjects View Loaded Event - Data Content NOT YET READY    {0}", svGuid.ToString()), ELogPriority.Information);
            }

        }

        /// <summary>
        /// Only logs the event, and no subscriptions are released here.
        /// </summary>
        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            LogUtil.Log(string.Format("SubjectView  UNLOADED EVENT  {0}", svGuid.ToString()), ELogPriority.Information);
        }

    }
}
