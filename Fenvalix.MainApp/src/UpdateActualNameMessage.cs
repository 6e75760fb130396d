/*
 * Carries a template level, an editor context and an untyped content record, together with four
 * name strings, Name1 to Name4, all null until set.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class UpdateActualNameMessage
    {
        public ETemplateLevelType Level { get; set; }
        public EEditorContext EditorContext { get; set; }
        public object ContentRecord { get; set; }

        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public string Name3 { get; set; }
        public string Name4 { get; set; }
    }
}
