/*
 * Hosts a focus frame and passes menu clicks and the Loaded event to the InfoViewModel held in
 * DataContext. The constructor registers for NavigateHomeMessage and string messages, then sets up
 * supported views, so DataContext must already be an InfoViewModel once InitializeComponent
 * returns. An "APPLICATION CLOSING" string message drops both registrations.
 */
using Fenvalix.Common;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Bars;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for InfoView.xaml
    /// </summary>
    public partial class InfoView : UserControl
    {
        public InfoView()
        {
            InitializeComponent();
            Messenger.Default.Register<NavigateHomeMessage>(this, nm => ShowFocusControl(nm));
            Messenger.Default.Register<string>(this, action => MsgMonitor(action));
            ((InfoViewModel)DataContext).SetupSupportedViews();
        }

        private void ShowFocusControl(NavigateHomeMessage nm)
        {
            // The view is shown only if its ViewType matches one of the supported views. Messages
            // for any other type leave the frame unchanged.
            for (int i = 0; i < ((InfoViewModel)DataContext).SupportedViews.Count; i++)
            {
                if (nm.ViewType == ((InfoViewModel)DataContext).SupportedViews[i].ViewType)
                {
                    FocusContentFrame.Content = nm.View;
                    // Stopping at the first match means a duplicate ViewType entry has no further
                    // effect.
                    return;
                }
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                ShuttingDown();
            }
        }

        private void ShuttingDown()
        {
            Messenger.Default.Unregister<NavigateHomeMessage>(this);
            Messenger.Default.Unregister<string>(this);
        }

        #region Event Handling

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            ((InfoViewModel)DataContext).LoadData();
        }

        private void clearItems_ItemClick(object sender, ItemClickEventArgs e)
        {
            ((InfoViewModel)DataContext).ClearHistoryCommand.Execute(null);
        }

        private void DeleteItems_ItemClick(object sender, ItemClickEventArgs e)
        {
            ((InfoViewModel)DataContext).DeleteActivityItemCommand.Execute(null);
        }

        #endregion
    }
}
