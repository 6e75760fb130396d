using System;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    /// <summary>
    /// Asks the screens to show View; each screen shows it only when ViewType (and ViewDisplay)
    /// is one of its supported views, and panels of ViewModelType mark themselves current.
    /// </summary>
    public class NavigateMessage
    {
        public UserControl View { get; set; }
        public Type ViewType { get; set; }
        public string ViewDisplay { get; set; }
        public Type ViewModelType { get; set; }
    }
}
