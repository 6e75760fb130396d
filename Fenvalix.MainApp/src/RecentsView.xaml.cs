/*
 * Code-behind for a recent-databases list: a double-click runs the DataContext's
 * OpenRecentDBCommand, but only when the command can execute.
 */
namespace Fenvalix.MainApp
{
    using DevExpress.Xpf.Core;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    /// <summary>
    /// Interaction logic for RecentsView.xaml
    /// </summary>
    public partial class RecentsView : UserControl
    {
        public RecentsView()
        {
            InitializeComponent();
        }

        private void ListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The DataContext must be a HomePageViewModel; otherwise the cast throws.
            HomePageViewModel hpvm = ((HomePageViewModel)this.DataContext);

            if (hpvm.OpenRecentDBCommand.CanExecute(null))
            {
                hpvm.OpenRecentDBCommand.Execute(null);
            }
        }
    }
}
