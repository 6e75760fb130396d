using System.Windows.Controls;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for BackupToolView.xaml
	/// </summary>
	public partial class BackupToolView : UserControl
	{
		public BackupToolView()
		{
			InitializeComponent();
		}
	}
}
