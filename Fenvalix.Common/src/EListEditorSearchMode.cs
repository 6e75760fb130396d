/*
 * Text match modes for list editor searches: contains, starts with, ends with or exact.
 */
namespace Fenvalix.Common
{
    public enum EListEditorSearchMode
    {
        Contains,
        StartsWith,
        EndsWith,
        Exact
    }
}
