/*
 * Holds one docked document's title, content and activation flag as DevExpress change-notifying
 * properties, so bound docking UI follows any change; every new document starts out activatable.
 */
using DevExpress.Mvvm;

namespace Fenvalix.MainApp.TemplateEditor;

public class DocumentViewModel : ViewModelBase
{
    public DocumentViewModel()
    {
        AllowActivate = true;
    }

    public string DisplayName
    {
        get { return GetProperty(() => DisplayName); }
        set { SetProperty(() => DisplayName, value); }
    }

    public object Content
    {
        get { return GetProperty(() => Content); }
        set { SetProperty(() => Content, value); }
    }

    public bool AllowActivate
    {
        get { return GetProperty(() => AllowActivate); }
        set { SetProperty(() => AllowActivate, value); }
    }
}
