/*
 * Only loads its XAML layout; InfoClassView lists it as the "InfoClassEditor" view, with
 * InfoClassViewModel.
 */
namespace Fenvalix.MainApp.TemplateEditor
{
	using Fenvalix.Common;
	using Fenvalix.Models;

	using System.Windows;
	using System.Windows.Controls;

	public partial class InfoClassEditorView : UserControl
	{
		public InfoClassEditorView()
		{
			this.InitializeComponent();

		}

	}
}
