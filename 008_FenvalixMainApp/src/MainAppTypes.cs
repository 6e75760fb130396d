namespace Fenvalix.MainApp
{
    public enum EItemType
    {
        Drive,
        Folder,
        File
    }

    public enum ESubjectComparerTabs
    {
        Timeline,
        ParentalFamilies,
        ChildFamilies
    }

    /// <summary>
    /// Returns the long ID of a row object.
    /// </summary>
    public delegate long GetIDNumber(object data);

    /// <summary>
    /// Tells whether a row object matches the current search.
    /// </summary>
    public delegate bool MatchTest(object data);

    public enum LayoutChangedType
    {
        ColumnsCollection,
        FilerChanged,
        SortingChanged,
        ColumnGroupIndex,
        ColumnVisibleIndex,
        ColumnWidth,
        ColumnVisible,
        /// <summary>
        /// None means that no layout change applies.
        /// </summary>
        None
    }

    /// <summary>
    /// Ties a matched record's ID to its grid row index.
    /// </summary>
    public struct SearchMatchInfo
    {
        public long FenvalixID;
        public int RowIndex;
    }

    /// <summary>
    /// States of the update check, from checking through download to install, plus error and cancel
    /// outcomes.
    /// </summary>
    public enum UpdateStatusTypes
    {
        Undetermined,
        StartingCheck,
        UpToDate,
        NewReleaseAvailable,
        Downloading,
        ReadyToInstall,
        UpdateStarting,
        CheckingError,
        DownloadError,
        OperationCancelled
    }
}
