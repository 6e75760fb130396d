/*
 * Holds the column settings list for the column builder dialog. Replacing the list raises a change
 * notification, but edits inside the list do not.
 */
using Fenvalix.Common;
using DevExpress.Mvvm;
using System.Collections.Generic;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class TemplateGroupColumnBldrViewModel : ViewModelBase
    {
        List<MainGridColumnSettings> _colSettings;
        public List<MainGridColumnSettings> ColumnSettings
        {
            get { return _colSettings; }
            set { _colSettings = value; RaisePropertyChanged("ColumnSettings"); }
        }
        public TemplateGroupColumnBldrViewModel()
        {

        }
    }
}
