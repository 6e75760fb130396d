using System.Windows.Controls;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for WizPage2.xaml
    /// </summary>
    public partial class WizPage2 : UserControl
    {
        /// <summary>
        /// Code-behind only builds the XAML content; any behaviour of the merge wizard page lives
        /// in its markup and bindings.
        /// </summary>
        public WizPage2()
        {
            this.InitializeComponent();
        }
    }
}
