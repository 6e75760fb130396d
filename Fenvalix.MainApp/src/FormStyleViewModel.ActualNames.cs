/*
 * Passes the record and four names from an update message to ReloadActualSubjectName, but only
 * when the message targets this view model.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    public partial class FormStyleViewModel : FenvalixPanelViewModel
    {
        private void UpdateActualNames(UpdateActualNameMessage obj)
        {
            // Returns early when the current template's code is zero or while field values are
            // loading.
            if (_DataService.GetCurrentTemplate().TEMPLATECODE == 0 || fieldValueLoading == true) return;
            if (ViewModelLevel != obj.Level || ViewModelEditorContext != obj.EditorContext) return;
            ReloadActualSubjectName(obj.ContentRecord, obj.Name1, obj.Name2, obj.Name3, obj.Name4);
        }
    }
}
