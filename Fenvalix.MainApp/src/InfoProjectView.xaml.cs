using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The plans figures of the info overview (one of InfoViewModel's supported views).
    /// </summary>
    public partial class InfoProjectView : UserControl
    {
        public InfoProjectView()
        {
            InitializeComponent();
        }
    }
}
