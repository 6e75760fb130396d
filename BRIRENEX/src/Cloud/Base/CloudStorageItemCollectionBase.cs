/*
 * Generic list of storage items that records client-side edits by changing each item's ItemState;
 * nothing here contacts a server. Post later calls Post on every ISynchronizableItem in the list.
 * Items are found by Referer, compared case-insensitively through ToLower, and the first match
 * wins when duplicates exist. CreateDir and InsertFile(name, stream) first check
 * SupportedItemActions flags. The collection sits in the same Parent chain as its items, and
 * setting its Parent re-parents every current item to the collection. Explicit interface members
 * forward to the typed public ones and cast to TItemType, so an item of another type throws
 * InvalidCastException.
 */
using System;

using System.Collections.Generic;

using System.Linq;


using System.IO;







namespace BRIRENEX.Cloud.Base

{
    public abstract class CloudStorageItemCollectionBase<TItemType> : List<TItemType>, IQueryableCloudItems, ICloudComponent, ICloudLoadInfo, ICloudStorageItemCollection where TItemType : CloudStorageItemBase

    {

        private object _parent;



        /// <summary>
        /// Bit flags of allowed actions. The field defaults to zero, so CheckReadOnly rejects every
        /// action until a subclass sets it.
        /// </summary>
        protected SupportedItemActions _supportedItemActions;







        /// <summary>
        /// Goes through Parent so SetParent runs; the list is still empty here, so the base
        /// SetParent re-parents nothing.
        /// </summary>
        protected CloudStorageItemCollectionBase(object parent)

        {

            Parent = parent;

        }



        /// <summary>
        /// Leaves Parent null, so CloudBase returns null until a parent is assigned.
        /// </summary>
        protected CloudStorageItemCollectionBase()

        {







        }



        protected SupportedItemActions SupportedItemActions

        {

            get

            {

                return _supportedItemActions;

            }

            set

            {

                _supportedItemActions = value;

            }

        }





        public CloudBase CloudBase

        {

            get

            {

                // Find root parent which is a CloudBase object.



                object depth = Parent;

                while (depth != null)

                {

                    if (depth is CloudBase)

                        return (CloudBase)depth;

                    else

                        depth = ((ICloudComponent)depth).Parent;

                }



                return null;

            }

        }



        protected internal object Parent

        {

            get

            {

                return _parent;

            }

            set

            {

                _parent = value;

                SetParent();

            }

        }





        public virtual bool LoadedFromServer

        {

            get;

            set;

        }



        CloudStorageItemBase ICloudStorageItemCollection.InsertFile(string name, Stream stream)

        {

            return InsertFile(name, stream);



        }



        CloudStorageItemBase ICloudStorageItemCollection.InsertFile(string fileName)

        {



            return InsertFile(fileName);



        }



        /// <summary>
        /// Factory for a new item with the given referer. Callers decide its state and type and
        /// whether to Add it.
        /// </summary>
        public abstract TItemType GetNew(string referer);







        ICloudStorageItem ICloudStorageItemCollection.this[int index]

        {

            get

            {

                return this[index];

            }

            set

            {

                this[index] = (TItemType)value;

            }

        }







        /// <summary>
        /// Looks up through GetIndexByReferer. A missing, null or empty referer throws
        /// ItemNotFoundException with the referer as message. The setter replaces the item at the
        /// found index and never appends.
        /// </summary>
        public TItemType this[string referer]

        {

            get

            {



                int index = GetIndexByReferer(referer);

                if (index == -1)

                {

                    throw new ItemNotFoundException(referer);

                }



                return this[index];



            }

            protected internal set

            {



                int index = GetIndexByReferer(referer);

                if (index == -1)

                {

                    throw new ItemNotFoundException(referer);

                }



                this[index] = value;



            }

        }



        CloudStorageItemBase ICloudStorageItemCollection.this[string referer]

        {

            get

            {

                return this[referer];

            }

            set

            {

                this[referer] = (TItemType)value;

            }

        }



        /// <summary>
        /// Runs SetParent before storing the new value, and the Parent setter then runs it again.
        /// Items are therefore re-parented twice, both times to this collection.
        /// </summary>
        object ICloudComponent.Parent

        {

            get

            {

                return Parent;

            }

            set

            {

                SetParent();



                Parent = value;



            }

        }





        CloudStorageItemBase ICloudStorageItemCollection.CreateDir(string folderName)

        {

            return CreateDir(folderName);

        }





        /// <summary>
        /// Requires the AddFolder flag. The new item is marked Folder and InsertedInClient with no
        /// Size, then appended. Its Parent is left as GetNew set it, and no check is made for an
        /// existing item with the same name.
        /// </summary>
        public virtual TItemType CreateDir(string folderName)

