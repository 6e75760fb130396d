/*
 * Hosts the Splitter user control, whose constructor only loads the layout declared in its XAML.
 */
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for Splitter.xaml
    /// </summary>
    public partial class Splitter : UserControl
    {
        #region Constructor
        public Splitter()
        {
            InitializeComponent();
        }
        #endregion Constructor
    }
}
