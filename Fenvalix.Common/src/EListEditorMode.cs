/*
 * List editor modes, from all templates at 0 to duplicates at 4.
 */
namespace Fenvalix.Common
{
    public enum EListEditorMode
    {
        ALLTEMPLATES,
        SELECTEDTEMPLATE,
        SEARCHTEXT,
        ORPHANS,
        DUPLICATES
    }
}
