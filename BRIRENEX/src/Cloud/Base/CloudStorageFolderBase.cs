/*
 * A server folder that finds its owning CloudBase by walking Parent links. It parses its raw
 * status text into a CloudStatus through that CloudBase and posts every contained item on
 * SyncToServer. Setting Parent re-links each contained item to this folder, which keeps the chain
 * from item to folder to CloudBase connected.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using BRIRENEX.Cloud.Dav;

    public abstract class CloudStorageFolderBase : ISynchronizable, ICloudComponent, ICloudStorageFolder
    {
        private CloudStatus _cloudStatus;
        private string _displayText;

        private string _status;

        object ICloudStorageFolder.Object
        {
            get { return this; }
        }

        public CloudBase CloudBase
        {
            // Returns the first CloudBase found up the chain, or null when there is none; a parent
            // that is not an ICloudComponent makes the cast throw.
            get
            {
                var obj = Parent;
                while (obj != null)
                {
                    if (obj is CloudBase)
                        return (CloudBase) obj;
                    obj = ((ICloudComponent) obj).Parent;
                }
                return null;
            }
        }

        public CloudStatus CloudStatus
        {
            get { return _cloudStatus; }
        }

        public object Collection { get; set; }

        public string ContentType { get; set; }

        public bool SupportSync { get; set; }

        public string SyncToken { get; set; }

        public virtual string DisplayText
        {
            // Falls back to the expanded Referer when no display text is set; this needs a
            // reachable CloudBase, otherwise a NullReferenceException is thrown.
            get { return !String.IsNullOrEmpty(_displayText) ? _displayText : CloudBase.ExpandServerPath(Referer); }
            set { _displayText = value; }
        }

        public CardDavItemCollection ItemCollection { get; set; }


        public virtual bool IsSystemFolder { get; set; }

        public string Status
        {
            get { return _status; }
            set
            {
                _status = value;
                // The raw text and its parsed form are kept together, and the parse needs a
                // reachable CloudBase.
                _cloudStatus = CloudBase.SeparateStatus(value);
            }
        }


        protected ICloudStorageItemCollection _internalItems;
        protected virtual ICloudStorageItemCollection InternalItems
        {
            get { return _internalItems; }
            set { _internalItems = value; }
        }


        ICloudStorageItemCollection ICloudStorageFolder.Items
        {
            get { return InternalItems; }
            set { InternalItems = value; }
        }


        public string Referer { get; set; }

        public DavOptions Options { get; set; }

        /// <summary>
        /// New folders start selected.
        /// </summary>
        private bool _selected = true;

        public bool Selected
        {
            get { return _selected; }
            set { _selected = value; }
        }

        /// <summary>
        /// InternalItems must be set and may hold only CloudStorageItemBase elements, because
        /// foreach casts each one; each item's Post sends whatever its ItemState calls for.
        /// </summary>
        public virtual void SyncToServer()
        {
            foreach (CloudStorageItemBase som in InternalItems)
            {
                som.Post();
            }
        }

        public virtual void LoadFromSynchronizer()
        {
        }

        public virtual void SaveToSynchronizer()
        {
        }


        public virtual void Refresh(Boolean synchronizing)
        {
        }

        private Object _parent=null;
        protected object Parent {
            get { return _parent; }
            set
            {
                // Stored before SetParent, so items re-linked to this folder already see the new
                // ancestor chain.
                _parent = value;
                SetParent();
            }
        }

        protected void SetParent()
        {
            if (_internalItems != null)
                foreach (object obj in _internalItems)
                {
                    ((ICloudComponent) obj).Parent = this;
                }
        }



        object ICloudComponent.Parent
        {
            get { return Parent; }
            set { Parent = value; }
        }
    }

}
