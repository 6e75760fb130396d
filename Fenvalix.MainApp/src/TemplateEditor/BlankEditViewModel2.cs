/*
 * Adds nothing to FenvalixPanelViewModel; InfoClassView lists it with BlankEditView2 as its
 * "Blank" view.
 */
namespace Fenvalix.MainApp.TemplateEditor
{
	using Fenvalix.Common;
	using Fenvalix.DataAccess;
	using Fenvalix.Models;
	using Fenvalix.DataService;

	using DevExpress.Mvvm;


	public class BlankEditViewModel2 : FenvalixPanelViewModel
	{
		public BlankEditViewModel2()
		{
		}


	}
}
