/*
 * Carries a child list type and an editor context with ShowHidden, ShowCompleted and isDisabled
 * flags. All three flags start false.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class SetShowHiddenMessage
    {
        public EChildListTabType ChildListType { get; set; }
        public EEditorContext EditorContext { get; set; }

        public bool ShowHidden { get; set; }
        public bool ShowCompleted { get; set; }

        public bool isDisabled { get; set; }
    }
}
