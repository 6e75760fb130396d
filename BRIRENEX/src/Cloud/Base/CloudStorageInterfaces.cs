/*
 * Declares the storage contracts. A service (ICloudStorage) exposes a folder collection, each
 * folder exposes an item collection, and each item exposes its own Items, so a tree is walked from
 * the service to folders, then to items, then to child items. Items are addressed by index or by a
 * referer string. Most insert, update and delete operations hand back the CloudStorageItemBase
 * they affected. LockInfo carries the owner, token and optional expiry of a lock.
 */
using System;
using System.Collections;
using System.IO;

namespace BRIRENEX.Cloud.Base
{
    #region Storage

    public class LockInfo
    {
        public string Owner { get; set; }

        public string Token { get; set; }

        /// <summary>
        /// Nullable, so a lock can carry no end time at all.
        /// </summary>
        public DateTime? Expires { get; set; }
    }

    public interface ICloudStorageBase : ICloudBase
    {
    }

    /// <summary>
    /// A referer string is the key that the indexer, Delete, FindItemByReferer, InsertItem and
    /// GetIndexByReferer all share.
    /// </summary>
    public interface IQueryableCloudItems
    {
        CloudStorageItemBase this[int index] { get; set; }
        CloudStorageItemBase this[string referer] { get; set; }
        CloudStorageItemBase Delete(string referer);
        CloudStorageItemBase FindItemByReferer(string referer);
        CloudStorageItemBase InsertItem(string referer);
        int GetIndexByReferer(string referer);
    }

    public interface ICloudStorageItem
    {
        ICloudStorageItemCollection Items { get; }
    }

    /// <summary>
    /// The three DeleteItem and UpdateItem overloads each reach an item by object, by index or by
    /// referer. InsertFile takes either a file name or a name with its content stream.
    /// </summary>
    public interface ICloudStorageItemCollection : IEnumerable
    {
        ICloudStorageItem this[int index] { get; set; }
        CloudStorageItemBase this[string referer] { get; set; }
        CloudStorageItemBase AddItem(string referer);
        CloudStorageItemBase CreateDir(string folderName);
        CloudStorageItemBase DeleteItem(CloudStorageItemBase item);
        CloudStorageItemBase DeleteItem(int index);
        CloudStorageItemBase DeleteItem(string referer);
        CloudStorageItemBase InsertFile(string fileName);
        CloudStorageItemBase InsertFile(string name, Stream stream);
        CloudStorageItemBase InsertItem();
        CloudStorageItemBase InsertItem(CloudStorageItemBase item);
        CloudStorageItemBase InsertItem(string referer);
        CloudStorageItemBase UpdateItem(CloudStorageItemBase item);
        CloudStorageItemBase UpdateItem(int index);
        CloudStorageItemBase UpdateItem(string referer);
        int GetIndexByReferer(string referer);
    }

    public interface ICloudStorageFolder
    {
        object Object { get; }
        ICloudStorageItemCollection Items { get; set; }
    }

    public interface ICloudStorageFolderCollection
    {
        ICloudStorageFolder this[int index] { get; }
    }

    /// <summary>
    /// Copy and Move take the target as a string. BoxDrive reads it as a folder id path and returns
    /// the item that the service reports back.
    /// </summary>
    public interface ICloudStorage : ICloudBase
    {
        ICloudStorageFolderCollection Folders { get; }
        CloudStorageItemBase Copy(CloudStorageItemBase itemSource, string target);
        CloudStorageItemBase Move(CloudStorageItemBase itemSource, string target);
        bool MoveTo(string source, string target);
        CloudStorageItemBase CreateDir(CloudStorageItemBase item);
        CloudStorageItemBase CreateRootDir(string folderName);
        CloudStorageItemBase DeleteFile(CloudStorageItemBase item);
        CloudStorageItemBase Download(CloudStorageItemBase item);
        CloudStorageItemBase Edit(CloudStorageItemBase item);
        CloudStorageItemBase RemoveDir(CloudStorageItemBase item);
        CloudStorageItemBase Upload(CloudStorageItemBase item);
    }

    #endregion
}
