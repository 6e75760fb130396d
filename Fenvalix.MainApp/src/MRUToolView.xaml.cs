/*
 * Code-behind for the MRU tool panel only loads its XAML, and its view model adds nothing to its
 * FenvalixPanelViewModel base.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using DevExpress.Mvvm;

using Fenvalix.Common;

namespace Fenvalix.MainApp {
    /// <summary>
    /// Interaction logic for MRUToolView.xaml
    /// </summary>
    public partial class MRUToolView : UserControl {
        public MRUToolView() {
            InitializeComponent();
        }
    }

    public class MRUToolViewModel : FenvalixPanelViewModel {
        public MRUToolViewModel() {
        }
    }
}
