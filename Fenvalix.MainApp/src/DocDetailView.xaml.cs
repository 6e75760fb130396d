using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DocDetailView.xaml.
    /// container containing detail view form style view that can be used as a form view
    /// or a details/property panel in documents, sources, subjects and events.
    /// </summary>
    public partial class DocDetailView : UserControl
    {
        FormStyleView detailsView;

        public DocDetailView()
        {
            InitializeComponent();
            detailsView = new FormStyleView(ETemplateLevelType.Details, EEditorContext.Document);
            DetailsFrame.Content = detailsView;
            // The key joins the level and context names, so each level and context pair gets its
            // own FormStyleViewModel instance.
            string key = "Key" + ETemplateLevelType.Details + EEditorContext.Document;
            this.DataContext = SimpleIoc.Default.GetInstance<FormStyleViewModel>(key);
        }
    }
}
