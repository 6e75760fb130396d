/*
 * Only loads its XAML layout; InfoClassView lists it as the "Blank" edit view.
 */
namespace Fenvalix.MainApp.TemplateEditor
{
	using Fenvalix.Common;
	using Fenvalix.Models;

	using System.Windows;
	using System.Windows.Controls;

	public partial class BlankEditView2 : UserControl
	{
		public BlankEditView2()
		{
			InitializeComponent();
		}

	}
}
