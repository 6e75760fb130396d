using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// First merge wizard page: the prerequisites that stop a merge.
    /// </summary>
    public partial class WizPage1 : UserControl
    {
        public WizPage1()
        {
            InitializeComponent();
        }
    }
}
