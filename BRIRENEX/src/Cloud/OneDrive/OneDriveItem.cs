/*
 * Item for this cloud service built from a MetaData record. LoadFromMetaData copies names, dates,
 * type and size onto the item. Folder items load their children lazily by calling GetList with
 * MetaData.Id. ParentFolderUrl and FullPath follow Parent, which is the owning
 * OneDriveItemCollection, up to whichever folder or item owns that collection.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;
using System.Xml.Serialization;
using System.IO;
namespace BRIRENEX.Cloud.OneDrive
{
    public class OneDriveItem : CloudOAuthStorageItemBase<OneDriveItem>
    {
        #region Constructor
        public OneDriveItem(object parent) : base(parent)
        {
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Prefixes the base path with ParentFolder's Referer. For example, a Referer of "folder.1"
        /// and a base path of "a.txt" give "folder.1/a.txt".
        /// </summary>
        public override string FullPath
        {
            get
            {
                return ParentFolder.Referer + "/" + base.FullPath;
            }
        }

        protected override object ItemsObject
        {
            get { return Items; }
        }

        /// <summary>
        /// Parent must be a OneDriveItemCollection. When its owner is a OneDriveFolder, the
        /// folder's Referer is used. In any other case the owner is cast to OneDriveItem and its
        /// MetaData.Id is used, and that cast throws InvalidCastException if the owner is neither
        /// type.
        /// </summary>
        public string ParentFolderUrl
        {
            get
            {
                if (((OneDriveItemCollection)Parent).Parent is OneDriveFolder)
                {
                    return "https://apis.live.net/v5.0/" + ((OneDriveFolder)((OneDriveItemCollection)Parent).Parent).Referer;
                }
                {
                    return "https://apis.live.net/v5.0/" + ((OneDriveItem)((OneDriveItemCollection)Parent).Parent).MetaData.Id;
                }
            }
        }

        public OneDriveItemCollection Items
        {
            get
            {
                // The type is checked before any fetch, so reading Items on a file throws even
                // when nothing has been loaded yet.
                if (this.ItemType != BRIRENEX.Cloud.Base.ItemType.Folder)
                {
                    throw new NotSupportedException("Cannot browse items in a file, Item must be a folder");
                }
                // Children are fetched only while base.Items is null. After that the cached
                // collection is returned, and nothing on this item resets it.
                if (base.Items == null)
                {
                    var items = ((OneDrive)CloudBase).GetList(this.MetaData.Id);
                    base.Items = new OneDriveItemCollection();
                    base.Items.AddRange(items);
                    base.Items.Parent = this;
                }
                return (OneDriveItemCollection)base.Items;
            }
        }

        public MetaData MetaData { get; set; }

        /// <summary>
        /// When MetaData is present, the display text reads and writes MetaData.Description.
        /// Otherwise it uses the base value.
        /// </summary>
        public override string DisplayText
        {
            get
            {
                if (this.MetaData != null)
                    return this.MetaData.Description;
                else
                    return base.DisplayText;
            }
            set
            {
                if (this.MetaData != null)
                {
                    this.MetaData.Description = value;
                }
                else
                {
                    base.DisplayText = value;
                }
            }
        }


        /// <summary>
        /// A null argument changes nothing. Each field is overwritten only when the metadata
        /// supplies a value, so missing values keep what the item already had.
        /// </summary>
        public void LoadFromMetaData(MetaData metaData)
        {
            if (metaData != null)
            {
                // The text has to be read before MetaData is replaced. Otherwise DisplayText would
                // return the new, empty Description. Because MetaData is already set when this is
                // assigned back, an empty Description ends up holding the earlier text.
                var displayText = string.IsNullOrEmpty(metaData.Description) ? DisplayText : metaData.Description;
                MetaData = metaData;
                this.Referer = metaData.Name;
                this.DisplayText = displayText;
                CreationDateTime = string.IsNullOrEmpty(metaData.CreatedTimeString) ? CreationDateTime : metaData.CreatedTime;
                LastModifiedDateTime = string.IsNullOrEmpty(metaData.UpdatedTimeString) ? LastModifiedDateTime : metaData.UpdatedTime;
                // A type of "folder" or "album" becomes Folder. Any other non-empty type, for
                // example "photo", becomes File. An empty type keeps the current ItemType.
                this.ItemType = string.IsNullOrEmpty(metaData.Type) ? ItemType : ((metaData.Type == "folder" || metaData.Type == "album") ? ItemType.Folder : ItemType.File);
                Size = metaData.Size.HasValue ? metaData.Size.Value : Size;

            }

        }
        #endregion
    }
}