        {

            CheckReadOnly(SupportedItemActions.AddFolder);





            TItemType item = GetNew(folderName);

            // Name's setter replaces Referer with folderName.
            item.Name = folderName;

            item.ItemType = ItemType.Folder;

            item.ItemState = ItemState.InsertedInClient;

            item.Size = null;







            Add(item);

            return item;



        }



        CloudStorageItemBase ICloudStorageItemCollection.InsertItem()

        {



            return InsertItem();



        }



        CloudStorageItemBase ICloudStorageItemCollection.InsertItem(string referer)

        {

            return InsertItem(referer);





        }



        CloudStorageItemBase ICloudStorageItemCollection.InsertItem(CloudStorageItemBase item)

        {



            return InsertItem((TItemType)item);



        }





        /// <summary>
        /// Requires the AddFile flag. The stream becomes the item's ContentStream, which SaveToPath
        /// can later write out. The item is parented to this collection before it is appended.
        /// </summary>
        public virtual TItemType InsertFile(string name, Stream stream)

        {

            CheckReadOnly(SupportedItemActions.AddFile);

            TItemType item = GetNew(name);





            item.Name = name;



            item.ItemType = ItemType.File;



            item.ContentStream = stream;



            item.ItemState = ItemState.InsertedInClient;



            item.Parent = this;



            Add(item);



            return item;

        }





        /// <summary>
        /// Unlike the stream overload, this skips CheckReadOnly and leaves ItemType unset. The
        /// referer is the file-name part of the local path, e.g. "C:\data\a.txt" gives "a.txt" on
        /// Windows, while LocalFileName keeps the full path.
        /// </summary>
        public TItemType InsertFile(string fileName)

        {

            string referer = Path.GetFileName(fileName);



            TItemType item = GetNew(referer);



            item.LocalFileName = fileName;

            item.ItemState = ItemState.InsertedInClient;



            ((ICloudComponent)item).Parent = this;



            Add(item);



            return item;



        }





        /// <summary>
        /// Returns the first case-insensitive match, or null. A null referer returns null and null
        /// entries are skipped, but every non-null item needs a non-null Referer or ToLower throws.
        /// </summary>
        public virtual CloudStorageItemBase FindItemByReferer(string referer)

        {

            foreach (TItemType item in this)

            {

                if (item != null && referer != null && item.Referer.ToLower() == referer.ToLower())

                {

                    return item;

                }

            }



            return null;

        }





        CloudStorageItemBase ICloudStorageItemCollection.UpdateItem(string referer)

        {

            return UpdateItem(referer);

        }





        CloudStorageItemBase ICloudStorageItemCollection.UpdateItem(int index)

        {

            return UpdateItem(index);

        }



        CloudStorageItemBase ICloudStorageItemCollection.UpdateItem(CloudStorageItemBase item)

        {

            return UpdateItem((TItemType)item);

        }



        CloudStorageItemBase ICloudStorageItemCollection.DeleteItem(string referer)

        {

            return DeleteItem(referer);

        }



        CloudStorageItemBase ICloudStorageItemCollection.DeleteItem(int index)

        {

            return DeleteItem(index);



        }



        CloudStorageItemBase ICloudStorageItemCollection.DeleteItem(CloudStorageItemBase item)

        {

            return DeleteItem((TItemType)item);



        }



        int ICloudStorageItemCollection.GetIndexByReferer(string referer)

        {

            return GetIndexByReferer(referer);

        }



        CloudStorageItemBase ICloudStorageItemCollection.AddItem(string referer)

        {

            return AddItem(referer);

        }

        /// <summary>
        /// Returns false for null or empty referers, since GetIndexByReferer returns -1 for them.
        /// </summary>
        public bool Exists(string referer)

        {

            return GetIndexByReferer(referer) != -1;

        }



        CloudStorageItemBase IQueryableCloudItems.this[int index]

        {

            get

            {

                return this[index];

            }

            set

            {

                this[index] = (TItemType)value;

            }

        }



        /// <summary>
        /// Marks the item DeletedInClient and leaves it in the list. Unlike DeleteItem(string), a
        /// missing referer returns null instead of throwing.
        /// </summary>
        CloudStorageItemBase IQueryableCloudItems.Delete(string referer)

        {



            CloudStorageItemBase item = FindItemByReferer(referer);



            if (item != null)

            {

                item.ItemState = ItemState.DeletedInClient;



            }



            return item;

        }



        CloudStorageItemBase IQueryableCloudItems.FindItemByReferer(string referer)

        {

            return FindItemByReferer(referer);

        }



        CloudStorageItemBase IQueryableCloudItems.this[string referer]

        {

            get

            {

                return this[referer];

            }

            set

            {

                this[referer] = (TItemType)value;

            }

        }



        CloudStorageItemBase IQueryableCloudItems.InsertItem(string referer)

        {

            return InsertItem(referer);

        }



        int IQueryableCloudItems.GetIndexByReferer(string referer)

        {

            return GetIndexByReferer(referer);

        }



