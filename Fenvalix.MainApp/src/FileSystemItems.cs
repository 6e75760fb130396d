/*
 * Models the local file system for the media explorer and its folder trees. Drives, folders and
 * files become bindable rows with size, type and date columns, and plain string nodes serve a
 * dynamically loaded tree. FileSystemHelper reads the disk through System.IO and builds child
 * nodes for that tree, while folder models list their own visible subfolders when a tree asks for
 * children. ExplorerIconManager asks the Windows shell for small icons, and FileSystemImages
 * fetches four of them once, when the type is first used. MediaFolderExtensions reduces the
 * database's media file paths to a distinct list of their folders.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Size of a file system item: the byte count, shown as FileSystemDataProviderBase formats it;
    /// folders and drives carry a text (usually empty) and a NumSize of 0.
    /// </summary>
    public class FileSystemItemSize : IComparable
    {
        /// <summary>
        /// Numeric sizes are formatted by the shared FileSystemHelper instance, so NumSize and the
        /// shown text come from the same byte count.
        /// </summary>
        public FileSystemItemSize(long size)
        {
            NumSize = size;
            DisplaySize = FileSystemHelper.Instance.GetFileSize(size);
        }

        /// <summary>
        /// Text-only size, which folders and drives build from an empty string; NumSize stays 0, so
        /// these items sort as zero bytes.
        /// </summary>
        public FileSystemItemSize(string displaySize)
        {
            DisplaySize = displaySize;
        }

        public long NumSize { get; private set; }
        public string DisplaySize { get; private set; }

        /// <summary>
        /// Only NumSize is compared, and a null or non-size argument counts as 0, so 1024 compared
        /// with null gives 1. Display text plays no part, so all text-only sizes compare as equal.
        /// </summary>
        public int CompareTo(object obj)
        {
            return NumSize.CompareTo((obj as FileSystemItemSize)?.NumSize ?? 0);
        }

        public override string ToString()
        {
            return DisplaySize;
        }
    }

    public class ItemSizeChangedEventArgs : EventArgs
    {
        public FileSystemItemSize Size { get; set; }
    }

    /// <summary>
    /// A row of the media explorer: a drive, folder or file with its dates (columns ItemType, Name,
    /// Size, FileType, CreationDateStr, LastWriteDateStr, LastAccessDateStr).
    /// </summary>
    public abstract class FileSystemItemModelBase : BindableBase
    {
        protected FileSystemItemModelBase(string name, EItemType itemType, FileSystemItemSize size, string fullName,
            DateTime creationDate, DateTime lastAccessDate, DateTime lastWriteDate, bool isHidden)
        {
            Name = name;
            ItemType = itemType;
            Size = size;
            FullName = fullName;
            CreationDate = creationDate;
            LastAccessDate = lastAccessDate;
            LastWriteDate = lastWriteDate;
            IsHidden = isHidden;
        }

        string _Name;
        /// <summary>
        /// Name is the only property here that raises PropertyChanged when assigned; the others are
        /// fixed by the constructor, apart from FenvalixMediaID.
        /// </summary>
        public string Name { get { return _Name; } set { _Name = value; RaisePropertyChanged(nameof(Name)); } }
        public EItemType ItemType { get; private set; }
        public FileSystemItemSize Size { get; private set; }
        public string FullName { get; private set; }
        public DateTime CreationDate { get; private set; }
        public DateTime LastAccessDate { get; private set; }
        public DateTime LastWriteDate { get; private set; }
        public bool IsHidden { get; private set; }
        /// <summary>
        /// ID of the media record that already uses this file, if any (set again when the file is
        /// attached).
        /// </summary>
        public long? FenvalixMediaID { get; set; }
        /// <summary>
        /// True for a file that a media record already uses.
        /// </summary>
        public bool IsUsedByFenvalix { get { return FenvalixMediaID != null; } }

        public bool IsFile { get { return ItemType == EItemType.File; } }
        /// <summary>
        /// The extension without its dot, upper-cased: "C:\Media\clip.mp4" gives "MP4". A file with
        /// no extension, a folder or a drive gives an empty string.
        /// </summary>
        public string FileType { get { return IsFile ? Path.GetExtension(FullName).TrimStart('.').ToUpperInvariant() : string.Empty; } }
        public string CreationDateStr { get { return DateStr(CreationDate); } }
        public string LastWriteDateStr { get { return DateStr(LastWriteDate); } }
        public string LastAccessDateStr { get { return DateStr(LastAccessDate); } }

        /// <summary>
        /// DateTime.MinValue marks a missing date, as drives pass, and shows as empty. Other dates
        /// use the current culture's short date and time pattern ("g").
        /// </summary>
        static string DateStr(DateTime date)
        {
            return date == DateTime.MinValue ? string.Empty : date.ToString("g");
        }

        public override string ToString()
        {
            return Name;
        }
    }

    public class FileSystemItemModel : FileSystemItemModelBase
    {
        public FileSystemItemModel(string name, EItemType itemType, FileSystemItemSize size, string fullName,
            DateTime creationDate, DateTime lastAccessDate, DateTime lastWriteDate, bool isHidden, long? fenvalixMediaID)
            : base(name, itemType, size, fullName, creationDate, lastAccessDate, lastWriteDate, isHidden)
        {
            // Null here marks a file that no media record uses, so IsUsedByFenvalix is false.
            FenvalixMediaID = fenvalixMediaID;
        }
    }

    /// <summary>
    /// A folder; its children in the folder tree are its visible subfolders.
    /// </summary>
    public class FolderSystemItemModel : FileSystemItemModelBase, IChildNodesSelector
    {
        public FolderSystemItemModel(string name, EItemType itemType, FileSystemItemSize size, string fullName,
            DateTime creationDate, DateTime lastAccessDate, DateTime lastWriteDate, bool isHidden, object owner, bool isRootItem = false)
            : base(name, itemType, size, fullName, creationDate, lastAccessDate, lastWriteDate, isHidden)
        {
            // Owner is handed on unchanged to every subfolder that SelectChildren creates, so a
            // whole branch shares one owner.
            Owner = owner;
            IsRootItem = isRootItem;
        }

        public object Owner { get; private set; }
        /// <summary>
        /// True for the top-level entries (OneDrive, Dropbox, special folders).
        /// </summary>
        public bool IsRootItem { get; private set; }

        /// <summary>
        /// The item argument is ignored; children come from this folder's own FullName. Hidden and
        /// System entries are skipped, and each child is a non-root Folder with an empty size and
        /// IsHidden false. ToList runs inside the try, so errors raised during enumeration are
        /// caught too.
        /// </summary>
        public IEnumerable SelectChildren(object item)
        {
            try
            {
                var folder = new DirectoryInfo(FullName);
                // A folder that no longer exists yields null rather than an empty list.
                if (!folder.Exists)
                    return null;
                return folder.EnumerateDirectories()
                    .Where(x => (x.Attributes & (FileAttributes.Hidden | FileAttributes.System)) == 0)
                    .Select(x => new FolderSystemItemModel(x.Name, EItemType.Folder, new FileSystemItemSize(""), x.FullName,
                        x.CreationTime, x.LastAccessTime, x.LastWriteTime, false, Owner))
                    .ToList();
            }
            catch (Exception)
            {
                // Enumeration errors, such as access being denied, give no children.
                return null;
            }
        }
    }

    public class LogicalDriveSystemItemModel : FolderSystemItemModel
    {
        /// <summary>
        /// A drive is a root folder whose name and full path are both the drive string, such as
        /// "C:\", with no dates and an empty size; its subfolders come from the inherited
        /// SelectChildren.
        /// </summary>
        public LogicalDriveSystemItemModel(string drive, object owner)
            : base(drive, EItemType.Drive, new FileSystemItemSize(""), drive,
                  DateTime.MinValue, DateTime.MinValue, DateTime.MinValue, false, owner, true)
        {
        }
    }

    /// <summary>
    /// A node of the dynamically loaded folder tree (DynamicNodeLoadingViewModel); ItemType is
    /// "Drive", "Folder" or "File".
    /// </summary>
    public class FileSystemItem
    {
        public FileSystemItem(string name, string itemType, string size, string fullName)
        {
            Name = name;
            ItemType = itemType;
            Size = size;
            FullName = fullName;
        }

        public string Name { get; set; }
        public string ItemType { get; set; }
        public string Size { get; set; }
        public string FullName { get; set; }
    }

    /// <summary>
    /// Reads the local file system: drives, folders and files, and the children of a tree node.
    /// </summary>
    public class FileSystemHelper : FileSystemDataProviderBase, IDataProvider
    {
        /// <summary>
        /// Shared instance; FileSystemItemSize(long) formats through it.
        /// </summary>
        public static FileSystemHelper Instance { get; } = new FileSystemHelper();

        public override string[] GetLogicalDrives()
        {
            return Directory.GetLogicalDrives();
        }

        public override List<string> GetDirectories(string path)
        {
            return Directory.GetDirectories(path).ToList();
        }

        public override List<string> GetFiles(string path)
        {
            return Directory.GetFiles(path).ToList();
        }

        public override string GetDirectoryName(string path)
        {
            // DirectoryInfo.Name is the last path segment: "C:\Media\Clips" gives "Clips".
            return new DirectoryInfo(path).Name;
        }

        public override string GetFileName(string path)
        {
            return Path.GetFileName(path);
        }

        public override string GetFileSize(string path)
        {
            // Reads the length from disk, then formats it through the base class's long overload.
            return GetFileSize(new FileInfo(path).Length);
        }

        /// <summary>
        /// Any FileSystemItem that is not a "File" counts as having children, even an empty folder.
        /// Objects of any other type have none.
        /// </summary>
        public bool HasChildren(object item)
        {
            var fsItem = item as FileSystemItem;
            return fsItem != null && fsItem.ItemType != "File";
        }

        /// <summary>
        /// Folders come before files, each group in the order Directory returns it. Because ToList
        /// runs inside the try, an error partway through, such as access being denied on one file's
        /// size, gives an empty list, not a partial one.
        /// </summary>
        public IEnumerable GetChildren(object item)
        {
            var fsItem = item as FileSystemItem;
            if (!HasChildren(fsItem))
                return Enumerable.Empty<FileSystemItem>();
            try
            {
                return GetDirectories(fsItem.FullName).Select(x => new FileSystemItem(GetDirectoryName(x), "Folder", "", x))
                    .Concat(GetFiles(fsItem.FullName).Select(x => new FileSystemItem(GetFileName(x), "File", GetFileSize(x), x)))
                    .ToList();
            }
            catch (Exception)
            {
                return Enumerable.Empty<FileSystemItem>();
            }
        }
    }

    /// <summary>
    /// Gives a tree its children through an IDataProvider.
    /// </summary>
    public class CustomAsyncChildNodeSelector : IChildNodesSelector
    {
        readonly IDataProvider _DataProvider;

        public CustomAsyncChildNodeSelector(IDataProvider dataProvider)
        {
            _DataProvider = dataProvider;
        }

        public IEnumerable SelectChildren(object item)
        {
            // Leaves get null rather than an empty sequence.
            return _DataProvider.HasChildren(item) ? _DataProvider.GetChildren(item) : null;
        }
    }

    /// <summary>
    /// Small shell icons for a path (SHGetFileInfo).
    /// </summary>
    public static class ExplorerIconManager
    {
        /// <summary>
        /// Sequential Unicode layout with SizeConst 260 and 80 fixes the two inline string buffers,
        /// so Marshal.SizeOf gives the size of the structure the shell fills.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        struct SHFILEINFO
        {
            public IntPtr hIcon;
            public int iIcon;
            public uint dwAttributes;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string szDisplayName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
            public string szTypeName;
        }

        const uint SHGFI_ICON = 0x100, SHGFI_SMALLICON = 0x1, SHGFI_OPENICON = 0x2, SHGFI_USEFILEATTRIBUTES = 0x10;
        const uint FILE_ATTRIBUTE_DIRECTORY = 0x10, FILE_ATTRIBUTE_NORMAL = 0x80;

        [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbFileInfo, uint uFlags);

        [DllImport("user32.dll")]
        static extern bool DestroyIcon(IntPtr hIcon);

        public static ImageSource GetSmallIcon(string path)
        {
            // Passing attributes 0 without SHGFI_USEFILEATTRIBUTES makes the shell look at the
            // item actually at that path.
            return GetIcon(path, 0, SHGFI_ICON | SHGFI_SMALLICON);
        }

        internal static ImageSource GetIcon(string path, uint attributes, uint flags)
        {
            try
            {
                var info = new SHFILEINFO();
                // The return value is not checked; success is judged only by whether hIcon was
                // filled in.
                SHGetFileInfo(path, attributes, ref info, (uint)Marshal.SizeOf(info), flags);
                if (info.hIcon == IntPtr.Zero)
                    return null;
                // The icon handle is destroyed only after the bitmap has been created from it, and
                // Freeze makes the image read-only so it can be shared across threads.
                var image = Imaging.CreateBitmapSourceFromHIcon(info.hIcon, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
                DestroyIcon(info.hIcon);
                image.Freeze();
                return image;
            }
            catch (Exception)
            {
                // No shell (or no icon for the path): no image.
                return null;
            }
        }
    }

    /// <summary>
    /// The shell's small icons for a drive, a closed and an open folder, and a file.
    /// </summary>
    public static class FileSystemImages
    {
        /// <summary>
        /// Small combines the same values as SHGFI_ICON and SHGFI_SMALLICON, and UseAttributes
        /// equals SHGFI_USEFILEATTRIBUTES.
        /// </summary>
        const uint Small = 0x100 | 0x1, UseAttributes = 0x10;

        /// <summary>
        /// The root of the system directory's drive, such as "C:\", is a real path, so no attribute
        /// flag is needed.
        /// </summary>
        public static ImageSource DiskImage { get; } = ExplorerIconManager.GetIcon(Path.GetPathRoot(Environment.SystemDirectory), 0, Small);
        /// <summary>
        /// With UseAttributes the names "folder" and "file" need not exist. 0x10
        /// (FILE_ATTRIBUTE_DIRECTORY) asks for a generic folder icon, the extra 0x2
        /// (SHGFI_OPENICON) for its open form, and 0x80 (FILE_ATTRIBUTE_NORMAL) for a generic file.
        /// These initializers run once, so an icon that fails stays null for the whole process.
        /// </summary>
        public static ImageSource ClosedFolderImage { get; } = ExplorerIconManager.GetIcon("folder", 0x10, Small | UseAttributes);
        public static ImageSource OpenedFolderImage { get; } = ExplorerIconManager.GetIcon("folder", 0x10, Small | UseAttributes | 0x2);
        public static ImageSource FileImage { get; } = ExplorerIconManager.GetIcon("file", 0x80, Small | UseAttributes);
    }
}

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The folders that hold the database's media files (the media explorer looks up only files under them).
    /// </summary>
    public static class MediaFolderExtensions
    {
        /// <summary>
        /// Loads every MEDIA record, drops empty paths and paths with no directory part, and keeps
        /// each folder once, ignoring case. "D:\Clips\a.mp4" and "d:\clips\b.mp4" give one entry,
        /// in the casing seen first.
        /// </summary>
        public static List<string> GetUniqueMediaFolders(this Fenvalix.DataAccess.SQLiteDataAccess dataAccess)
        {
            return dataAccess.GetAllRecords<Fenvalix.DataAccess.MEDIA>()
                .Where(m => !string.IsNullOrEmpty(m.FILEPATH))
                .Select(m => Path.GetDirectoryName(m.FILEPATH))
                .Where(d => !string.IsNullOrEmpty(d))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
        }
    }
}
