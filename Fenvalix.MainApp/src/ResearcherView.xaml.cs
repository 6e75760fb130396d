namespace Fenvalix.MainApp
{
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ResearcherView.xaml
    /// </summary>
    public partial class ResearcherView : UserControl
    {
        /// <summary>
        /// Pure XAML view; its behaviour lives in ResearcherViewModel.
        /// </summary>
        public ResearcherView()
        {
            InitializeComponent();
        }
    }
}
