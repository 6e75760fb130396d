using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Third merge wizard page: the fields whose values conflict.
    /// </summary>
    public partial class WizPage3 : UserControl
    {
        public WizPage3()
        {
            InitializeComponent();
        }
    }
}
