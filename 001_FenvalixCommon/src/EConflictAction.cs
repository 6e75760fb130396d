namespace Fenvalix.Common
{
    /// <summary>
    /// askEach is 0 and is the default value.
    /// </summary>
    public enum EConflictAction : int
    {
        askEach = 0,
        lastUpdated,
        overwriteExisting,
        skipImport,
        OverwriteAll,
        OverwriteNewerOnly,
        OverwriteNone,
        Unset
    }
}
