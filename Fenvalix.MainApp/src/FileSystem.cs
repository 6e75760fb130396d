/*
 * Supplies the top-level folders of a file tree in a fixed order: OneDrive directories, a Dropbox
 * directory when one is found, special directories, and then logical drives. The list is built in
 * the constructor and can be dropped or rebuilt on request, and each assignment to Source raises
 * change notification so bound views refresh. Child nodes come from delegating to items that
 * select their own children.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System.Collections;
using System.Collections.Generic;

namespace Fenvalix.MainApp
{
    public class FileSystem : BindableBase, IChildNodesSelector
    {
        /// <summary>
        /// Passed unchanged to every item model created here; its meaning is decided by those
        /// models.
        /// </summary>
        object _Owner;
        public FileSystem(object owner)
        {
            Source = new List<FileSystemItemModelBase>();
            _Owner = owner;

            // Filling happens after Source is assigned, so the setter's notification fires while
            // the list is still empty.
            InitializeSource(Source);
        }

        void TotalSize_SizeChanged(object sender, ItemSizeChangedEventArgs e)
        {
        }

        List<FileSystemItemModelBase> _Source;
        public List<FileSystemItemModelBase> Source
        {
            get { return _Source; }
            set
            {
                _Source = value;
                RaisePropertyChanged("Source");
            }
        }

        /// <summary>
        /// Leaves Source null, so anything reading it afterwards must handle null until
        /// ReloadFileSysData runs.
        /// </summary>
        public void ClearFileSysData()
        {
            Source = null;
        }
        public void ReloadFileSysData()
        {
            Source = new List<FileSystemItemModelBase>();
            InitializeSource(Source);
            // Raised again after filling because the setter's notification came while the new list
            // was still empty.
            RaisePropertyChanged("Source");
        }

        public List<string> FenvalixPaths { set; get; }

        protected virtual void InitializeSource(IList<FileSystemItemModelBase> source)
        {
            var oneDriveDirs = Fenvalix.Common.SystemInfo.GetOneDriveDirectories(out bool personalOneDriveExists);
            foreach(var oneDriveDir in oneDriveDirs)
            {
                var oneDrive = new FolderSystemItemModel(
                    oneDriveDir.Name,
                    EItemType.Folder,
                    new FileSystemItemSize(""),
                    oneDriveDir.FullName,
                    oneDriveDir.CreationTime,
                    oneDriveDir.LastAccessTime,
                    oneDriveDir.LastWriteTime,
                    false,
                    _Owner,
                    true);

                // When several OneDrive folders exist, the one named plainly "OneDrive" gets " -
                // Personal" if a personal OneDrive was reported, otherwise " - Commercial".
                if(oneDriveDirs.Count > 1 && oneDrive.Name == "OneDrive")
                {
                    if (personalOneDriveExists)
                    {
                        oneDrive.Name += " - Personal";
                    }
                    else
                    {
                        oneDrive.Name += " - Commercial";
                    }
                }

                source.Add(oneDrive);
            }

            var dropBoxDir = Fenvalix.Common.SystemInfo.GetDropBoxDirectory();
            if(dropBoxDir != null)
            {
                var dropBox = new FolderSystemItemModel(
                    dropBoxDir.Name,
                    EItemType.Folder,
                    new FileSystemItemSize(""),
                    dropBoxDir.FullName,
                    dropBoxDir.CreationTime,
                    dropBoxDir.LastAccessTime,
                    dropBoxDir.LastWriteTime,
                    false,
                    _Owner,
                    true);

                source.Add(dropBox);
            }

            var specialDirs = Fenvalix.Common.SystemInfo.GetSpecialDirs();
            foreach (var specialDir in specialDirs)
            {
                FolderSystemItemModel special = new FolderSystemItemModel(
                    specialDir.Name,
                    EItemType.Folder,
                    new FileSystemItemSize(""),
                    specialDir.FullName,
                    specialDir.CreationTime,
                    specialDir.LastAccessTime,
                    specialDir.LastWriteTime,
                    false,
                    _Owner,
                    true);
                source.Add(special);
            }

            // Drives come from the shared FileSystemHelper instance and are appended last, after
            // all cloud and special folders.
            foreach (string logDrive in FileSystemHelper.Instance.GetLogicalDrives())
            {
                LogicalDriveSystemItemModel logDriveItem = new LogicalDriveSystemItemModel(logDrive, _Owner);
                source.Add(logDriveItem);
            }
        }

        #region IChildNodesSelector Members

        /// <summary>
        /// Items that do not select their own children give null; otherwise the item is handed to
        /// its own SelectChildren.
        /// </summary>
        public IEnumerable SelectChildren(object item)
        {
            IChildNodesSelector selector = item as IChildNodesSelector;
            if (selector != null)
                return selector.SelectChildren(item);

            return null;
        }
        #endregion
    }
}
