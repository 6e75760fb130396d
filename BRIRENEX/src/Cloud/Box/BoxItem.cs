/*
 * Represents one Box file or folder, keeping the server's FileMetaData as its single backing
 * store: Name, Referer, DisplayText and ItemType all read and write through it. A
 * BoxItemCollection fills items through LoadFromMetaData, which copies the timestamps, size and
 * ETag into the base properties. Folder contents load lazily. The first read of Items asks the
 * owning BoxDrive for the list under this item's id and caches it, with this item as the new
 * collection's parent.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    public class BoxItem : CloudOAuthStorageItemBase<BoxItem>
    {
        public BoxItem(object parent) : base(parent) { }

        private FileMetaData _metaData;

        public override string FullPath
        {
            get
            {
                // Joins Root and the base path with a slash, which is inserted even when either
                // part is empty.
                return Root + "/" + base.FullPath;
            }
        }

        protected override object ItemsObject
        {
            get
            {
                // Returns the typed Items property, so reading ItemsObject runs the same lazy load
                // on a folder and throws the same NotSupportedException on a file.
                return Items;
            }
        }

        public BoxItemCollection Items
        {
            get
            {
                if (ItemType != ItemType.Folder)
                {
                    throw new NotSupportedException("Cannot browse items in a file, Item must be a folder");
                }
                // Loads only once: after the first call base.Items is non-null, and later reads
                // return the cached collection without asking the server. CloudBase must be a
                // BoxDrive or the cast throws.
                if (base.Items == default)
                {
                    var items = ((BoxDrive)CloudBase).GetList(MetaData.Id);
                    base.Items = new BoxItemCollection();
                    base.Items.AddRange(items);
                    // Making this item the collection's parent lets each child's ParentId take the
                    // BoxItem branch and return this item's MetaData.Id.
                    base.Items.Parent = this;
                }

                return (BoxItemCollection)base.Items;
            }
        }


        public FileMetaData MetaData
        {
            get
            {
                _metaData = _metaData ?? new FileMetaData();

                return _metaData;
            }
            set
            {
                _metaData = value;
            }
        }

        /// <summary>
        /// Referer and Name both read and write MetaData.Name, so setting either one changes the
        /// other.
        /// </summary>
        public override string Referer
        {
            get
            {
                return MetaData.Name;
            }
            set
            {
                MetaData.Name = value;
            }
        }

        public override string Name
        {
            get
            {
                return MetaData.Name;
            }
            set
            {
                MetaData.Name = value;
            }
        }

        public override string DisplayText
        {
            get
            {
                return MetaData.Description;
            }
            set
            {
                MetaData.Description = value;
            }
        }

        public string ParentId
        {
            get
            {
                // Expects the item to sit in a BoxItemCollection. A BoxFolder owner yields its
                // Referer and a BoxItem owner yields its MetaData.Id; a collection with no owner
                // or any other owner throws NotSavedException.
                if (((BoxItemCollection)Parent).Parent is BoxFolder)
                {
                    return ((BoxFolder)((BoxItemCollection)Parent).Parent).Referer;
                }
                else if (((BoxItemCollection)Parent).Parent is BoxItem)
                {
                    return ((BoxItem)((BoxItemCollection)Parent).Parent).MetaData.Id;
                }
                else
                {
                    throw new NotSavedException();
                }
            }
        }

        public override ItemType ItemType
        {
            get
            {
                return MetaData.ItemType;
            }
            set
            {
                MetaData.ItemType = value;
            }
        }

        public void LoadFromMetaData(FileMetaData metaData)
        {
            if (metaData == default)
            {
                throw new ArgumentNullException(nameof(metaData));
            }

            MetaData = metaData;

            LastModifiedDateTime = MetaData.ModifiedAt;
            CreationDateTime = MetaData.ContentCreatedAt;
            Size = metaData.Size;
            ETag = MetaData.ETag;
        }
    }
}
