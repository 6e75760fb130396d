using System.ComponentModel;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for NewsView.xaml
    /// </summary>
    public partial class NewsView : UserControl
    {
        public NewsView()
        {
            InitializeComponent();

        }
        /// <summary>
        /// Supplies the grid's new row from the view model so it starts with defaults; with no
        /// DataContext the grid builds the row itself.
        /// </summary>
        private void TableView_AddingNewRow(object sender, AddingNewEventArgs e)
        {
            if (this.DataContext != null)
                e.NewObject = ((NewsViewModel)this.DataContext).NewNewsItem();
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