        /// <summary>
        /// Passes if any bit of action is set in SupportedItemActions. For example, with only
        /// AddFolder supported, CheckReadOnly(AddFile) gives zero and throws NotSupportedException
        /// naming the action.
        /// </summary>
        protected void CheckReadOnly(SupportedItemActions action)

        {

            if ((SupportedItemActions & action) == 0)

            {

                throw new NotSupportedException("Not supported actions " + action.ToString());

            }

        }



        /// <summary>
        /// Creates the item by reflection with this collection as the only constructor argument, so
        /// TItemType needs a matching public constructor. No flag check is made.
        /// </summary>
        public virtual TItemType InsertItem()

        {

            TItemType item = (TItemType)Activator.CreateInstance(typeof(TItemType), new object[] { this });

            return InsertItem(item);

        }





        /// <summary>
        /// Referer is set after the item is already in the list and parented.
        /// </summary>
        public virtual TItemType InsertItem(string referer)

        {

            TItemType item = InsertItem();



            item.Referer = referer;

            return item;

        }



        /// <summary>
        /// Appends first, then marks InsertedInClient, then sets Parent, so the item's SetParent
        /// runs while the item is already in the list.
        /// </summary>
        public virtual TItemType InsertItem(TItemType item)

        {

            Add(item);





            item.ItemState = ItemState.InsertedInClient;



            item.Parent = this;





            return item;



        }



        /// <summary>
        /// An unknown referer throws ItemNotFoundException.
        /// </summary>
        public virtual TItemType UpdateItem(string referer)

        {

            return UpdateItem(this[referer]);

        }



        /// <summary>
        /// An index outside 0..Count-1 throws ArgumentOutOfRangeException from the list indexer.
        /// </summary>
        public virtual TItemType UpdateItem(int index)

        {

            return UpdateItem(this[index]);

        }



        /// <summary>
        /// Only marks the item UpdatedInClient and returns it; no server call is made here.
        /// </summary>
        public virtual TItemType UpdateItem(TItemType item)

        {



            item.ItemState = ItemState.UpdatedInClient;





            return item;

        }









        /// <summary>
        /// An unknown referer throws ItemNotFoundException, unlike IQueryableCloudItems.Delete,
        /// which returns null.
        /// </summary>
        public virtual TItemType DeleteItem(string referer)

        {

            return DeleteItem(this[referer]);

        }



        public virtual TItemType DeleteItem(int index)

        {

            return DeleteItem(this[index]);





        }



        /// <summary>
        /// Only marks DeletedInClient; the item stays in the list and Count is unchanged.
        /// </summary>
        public virtual TItemType DeleteItem(TItemType item)

        {



            item.ItemState = ItemState.DeletedInClient;



            return item;



        }









        /// <summary>
        /// Linear scan that returns the first matching index, or -1 for null, empty or unmatched
        /// referers. Both sides are lower-cased with the current culture, so "Report.TXT" matches
        /// "report.txt". An item with a null Referer throws NullReferenceException.
        /// </summary>
        private int GetIndexByReferer(string referer)

        {

            if (!string.IsNullOrEmpty(referer))

            {

                for (int i = 0; i < Count; i++)

                {

                    if (referer.ToLower() == this[i].Referer.ToLower())

                    {

                        return i;

                    }

                }

            }

            return -1;

        }









        /// <summary>
        /// Appends the GetNew result without a flag check and without changing ItemState or Parent.
        /// </summary>
        public virtual TItemType AddItem(string referer)

        {

            TItemType item = GetNew(referer);



            Add(item);



            return item;

        }





        /// <summary>
        /// Loops over a ToList snapshot, so an item's Post may change this list without breaking
        /// the loop. OfType skips null entries and items that are not ISynchronizableItem.
        /// </summary>
        public void Post()

        {

            foreach (ISynchronizableItem item in this.OfType<ISynchronizableItem>().ToList())

            {

                item.Post();

            }

        }





        /// <summary>
        /// Points each current item's Parent at this collection through the interface, which also
        /// runs each item's own SetParent.
        /// </summary>
        protected virtual void SetParent()

        {

            foreach (TItemType item in this)

            {

                ((ICloudComponent)item).Parent = this;

            }

        }







        protected internal abstract void DispatchList(string xmlData, bool synchronizing);



        protected internal abstract void DispatchListData(string xmlData);



        /// <summary>
        /// The base ignores synchronizing and calls Cleanup on the owning item. A Parent of another
        /// type throws InvalidCastException, and a null Parent throws NullReferenceException.
        /// </summary>
        public virtual void Refresh(bool synchronizing)

        {

            ((CloudStorageItemBase)this.Parent).Cleanup();

        }



        /// <summary>
        /// Shorthand for Refresh(true).
        /// </summary>
        public virtual void Refresh()

        {

            this.Refresh(true);

        }



    }

}
