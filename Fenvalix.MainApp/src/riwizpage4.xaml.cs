/*
 * Fourth wizard page: its code-behind only loads the XAML layout.
 */
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class RIWizPage4 : UserControl
    {
        public RIWizPage4()
        {
            InitializeComponent();
        }
    }
}
