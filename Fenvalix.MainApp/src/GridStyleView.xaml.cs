/*
 * Shows a view model's template pages either as tabs in a DevExpress tab control or, when there is
 * at most one page, directly in a single content host. The constructor subscribes to string
 * messages on the default messenger. Initialize, called once the control is visible and its
 * DataContext is a GridStyleViewModel, builds the pages. Selecting a tab makes that page's view
 * model the parent view model's active page. A document closing or destroyed message tears
 * everything down, including every GridStylePageViewModel that SimpleIoc has created.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for GridStyleView.xaml
    /// </summary>
    public partial class GridStyleView : UserControl
    {
        bool GridDocActive = false; // var to keep track if a tab page is active (need a DOC set to be active)

        /// <summary>
        /// Used only to tag log lines so separate instances of this view can be told apart.
        /// </summary>
        Guid GridStyleViewGuid;

        /// <summary>
        /// Construct the GridStyleView
        /// </summary>
        public GridStyleView()
        {
            this.GridStyleViewGuid = Guid.NewGuid();
            LogUtil.Log("GridStyleView " + this.GridStyleViewGuid + " constructed.");
            this.InitializeComponent();
            // The control itself is the recipient, so MsgMonitor can later unregister exactly this
            // subscription.
            DevExpress.Mvvm.Messenger.Default.Register<string>(this, MsgMonitor);
        }

        /// <summary>
        /// Initialize is called after the control first becomes visisble (usually in Doc Panel to initialize page tabs)
        /// </summary>
        public void Initialize()
        {
            LogUtil.Log("GridStyleView " + this.GridStyleViewGuid + " Initializing.");
            // Caching all tabs keeps each page's content alive while the user switches between
            // tabs.
            PageTabs.TabContentCacheMode = TabContentCacheMode.CacheAllTabs;
            SetupPageTabs();
            this.GridDocActive = true;
        }
        private void ClearTabItems()
        {
            if (PageTabs.Items.Count > 0)
            {
                // Selection on the tab control and on each page grid is cleared before the pages
                // are cleaned up and removed.
                PageTabs.SelectedItem = null;
                foreach (DXTabItem tabItem in PageTabs.Items)
                {
                    var dgrid = (tabItem.Content as GridStylePageView).DetailGrid;
                    dgrid.SelectedItem = null;
                    dgrid.SelectedItems = null;
                    (tabItem.Content as GridStylePageView).Cleanup();
                    tabItem.Header = string.Empty;
                    tabItem.Tag = 0;
                }
                // Caching is turned off before removal so the tab control does not keep removed
                // content.
                PageTabs.TabContentCacheMode = TabContentCacheMode.None;
                // Removing from the last index down keeps the remaining indices valid as items go.
                for (int i = PageTabs.Items.Count - 1; i >= 0; i--)
                {
                    PageTabs.RemoveTabItem(i);
                }
            }
            else if (GridViewContent.Content != null)
            {
                (GridViewContent.Content as GridStylePageView).Cleanup();
                GridViewContent.Content = null;
            }

            //clenup my vm's
            var t = SimpleIoc.Default.GetAllCreatedInstances<GridStylePageViewModel>().ToList();
            // Each created page view model is cleaned up and then unregistered from the container.
            for (int i = t.Count() - 1; i >= 0; i--)
            {
                t[i].Cleanup();
                SimpleIoc.Default.Unregister(t[i]);
                t[i] = null;
            }

        }
        private void MsgMonitor(string msg)
        {
            // Any other message string is ignored.
            if (msg == "DOCUMENT CLOSING" || msg == "DOCUMENT BEING DESTROYED")
            {
                // Unregistering first means a second closing message cannot run the teardown
                // again.
                DevExpress.Mvvm.Messenger.Default.Unregister<string>(this, MsgMonitor);
                (this.DataContext as GridStyleViewModel).Cleanup();
                SimpleIoc.Default.Unregister(this.DataContext as GridStyleViewModel);
                // DataContext is cleared before the tabs are cleared, so the selection changes
                // raised by ClearTabItems fail the DataContext check in PageTabs_SelectionChanged.
                this.DataContext = null;
                ClearTabItems();
                PageTabs = null;

            }

        }
        private void SetupPageTabs()
        {
            LogUtil.Log("GridStyleView " + this.GridStyleViewGuid + " setting up page tabs.");
            // Each key becomes a tab header and each value is the page content.
            Dictionary<string, object> templatePages = (this.DataContext as GridStyleViewModel).GetTemplatePages();

            // With one page, the page goes straight into GridViewContent with no tab strip. An
            // empty dictionary leaves GridViewContent empty.
            if (templatePages.Count() > 1)
            {

                // Need to add items to the TabControl dynamically 
                for (int i = 0; i < templatePages.Count; i++)
                {
                    ItemCollection itemCollection = PageTabs.Items;
                    DXTabItem newItem = new DXTabItem();
                    // ElementAt follows the dictionary's enumeration order. With three pages, the
                    // tabs get tags 0, 1 and 2 in that order.
                    newItem.Header = templatePages.ElementAt(i).Key;
                    newItem.Tag = i;
                    newItem.Content = templatePages.ElementAt(i).Value;
                    itemCollection.Add(newItem);
                }
                PageTabs.Visibility = System.Windows.Visibility.Visible;
                GridViewContent.Visibility = System.Windows.Visibility.Collapsed;
                GridViewContent.Content = null;
            }
            else
            {
                // One page fills the content host, and zero pages leave it null.
                GridViewContent.Content = templatePages.Count > 0 ? templatePages.ElementAt(0).Value : null;
                GridViewContent.Visibility = System.Windows.Visibility.Visible;
                PageTabs.Visibility = System.Windows.Visibility.Collapsed;
                PageTabs.Items.Clear();
            }
        }

        private void PageTabs_SelectionChanged(object sender, DevExpress.Xpf.Core.TabControlSelectionChangedEventArgs e)
        {
            if (sender != null && (sender as DXTabControl).SelectedItem != null && this.DataContext != null)
            {
                // Each tab's content is a GridStylePageView, and its DataContext is the page view
                // model that becomes active.
                GridStylePageViewModel pageViewModel = (((sender as DXTabControl).SelectedItem as DXTabItem).Content as GridStylePageView).DataContext as GridStylePageViewModel;
                (this.DataContext as GridStyleViewModel).ActivePageViewModel = pageViewModel;
            }
        }
    }
}
