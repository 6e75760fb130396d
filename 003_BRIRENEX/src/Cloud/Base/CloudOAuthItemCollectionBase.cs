namespace BRIRENEX.Cloud.Base
{
    /// <summary>
    /// Marks item collections that belong to OAuth services.
    /// </summary>
    public abstract class CloudOAuthItemCollectionBase<TItemType> : CloudStorageItemCollectionBase<TItemType>
        where TItemType : CloudStorageItemBase
    {
    }
}
