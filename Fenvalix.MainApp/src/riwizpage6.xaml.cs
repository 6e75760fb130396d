/*
 * Sixth wizard page: its code-behind only loads the XAML layout.
 */
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class RIWizPage6 : UserControl
    {
        public RIWizPage6()
        {
            InitializeComponent();
        }
    }
}
