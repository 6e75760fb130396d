using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// The event types and roles tab of the template editor; its view model is EventsRolesViewModel.
    /// </summary>
    public partial class EventsEditorView : UserControl
    {
        public EventsEditorView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// New rows are made by the view model, so they start from the data service's new record.
        /// </summary>
        private void EventTypesGrid_AddingNewItem(object sender, AddingNewItemEventArgs e)
        {
            if (this.DataContext != null)
                e.NewItem = ((EventsRolesViewModel)this.DataContext).NewEventType();
        }

        private void RolesGrid_AddingNewItem(object sender, AddingNewItemEventArgs e)
        {
            if (this.DataContext != null)
                e.NewItem = ((EventsRolesViewModel)this.DataContext).NewRole();
        }

        #region Cleanup

        public void Cleanup()
        {
            // Clear references to the ViewModel to help avoid memory leaks.
            this.DataContext = null;
        }

        #endregion // Cleanup
    }
}
