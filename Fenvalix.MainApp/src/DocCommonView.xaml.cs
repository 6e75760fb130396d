using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DocCommonView.xaml.
    /// container containing common/property view that can be used as a form view
    /// or a details/property panel documents, sources, subjects and events.
    /// </summary>
    public partial class DocCommonView : UserControl
    {
        FormStyleView commonView;

        public DocCommonView()
        {
            InitializeComponent();
            commonView = new FormStyleView(ETemplateLevelType.Common, EEditorContext.Document);
            CommonFrame.Content = commonView;
            // Reloads only for document editors that use the form-style layout.
            Messenger.Default.Register<EditorDataLoadedMessage>(this, (action) =>
            {
                FillContentFrames(action);
            });
            // Shares the single FormInfoViewModel instance held by the container.
            this.DataContext = SimpleIoc.Default.GetInstance<FormInfoViewModel>();
        }

        /// <summary>
        /// Setup or reinitialize data view from data service when docViewer rehydrates instance (page called)
        /// </summary>
        public void Initialize()
        {
            commonView.LoadData(ETemplateLevelType.Common, EEditorContext.Document);
        }

        private void FillContentFrames(EditorDataLoadedMessage nm)
        {
            if (nm.EditorContext != EEditorContext.Document)
            { return; }
            if (nm.TemplateFormatType == ETemplateFormatType.Form)
            {
                Initialize();
            }
        }
    }
}
