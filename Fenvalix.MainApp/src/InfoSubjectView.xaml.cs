using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The subjects figures of the info overview (one of InfoViewModel's supported views).
    /// </summary>
    public partial class InfoSubjectView : UserControl
    {
        public InfoSubjectView()
        {
            InitializeComponent();
        }
    }
}
