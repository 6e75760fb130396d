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
        // Names other parts give the members above.
        OverwriteAll = overwriteExisting,
        OverwriteNewerOnly = lastUpdated,
        OverwriteNone = skipImport,
        Unset = askEach
    }
}
