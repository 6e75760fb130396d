/*
 * Log levels start at 1, so zero matches no named member.
 */
namespace Fenvalix.Common
{
    public enum ELogPriority
    {
        Information = 1,
        Warning,
        Error
    }
}
