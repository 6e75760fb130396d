namespace Fenvalix.Common
{
    /// <summary>
    /// Enum representing the different major types of Fenvalix Data records.
    /// Used for setting up the different types of restore operations from backups.
    /// </summary>
    public enum EDataRecordTypes : int
    {
        Database = 0,
        Various,
        Repository,
        Source,
        Project,
        Subject,
        /// <summary>
        /// The only member here that carries a label.
        /// </summary>
        [EnumLabel("Information Record")]
        InfoRecord,
        Report,
        File,
        Media,
        MediaLinks,
        MediaTrans,
        // Names other parts give the members above.
        Document = InfoRecord
    }
}
