/*
 * A folder list that keeps each contained folder's Parent pointing at the list and finds folders
 * by Referer, ignoring case. Looking up an unknown referer through the string indexer creates a
 * folder through the derived Add(string), so a read can grow the list. SyncToServer passes down to
 * each folder.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Cloud.Dav;


namespace BRIRENEX.Cloud.Base
{
    public abstract class CloudStorageFolderCollection<TFolderType> : List<TFolderType>, ISynchronizable, ICloudComponent, ICloudStorageFolderCollection
        where TFolderType: CloudStorageFolderBase
    {
        protected CloudStorageFolderCollection(object parent)
        {
            Parent = parent;
        }

        public CloudBase CloudBase
        {
            get
            {
                object obj = Parent;
                while (obj != null)
                {
                    if (obj is CloudBase)
                        return (CloudBase) obj;
                    obj = ((ICloudComponent) obj).Parent;
                }
                return null;
            }
        }


        public virtual string DefaultFolderReferer { get; set; }

        /// <summary>
        /// A read-only indexer that hides the list's settable one, so a folder cannot be replaced
        /// by index through this type.
        /// </summary>
        public TFolderType this[int index]
        {
            get
            {
                return base[index];
            }
        }

        /// <summary>
        /// Example: with a folder whose Referer is "/Cal/", this["/cal/"] returns that folder,
        /// while this["/new/"] returns whatever Add("/new/") returns.
        /// </summary>
        public TFolderType this[string referer]
        {
            get
            {
                int index = FindByReferer(referer);

                if (index != -1)
                    return this[index];

                return Add(referer);
            }
        }

        ICloudStorageFolder ICloudStorageFolderCollection.this[int index]
        {
            get { return this[index]; }
        }

        public abstract TFolderType Add(string referer);

        internal abstract void DispatchFolderList(string xmlData);

        public abstract void Refresh(Boolean synchronizing);

        public virtual void SyncToServer()
        {
            foreach (var somMetaData in this)
            {
                somMetaData.SyncToServer();
            }
        }

        public virtual void LoadFromSynchronizer()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Creates a folder with an empty referer through the derived Add(string).
        /// </summary>
        public TFolderType Add()
        {
            return Add("");
        }

        /// <summary>
        /// A linear scan comparing lower-cased strings; the argument and every folder's Referer
        /// must be non-null, or ToLower throws.
        /// </summary>
        public int FindByReferer(string referer)
        {
            for (int i = 0; i < Count; i++)
            {
                if (this[i].Referer.ToLower() == referer.ToLower())
                    return i;
            }
            return -1;
        }

        public bool ContainsKey(string referer)
        {
            return FindByReferer(referer) != -1;
        }


        private Object _parent;
        public Object Parent {
            get { return _parent; }
            set
            {
                SetParent();
                _parent = value;
            }
        }

        object ICloudComponent.Parent {
            get { return Parent; }
            set { Parent = value; }
        }

        protected virtual void SetParent()
        {
            foreach (var xmlItem in this)
            {
                ((ICloudComponent) xmlItem).Parent = this;
            }
        }

        /// <summary>
        /// This Add and Insert hide the non-virtual methods of List&lt;T&gt;, so calls made through
        /// a List&lt;T&gt; or IList reference skip the Parent link.
        /// </summary>
        public void Add(TFolderType  item)
        {
            base.Add(item);
            ((ICloudComponent)item).Parent = this;
        }

        public void Insert(int index, TFolderType item)
        {
            base.Insert(index, item);
            ((ICloudComponent)item).Parent = this;
        }

        public object Object { get { return this; }}
    }
}
