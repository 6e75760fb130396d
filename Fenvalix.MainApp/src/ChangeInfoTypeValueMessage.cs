/*
 * Carries a numeric field info type and its new string value, along with the template level and
 * editor context. NewFieldValue starts null.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class ChangeInfoTypeValueMessage
    {
        public long FieldInfoType { get; set; }
        public string NewFieldValue { get; set; }
        public ETemplateLevelType Level { get; set; }
        public EEditorContext EditorContext { get; set; }
    }
}
