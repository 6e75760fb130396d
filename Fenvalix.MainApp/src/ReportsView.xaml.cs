/*
 * Hosts the reports screen: a navigation tree plus a frame that shows whichever list view the view
 * model selects. The constructor registers messenger handlers, takes its DataContext from the
 * application's "Locator" resource, and routes the tool panel's search requests to the view model.
 * Incoming messages drive three things: tree selection, swapping the frame content, and selecting
 * a changed record. A "APPLICATION CLOSING" string message reverses that wiring through
 * ShuttingDown.
 */
using System.Windows;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Accordion;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ReportsView.xaml
    /// </summary>
    public partial class ReportsView : System.Windows.Controls.UserControl
    {

        public ReportsView()
        {
            InitializeComponent();
            Messenger.Default.Register<SelectNavTreeItemMessage>(this, this.SelectTreeItem);
            Messenger.Default.Register<NavigateMessage>(this, this.ShowUserControl);
            Messenger.Default.Register<string>(this, this.MsgMonitor);
            Messenger.Default.Register<RecordChangeMessage>(this, RecordChangeOccurred);

            // The view model comes from the "Locator" resource and must be set before the next
            // line casts DataContext. Every handler here also casts it, and ShowUserControl is the
            // only one that tolerates it being null.
            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).ReportsPage;
            // ShuttingDown removes this same delegate, so DataContext must still hold the same
            // view model when the application closes.
            ViewToolPanel.SearchRequested += ((ReportsViewModel)this.DataContext).tb_SearchRequested;
        }

        private void SelectTreeItem(SelectNavTreeItemMessage msg)
        {
            // The messenger is shared by all screens, so only selections aimed at the Reports
            // screen are applied here.
            if (msg.ScreenType == EClzScreenTypes.Reports)
            {
                RptNavTree.SelectedItem = msg.SelectItem;
                if (RptNavTree.SelectedItem == null)
                {
                    RptNavTree.SelectedItem = msg.SelectItem;
                }
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                ShuttingDown();
                return;
            }
        }

        private void ShowUserControl(NavigateMessage nm)
        {
            if (this.DataContext != null)
            {
                // Both ViewType and ViewDisplay must match a supported view. The first match
                // replaces the frame content; if nothing matches, the frame is left as it was.
                for (int i = 0; i < ((ReportsViewModel)this.DataContext).SupportedViews.Count; i++)
                {
                    if (nm.ViewType == ((ReportsViewModel)this.DataContext).SupportedViews[i].ViewType & nm.ViewDisplay == ((ReportsViewModel)this.DataContext).SupportedViews[i].ViewDisplay)
                    {
                        ReportListFrame.Content = nm.View;
                        // The hosted view takes the frame's height so it fills the frame.
                        nm.View.Height = this.ReportListFrame.Height;
                        return;
                    }
                }
            }
        }

        private void SrcNavTree_PreviewMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (RptNavTree.SelectedItem != null)
            {
                var vm = ((ReportsViewModel)this.DataContext);
                // Double-clicking a tree node starts a new report in that group, but only when the
                // view model's NewItemCommand allows it.
                if (vm.NewItemCommand.CanExecute(null) == true)
                {
                    vm.NewItemCommand.Execute(null);
                }
            }
        }



        /// <summary>
        /// We have received a message of a change to a record. If this view is visible and the record is a report, select it.
        /// </summary>
        private void RecordChangeOccurred(RecordChangeMessage obj)
        {
            if (this.IsVisible & obj.ScreenType == EClzScreenTypes.Reports)
            {
                // The selection is queued at Input priority, so it runs after dispatcher work
                // queued at higher priority that follows the change message.
                App.Current.Dispatcher.InvokeAsync(() =>
                {
                    this.SelectReportByID(obj.ID);
                },
                System.Windows.Threading.DispatcherPriority.Input);
            }
        }

        public void SelectReportByID(long reportID)
        {
            // The frame holds either the grid view or, in the else branch, a CompositeView. The
            // grid is selected by row index, taken as the item's position in GridItemsSet.
            if (ReportListFrame.Content.GetType() == typeof(MainGridView))
            {
                var items = ((ReportsViewModel)this.DataContext).GridItemsSet;
                foreach (var item in items)
                {
                    if (item.ID == reportID)
                    {
                        ((MainGridView)ReportListFrame.Content).SelectRow(items.IndexOf(item));
                        break;
                    }
                }
            }
            else
            {
                // This loop does not stop at a match, so if IDs repeat, the last matching item
                // ends up selected. An unknown ID selects nothing.
                foreach (var item in ((ReportsViewModel)this.DataContext).GridItemsSet)
                {
                    if (item.ID == reportID)
                    {
                        ((CompositeView)ReportListFrame.Content).TreeGrid.SelectedItem = item;
                    }
                }
            }
        }

        private void ShuttingDown()
        {
            // The search handler is detached and the view model is torn down before messenger
            // registrations are removed and the frame is emptied.
            ViewToolPanel.SearchRequested -= ((ReportsViewModel)this.DataContext).tb_SearchRequested;
            ((ReportsViewModel)this.DataContext).UnregisterEvents();
            ((ReportsViewModel)this.DataContext).Cleanup();
            Messenger.Default.Unregister<SelectNavTreeItemMessage>(this, this.SelectTreeItem);
            // These overloads drop every handler this control registered for the message type, not
            // a single delegate.
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<string>(this);
            Messenger.Default.Unregister<RecordChangeMessage>(this, RecordChangeOccurred);
            ReportListFrame.Content = null;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            LogUtil.Log("ReportsView usercontrol Loaded", ELogPriority.Error);
            // The tool panel shares the view model so its bindings and commands resolve against
            // it.
            ViewToolPanel.DataContext = this.DataContext;

            if (((ReportsViewModel)this.DataContext).IsContentPrepared == true)
            {
                LogUtil.Log("ReportView InvokeAsync ResetNavTreeSelection.", ELogPriority.Error);
                // The nav tree selection is reset only once the view model reports its content is
                // prepared. The reset is deferred to Input priority so it runs after the load pass
                // completes.
                this.Dispatcher.InvokeAsync(() =>
                {
                    ((ReportsViewModel)this.DataContext).ResetNavTreeSelection();
                },
                System.Windows.Threading.DispatcherPriority.Input); 
            }
            LogUtil.Log("ReportView usercontrol Loaded Completed.", ELogPriority.Error);
        }
    }
}
