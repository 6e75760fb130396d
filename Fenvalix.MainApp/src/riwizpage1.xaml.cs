/*
 * First wizard page: the existing-project option is enabled only when the view model lists at
 * least one project.
 */
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class RIWizPage1 : UserControl
    {
        public RIWizPage1()
        {
            InitializeComponent();
            if (((DataTransferMgrViewModel)DataContext).ProjectList.Count == 0)
                existingProjRB.IsEnabled = false;
            else
                existingProjRB.IsEnabled = true;
        }
    }
}
