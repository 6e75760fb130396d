namespace BRIRENEX.Cloud.Base
{
    /// <summary>
    /// Marks item collections that belong to OAuth services.
    /// </summary>
    public abstract class CloudOAuthItemCollectionBase<TItemType> : CloudStorageItemCollectionBase<TItemType>
        where TItemType : CloudStorageItemBase
    {
        /// <summary>
        /// OAuth services list a folder through their storage's GetList, not from DAV XML.
        /// </summary>
        protected internal override void DispatchList(string xmlData, bool synchronizing)
        {
            throw new System.NotSupportedException();
        }

        protected internal override void DispatchListData(string xmlData)
        {
            throw new System.NotSupportedException();
        }
    }
}
