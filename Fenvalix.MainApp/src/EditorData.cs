/*
 * Four data-only carriers used around the editors: last link-search settings, a notice that editor
 * data has loaded, a memo action, and an editor open status. None has logic, and every
 * auto-property starts at its type's default.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class LastLinkSearchSettings
    {
        public ESubjectType PrevSubjectType { get; set; }
        /// <summary>
        /// Both IDs are plain ints, so an instance with nothing assigned reports 0 rather than no
        /// value.
        /// </summary>
        public int OptionID { get; set; }
        public int ConditionID { get; set; }
        public string SearchText { get; set; }
    }

    public class EditorDataLoadedMessage
    {
        public EEditorContext EditorContext { get; set; }

        public long TemplateCode { get; set; }
        public long RecordID { get; set; }

        public ETemplateFormatType TemplateFormatType { get; set; }

        public bool ReadOnlyMode { get; set; }
    }

    public class EditMemoActionMessage
    {
        /// <summary>
        /// It is typed as object, so receivers must cast it to whatever element they expect.
        /// </summary>
        public object ReturnElement { get; set; }
        public bool IsOpenSetting { get; set; }
        public int PageNumber { get; set; }
        public string PathName { get; set; }
    }

    public class EditorStatusMessage
    {
        public EEditorContext EditorContext { get; set; }
        public bool IsOpen { get; set; }
    }
}
