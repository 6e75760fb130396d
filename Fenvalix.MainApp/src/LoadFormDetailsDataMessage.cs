/*
 * Carries a detail record index with level, editor context and a new-record flag. The index
 * defaults to 0 when unset.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class LoadFormDetailsDataMessage
    {
        public int DetailRecordIdx { get; set; }
        public ETemplateLevelType Level { get; set; }
        public EEditorContext EditorContext { get; set; }
        public bool IsNew { get; set; }

    }
}
