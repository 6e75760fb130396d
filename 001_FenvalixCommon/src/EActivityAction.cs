namespace Fenvalix.Common
{
    /// <summary>
    /// Opened is 0 and Exported is 9; add new actions at the end to keep existing values.
    /// </summary>
    public enum EActivityAction : int
    {
        Opened = 0,
        Closed,
        Modified,
        Added,
        Converted,
        Deleted,
        Merged,
        Cloned,
        Imported,
        Exported,
        ADDED_DOC,
        ADDED_INFOREC,
        CHANGED_1,
        CONVERTED_DOC,
        DELETED_DOC,
        Linked,
        MODIFIED_DOC,
        SAVE,
        UPDATE_TEXT_ITEMS
    }

}
