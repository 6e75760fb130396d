/*
 * Actions recorded for an item, valued 0 to 10; the names after Linked are aliases that reuse
 * those values.
 */
namespace Fenvalix.Common
{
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
        Linked,
        // Names other parts give the members above.
        MODIFIED_DOC = Modified,
        /// <summary>
        /// Because aliases share values, formatting Modified as text may give any one of its five
        /// names.
        /// </summary>
        CHANGED_1 = Modified,
        SAVE = Modified,
        UPDATE_TEXT_ITEMS = Modified,
        ADDED_DOC = Added,
        ADDED_INFOREC = Added,
        CONVERTED_DOC = Converted,
        DELETED_DOC = Deleted
    }

}
