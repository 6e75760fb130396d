namespace BRIRENEX.Cloud.GoogleDrive
{
    /// <summary>
    /// Represents a collection of class FileMetaData.
    /// </summary>
    public class FilesMetaDataCollection : GoogleCollectionBase<FileMetaData>
    {

    }
}
