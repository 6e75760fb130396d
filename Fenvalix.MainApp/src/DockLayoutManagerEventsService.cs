using System.Collections.ObjectModel;
using DevExpress.Mvvm.UI.Interactivity;
using DevExpress.Xpf.Docking;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The interaction behavior the docking layouts attach (MediaExplorerView, TemplateDetailsView):
    /// it logs the dock items the user closes in the layout; ClearEventsLog empties the log.
    /// </summary>
    public class DockLayoutManagerEventsService : Behavior<DockLayoutManager>, IDockLayoutManagerEventsService
    {
        public ObservableCollection<string> EventsLog { get; } = new ObservableCollection<string>();

        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.DockItemClosing += OnDockItemClosing;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.DockItemClosing -= OnDockItemClosing;
            base.OnDetaching();
        }

        void OnDockItemClosing(object sender, DevExpress.Xpf.Docking.Base.ItemCancelEventArgs e)
        {
            EventsLog.Add("DockItemClosing: " + (e.Item as System.Windows.FrameworkElement)?.Name);
        }

        public void ClearEventsLog()
        {
            EventsLog.Clear();
        }
    }
}
