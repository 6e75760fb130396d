/*
 * A typed collection of FileParent items that adds nothing to its base collection.
 */
namespace BRIRENEX.Cloud.GoogleDrive
{
    public class FileParentCollection : GoogleCollectionBase<FileParent>
    {
    }
}
