/*
 * Abstract base for one file or folder in a cloud storage tree, linked upward through an untyped
 * Parent reference. ParentFolder and CloudBase both climb that chain through
 * ICloudComponent.Parent, so every ancestor short of the target must implement ICloudComponent.
 * Assigning Parent always runs the SetParent hook, whether it happens in the constructor, directly
 * or through the interface. Setting Status also refreshes CloudStatus. Server operations are left
 * abstract for subclasses. SaveToPath chooses between a fresh download and the cached
 * ContentStream, and GetShare delegates to the root storage object.
 */
using System;

using System.Collections.Generic;



using System.IO;



using System.Threading;


using BRIRENEX.Cloud.Dav;



namespace BRIRENEX.Cloud.Base

{
    public abstract class CloudStorageItemBase : ISynchronizableItem, ICloudComponent, ICloudStorageItem

    {

        /// <summary>
        /// Derived form of the status string; only the Status setter writes it.
        /// </summary>
        private CloudStatus _cloudStatus;

        protected Stream _contentStream;

        private object _parent;

        private string _status;



        /// <summary>
        /// Starts as true, so items count as selected until a caller clears the flag.
        /// </summary>
        private bool _selected = true;



        #region ctor

        protected internal abstract CloudBase CloudObject { get; set; }



        /// <summary>
        /// Assigning through Parent rather than _parent makes SetParent run, so an override of
        /// SetParent runs here before the derived constructor's own body.
        /// </summary>
        protected CloudStorageItemBase(object parent)

        {

            Parent = parent;

        }

        #endregion





        /// <summary>
        /// Returns the item itself, typed as object.
        /// </summary>
        public object Object

        {

            get

            {

                return this;

            }

        }



        public bool Selected

        {

            get { return _selected; }

            set { _selected = value; }

        }



        public virtual string LocalFileName

        {

            get;

            set;

        }





        /// <summary>
        /// Returns the nearest ancestor that is a CloudStorageFolderBase, or null when the chain
        /// ends first. For item → collection → folder it skips the collection and returns the
        /// folder. An ancestor that is neither a folder nor an ICloudComponent makes the cast throw
        /// InvalidCastException.
        /// </summary>
        public CloudStorageFolderBase ParentFolder

        {

            get

            {

                object depth = Parent;

                while (depth != null)

                {

                    if (depth is CloudStorageFolderBase)

                        return (CloudStorageFolderBase)depth;

                    else

                        depth = ((ICloudComponent)depth).Parent;

                }



                return null;

            }

        }



        /// <summary>
        /// Name is derived from Referer: Referer "docs/a.txt" gives Name "a.txt". Setting Name to
        /// "b.txt" replaces the whole Referer and drops "docs/".
        /// </summary>
        public virtual string Name

        {

            get

            {

                return Path.GetFileName(Referer);

            }

            set

            {

                Referer = value;

            }

        }



        /// <summary>
        /// Same upward walk as ParentFolder, stopping at the first CloudBase; returns null when
        /// there is none.
        /// </summary>
        public CloudBase CloudBase

