/*
 * Serves as the code-behind for an analysis screen. It binds the control to a view model taken
 * from the application's "Locator" resource and listens on the default messenger for three kinds
 * of message. Navigation messages put a matching pivot grid view into the data frame and a
 * drill-down view into its frame. Selection messages for the analysis screen set the navigation
 * tree's selected item. A closing string tears down the view model and the messenger
 * registrations. Double-clicking the tree runs the view model's new-item command, and the export
 * button writes the shown pivot grid to an xlsx file and then opens it.
 */
using DevExpress.Mvvm;

using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using Fenvalix.Common;
namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for AnalysisView.xaml
    /// </summary>
    public partial class AnalysisView : UserControl
    {
        /// <summary>
        /// Set once per instance in the constructor; nothing else in this code reads it.
        /// </summary>
        private Guid AnalysisViewGUID;
        #region public ctor //
        public AnalysisView()
        {
            AnalysisViewGUID = Guid.NewGuid();
            InitializeComponent();
            // Each registration is keyed on this instance as recipient, which is what lets
            // ShuttingDown remove them again.
            Messenger.Default.Register<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));
            Messenger.Default.Register<string>(this, (action) => MsgMonitor(action));
            // Every later cast of DataContext to AnalysisViewModel relies on the locator returning
            // that type, or the cast throws InvalidCastException.
            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).AnalysisDataContext;
        }
        #endregion

        #region private functions //
        #region (msg in) SelectNavTreeItemMessage
        private void SelectTreeItem(SelectNavTreeItemMessage msg)
        {
            // Messages aimed at other screen types are ignored, so several screens can listen for
            // the same message type.
            if (msg.ScreenType == EClzScreenTypes.Analysis)
            {
                AnalysisNavTree.SelectedItem = msg.SelectItem;
                if (AnalysisNavTree.SelectedItem == null)
                {
                    AnalysisNavTree.SelectedItem = msg.SelectItem;
                }
            }
        }
        #endregion

        ///<summary>This event raised from class MainViewModel, tel this module to suspend action (i.e. shutting down).</summary>
        private void MsgMonitor(string msg)
        {
            // Other strings broadcast on the messenger are ignored; only this exact,
            // case-sensitive text starts teardown.
            if (msg == "APPLICATION CLOSING")
            {
                ShuttingDown();
            }
        }
        #region IN: ShowUserControl //
        private void ShowUserControl(NavigateMessage nm)
        {
            if (this.DataContext != null)
            {
                // Scans SupportedViews for the first entry whose ViewType and ViewDisplay both
                // equal the message's. The break stops at that match, and no match leaves both
                // frames unchanged.
                for (int i = 0; i < ((AnalysisViewModel)this.DataContext).SupportedViews.Count; i++)
                {
                    if (nm.ViewType == ((AnalysisViewModel)this.DataContext).SupportedViews[i].ViewType &&
                    nm.ViewDisplay == ((AnalysisViewModel)this.DataContext).SupportedViews[i].ViewDisplay)
                    {
                        if (((AnalysisViewModel)this.DataContext).SupportedViews[i].ViewType == typeof(PivotGridView))
                        {
                            AnalysisDataFrame.Content = nm.View;
                            // The view takes the frame's Height; when the frame has no explicit
                            // height this is NaN, which WPF treats as automatic sizing.
                            nm.View.Height = this.AnalysisDataFrame.Height;
                        }
                        if (((AnalysisViewModel)this.DataContext).SupportedViews[1].ViewType == typeof(DrillDownView))
                        {
                            // The drill-down frame gets the view stored in the view model's second
                            // SupportedViews entry, not the view carried by the message.
                            DrillDownFrame.Content = ((AnalysisViewModel)this.DataContext).SupportedViews[1].View;
                        }

                        break;
                    }
                }
            }
        }
        #endregion

        private void SrcNavTree_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Nothing happens without a selected tree item, and the command runs only when
            // CanExecute allows it.
            if (this.AnalysisNavTree.SelectedItem != null)
            {
                AnalysisViewModel ctx = (AnalysisViewModel)this.DataContext;
                if (ctx.NewItemCommand.CanExecute(null))
                {
                    ctx.NewItemCommand.Execute(null);
                }
            }

        }

        #region ShuttingDown //
        private void ShuttingDown()
        {
            ((AnalysisViewModel)this.DataContext).UnregisterEvents();
            ((AnalysisViewModel)this.DataContext).Cleanup();
            // The view model is cleaned up first, while DataContext is still set; clearing the
            // frame afterwards drops the reference to the displayed view.
            Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, SelectTreeItem);
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<string>(this);
            AnalysisDataFrame.Content = null;
        }
        #endregion
        #region UserControl_Loaded //
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            //Has to put InvokeAsync at imediately usercontrol_loaded event, or else, IsContentPrepared property (in UserControl) would be required to be set at Dispatcher.Invoke(...) in .VM,
            //unforunately IsContentPrepared is a View property unknown to the VM. So we choose the cleaner way by InvokeAsync at here.

            LogUtil.Log("AnalysisView usercontrol Loaded", ELogPriority.Information);
            // The reset is queued only once the view model reports its content is ready. Input
            // priority lets it run after pending loaded and render work on the dispatcher.
            if (((AnalysisViewModel)this.DataContext).IsContentPrepared)
            {
                LogUtil.Log("AnalysisView InvokeAsync ResetNavTreeSelection.", ELogPriority.Information); 
                this.Dispatcher.InvokeAsync(() => { ((AnalysisViewModel)this.DataContext).ResetNavTreeSelection(); }, DispatcherPriority.Input);
            }
            LogUtil.Log("AnalysisView usercontrol Loaded Completed.", ELogPriority.Information);

        }
        #endregion
        #region ResetButton_Click //

        private void ResetButton_Click(object sender, RoutedEventArgs e)
        {
        }

        #endregion
        #region ExportExcelButton_Click //
        private void ExportExcelButton_Click(object sender, RoutedEventArgs e)
        {
            // set path
            DevExpress.Xpf.Dialogs.DXSaveFileDialog saveDialog = new DevExpress.Xpf.Dialogs.DXSaveFileDialog();
            saveDialog.AddExtension = true;
            saveDialog.Title = "Select file to export to Excel:";
            saveDialog.DefaultExt = "xlsx";
            saveDialog.OverwritePrompt = true;
            saveDialog.ValidateNames = true;
            saveDialog.Filter = "Microsoft Excel Worksheet (*.xlsx)|*.xlsx";
            // ShowDialog returns a nullable bool; only an explicit true goes on, so cancelling
            // writes nothing.
            Nullable<bool> bResult = saveDialog.ShowDialog();
            if (bResult == true)
            {
                // path
                string fileName = saveDialog.FileName;
                // Export needs the data frame to hold a PivotGridView; otherwise the chosen file
                // name is discarded and no file is written.
                PivotGridView pivotView = this.AnalysisDataFrame.Content as PivotGridView;
                if (pivotView != null)
                {
                    // The finished workbook is then passed to Process.Start so it opens right
                    // after export.
                    pivotView.PivotControl.ExportToXlsx(fileName);
                    // open
                    System.Diagnostics.Process.Start(fileName);
                }
            }
        }
        #endregion
        #endregion
    }
}
