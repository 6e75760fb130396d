/*
 * Actions on an outline tree, from expanding and collapsing nodes to saving and restoring the
 * scroll position.
 */
namespace Fenvalix.Common
{
    public enum EOutlineAction
    {
        Expand,
        ExpandAll,
        Collapse,
        CollapseAll,
        ExpandRoots,
        ExpandParents,
        SaveScrollLocation,
        RestoreScrollLocation,
        HighlightMissingFile,
        OpenFolder,
        UpdateExpandedState
    }
}
