/*
 * A file or folder on an OAuth cloud storage. Its transfer methods stage a stream in LoadStream
 * and hand the item itself to the owning ICloudStorage, which makes the actual upload, edit,
 * download, delete and directory calls. Content comes from a passed stream, from ContentStream, or
 * from LocalFileName when neither is set. Post turns the client-side ItemState into the matching
 * call, and FullPath is rebuilt on every read by walking Parent links up to the CloudBase.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;

    public abstract class CloudOAuthStorageItemBase<TItemType> : CloudStorageItemBase
        where TItemType : CloudOAuthStorageItemBase<TItemType>
    {
        public virtual CloudStorageItemCollectionBase<TItemType> Items { get; set; }

        public override void Cleanup()
        {
            Items = null;
        }


        /// <summary>
        /// Casts the owning CloudBase; the explicit cast throws InvalidCastException when that
        /// object does not implement ICloudStorage.
        /// </summary>
        protected virtual ICloudStorage CloudOAuth
        {
            get { return (ICloudStorage)CloudBase; }
        }


        public CloudOAuthStorageItemBase(object parent)
            : base(parent)
        {
        }

        protected internal override CloudBase CloudObject { get; set; }

        /// <summary>
        /// The content is the file itself (ContentStream): there is no document to write or read.
        /// </summary>
        protected override void SaveToStream()
        {
        }

        protected override void LoadFromStream()
        {
        }

        /// <summary>
        /// Copies creation time, last write time and length from the file's metadata; a null or
        /// empty LocalFileName leaves them unchanged.
        /// </summary>
        protected virtual void LoadFromLocalFile()
        {
            if (!String.IsNullOrEmpty(LocalFileName))
            {
                FileInfo fileInfo = new FileInfo(LocalFileName);               
                CreationDateTime = fileInfo.CreationTime;
                LastModifiedDateTime = fileInfo.LastWriteTime;
                Size = fileInfo.Length;
            }
        }
        public override Stream Upload(Stream stream)
        {
            if (stream != null)
                CheckIsNotFolder();

            // The local file is used only when no stream was passed and ContentStream is empty.
            // Its metadata is read before the upload, and clearing LocalFileName afterwards keeps
            // a later call from sending the same file again.
            if (stream == null && ContentStream == null && !String.IsNullOrEmpty(LocalFileName))
            {
                using (FileStream fileStream=new FileStream(LocalFileName,FileMode.Open,FileAccess.Read,FileShare.Read))
                {
                    try
                    {
                        LoadStream = fileStream;
                        LoadFromLocalFile();
                        CloudOAuth.Upload(this);
                        LocalFileName = null;
                    }
                    finally
                    {
                        LoadStream = null;
                    }
                }
            }
            else
            {
                try
                {
                    LoadStream = (stream == null) ? ContentStream : stream;
                    CloudOAuth.Upload(this);
                }
                finally
                {
                    // The stream used here, whether passed in or taken from ContentStream, is
                    // disposed after the upload, so callers must not reuse it; Upload() leaves
                    // ContentStream disposed.
                    if (LoadStream != null)
                        LoadStream.Dispose();
                    LoadStream = null;
                }
            }
            return stream;
        }

        public override Stream Upload(string fileName)
        {
            using (var fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                return Upload(fileStream);
            }
        }

        public override Stream Upload()
        {
            return Upload(ContentStream);
        }

        public override string UploadByString(string stringData)
        {
            CloudStringStream cloudStringStream=new CloudStringStream();
            cloudStringStream.StringData = stringData;
            Upload(cloudStringStream);
            return stringData;
        }

        public override Stream Edit()
        {
            return Edit(ContentStream);
        }

        public override Stream Edit(Stream stream)
        {
            if (stream != null)
                CheckIsNotFolder();

            // Chooses the source the same way as Upload, except that the file's metadata is read
            // after the edit is sent rather than before.
            if (stream == null && ContentStream == null && !String.IsNullOrEmpty(LocalFileName))
            {
                
                using (FileStream fileStream = new FileStream(LocalFileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    LoadStream = fileStream;
                    CloudOAuth.Edit(this);
                    LoadFromLocalFile();
                    LocalFileName = null;
                }
            }
            else
            {
                try
                {
                    // A passed stream takes precedence over ContentStream, and whichever one is
                    // used is disposed in the finally block.
                    LoadStream = (stream == null) ? ContentStream : stream;
                    CloudOAuth.Edit(this);
                }
                finally
                {
                    if (LoadStream != null)
                        LoadStream.Dispose();
                    LoadStream = null;
                }
            }
            return stream;
        }

        public override void Edit(string fileName)
        {
            using (var fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                Edit(fileStream);
            }
        }

        public override String UpdateByString(String stringData)
        {
            var cloudStringStream = new CloudStringStream();
            cloudStringStream.StringData = stringData;
            Edit(cloudStringStream);
            return stringData;
        }


        public override Stream Download(Stream stream)
        {
            CheckIsNotFolder();
            LoadStream = stream;
            CloudOAuth.Download(this);
            ContentStream = new CloudStringStream();
            // Rewinds the downloaded stream and copies it into a new CloudStringStream held in
            // ContentStream, so the item keeps an in-memory copy; a stream that cannot seek throws
            // when Position is set.
            LoadStream.Position = 0;
            LoadStream.CopyTo(ContentStream);
            // The caller's stream is neither disposed nor rewound here; it stays at its end, where
            // CopyTo stopped.
            LoadStream = null;
            return stream;
        }

        public override Stream Download(string filename)
        {
            CheckIsNotFolder();
            // FileMode.Create truncates an existing file, and the using block closes fileStream as
            // the method returns, so the returned stream is already closed.
            using (FileStream fileStream = new FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                Download(fileStream);
                return fileStream;
            }
        }

        public override string DownloadString()
        {
            using (CloudStringStream cloudStringStream = new CloudStringStream())
            {
                Download(cloudStringStream);
                return cloudStringStream.StringData;
            }
        }

        public override string DeleteByString(string requestData)
        {
            throw new NotSupportedException();
        }


        public override void Delete()
        {
            // Folders go through RemoveDir and files through DeleteFile. The server call comes
            // first, so if it fails the item stays in its parent list.
            if (ItemType == ItemType.Folder)
                CloudOAuth.RemoveDir(this);
            else
                CloudOAuth.DeleteFile(this);

            // Parent must implement IList or the cast throws; an item that is already gone from
            // the list gives index -1 and the list is left unchanged.
            var index = ((System.Collections.IList)Parent).IndexOf(this);
            if (index != -1)
                ((System.Collections.IList)Parent).RemoveAt(index);
        }

        public override void Lock(string lockType, int timeout)
        {
            throw new NotSupportedException();
        }

        public override void UnLock()
        {
            throw new NotSupportedException();
        }

        public override void Post()
        {
            // Each client state maps to one server call, and the new state is set only after that
            // call returns. An exception therefore leaves ItemState unchanged, and a later Post
            // repeats the call. An insert ends as UpdatedInServer, not InsertedInServer.
            switch (ItemState)
            {
                case ItemState.UpdatedInClient:
                    Edit();
                    ItemState = ItemState.UpdatedInServer;
                    break;
                case ItemState.InsertedInClient:
                    Upload();
                    ItemState = ItemState.UpdatedInServer;
                    break;
                case ItemState.DeletedInClient:
                    Delete();
                    ItemState = ItemState.DeletedInServer;
                    break;
                case ItemState.UpdatedInServer:
                case ItemState.InsertedInServer:
                case ItemState.DeletedInServer:
                case ItemState.None:
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }


        public override void CreateDir(string folderName)
        {
            // Only a folder item may create a directory; the storage receives this item itself.
            if (ItemType != ItemType.Folder)
                throw new NotSupportedException("Item is a file and you cannot create a directory on it ");
            CloudOAuth.CreateDir(this);
        }

        public override void RemoveDir(string folderName)
        {
            if (ItemType != ItemType.Folder)
                throw new NotSupportedException("Item is a file");
            CloudOAuth.RemoveDir(this);
        }

        public override void Move(string path)
        {
            CloudOAuth.MoveTo(FullPath, path);
        }

        public override Stream Delete(Stream stream)
        {
            throw new NotSupportedException();
        }

        protected override void SetParent()
        {
            base.SetParent();
        }


        public virtual bool ThumbExists { get; set; }
        public virtual string Icon { get; set; }
        public virtual string MimeType { get; set; }
        public virtual string Revision { get; set; }
        public virtual string Root { get; set; }
        public virtual String Hash { get; set; }

        public override string FullPath
        {
            get { return GetFullPath(); }
        }

        /// <summary>
        /// Pushes the Name of every ancestor of this same item type, skipping other nodes such as
        /// collections, until a CloudBase or a null Parent ends the walk. It then pops the names
        /// root first and joins them with slashes. Example: a file b.txt in a collection inside
        /// folder docs under the CloudBase gives the stack [b.txt, docs] and the result docs/b.txt,
        /// with no leading slash.
        /// </summary>
        protected virtual string GetFullPath()
        {
            object value = this;
            Stack <String> stack=new Stack<string>();
            while (value != null)
            {
                if (value is CloudOAuthStorageItemBase<TItemType>)
                {
                    stack.Push(((CloudOAuthStorageItemBase<TItemType>)value).Name);
                }
                if (value is CloudBase || value == null)
                    break;
                value = ((ICloudComponent)value).Parent;
            }
            var sb = new StringBuilder();
            while (stack.Count!=0)
            {
                if (sb.Length > 0)
                    sb.Append("/");
                sb.Append(stack.Pop());
            }
            return sb.ToString();
        }
    }
}
