/*
 * Collection of OneDriveFolder objects created from referer strings. It rejects XML folder lists
 * and passes Refresh on to each folder it holds.
 */
using System;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.OneDrive
{
    public class OneDriveFolderCollection : CloudStorageFolderCollection<OneDriveFolder>
    {
        #region Constructor
        public OneDriveFolderCollection(Object parent)
            : base(parent)
        {
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Builds a folder with only its Referer set and adds it to this collection. Its items are
        /// fetched later, on the first read of Items.
        /// </summary>
        public override OneDriveFolder Add(string referer)
        {
            var item = new OneDriveFolder()
            {
                Referer = referer,
            };
            Add(item);
            return item;
        }

        /// <summary>
        /// XML folder lists are not handled for this service; every call throws
        /// NotSupportedException.
        /// </summary>
        internal override void DispatchFolderList(string xmlData)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Each folder only drops its cached items, so nothing is fetched until a folder's Items is
        /// read again.
        /// </summary>
        public override void Refresh(bool synchronizing)
        {
            foreach (OneDriveFolder folder in this)
                folder.Refresh(synchronizing);
        }
        #endregion
    }
}
