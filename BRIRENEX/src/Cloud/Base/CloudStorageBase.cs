/*
 * Declares the path-based operations of an OAuth storage service as abstract members that deriving
 * classes implement. For downloads, uploads and edits it adds file-name overloads that open a
 * FileStream, pass it to the stream-based abstract method and dispose it when that call returns or
 * throws.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using System.ComponentModel;
    using System.IO;

    [DesignTimeVisible(false)]
    public abstract class CloudStorageBase : CloudOAuthBase, ICloudStorageBase
    {
        public abstract bool CopyTo(String source, String target);
        public abstract bool MoveTo(String source, String target);
        public abstract bool DownloadFrom(string path, Stream stream);

        /// <summary>
        /// Downloads into a new file (an existing one is overwritten).
        /// </summary>
        public virtual bool DownloadFrom(string path, string fileName)
        {
            using (var stream = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None))
                return DownloadFrom(path, stream);
        }

        public abstract bool UploadTo(string path, Stream stream);

        /// <summary>
        /// Opens the file read-only and lets other readers share it. A missing file makes the
        /// FileStream constructor throw before any upload is attempted.
        /// </summary>
        public virtual bool UploadTo(string path, string filename)
        {
            using (var stream = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read))
                return UploadTo(path, stream);
        }

        public abstract bool Edit(string path, Stream stream);

        /// <summary>
        /// Follows the same pattern as UploadTo, returning whatever the stream overload returns.
        /// </summary>
        public virtual bool Edit(string path, string filename)
        {
            using (var stream = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read))
                return Edit(path, stream);
        }

        public abstract bool DeleteFile(string path);
        public abstract bool CreateDir(string path);
        public abstract bool RemoveDir(string path);

        /// <summary>
        /// The default validity is 3600 minutes, not seconds.
        /// </summary>
        public abstract ShareResult GetShare(string id, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600);

        public abstract ShareResult GetShare(CloudStorageItemBase item, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600);

        /// <summary>
        /// This explicit implementation exposes the inherited Container through the ICloudBase
        /// interface.
        /// </summary>
        IContainer ICloudBase.Container
        {
            get { return Container; }
        }
    }
}
