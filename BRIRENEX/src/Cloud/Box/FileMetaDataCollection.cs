/*
 * Typed collection of FileMetaData records, the input that BoxItemCollection.LoadFromMetaData
 * turns into items.
 */
namespace BRIRENEX.Cloud.Box
{
    public class FileMetaDataCollection : BoxCollectionBase<FileMetaData>
    {
    }
}
