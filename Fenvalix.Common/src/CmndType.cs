/*
 * Command kinds valued 0 to 4, with Insert as the zero default.
 */
namespace Fenvalix.Common
{
    public enum CmndType : int
    {
        Insert = 0,
        Edit,
        Delete,
        Commit,
        Refresh
    }
}
