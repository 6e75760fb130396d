using System;
using System.Windows.Controls;
using DevExpress.Mvvm;
using Fenvalix.MainApp;

namespace Fenvalix.Common
{
    /// <summary>
    /// One view a screen can show: the view (made from ViewType on first use when not given), its
    /// display name and view model type. NavigateExecute asks the screens to show it. It stands in
    /// namespace Fenvalix.Common, where NavigateMessage is and where ToolsViewModel names it.
    /// </summary>
    public class ViewVM
    {
        public UserControl View { get; set; }
        public string ViewDisplay { get; set; }
        public Type ViewType { get; set; }
        public Type ViewModelType { get; set; }
        /// <summary>
        /// True for the views of the home, info and tools screens, which listen for
        /// NavigateHomeMessage instead of NavigateMessage.
        /// </summary>
        public bool UseHomeMsgType { get; set; }

        public void NavigateExecute()
        {
            if (View == null && ViewType != null)
                View = (UserControl)Activator.CreateInstance(ViewType);

            NavigateMessage msg = UseHomeMsgType ? new NavigateHomeMessage() : new NavigateMessage();
            msg.View = View;
            msg.ViewType = ViewType;
            msg.ViewDisplay = ViewDisplay;
            msg.ViewModelType = ViewModelType;
            if (UseHomeMsgType)
                Messenger.Default.Send((NavigateHomeMessage)msg);
            else
                Messenger.Default.Send(msg);
        }
    }
}
