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
            // The DataContext is still null here: the subjects view then sets none of its own and
            // inherits the one the subject editor gives this panel.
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
