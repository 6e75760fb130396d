/*
 * Carries only an editor context, which is the enum's zero value until set.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class EditorRefreshMessage
    {
        public EEditorContext EditorContext { get; set; }
    }
}
