using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The information records figures of the info overview (one of InfoViewModel's supported views).
    /// </summary>
    public partial class InfoDocumentView : UserControl
    {
        public InfoDocumentView()
        {
            InitializeComponent();
        }
    }
}