        {

            get

            {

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



        public object Parent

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





        /// <summary>
        /// Read-only; it changes only when Status is set.
        /// </summary>
        public CloudStatus CloudStatus

        {

            get { return _cloudStatus; }



        }





        public virtual Stream LoadStream

        {

            get;

            set;

        }

        public virtual CloudOptions Permissions

        {

            get;

            set;

        }



        public virtual ComponentType ComponentType

        {

            get;

            set;

        }



        public virtual string FullPath

        {

            get;

            set;

        }



        public virtual LockInfo LockInfo

        {

            get;

            set;

        }



        public virtual string Folder

        {

            get;

            set;

        }



        public virtual DateTime? LastModifiedDateTime

        {

            get;

            set;

        }



        public virtual DateTime? CreationDateTime

        {

            get;

            set;

        }





        public virtual string ETag

        {

            get;

            set;

        }



        public virtual string Referer

        {

            get;

            set;

        }



        public virtual long? Size

        {

            get;

            set;

        }



        /// <summary>
        /// Backed by the protected _contentStream so subclasses can fill it directly. SaveToPath
        /// treats a non-null value as cached content.
        /// </summary>
        public virtual Stream ContentStream

        {

            get { return _contentStream; }

            set { _contentStream = value; }

        }



        public virtual string StringData

        {

            get;

            set;

        }



        public virtual string CompName

        {

            get;

            set;

        }



        /// <summary>
        /// The raw string is stored before SeparateStatus runs. If that call throws, Status already
        /// holds the new value while CloudStatus keeps the old one.
        /// </summary>
        public string Status

        {

            get

            {

                return _status;

            }

            set

            {

                _status = value;

                _cloudStatus = CloudBase.SeparateStatus(value);

            }

        }



        public virtual string DisplayText

        {

            get;

            set;

        }



        public virtual ItemType ItemType

        {

            get;

            set;

        }



        public virtual string CTag

        {

            get;

            set;

        }



        /// <summary>
        /// Forwards to the public Parent, so assignment through the interface also runs SetParent.
        /// </summary>
        object ICloudComponent.Parent

        {

            get

            {

                return Parent;

            }

            set

            {

                Parent = value;

            }

        }



        public ItemState ItemState

        {

            get;

            set;

        }



        /// <summary>
        /// Guard for folder-only actions; throws NotSupportedException for any other ItemType.
        /// </summary>
        protected virtual void CheckIsFolder()

        {

            if (ItemType != ItemType.Folder)

                throw new NotSupportedException("Cannot run this action on file ");

        }



        /// <summary>
        /// Guard for file-only actions; throws NotSupportedException when the item is a folder.
        /// </summary>
        protected virtual void CheckIsNotFolder()

        {

            if (ItemType == ItemType.Folder)

                throw new NotSupportedException("Cannot run this action on a folder");



        }



        // abstract



        public abstract void Post();



        protected abstract void SaveToStream();



        protected abstract void LoadFromStream();





        public abstract Stream Upload(Stream stream);



        public abstract Stream Upload(string fileName);



        public abstract Stream Upload();



        public abstract string UploadByString(string stringData);











        public abstract Stream Edit();



        public abstract Stream Edit(Stream stream);



        public abstract void Edit(string fileName);



        public abstract string UpdateByString(string stringData);

























        /// <summary>
        /// The target file is path and Name joined by a backslash, so "C:\out" and "a.txt" give
        /// "C:\out\a.txt". With freshData, or with no cached ContentStream, it calls Download.
        /// Otherwise it writes the cache, and FileMode.Create overwrites any existing file.
        /// </summary>
        public virtual void SaveToPath(string path, bool freshData = false)

        {

            if (freshData || ContentStream == null)

            {

                Download(path + "\\" + Name);

            }

            else

            {

                using (FileStream fileStream = new FileStream(path + "\\" + Name, FileMode.Create, FileAccess.Write, FileShare.Read))

                {

                    // Rewinds so the whole cache is written even after earlier reads;
                    // ContentStream must therefore be seekable.
                    ContentStream.Position = 0;

                    ContentStream.CopyTo(fileStream);

                }

            }

        }



















        public abstract Stream Download(Stream stream);



        public abstract Stream Download(string filename);





        public abstract string DownloadString();



        public abstract string DeleteByString(string requestData);



        public abstract void Delete();



        public abstract void Lock(string lockType, int timeout);

        public abstract void UnLock();





        public abstract void CreateDir(string folderName);



        public abstract void RemoveDir(string folderName);



        public abstract void Move(string path);



        /// <summary>
        /// Empty hook run after every Parent assignment, including the one in the constructor.
        /// </summary>
        protected virtual void SetParent()

        {



        }



        public abstract Stream Delete(Stream stream);











        protected abstract object ItemsObject { get; }



        /// <summary>
        /// ItemsObject must be an ICloudStorageItemCollection or null; any other type makes the
        /// cast throw InvalidCastException.
        /// </summary>
        ICloudStorageItemCollection ICloudStorageItem.Items

        {

            get { return (ICloudStorageItemCollection)ItemsObject; }

        }







        public abstract void Cleanup();



        protected virtual void RequiredBeFolder()

        {



        }



        protected virtual void RequiredBeFile()

        {



        }





        /// <summary>
        /// Casts the root CloudBase to CloudStorageBase and passes this item, the visibility and
        /// the fixed value 3600. With no CloudBase in the parent chain the call throws
        /// NullReferenceException.
        /// </summary>
        public ShareResult GetShare(ShareVisibility visibility = ShareVisibility.Public)

        {

            return ((CloudStorageBase)CloudBase).GetShare(this, visibility, 3600);

        }



    }

}
