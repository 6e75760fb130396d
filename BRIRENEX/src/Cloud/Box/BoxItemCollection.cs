/*
 * Holds the BoxItem children of a Box folder and declares that files and folders may both be
 * added, removed and updated in it. LoadFromMetaData replaces the whole contents with one BoxItem
 * per server record, each parented to this collection, then marks the collection as loaded from
 * the server.
 */
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    public class BoxItemCollection : CloudOAuthItemCollectionBase<BoxItem>
    {
        public BoxItemCollection()
        {
            SupportedItemActions = SupportedItemActions.AddFolder |
                                    SupportedItemActions.RemoveFolder |
                                    SupportedItemActions.UpdateFolder |
                                    SupportedItemActions.AddFile |
                                    SupportedItemActions.RemoveFile |
                                    SupportedItemActions.UpdateFile;
        }

        public override BoxItem GetNew(string referer)
        {
            return new BoxItem(this) { Referer = referer };
        }

        public void LoadFromMetaData(FileMetaDataCollection contents)
        {
            // Clearing first means a reload replaces the items rather than appending duplicates.
            Clear();

            foreach (var metadata in contents)
            {
                var item = new BoxItem(this);
                item.LoadFromMetaData(metadata);
                Add(item);
            }
            ((ICloudLoadInfo)this).LoadedFromServer = true;
        }
    }
}
