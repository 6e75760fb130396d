using Fenvalix;
using Fenvalix.Common;
using DevExpress.Mvvm;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ResearchTaskPanel.xaml
    /// </summary>
    public partial class ResearchTaskPanel : UserControl, IDetailsPanel
    {
        #region fields

        private TargetSubjectsView subjectsView;

        #endregion

        public ResearchTaskPanel()
        {
            InitializeComponent();
            // The DataContext is read during construction, so the subjects view gets whatever
            // context exists at that point, not one set later.
            subjectsView = new TargetSubjectsView(this.DataContext);
            sidePanelSubjectsFrame.Content = subjectsView;
        }

        public void Cleanup()
        {
            // The subjects view must be cleaned up before the panel is dropped.
            subjectsView.Cleanup();
            sideTabControl = null;
        }

        public void ReleaseSelections()
        {
            // no action required
        }

    }
}
