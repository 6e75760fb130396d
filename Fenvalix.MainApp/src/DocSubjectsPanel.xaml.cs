/*
 * Hosts the docSubjectList grid as a details panel: ReleaseSelections releases mouse capture held
 * by the list, and Cleanup drops the panel's reference to it.
 */
using DevExpress.Xpf.Grid;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DocSubjectsPanel.xaml
    /// </summary>
    public partial class DocSubjectsPanel : UserControl, IDetailsPanel
    {
        public DocSubjectsPanel()
        {
            InitializeComponent();
        }
        public void ReleaseSelections()
        {
            docSubjectList.ReleaseMouseCapture();
        }
        public void Cleanup()
        {
            docSubjectList = null;
        }
    }
}
