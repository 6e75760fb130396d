/*
 * Kinds of file access failure; None is 0, and the catch-all Unknown is last at 11.
 */
namespace Fenvalix.Common
{
    public enum FileAccessErrorType
    {
        None,
        NotFound,
        AccessDenied,
        PathTooLong,
        SharingViolation,
        LockedByProcess,
        OfflineInCloudOnly,
        ReparsePointUnavailable,
        NetworkUnavailable,
        InvalidPath,
        CorruptFileSystemEntry,
        Unknown
    }
}
