/*
 * Third wizard page: it can select every entry of its source checkbox list.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class RIWizPage3 : UserControl
    {
        public RIWizPage3()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Selection is done on Loaded, not in the constructor, and only when the view model asks
        /// for it.
        /// </summary>
        private void SourceListCheckbox_Loaded(object sender, RoutedEventArgs e)
        {
            if (((DataTransferMgrViewModel)DataContext).DoSelectAllItems())
                SourceListCheckbox.SelectAll();
        }
    }
}
