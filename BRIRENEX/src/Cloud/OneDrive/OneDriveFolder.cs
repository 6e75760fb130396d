/*
 * Folder whose contents are fetched lazily. The first read of Items calls GetList on the owning
 * OneDrive with the folder's Referer, fills the collection and marks it loaded. Later reads return
 * the cached collection. Refresh empties the cache so that the next read fetches again.
 */
using System.Collections.Generic;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.OneDrive
{
    public class OneDriveFolder : CloudStorageFolderBase
    {
        #region Private Declares
        private OneDriveItemCollection _items;

        #endregion

        #region Constructor
        public OneDriveFolder()
        {
            // One collection instance is created here and shared through _internalItems, so the
            // base class and Items both refer to the same object.
            _items = new OneDriveItemCollection();
            _internalItems = _items;
        }
        #endregion

        #region Protected Methods
        /// <summary>
        /// Goes through Items rather than _items, so base-class access also triggers the lazy load.
        /// </summary>
        protected override ICloudStorageItemCollection InternalItems
        {
            get { return Items; }
        }
        #endregion

        #region Public Properties
        public OneDriveItemCollection Items
        {
            get
            {
                // LoadedFromServer is the only cache check. An empty result from GetList still
                // counts as loaded, so an empty folder is not fetched again.
                if (!this._items.LoadedFromServer)
                {
                    var res = ((OneDrive)CloudBase).GetList(Referer);
                    this._items.LoadedFromServer = true;
                    _items.AddRange(res);
                    // Setting Parent lets OneDriveItem.ParentFolderUrl reach this folder through
                    // the collection.
                    _items.Parent = this;
                }
                return _items;
            }
        }

        /// <summary>
        /// The items are read again on the next use of Items.
        /// </summary>
        public override void Refresh(bool synchronizing)
        {
            // The synchronizing argument is not used. Clearing the items and resetting the flag
            // together is what makes the next Items read call GetList again.
            _items.Clear();
            _items.LoadedFromServer = false;
        }
        #endregion
    }
}
