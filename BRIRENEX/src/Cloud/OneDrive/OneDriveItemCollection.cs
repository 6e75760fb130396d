/*
 * Collection of OneDriveItem objects that declares which folder and file actions are supported. It
 * can be rebuilt in one step from a MetaDataCollection, producing one item per metadata entry.
 */
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;
using System.Xml.Serialization;
using System.Runtime.Serialization.Json;

namespace BRIRENEX.Cloud.OneDrive
{
    public class OneDriveItemCollection : CloudOAuthItemCollectionBase<OneDriveItem>
    {
        #region Constructor
        public OneDriveItemCollection()
        {
            // Six actions are enabled: add, remove and update, each for both folders and files.
            SupportedItemActions = SupportedItemActions.AddFolder |
               BRIRENEX.Cloud.Base.SupportedItemActions.RemoveFolder |
               BRIRENEX.Cloud.Base.SupportedItemActions.UpdateFolder |
               BRIRENEX.Cloud.Base.SupportedItemActions.AddFile |
               BRIRENEX.Cloud.Base.SupportedItemActions.RemoveFile |
               BRIRENEX.Cloud.Base.SupportedItemActions.UpdateFile;

        }

        #endregion

        #region Public Methods
        /// <summary>
        /// The new item gets this collection as its parent but is not added to it. The caller
        /// decides whether to add it.
        /// </summary>
        public override OneDriveItem GetNew(string referer)
        {
            var item = new OneDriveItem(this)
            {
                Referer = referer,
            };
            return item;
        }

        /// <summary>
        /// Existing items are cleared first, so the result reflects only the given contents. An
        /// empty collection still ends up marked as loaded.
        /// </summary>
        public void LoadFromMetaData(MetaDataCollection contents)
        {
            Clear();
            foreach (var content in contents)
            {
                // Each item is given this collection as its parent before its metadata is applied,
                // so members that follow Parent resolve to this collection.
                OneDriveItem item = new OneDriveItem(this);
                item.LoadFromMetaData(content);
                Add(item);
            }
            LoadedFromServer = true;
        }


        #endregion
    }
}
