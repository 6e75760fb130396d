/*
 * Carries a template level type with IncludeHidden and EnableHidden flags, both false by default.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class UpdateHiddenFieldMessage
    {
        public ETemplateLevelType LevelType { get; set; }

        public bool IncludeHidden { get; set; }

        public bool EnableHidden { get; set; }
    }
}
