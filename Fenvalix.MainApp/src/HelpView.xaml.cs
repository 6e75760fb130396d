/*
 * Shows news items as tabs in a DevExpress tab control, built from the HomePageViewModel held in
 * DataContext. When the tab control loads, the view model first initializes its news items and
 * then the tabs are built. The tabs are rebuilt whenever the string message "NEWS ITEMS UPDATED"
 * arrives. Hiding a tab asks the view model to delete the item whose ID the tab carries.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for HelpView.xaml
    /// </summary>
    public partial class HelpView : UserControl
    {
        public HelpView()
        {
            InitializeComponent();
            Messenger.Default.Register<string>(this, action => MsgMonitor(action));
        }

        private void wbHelpPortal_Navigating(object sender, System.Windows.Navigation.NavigatingCancelEventArgs e)
        {

        }

        protected virtual void MsgMonitor(string action)
        {
            if (action == "NEWS ITEMS UPDATED")
            {
                UpdateNewsItems();
            }
        }

        private void UpdateNewsItems()
        {
            // Clearing first keeps repeated rebuilds from stacking duplicate tabs.
            newsTabs.Items.Clear();
            // create a tab item for each news tab item

            foreach (NewsItemModelVM n in ((HomePageViewModel)DataContext).NewsItems)
            {
                DXTabItem dt = new DXTabItem();
                dt.Header = n.TabCaption;
                dt.DataContext = DataContext;
                dt.Content = new NewsItemPage();
                // The ID kept here is unboxed as long in newsTabs_TabHidden to pick which item to
                // delete.
                dt.Tag = n.ID;
                ((NewsItemPage)dt.Content).DataContext = DataContext;
                ((NewsItemPage)dt.Content).SetRtf(n.FileURL);
                newsTabs.Items.Add(dt);
            }
        }

        private void newsTabs_Loaded(object sender, RoutedEventArgs e)
        {
            ((HomePageViewModel)DataContext).InitializeNewsItems();
            UpdateNewsItems();
        }

        private void newsTabs_TabHidden(object sender, TabControlTabHiddenEventArgs e)
        {
            if (e.Item != null)
            {
                DXTabItem dt = e.Item as DXTabItem;
                ((HomePageViewModel)DataContext).DeleteNewsItem((long)dt.Tag);
            }
        }
    }
}
