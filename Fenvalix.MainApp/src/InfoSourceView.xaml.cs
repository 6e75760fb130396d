using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The sources figures of the info overview (one of InfoViewModel's supported views).
    /// </summary>
    public partial class InfoSourceView : UserControl
    {
        public InfoSourceView()
        {
            InitializeComponent();
        }
    }
}
