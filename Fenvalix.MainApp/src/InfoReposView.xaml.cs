using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The repositories figures of the info overview (one of InfoViewModel's supported views).
    /// </summary>
    public partial class InfoReposView : UserControl
    {
        public InfoReposView()
        {
            InitializeComponent();
        }
    }
}
