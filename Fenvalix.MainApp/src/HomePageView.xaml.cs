using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for HomePageView.xaml
    /// </summary>
    public partial class HomePageView : UserControl
    {
        int _LastSupportedView = -1;

		public HomePageView()
		{
            InitializeComponent();

            // Messages are handled for the life of this view until the application closing string
            // arrives.
            Messenger.Default.Register<NavigateHomeMessage>(this, (action) => { ShowUserControl(action); });
            Messenger.Default.Register<ScreenChangeMessage>(this, OnScreenChange);
            Messenger.Default.Register<string>(this, (action) => { MsgMonitor(action); });

            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).HomePageViewContext;
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING") ShuttingDown();
        }

        private void ShowUserControl(NavigateHomeMessage nm)
        {
            //Show a usercontrol selected by a HomePageViewSupportedView

            if (this.DataContext != null)
            {
                for (int i = 0; i < ((HomePageViewModel)this.DataContext).SupportedViews.Count; i++)
                {
                    // Only a message whose type and display both match a supported view is shown;
                    // anything else leaves the current content unchanged.
                    if (nm.ViewType == ((HomePageViewModel)this.DataContext).SupportedViews[i].ViewType && nm.ViewDisplay == ((HomePageViewModel)this.DataContext).SupportedViews[i].ViewDisplay)
                    { 
                        // Remembered so a later return to home can focus the matching button in
                        // SetLastFocus.
                        _LastSupportedView = i;
                        HomeContentFrame.Content = nm.View;
						LogUtil.Log(String.Format("HomeContentFrame  Content set to {0}   Hgt={1}", nm.ViewType.ToString(), HomeContentFrame.ActualHeight));
                        return;
					}
                }
            }
        }

        private void OnScreenChange(ScreenChangeMessage msg)
        {
            //This will intercept a screen change request for the homepage.
            //Normally, this thing just jumps to the last active view displayed rather than going thru
            //the button phase, but I have made provision for it to display a view supplied as part of the message.
            if (msg.NewValue == EClzScreenTypes.Home && (((HomePageViewModel)this.DataContext).SupportedViews.Count > 0) && (HomeContentFrame.Content != null))
            {
                LogUtil.Log(String.Format("HomeContent navigating to view {0}   Last view: {1}", msg.ForceView.ToString(), _LastSupportedView.ToString()));
                // A non-negative ForceView indexes SupportedViews directly; it must be below
                // SupportedViews.Count.
                if (msg.ForceView > -1)
                    ((HomePageViewModel)this.DataContext).SupportedViews[msg.ForceView].NavigateExecute();
                else
                { 
                    //NOTE: This assumes that the background thread will have rendered the content and we can now focus it.
                    Application.Current.Dispatcher.InvokeAsync(() => { SetLastFocus(); }, DispatcherPriority.Background);
                }
            }
            else if (msg.NewValue == EClzScreenTypes.Home) 
                ((HomePageViewModel)this.DataContext).SetupSupportedViews();
        }

        private void SetLastFocus()
        {
            //NOTE: THis is an assumption and it works if the current view is a usercontrol that has not focusable items
            switch (_LastSupportedView)
            {
                case 0:recentBtn.Focus();break;
                case 1: infoBtn.Focus(); break;
                case 2: linksBtn.Focus(); break;
                case 3: optionsBtn.Focus(); break;
                case 4: toolsBtn.Focus(); break;
                case 5: helpBtn.Focus(); break;
            }
        }

		private void ShuttingDown()
		{
            // ScreenChangeMessage stays registered here, so screen changes still reach
            // OnScreenChange after closing.
            Messenger.Default.Unregister<NavigateHomeMessage>(this);
            Messenger.Default.Unregister<string>(this);
		}

	}
}
