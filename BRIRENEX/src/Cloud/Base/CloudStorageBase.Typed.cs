/*
 * A typed storage base whose derived services implement file and folder operations on their own
 * item type. The explicit ICloudStorage members accept base items, cast them to TItemType and
 * forward them to those abstract methods. It also parses id paths of the form "/#folder/file",
 * takes the last path segment as a file name, and resets the active flag on Close.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using System.ComponentModel;

    public abstract class CloudStorageBase<TItemType, TFolderType> : CloudStorageBase, ICloudStorage
        where TItemType : CloudStorageItemBase
        where TFolderType : CloudStorageFolderBase
         

    {
        public abstract CloudStorageItemCollectionBase<TItemType> GetList(string path);
        public abstract TItemType Copy(TItemType itemSource, string target);
        public abstract TItemType Move(TItemType itemSource, string target);
        public abstract TItemType Download(TItemType item);
        public abstract TItemType Upload(TItemType item);
        public abstract TItemType Edit(TItemType item);
        public abstract TItemType CreateDir(TItemType item);
        public abstract TItemType CreateRootDir(string folderName);
        public abstract TItemType RemoveDir(TItemType item);
        public abstract TItemType DeleteFile(TItemType item);


        /// <summary>
        /// Returns the folder id only for a two-segment id path: "/#abc/def" gives "abc", while
        /// "/#abc" or "/#a/b/c" throws NotSupportedException. Null, empty values and values not
        /// starting with "/#" return null.
        /// </summary>
        public string ExtractFolderId(string value)
        {
            if (!String.IsNullOrEmpty(value))
            {
                if (value.Length >= 3 && value.Substring(0, 2) == @"/#")
                {
                    string[] elements = (value.Substring(2, value.Length - 2)).Split('/');
                    if (elements.Length == 2)
                        return elements[0];
                    throw new NotSupportedException("correct syntax is : #/{folderId}/{fileId}");
                }
            }
            return null;
        }





        /// <summary>
        /// Accepts one or two segments after "/#" and returns the last one: "/#abc/def" and "/#def"
        /// both give "def". Three segments throw, and values without the prefix return null.
        /// </summary>
        public string ExtractFileId(string value)
        {
            if (!String.IsNullOrEmpty(value))
            {
                if (value.Length >= 3 && value.Substring(0, 2) == @"/#")
                {
                    string[] elements = (value.Substring(2, value.Length - 2)).Split('/');
                    if (elements.Length == 1 || elements.Length==2)
                    {
                        return elements[elements.Length-1];
                    }
                    throw new NotSupportedException("correct syntax is : #/{fileId}");
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the text after the last slash: "a/b/c.txt" gives "c.txt", a value with no slash
        /// comes back whole, and both a trailing slash and null give an empty string.
        /// </summary>
        public string ExtractFileName(string value)
        {
            if (value == null)
                return "";


            string[] elements = value.Split('/');
            return elements[elements.Length - 1];

        }


        /// <summary>
        /// Never assigned in this class; Folders returns null until a derived class sets it.
        /// </summary>
        protected CloudStorageFolderCollection<TFolderType> _folders;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public virtual CloudStorageFolderCollection<TFolderType> Folders
        {
            get { return _folders; }
        }

        protected void Clear()
        {
        }

        /// <summary>
        /// Closes the base first, then runs Clear, which has no body in this class, and resets
        /// _active to false.
        /// </summary>
        public override void Close()
        {
            base.Close();
            Clear();
            _active = false;
        }

        /// <summary>
        /// Each forwarder uses a direct cast, so an item of another CloudStorageItemBase subtype
        /// throws InvalidCastException instead of reaching the typed method.
        /// </summary>
        CloudStorageItemBase ICloudStorage.Copy(CloudStorageItemBase itemSource, string target)
        {
            return Copy((TItemType) itemSource, target);
        }

        CloudStorageItemBase ICloudStorage.Move(CloudStorageItemBase itemSource, string target)
        {
            return Move((TItemType) itemSource, target);
        }

        CloudStorageItemBase ICloudStorage.Download(CloudStorageItemBase item)
        {
            return Download((TItemType) item);
        }

        CloudStorageItemBase ICloudStorage.Upload(CloudStorageItemBase item)
        {
            return Upload((TItemType) item);
        }

        CloudStorageItemBase ICloudStorage.Edit(CloudStorageItemBase item)
        {
            return Edit((TItemType) item);
        }

        CloudStorageItemBase ICloudStorage.CreateDir(CloudStorageItemBase item)
        {
            return CreateDir((TItemType) item);
        }

        CloudStorageItemBase ICloudStorage.CreateRootDir(string folderName)
        {
            return CreateRootDir(folderName);
        }

        CloudStorageItemBase ICloudStorage.RemoveDir(CloudStorageItemBase item)
        {
            return RemoveDir((TItemType) item);

        }

        CloudStorageItemBase ICloudStorage.DeleteFile(CloudStorageItemBase item)
        {
            return DeleteFile((TItemType) item);
        }

        ICloudStorageFolderCollection ICloudStorage.Folders
        {
            get { return Folders; }
        }

        IContainer ICloudBase.Container
        {
            get { return Container; }
        }
    }
}
