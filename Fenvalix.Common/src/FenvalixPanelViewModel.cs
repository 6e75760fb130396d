/*
 * Base view model for panels that exposes a bindable error message and tracks whether it is the
 * current view. Each instance registers with the default messenger when constructed. Every
 * NavigateMessage then sets IsCurrentView, and RefreshData reloads data through the overridable
 * GetData before broadcasting a confirmation UserMessage.
 */
using DevExpress.Xpf.Grid;
using DevExpress.Mvvm;

namespace Fenvalix.Common
{
    public class FenvalixPanelViewModel : ViewModelBase
    {
        private string errorMessage;
        public string ErrorMessage
        {
            get { return errorMessage; }
            // Raising the change notification lets bound views show the new error text.
            set { errorMessage = value; base.RaisePropertyChanged(); }
        }
        public bool IsCurrentView { get; private set; }

        public FenvalixPanelViewModel()
        {
            Messenger.Default.Register<NavigateMessage>(this, action =>
            {
                CurrentUserControl(action);
            });
        }

        private void CurrentUserControl(NavigateMessage nm)
        {
            // Exact runtime type match, so a subclass of the named type is not treated as current.
            if (this.GetType() == nm.ViewModelType)
            {
                this.IsCurrentView = true;
            }
            else
            {
                this.IsCurrentView = false;
            }
        }

        public virtual void RefreshData()
        {
            this.GetData();
            Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Data Refreshed" });
        }
        public virtual void GetData() {}


    }

}
