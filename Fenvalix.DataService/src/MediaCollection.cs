/*
 * Builds a flat, observable list of tree records for media files and the folders above them; each
 * record points to its parent through ParentID, and the tree is formed by matching IDs. AddMedia
 * creates a file record, then GetParentFolderID walks the file's directory upward, creating one
 * folder record per level and caching each under its lowercased path in folderIndex. Each record
 * checks its path when FilePath is set and reports failures through INotifyDataErrorInfo. When a
 * file is missing, UpdateParentValidation adds a message to every ancestor. IDs equal the list
 * count right after each add, so they start at 1.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using DevExpress.Mvvm;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Provides data for  the media tree in Media Utility.  media files are detected and arranged in a tree for users to identify them.  
    /// Or to check to detect missing media files.
    /// </summary>
    public class MediaTreeRecord : BindableBase, INotifyDataErrorInfo
    {
        #region Properties

        /// <summary>
        /// ID is assigned by MediaCollection as Items.Count after adding, so it starts at 1, and a
        /// ParentID of 0 marks a top-level record.
        /// </summary>
        public int ID { get; set; }
        public int ParentID { get; set; }
        public EMediaTreeRecType LocType { get; set; }
        public bool Expanded { get; set; }
        private string _filePath;

        /// <summary>
        /// Exists is overwritten by ValidateFilePath whenever FilePath is set, so the constructor
        /// argument is replaced by the result of checking the disk.
        /// </summary>
        public bool Exists { get; set; }
        public bool ContainsError { get; set; }

        public string FilePath
        {
            get { return _filePath; }
            set
            {
                // The path is stored before validating because TestMediaItem reads the backing
                // field; validation runs on every assignment, even of the same value, and touches
                // the file system each time.
                _filePath = value;
                ValidateFilePath();
                RaisePropertyChanged("FilePath");
            }
        }

        public string NewFilePath { get; set; }
        public string ErrorString { get; set; } = "";
        private string _mediaTreeText;

        public string MediaTreeText
        {
            get
            {
                return _mediaTreeText;
            }
            set
            {
                _mediaTreeText = value;
                // A null or empty name is replaced by a visible placeholder, so reading the
                // property back returns the placeholder, not the empty value.
                if (string.IsNullOrEmpty(_mediaTreeText))
                {
                    _mediaTreeText = "!FILE NOT NAMED IN DATABASE!";
                }

                RaisePropertiesChanged(nameof(MediaTreeText));
            }
        }

        public long MediaID { get; set; }

        public string FName { get; set; }

        #endregion



        #region "provides data for datagrid validation"
        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;
        /// <summary>
        /// A key exists only while it holds at least one message: AddError creates keys only when
        /// adding, and ClearErrors removes the whole key. That lets HasErrors simply test for any
        /// key.
        /// </summary>
        private readonly Dictionary<string, ICollection<string>> _errorsByPropertyName = new Dictionary<string, ICollection<string>>();

        /// <summary>
        /// FilePath is assigned last so that LocType and MediaTreeText are already set when its
        /// setter validates the path.
        /// </summary>
        public MediaTreeRecord(int parentID, long mediaID, EMediaTreeRecType loctype, string filepath, string treeText, string fname, bool exists)
        {
            ParentID = parentID;
            MediaID = mediaID;
            Expanded = false;
            LocType = loctype;
            FName = fname;
            MediaTreeText = treeText;
            Exists = exists;
            ContainsError = false;
            FilePath = filepath;
        }

        public IEnumerable GetErrors(string propertyName)
        {
            // Returns null rather than an empty sequence for a null, empty or unknown property
            // name.
            if (string.IsNullOrEmpty(propertyName) || !_errorsByPropertyName.ContainsKey(propertyName)) return null;

            return _errorsByPropertyName[propertyName];
        }

        public bool HasErrors => _errorsByPropertyName.Any();

        private void OnErrorsChanged(string propertyName)
        {
            ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Validates the multimedia file or folder in the user space.
        /// </summary>
        /// <param name="validationError">The reason the item failed validation.</param>
        /// <returns>True if the item is valid; false if the folder is missing, or the file path is
        ///      unspecified, invalid, not rooted, or the file is not found.</returns>
        private bool TestMediaItem(out string validationError)
        {
            bool returnval = true;
            validationError = string.Empty;
            // Only Folder and File are checked; a Network record or any other type falls through
            // the switch and counts as existing.
            switch (LocType)
            {
                case EMediaTreeRecType.Folder:
                    if (!Directory.Exists(_filePath))
                    {
                        returnval = false;
                        validationError = "Folder does not exist.";
                    }
                    break;

                case EMediaTreeRecType.File:

                    try
                    {
                        // The FileInfo is built only so the framework rejects a malformed path,
                        // and is then discarded. A null path throws ArgumentNullException, an
                        // ArgumentException caught here; the null check below then replaces the
                        // message with the unspecified one.
                        FileInfo fInfo = new FileInfo(_filePath);
                    }
                    catch (ArgumentException)
                    {
                        returnval = false;
                        validationError = "File path is invalid.";
                    }
                    catch (PathTooLongException)
                    {
                        returnval = false;
                        validationError = "File path is invalid.";
                    }
                    catch (NotSupportedException)
                    {
                        returnval = false;
                        validationError = "File path is invalid.";
                    }

                    if (_filePath == null)
                    {
                        returnval = false;
                        validationError = "File path is unspecified.";
                        break;
                    }
                    // A rooted path is checked on disk. A relative one fails without any disk
                    // check; for example, photos\a.jpg gets the root-directory message.
                    if (Path.IsPathRooted(_filePath))
                    {
                        if (!File.Exists(_filePath))
                        {
                            returnval = false;
                            validationError = "File not found at this location.";
                        }
                    }
                    else
                    {
                        returnval = false;
                        validationError = "File path does not begin with a root directory.";
                    }
                    break;
            }
            return returnval;
        }

        private void ValidateFilePath()
        {
            // Clearing removes every message under MediaTreeText, including those added by
            // AddContainerIssue, so a reassigned path starts with no messages.
            ClearErrors(nameof(MediaTreeText));  // Only one validation for this property.

            string validationError = string.Empty;
            // Exists becomes false for any failure, not only a missing file; an invalid or
            // relative path also counts.
            Exists = TestMediaItem(out validationError);
            if (!Exists) { AddError(nameof(MediaTreeText), validationError); }
         }

        public void AddContainerIssue(EMediaTreeRecType errType)
        {
            // The container messages go under MediaTreeText, the same key as the record's own path
            // error. AddError ignores repeats, so a folder holding many missing files shows each
            // message once.
            if (!ContainsError)
            {
                switch(errType)
                {
                    case EMediaTreeRecType.File:
                        AddError(nameof(MediaTreeText), "Contains a missing file.");
                        break;
                    case EMediaTreeRecType.Folder:
                        AddError(nameof(MediaTreeText), "Contains a missing folder.");
                        break;
                    default: break;
                }
            }
        }

        private void AddError(string propertyName, string error)
        {
            if (!_errorsByPropertyName.ContainsKey(propertyName))
                _errorsByPropertyName[propertyName] = new List<string>();

            // Duplicate messages are dropped, and ErrorsChanged fires only when a new message is
            // added, so repeated bubbling raises no extra events.
            if (!_errorsByPropertyName[propertyName].Contains(error))
            {
                _errorsByPropertyName[propertyName].Add(error);
                OnErrorsChanged(propertyName);
            }
        }

        private void ClearErrors(string propertyName)
        {
            // The event fires only if something was removed.
            if (_errorsByPropertyName.ContainsKey(propertyName))
            {
                _errorsByPropertyName.Remove(propertyName);
                OnErrorsChanged(propertyName);
            }
        }

        #endregion

    }

    /// <summary>
    /// Supports the media tree in MediaUtility.  
    /// </summary>
    public class MediaCollection : ObservableCollection<MediaTreeRecord>
    {

        private IDataService _DataService;
        // The Key is a lower case only directory name.  This is used for lookup!
        private Dictionary<string, int> folderIndex = new Dictionary<string, int>();
        
        public MediaCollection(IDataService dataService)
        {
            _DataService = dataService;
        }

        public void AddMedia(MEDIA mediaRec, bool missingOnly = false)
        {
            // A null MEDIAID becomes 0, the same MediaID every folder record gets, so
            // FindItemByMediaID(0) can return a folder.
            Int64 mediaid = mediaRec.MEDIAID ?? 0;

            string fPath = mediaRec.FILEPATH ?? "";
            string fName = string.Empty, fDir = string.Empty;

            // An empty path gets a placeholder with no directory part; the record still enters the
            // tree and fails validation as a relative path.
            if (string.IsNullOrEmpty(fPath))
            {
                fPath = "MissingFilePath";
            }

            try
            {
                fName = Path.GetFileName(fPath);
                fDir = Path.GetDirectoryName(fPath);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                LogUtil.Log(string.Format("File Path: {0}", fPath));
                // Placeholders fill whichever parts parsing did not set, so a file record and a
                // parent folder can still be built.
                if (string.IsNullOrEmpty(fDir)) { fDir = "C:\\"; }
                if (string.IsNullOrEmpty(fName)) { fName = "MissingFileName"; }
            }


            // The record validates itself in its constructor; the true passed for exists is
            // replaced before the checks below read Exists.
            MediaTreeRecord fileRec = new MediaTreeRecord(0, mediaid, EMediaTreeRecType.File, fPath, fName, fName, true);
            // With missingOnly set, an existing file is neither added nor given folder records, so
            // the tree holds only missing files and their folders.
            if (missingOnly && !fileRec.Exists)
            {
                fileRec.ParentID = GetParentFolderID(fDir);
                Items.Add(fileRec);
            }
            else if (!missingOnly)
            {
                fileRec.ParentID = GetParentFolderID(fDir);
                Items.Add(fileRec);
            }
            fileRec.ID = Items.Count;
            // A missing file with a parent starts the upward walk that marks each ancestor folder.
            if (!fileRec.Exists && fileRec.ParentID > 0)
            {
                UpdateParentValidation(fileRec.ParentID, fileRec.LocType);
            }
        }

        // If an error is recognized at a lower level, we need to bubble the errors up through the
        // higher levels.
        private void UpdateParentValidation(int ID, EMediaTreeRecType errortype)
        {
            // Recursion stops at a record whose ParentID is 0. Each ancestor gets the original
            // file's type, so a missing file puts "Contains a missing file." on every level up to
            // the root.
            MediaTreeRecord parentrec = FindItemByID(ID);
            parentrec.AddContainerIssue(errortype);
            if (parentrec.ParentID > 0)
            {
                UpdateParentValidation(parentrec.ParentID, errortype);
            }
        }

        private int GetParentFolderID(string directoryName)
        {
            // The cache key is the lowercased, trimmed name, so C:\Photos and c:\photos share one
            // record. A hit returns at once and creates no folders.
            string fName = directoryName.ToLower().Trim();

            if (this.folderIndex.ContainsKey(fName))
            {
                return folderIndex[fName];
            }

            // Trailing separators are removed only for parsing; the original directoryName is
            // still used for the new record's path and cache key.
            fName = directoryName.TrimEnd(Path.DirectorySeparatorChar);

            string curDir = "C:\\";
            string sub = "C:\\";
            try
            {
                // Network trace: for \\server\share\dir the search from index 6 finds the
                // backslash at 8, giving curDir \\server and sub dir. The recursion then handles
                // \\server\share, and finally \\server, where no backslash follows index 6, so
                // curDir and sub both become the server name.
                if (sub.StartsWith(@"\\") || fName.StartsWith(@"\\"))
                {
                     // Network path detected.
                    int rootIndx = fName.IndexOf("\\", 6, fName.Length - 6, StringComparison.OrdinalIgnoreCase);
                    if (rootIndx != -1)
                    {
                        curDir = fName.Substring(0, rootIndx).TrimEnd(Path.DirectorySeparatorChar);
                        sub = new DirectoryInfo(fName).Name;
                    }
                    else
                    {
                        curDir = fName;
                        sub = curDir;
                    }
                }
                else
                {
                    // For a local path, curDir becomes the drive root and sub the last folder
                    // name. For example, C:\Photos\2020 gives curDir C:\ and sub 2020.
                    DirectoryInfo di = new DirectoryInfo(fName);
                    curDir = di.Root.Name;
                    sub = fName.Length > curDir.Length ? di.Name : curDir;
                }
            }
            catch(Exception ex)
            {
                // The warning is logged, and curDir and sub keep their C:\ defaults, so the folder
                // still gets a record.
                LogUtil.Log(string.Format("MediaTreeRecord.GetParentFolderID:  Invalid Path  {0}", fName), ELogPriority.Warning);
                LogUtil.LogException(ex);
            }
            int parentFolderId = 0;
            // pos is where the last folder name starts; beyond the root, the text before it is the
            // parent directory. For example, C:\Photos\2020 gives pos 10, greater than 3, so
            // C:\Photos is resolved first.
            int pos = (string.IsNullOrEmpty(sub)) ? 0 : fName.LastIndexOf(sub);

            if (pos > curDir.Length)
            {
                fName = fName.Substring(0, pos).TrimEnd(Path.DirectorySeparatorChar);
                parentFolderId = GetParentFolderID(fName);
            }
            else if (string.Compare(directoryName, curDir, true) != 0)
            {
                // A first-level folder such as C:\Photos has pos equal to the root length, so its
                // parent is the root. The root's own call matches curDir and keeps parentFolderId
                // 0.
                parentFolderId = GetParentFolderID(curDir);
            }

            var foldRecType = EMediaTreeRecType.Folder;
            // Only the top of a UNC path, where directoryName equals the server name, is typed
            // Network. Deeper UNC levels stay Folder.
            if (string.Compare(directoryName, curDir, true) == 0 && fName.StartsWith(@"\\"))
            {
                // The File Path root is a network server name!
                foldRecType = EMediaTreeRecType.Network;
            }

            // Parents are added before this record, so a folder's ID is larger than its parent's.
            MediaTreeRecord foldRec = new MediaTreeRecord(parentFolderId, 0, foldRecType, directoryName, sub, sub, true);
            Items.Add(foldRec);
            foldRec.ID = Items.Count;
            this.folderIndex.Add(directoryName.ToLower().Trim(), foldRec.ID);
            return foldRec.ID;
        }


        public IEnumerable<MediaTreeRecord> GetChildRecs(int parentID, EMediaTreeRecType childType)
        {
            // The query is lazy, so it reflects records added before it is enumerated.
            return this.Items.Where(i => i.ParentID == parentID && i.LocType == childType);
        }


        public MediaTreeRecord FindItemByPath(string filePath)
        {
            return this.Items.Where(i => string.Compare(i.FilePath, filePath, true) == 0).FirstOrDefault();
        }

        public MediaTreeRecord FindItemByMediaID(Int64 mediaID)
        {
            return this.Items.Where(i => i.MediaID == mediaID).FirstOrDefault();
        }

        /// <summary>
        /// A linear scan; since IDs follow insertion order, ID n is also Items[n - 1].
        /// </summary>
        public MediaTreeRecord FindItemByID(int id)
        {
            return this.Items.Where(i => i.ID == id).FirstOrDefault();
        }

        public bool UpdateFilePath(MediaTreeRecord item)
        {
            if (item != null && !string.IsNullOrEmpty(item.NewFilePath))
            {
                // The parent is resolved from the new directory before FilePath changes, so new
                // folder records exist first. Setting FilePath then revalidates the item and drops
                // its old messages.
                item.ParentID = GetParentFolderID(Path.GetDirectoryName(item.NewFilePath));
                item.FilePath = item.NewFilePath;
                item.NewFilePath = string.Empty;
                item.FName = Path.GetFileName(item.FilePath);
                item.MediaTreeText = item.FName;
                return true;
            }
            // Returns false, changing nothing, when the item is null or has no pending path.
            return false;
        }

        public int GetTotalFileCount()
        {
            return this.Items.Where(i => i.LocType == EMediaTreeRecType.File).Count();
        }

        public int GetMissingFileCount()
        {
            // Counts file records whose last validation failed for any reason, including invalid
            // or relative paths.
            return this.Items.Where(i => i.LocType == EMediaTreeRecType.File && !i.Exists).Count();
        }
    }
}
