/*
 * Keeps a tree of the database's MEDIA records as folder and file rows, marks the rows whose files
 * no longer exist, and lets the user relocate, search for, remove, inspect or re-thumbnail them.
 * RebuildMediaTree is the central step. It reloads the MEDIA records into a new MediaCollection,
 * recounts totals and refreshes command states, and when asked it restores expansion, selection
 * and scroll through MediaToolOutliningMessage sent on the DevExpress Messenger. A search for
 * missing files runs in a BackgroundWorker; the completion handler then matches missing names,
 * lets the user choose between duplicate locations, writes new paths to MEDIA and DOCUMENT
 * records, and rebuilds the tree. The _BGSearchInProgress flag is shared by the command
 * predicates, the stop command and the shutdown check. It must be set before the worker starts and
 * cleared only after the completion handler's writes. BuildMedia fills the detail properties and
 * MediaInfoSource before MediaInfoView is shown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows;
using System.IO;

using DevExpress.Mvvm;
using System.Windows.Media.Imaging;
using System.Windows.Media;
using Fenvalix.DataService;
using Fenvalix.Common;
using DevExpress.Xpf.Dialogs;
using Fenvalix.DataAccess;
using WindowsInput.Native;
using System.Windows.Input;
namespace Fenvalix.MainApp
{
    /// <summary>
    /// Panel view model whose commands are built in the constructor with CanExecute predicates that
    /// read the selection, the tree and _BGSearchInProgress; after changing any of those,
    /// UpdateCommands has to run for the view to re-query them.
    /// </summary>
    public class MediaToolViewModel:FenvalixPanelViewModel 
    {

        /// <summary>
        /// Services injected through the constructor: _DataService gives the data access object
        /// used for every MEDIA and DOCUMENT read and write, _MediaService builds thumbnails and
        /// preview frames, and _ConfigService returns the options object, which is read again on
        /// each access.
        /// </summary>
        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IConfigService _ConfigService;
        private IMediaService _MediaService;

        /// <summary>
        /// Resolved from the DevExpress service container on every access; DoAsyncSearch sets
        /// StartPath before ShowDialog and reads ResultPath after it.
        /// </summary>
        public IFolderBrowserDialogService FolderBrowserDialogService => GetService<IFolderBrowserDialogService>();

        /// <summary>
        /// Filter for the tree: in ShowMissingFilesOnly mode RebuildMediaTree passes true to
        /// AddMedia, and the numeric values 0 and 1 are what DisplayMode exchanges with the view.
        /// </summary>
        public enum EDisplaySelection
        {
            ShowAllMedia,
            ShowMissingFilesOnly
        }

        private EDisplaySelection _displayMode;
        /// <summary>
        /// Exposed as int for binding; the int is cast straight to EDisplaySelection on write.
        /// </summary>
        public int DisplayMode
        {
            get { return (int)_displayMode ;}
            set
            {
                // Only a real change rebuilds, so BuildTree setting 0 while the mode is already 0
                // costs nothing here.
                if((int)_displayMode != value)
                {
                    _displayMode = (EDisplaySelection)value ;
                    // Rebuilt without restoring expansion or selection; the expand-all or
                    // collapse-all message sent just after sets the outline instead.
                    RebuildMediaTree(false);

                    // An outlining message is sent only when the rebuilt tree has rows; with
                    // OpenExpanded on it is ExpandAll, otherwise CollapseAll.
                    if(OpenExpanded && _mediaItems != null && _mediaItems.Count > 0)
                    {
                        Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.ExpandAll, RowData = null });

                    }
                    else if (_mediaItems != null && _mediaItems.Count > 0 )
                    {
                        Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.CollapseAll, RowData = null });
                    }


                    RaisePropertiesChanged("DisplayMode");
                }

            }
        }

        private bool _inclSubFolders;
        /// <summary>
        /// Read by bgMediaFileScanWorker_DoWork and passed with the search folder to
        /// GetExistingFiles; BuildTree sets it back to true on each build.
        /// </summary>
        public bool IncludeSubFolders
        {
            get { return _inclSubFolders; }
            set
            {
                _inclSubFolders = value;

                this.RaisePropertiesChanged("IncludeSubFolders");
            }
        }

        private MediaCollection _mediaItems;
        /// <summary>
        /// The setter refreshes every command, since most predicates test for a non-empty
        /// collection; RebuildMediaTree writes _mediaItems directly and calls UpdateCommands
        /// itself.
        /// </summary>
        public MediaCollection MediaItems
        {
            get { return _mediaItems; }
            set
            {
                _mediaItems = value;

                UpdateCommands();

                RaisePropertiesChanged("MediaItems");
            }
        }

        /// <summary>
        /// No backing field: the value is the stored config option, so a write here also changes
        /// how later tree builds and mode switches open the outline.
        /// </summary>
        public bool OpenExpanded
        {
            get { return _ConfigService.GetOptions().ExpandAllMediaTool; }
            set
            {
                _ConfigService.GetOptions().ExpandAllMediaTool = value;

                RaisePropertiesChanged("OpenExpanded");
            }
        }


        private object _selectedMediaItem;
        /// <summary>
        /// Typed as object for binding, yet the command predicates, ExecuteLocateFileCommand and
        /// RebuildMediaTree cast it to MediaTreeRecord; it is the focused row, while
        /// SelectedMediaItems holds the whole multi-selection.
        /// </summary>
        public object SelectedMediaItem
        {
            get { return _selectedMediaItem; }
            set
            {
                _selectedMediaItem = value;
                RaisePropertiesChanged("SelectedMediaItem");
            }
        }

        private ObservableCollection<object> _selectedMediaItems;
        public ObservableCollection<object> SelectedMediaItems
        {
            // Created on first read, so the command handlers that enumerate the selection get an
            // empty collection rather than null until the view assigns one.
            get 
            {
                if (_selectedMediaItems == null)
                {
                    _selectedMediaItems = new ObservableCollection<object>();
                }
                return _selectedMediaItems;
            }
            set
            {
                _selectedMediaItems = value;
                RaisePropertiesChanged("SelectedMediaItems");
            }
        }

        private ObservableCollection<FolderItem> _folders;
        /// <summary>
        /// Candidate folders listed by MediaPathSelectorView when a missing file name was found in
        /// more than one scanned folder; the completion handler fills _folders directly and then
        /// raises Folders.
        /// </summary>
        public ObservableCollection<FolderItem> Folders
        {
            get { return _folders; }
            set
            {
                _folders = value;
                RaisePropertiesChanged("Folders");
            }
        }

        /// <summary>
        /// Written by the path selector dialog; the completion handler clears it before each dialog
        /// so a choice made for an earlier file is not reused. Raises no change notification.
        /// </summary>
        public FolderItem SelectedFolder { get; set; }

        private string _missingFileName;
        /// <summary>
        /// The file name the path selector dialog is asking the user to place.
        /// </summary>
        public string MissingFileName
        {
            get { return _missingFileName; ; }
            set
            {
                _missingFileName = value;
                RaisePropertiesChanged("MissingFileName");
            }
        }


        private string _usedFileTotalText;
        public string UsedFileTotalText
        {
            get { return _usedFileTotalText; }
            set
            {
                _usedFileTotalText = value;
                RaisePropertiesChanged("UsedFileTotalText");
            }

        }

        /// <summary>
        /// Computed from _MissingFilesCount; its change notification comes from the
        /// MissingFileTotalText setter.
        /// </summary>
        public bool HasMissingFiles
        { 
            get { return _MissingFilesCount > 0; }
        }

        private string _missingFileTotalText;
        public string MissingFileTotalText
        {
            get { return _missingFileTotalText; }
            set
            {
                _missingFileTotalText = value;
                RaisePropertiesChanged("MissingFileTotalText");
                // HasMissingFiles has no setter, so it is announced here; it reads correctly
                // because each caller updates _MissingFilesCount before assigning this text.
                this.RaisePropertiesChanged("HasMissingFiles");
            }

        }
        private int _progressValue;
        /// <summary>
        /// Percentage from 0 to 100 shown by the progress bar, written by the thumbnail loop, the
        /// worker progress events and the completion handler.
        /// </summary>
        public int ProgressValue
        {
            get { return _progressValue; }
            set
            {
                _progressValue = value;
                this.RaisePropertiesChanged("ProgressValue");
            }
        }


        private bool _progressbarVisible;
        /// <summary>
        /// ProgressbarVisible, StopButtonVisible, ShowStatusMsg and StatusMessage are switched on
        /// together by DoAsyncSearch; the completion handler hides the stop button as soon as the
        /// scan ends and the rest after the database updates.
        /// </summary>
        public bool ProgressbarVisible
        {
            get { return _progressbarVisible; }
            set
            {
                _progressbarVisible = value;
                this.RaisePropertiesChanged("ProgressbarVisible");
            }
        }


        private bool _stopButtonVisible;
        public bool StopButtonVisible
        {
            get { return _stopButtonVisible; }
            set
            {
                _stopButtonVisible = value;
                this.RaisePropertiesChanged("StopButtonVisible");
            }
        }


        private bool _showStatusMsg;
        public bool ShowStatusMsg
        {
            get { return _showStatusMsg; }
            set
            {
                _showStatusMsg = value;
                this.RaisePropertiesChanged("ShowStatusMsg");
            }
        }


        private string _statusMessage = string.Empty;
        public string StatusMessage
        {
            get { return _statusMessage; }
            set
            {
                _statusMessage = value;
                this.RaisePropertiesChanged("StatusMessage");
            }
        }

        private MediaTreeRecord _lastVisibleItem;
        /// <summary>
        /// Write-only, set from the view; RebuildMediaTree uses it to scroll back to the same row
        /// after a rebuild, finding a folder by path and a file by MediaID because _mediaItems is
        /// replaced by a new collection each time.
        /// </summary>
        public object LastVisibleItem
        {
            set
            {
                // Only an object whose exact type is MediaTreeRecord is kept, as a new record
                // built from its ParentID, MediaID, LocType, FilePath, text, name and Exists; null
                // or any other type clears the stored item.
                if (value != null && value.GetType() == typeof(MediaTreeRecord))
                {
                    _lastVisibleItem = new MediaTreeRecord(((MediaTreeRecord)value).ParentID, ((MediaTreeRecord)value).MediaID,
                        ((MediaTreeRecord)value).LocType, ((MediaTreeRecord)value).FilePath, ((MediaTreeRecord)value).MediaTreeText,
                        ((MediaTreeRecord)value).FName, ((MediaTreeRecord)value).Exists);
                }
                else
                {
                    _lastVisibleItem = null;
                }
            }

        }

        /// <summary>
        /// Warnings and errors held here are shown as a log list at the end of a missing-file
        /// search.
        /// </summary>
        private StringLogCollector _logs = new StringLogCollector();

        private ObservableCollection<MediaInfoModel> mediaInfoModels;
        /// <summary>
        /// Rows for the media info dialog: each root row carries child rows in its Details
        /// collection, all built by BuildMedia.
        /// </summary>
        public ObservableCollection<MediaInfoModel> MediaInfoSource
        {
            get { return mediaInfoModels; }
            set
            {
                mediaInfoModels = value;
                RaisePropertiesChanged("MediaInfoSource");
            }
        }

        private BitmapSource _ImageSource;

        /// <summary>
        /// Preview frame for the info dialog, set by SetImageSource and cleared by BuildMedia when
        /// the file is absent.
        /// </summary>
        public BitmapSource ImageSource
        {
            get { return _ImageSource; }
            set
            {
                _ImageSource = value;
                RaisePropertiesChanged("ImageSource");
            }
        }
        private Stretch _imageStretch;

        public Stretch ImageStretch
        {
            get { return _imageStretch; }
            set
            {
                _imageStretch = value;
                RaisePropertiesChanged("ImageStretch");
            }
        }

        private string _filePath;

        /// <summary>
        /// FilePath, FilingRef, FileCreation, FileModified, FileSize and FileError are the text
        /// fields of the media info dialog, all rewritten by BuildMedia for the requested record.
        /// </summary>
        public string FilePath
        {
            get { return _filePath; }
            set
            {
                _filePath = value;
                RaisePropertiesChanged("FilePath");
            }
        }

        private string _filingRef;

        public string FilingRef
        {
            get { return _filingRef; }
            set
            {
                _filingRef = value;
                RaisePropertiesChanged("FilingRef");
            }
        }

        private string _fileCreation;

        public string FileCreation
        {
            get { return _fileCreation; }
            set
            {
                _fileCreation = value;
                RaisePropertiesChanged("FileCreation");
            }
        }

        private string _fileModified;

        public string FileModified
        {
            get { return _fileModified; }
            set
            {
                _fileModified = value;
                RaisePropertiesChanged("FileModified");
            }
        }

        private string _fileSize;

        public string FileSize
        {
            get { return _fileSize; }
            set
            {
                _fileSize = value;
                RaisePropertiesChanged("FileSize");
            }
        }

        private string _fileError;

        public string FileError
        {
            get { return _fileError; }
            set
            {
                _fileError = value;
                RaisePropertiesChanged("FileError");
            }
        }

        /// <summary>
        /// Start folder for the search folder browser, seeded in the constructor from the
        /// DefaultRootMediaFolder option and replaced by each existing folder the user picks.
        /// </summary>
        public string PreferredMediaRootFolder 
        { 
            get { return _PreferredMediaRootFolder; }
            set
            {
                _PreferredMediaRootFolder = value;
                // The separator fix works in place on the backing field; no change notification is
                // raised.
                TextUtils.FixDirectorySeparator(ref _PreferredMediaRootFolder, true);

            }
        }

        //###################################### COMMANDS #############################################

        #region Commands

        public DelegateCommand ExpandAllCommand { get; set; }
        public DelegateCommand CollapseAllCommand { get; set; }

        public DelegateCommand ReTestFileLocCommand { get; set; }
        public DelegateCommand StopSearchCommand { get; set; }

        public DelegateCommand SearchForMissingCommand { get; set; }
        public DelegateCommand LocateFileCommand { get; set; }
        public DelegateCommand MediaInfoCommand { get; set; }

        public DelegateCommand RemoveMediaCommand { get; set; }

        public DelegateCommand RegenThumbnailCommand { get; set; }
        #endregion

        #region Background worker for searching

        /// <summary>
        /// Reset at the start of each DoWork run and checked after the scan returns; when it is
        /// set, the run is reported as cancelled.
        /// </summary>
        private bool _StopSearchFlag;
        /// <summary>
        /// Folder chosen in DoAsyncSearch and read by DoWork on the worker thread; an empty string
        /// means no valid folder was chosen.
        /// </summary>
        private string _SearchFolder;

        /// <summary>
        /// Totals recomputed from _mediaItems after each rebuild and each removal; they feed
        /// UsedFileTotalText, MissingFileTotalText and HasMissingFiles.
        /// </summary>
        private int _TotalFilesCount;
        private int _MissingFilesCount;
        private int _FileCheckCount;
        /// <summary>
        /// Counts file rows since the last progress refresh in the completion handler and resets at
        /// 50.
        /// </summary>
        private int _ProgressUpdCycle;


        /// <summary>
        /// A new worker is created for each search; the completion handler detaches its handlers
        /// and disposes it.
        /// </summary>
        private BackgroundWorker bgMediaFileScanWorker;
        /// <summary>
        /// True from just before RunWorkerAsync until the completion handler has saved its changes
        /// and rebuilt the tree; it disables search, locate and remove, makes the shutdown check
        /// refuse, and lets stop cancel the worker.
        /// </summary>
        private bool _BGSearchInProgress;
        private string _PreferredMediaRootFolder;
        /// <summary>
        /// Drive list cached by LogCurrentDiskInfo and refreshed at most once per call when no
        /// drive matches.
        /// </summary>
        DriveInfo[] _AllDrives;

#endregion

        /// <summary>
        /// Services are stored before anything reads them, and the commands are created before any
        /// path that calls UpdateCommands, which dereferences each of them.
        /// </summary>
        public MediaToolViewModel( IDataService dataService, IFenvalixDialogService dialogService,IConfigService configService, IMediaService mediaService)
        {
            this._DataService = dataService;
            this._DialogService = dialogService;
            this._ConfigService = configService;
            this._MediaService = mediaService;
            


            // Listens on the CONFIRMING SHUTDOWN token; the message is a callback that receives
            // whether a search is still running.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, (nmsg) => this.ShutdownActionMessageMonitor(nmsg));


            // A database path change clears the tree and rebuilds it from the new database.
            Messenger.Default.Register<DbPathChangeMessage>(this, DbPathChange);

            SearchForMissingCommand = new DelegateCommand(ExecuteSearchForMissingCommand, CanSearchForMissingCommand);
            LocateFileCommand = new DelegateCommand(ExecuteLocateFileCommand, CanLocateFileCommand);
            MediaInfoCommand = new DelegateCommand(ExecuteMediaInfoCommand, CanMediaInfoCommand);
            RemoveMediaCommand = new DelegateCommand(ExecuteRemoveMediaCommand, CanRemoveMediaCommand);
            ExpandAllCommand = new DelegateCommand(ExecuteExpandAllCommand, CanExpandAllCommand);
            CollapseAllCommand = new DelegateCommand(ExecuteCollapseAllCommand, CanCollapseAllCommand);
            ReTestFileLocCommand = new DelegateCommand(ExecuteReTestFileLocCommand, CanReTestFileLocCommand);
            StopSearchCommand = new DelegateCommand(ExecuteStopSearchCommand, CanStopSearchCommand);
            RegenThumbnailCommand = new DelegateCommand(ExecuteRegenThumbnailCommand, CanRegenThumbnailCommand);


            _TotalFilesCount = 0;
            // Backing fields are written directly, so the starting totals of 0 raise no change
            // notification.
            _usedFileTotalText = _TotalFilesCount.ToString();

            _MissingFilesCount = 0;
            _missingFileTotalText = _MissingFilesCount.ToString();

            _FileCheckCount = 0;

            this.StopButtonVisible = false;
            this.ShowStatusMsg = false;
            this.StatusMessage = string.Empty;


            ProgressbarVisible = false;
            _BGSearchInProgress = false;

            // Assigned through the property so the configured folder gets the same separator fix
            // as later choices.
            this.PreferredMediaRootFolder = _ConfigService.GetOptions().DefaultRootMediaFolder;
        }

        /// <summary>
        /// During an unstable shutdown nothing happens and the callback is not called. Otherwise a
        /// running search first shows a warning and then the callback receives true; when idle it
        /// receives false.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nmsg)
        {
            if (ShutdownService.UnstableShutdownInProgress == false)
            {
                if (_BGSearchInProgress)
                {
                    this._DialogService.ShowWarningMessage("Stop the current search before closing Fenvalix.", "Operation Not Allowed");
                }

                nmsg.Invoke(_BGSearchInProgress);
            }
        }


        //######################################################      COMMANDS             ##########################################################################
        #region Commands


        private bool CanStopSearchCommand()
        {
            return true;
        }

        private void ExecuteStopSearchCommand()
        {
            // CancelAsync only requests cancellation; the scan has to observe it, and the
            // completion handler then runs as usual, reporting the scan as cancelled.
            if (_BGSearchInProgress)
            {
                bgMediaFileScanWorker.CancelAsync();
            }

            // The cursor override is cleared whether or not a search was running.
            Mouse.OverrideCursor = null;
        }

        private bool CanReTestFileLocCommand()
        {
            return (_mediaItems != null && _mediaItems.Count > 0);
        }

        /// <summary>
        /// Reloads the tree with expansion and selection restored, then shows the sentence
        /// RebuildMediaTree returns, for example 3 of 120 file links are broken.
        /// </summary>
        private void ExecuteReTestFileLocCommand()
        {
            string fileTestResults;
            Mouse.OverrideCursor = Cursors.Wait;
            fileTestResults = RebuildMediaTree(true);
            Mouse.OverrideCursor = null;

            this._DialogService.ShowInfoMessage(fileTestResults, "File Check Results");


        }

        private bool CanCollapseAllCommand()
        {
            return (_mediaItems != null && _mediaItems.Count > 0);
        }

        private void ExecuteCollapseAllCommand()
        {
        }

        private bool CanExpandAllCommand()
        {
            return (_mediaItems != null && _mediaItems.Count > 0);
        }

        private void ExecuteExpandAllCommand()
        {
        }

        private bool CanRemoveMediaCommand()
        {
            // Removal needs the focused row to be a file, no search running and at least one
            // selected row.
            return (SelectedMediaItem != null && ((MediaTreeRecord)SelectedMediaItem).LocType == EMediaTreeRecType.File && _BGSearchInProgress == false
                && SelectedMediaItems != null && SelectedMediaItems.Count > 0);
        }

        private void ExecuteRemoveMediaCommand()
        {
            // File rows of the selection are collected by tree ID before anything is removed;
            // selected folder rows are ignored.
            List<int> parentToClear = new List<int>();

            foreach (MediaTreeRecord mediaRec in SelectedMediaItems)
            {
                if (mediaRec.LocType == EMediaTreeRecType.File)
                {
                    parentToClear.Add(mediaRec.ID);
                }
            }


            foreach (int key in parentToClear)
            {
                // A row no longer in the collection is skipped; each removed row also deletes its
                // MEDIA record by MediaID, and both totals are recounted from the collection after
                // every removal.
                MediaTreeRecord parentMedRec = _mediaItems.FindItemByID(key);
                if (parentMedRec != null)
                {
                    _mediaItems.Remove(parentMedRec);
                    _DataService.GetDataAccess().DeleteRecord<MEDIA>(parentMedRec.MediaID);

                    this._TotalFilesCount = _mediaItems.GetTotalFileCount();
                    this._MissingFilesCount = _mediaItems.GetMissingFileCount();

                    this.UsedFileTotalText = _TotalFilesCount.ToString();
                    this.MissingFileTotalText = _MissingFilesCount.ToString();
                }
            }

            SelectedMediaItem = null;
            // Raised by name because _mediaItems was changed in place, not reassigned through the
            // property.
            RaisePropertiesChanged("MediaItems");

            UpdateCommands();
        }


        private bool CanMediaInfoCommand()
        {
            // Media info needs the focused row to be a file and exactly one selected row.
            return (SelectedMediaItem != null && ((MediaTreeRecord)SelectedMediaItem).LocType == EMediaTreeRecType.File && SelectedMediaItems != null
                && SelectedMediaItems.Count == 1);
        }

        private void ExecuteMediaInfoCommand()
        {
            long mediaID  = ((MediaTreeRecord)SelectedMediaItem).MediaID;
            DisplayMediaInfo(mediaID);
            
        }


        /// <summary>
        /// Rows flagged as missing are skipped. Otherwise the MEDIA record is reread by MediaID,
        /// its thumbnail rebuilt from the stored FILEPATH and media type, and the returned height
        /// and width cut to whole numbers, 149.7 becoming 149, before the record is saved.
        /// </summary>
        private void RegenerateThumbnail(MediaTreeRecord mediaItem)
        {
            if(mediaItem.Exists == false)
            {
                return;
            }



            MEDIA media = _DataService.GetDataAccess().GetRecord<MEDIA>(mediaItem.MediaID);
            double th;
            double tw;
            bool corrupt;
            media.THUMBNAIL = _MediaService.CreateThumbnailBytes(media.FILEPATH, (EMediaType)media.MEDIATYPE, out th, out tw, out corrupt);

            media.THUMBHEIGHT = (int)th;
            media.THUMBWIDTH = (int)tw;


            Console.WriteLine($"Thumbnail updated for {media.FILEPATH}");


            _DataService.GetDataAccess().UpdateRecord<MEDIA>(media);

        }


        /// <summary>
        /// Selected files are processed first, then each selected folder is turned into the
        /// matching file rows of the whole tree.
        /// </summary>
        private void ExecuteRegenThumbnailCommand()
        {
            bool popResult;
            bool recurseFolders = false;

            foreach (MediaTreeRecord mediaItem in SelectedMediaItems)
            {
                if (mediaItem.LocType == EMediaTreeRecType.Folder)
                {
                    // The question is asked at most once, at the first folder row in the
                    // selection, and the answer applies to every selected folder.
                    popResult = _DialogService.ShowYesNoMessage("Do you want to recursively regenerate thumbnails for media in any subfolders?"
                        + Environment.NewLine + "(This could take some time to complete if many files are involved.)", "Regenerate Thumbnails in SubFolders");
                    if (popResult)
                    {
                        recurseFolders = true;
                    }
                    break;
                }
            }


            Mouse.OverrideCursor = Cursors.Wait;

            ProgressValue = 0;
            ProgressbarVisible = true;

            DBUtils.DoEvents();

            // Counts processed files for the first pass only; the folder pass restarts it.
            int counter = 0;
            //process files first
            foreach (MediaTreeRecord mediaItem in SelectedMediaItems)
            {
                if (mediaItem.LocType == EMediaTreeRecType.File)
                {
                    RegenerateThumbnail(mediaItem);
                    counter++;
                }

                // Progress is measured against all selected rows while counter counts only files,
                // so with 4 selected rows of which 3 are files the bar ends at 75.
                int progress = (int)(((double)counter /(double)SelectedMediaItems.Count) * 100);

                ProgressValue = progress;

                DBUtils.DoEvents();
            }

            foreach (MediaTreeRecord mediaItem in SelectedMediaItems)
            {
                if (mediaItem.LocType == EMediaTreeRecType.Folder)
                {
                    string selFPath = mediaItem.FilePath;

                    // Restarts for each selected folder and now counts every tree row visited, so
                    // progress runs against the full MediaItems count.
                    counter = 0;
                    foreach(MediaTreeRecord mRow in _mediaItems)
                    {
                        counter++;

                        if (mRow.LocType == EMediaTreeRecType.File)
                        {
                            string compFPath = Path.GetDirectoryName(mRow.FilePath);
                            // Without recursion a file matches only when its directory equals the
                            // folder path, ignoring case; with recursion any file whose directory
                            // starts with the folder path matches, which takes in the folder
                            // itself and everything below it.
                            if (string.Compare(selFPath, compFPath, StringComparison.OrdinalIgnoreCase) == 0 && recurseFolders == false)
                            {
                                RegenerateThumbnail(mRow);
                            }
                            else if (compFPath.StartsWith(selFPath) & recurseFolders == true)
                            {
                                RegenerateThumbnail(mRow);
                            }
                        }

                        int progress = (int)(((double)counter /(double)MediaItems.Count) * 100);

                        // Only even percentages reach the view: with 100 rows, row 33 gives 33 and
                        // is skipped while row 34 gives 34 and is shown.
                        if (progress % 2 == 0)
                        {
                            ProgressValue = progress;
                            DBUtils.DoEvents();
                        }


                    }
                }
            }

            // The bar is hidden and reset once both passes are done.
            ProgressbarVisible = false;
            ProgressValue = 0;

            Mouse.OverrideCursor = null;
        }

        private bool CanRegenThumbnailCommand()
        {
            // Allowed when the focused row is a file or a folder.
            return (SelectedMediaItem != null && (((MediaTreeRecord)SelectedMediaItem).LocType == EMediaTreeRecType.File
                || ((MediaTreeRecord)SelectedMediaItem).LocType == EMediaTreeRecType.Folder)     );
        }



        private bool CanLocateFileCommand()
        {
            // Locating needs the focused row to be a file and no search running.
            return (SelectedMediaItem != null && ((MediaTreeRecord)SelectedMediaItem).LocType == EMediaTreeRecType.File 
                && _BGSearchInProgress == false);
        }

        private void ExecuteLocateFileCommand()
        {
            string defaultPath;


            MediaTreeRecord mediaRec = (MediaTreeRecord)SelectedMediaItem;

            // Only a row that is not a folder is handled; for a folder row the command has no
            // effect.
            if (mediaRec.LocType != EMediaTreeRecType.Folder)
            {
                int fldIndx = mediaRec.ParentID;
                MediaTreeRecord treeRecord = (MediaTreeRecord)_mediaItems.FindItemByID(fldIndx);
                defaultPath = treeRecord.FilePath;


                DXOpenFileDialog openDialog = new DXOpenFileDialog();

                // When the stored name is the text !FILE NOT NAMED IN DATABASE! the dialog opens
                // with an empty name; otherwise the stored name is prefilled. The comparison is
                // case-sensitive.
                if (string.Compare(mediaRec.FName, "!FILE NOT NAMED IN DATABASE!", false) != 0)
                {
                    
                    openDialog.FileName = mediaRec.FName;
                }
                else
                {
                    openDialog.FileName = "";
                }

                string initPath;
                bool dirExists = false;
                // Starting folder: the record's own directory when it still exists, else the
                // configured default media root when it is set and present, else the user's
                // Personal folder.
                dirExists = Directory.Exists(Path.GetDirectoryName(mediaRec.FilePath));
                if (!dirExists)
                {
                    if (!string.IsNullOrEmpty(_ConfigService.GetOptions().DefaultRootMediaFolder) && Directory.Exists(_ConfigService.GetOptions().DefaultRootMediaFolder))
                    {
                        initPath = _ConfigService.GetOptions().DefaultRootMediaFolder;
                    }
                    else
                    {
                        initPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal); ;
                    }

                }
                else
                {
                    initPath = Path.GetDirectoryName(mediaRec.FilePath);
                }

                openDialog.InitialDirectory = initPath;
                // An initial directory that reads back as null is replaced with an empty string.
                if (openDialog.InitialDirectory == null)
                {
                    openDialog.InitialDirectory = string.Empty;
                }

                // The dialog only accepts a file that exists.
                openDialog.CheckFileExists = true;
                bool result = false;
                // A failure while showing the dialog is logged and reported; result stays false,
                // so nothing below is saved.
                try
                {
                    result = openDialog.ShowDialog() == true;
                }
                catch (Exception ex)
                {
                    LogUtil.Log($"MediaToolViewModel - Manual relocation issue: {openDialog.InitialDirectory}", priority: ELogPriority.Error);
                    LogUtil.LogException(ex);
                    _DialogService.ShowNonCriticalExceptionMessage("An error occurred while attempting to locate the file.", "Make sure you have permission to access the disk location and it is not in use.", ex.Message);
                }

                try
                {
                    if (result == true)
                    {
                        Mouse.OverrideCursor = Cursors.Wait;

                        string newFilePath = openDialog.FileName;
                        string oldFilePath = mediaRec.FilePath;

                        string newFileName = Path.GetFileName(newFilePath);
                        // A different name, compared case-sensitively, needs confirmation: picking
                        // IMG_2.jpg for a record named IMG_1.jpg asks first, and No returns before
                        // any write with the cursor already reset.
                        if (string.Compare(newFileName, mediaRec.FName, false) != 0)
                        {
                            //New file has a name different that the old
                            Mouse.OverrideCursor = null;

                            if(_DialogService.ShowYesNoMessage($"The new filename ({newFileName}) is different\r\nfrom the original ({mediaRec.FName}).\r\n\r\nIs this correct?", "Different filename selected" )== false)
                            {
                                return;
                            }
                        }

                        // The MEDIA record is read before the ID is checked; only an ID above zero
                        // with an existing record is updated, other cases log an error and show
                        // it.
                        MEDIA mediaData = _DataService.GetDataAccess().GetRecord<MEDIA>(mediaRec.MediaID);
                        if (mediaRec.MediaID > 0)
                        {
                            if (mediaData != null)
                            {
                                mediaData.FILEPATH = newFilePath;

                                double th;
                                double tw;
                                bool corrupt;
                                // The thumbnail is rebuilt from the newly chosen file so the
                                // stored preview matches it.
                                mediaData.THUMBNAIL = _MediaService.CreateThumbnailBytes(mediaData.FILEPATH, (EMediaType)mediaData.MEDIATYPE, out th, out tw, out corrupt);

                                mediaData.THUMBHEIGHT = (int)th;
                                mediaData.THUMBWIDTH = (int)tw;

                                

                                _DataService.GetDataAccess().UpdateRecord<MEDIA>(mediaData);

                                // DOCUMENT rows that held the old path are repointed after the
                                // MEDIA record is saved.
                                UpdateDocumentMediaPath(oldFilePath, newFilePath);
                            }
                            else
                            {
                                LogUtil.Log($"Media Loc Tool: ExecuteLocateFileCommand: Media Rec not found for ID  {mediaRec.MediaID.ToString()}", priority: ELogPriority.Error);
                                Mouse.OverrideCursor = null;
                                this._DialogService.ShowErrorMessage("Media record not found.  Change not saved.", "Error Saving Media Location");
                            }
                        }
                        else
                        {
                            Mouse.OverrideCursor = null;
                            LogUtil.Log($"Media Loc Tool: ExecuteLocateFileCommand: Invalid Media ID  {mediaRec.MediaID.ToString()}", priority: ELogPriority.Error);
                            this._DialogService.ShowErrorMessage("Invalid Media ID.  Change not saved.", "Error Saving Media Location");
                        }


                        // Rebuilt with expansion and selection restored, scrolled to the selection
                        // rather than the previous top row; this also runs after the ID and record
                        // errors above.
                        RebuildMediaTree(true, false);
                        UpdateCommands();
                        Mouse.OverrideCursor = null;

                    }
                }
                catch (Exception ex)
                {
                    LogUtil.Log($"MediaToolViewModel - media item update", priority: ELogPriority.Error);
                    LogUtil.LogException(ex);
                    _DialogService.ShowNonCriticalExceptionMessage("An error occurred updating the media item.", "Contact Fenvalix support for assistance.", ex.Message);
                }

            }
        }

        private bool CanSearchForMissingCommand()
        {
            // Searching needs a non-empty tree and no search already running.
            return (_mediaItems != null && _mediaItems.Count > 0 && _BGSearchInProgress == false);
        }

        private void ExecuteSearchForMissingCommand()
        {
            // The missing count is the one left by the last rebuild; with zero the folder browser
            // is never opened.
            if(_MissingFilesCount > 0)
            {
                DoAsyncSearch();
            }
            else
            {
                this._DialogService.ShowWarningMessage( "There are no files missing in this Fenvalix database." + Environment.NewLine +
                                    Environment.NewLine + "The search has been cancelled.", "Search Cancelled");
            }
        }




        /// <summary>
        /// Makes the view re-query CanExecute of the listed commands; call it after changing the
        /// tree, the selection or _BGSearchInProgress.
        /// </summary>
        private void UpdateCommands()
        {
            SearchForMissingCommand.RaiseCanExecuteChanged();
            LocateFileCommand.RaiseCanExecuteChanged();
            MediaInfoCommand.RaiseCanExecuteChanged();
            RemoveMediaCommand.RaiseCanExecuteChanged();
            ExpandAllCommand.RaiseCanExecuteChanged();
            CollapseAllCommand.RaiseCanExecuteChanged();
            ReTestFileLocCommand.RaiseCanExecuteChanged();
            StopSearchCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// The old tree is cleared and dropped before the new database is read, and assigning null
        /// through MediaItems refreshes the commands.
        /// </summary>
        private void DbPathChange(DbPathChangeMessage obj)
        {
            if (MediaItems != null)
            {
                MediaItems.Clear();
                MediaItems = null;
            }

            // Totals are zeroed so the counters show 0 even when the new database is not ready and
            // no tree is built.
            this._TotalFilesCount = 0;
            this._MissingFilesCount = 0;

            this.UsedFileTotalText = _TotalFilesCount.ToString();
            this.MissingFileTotalText = _MissingFilesCount.ToString();


            // The tree is built only when the data service reports the database ready.
            if (_DataService.FenvalixDBReady())
            {
                BuildTree();
            }

            UpdateCommands();
        }

        #endregion

        /// <summary>
        /// Resets to the full view with subfolders included, rebuilds from the database with
        /// display restored, then applies the configured expand or collapse state.
        /// </summary>
        public void BuildTree()
        {
            // If the mode was ShowMissingFilesOnly the DisplayMode setter rebuilds once here, and
            // the call below rebuilds again.
            DisplayMode = 0;

            IncludeSubFolders = true;

            RebuildMediaTree(true, false);

            this._TotalFilesCount = _mediaItems.GetTotalFileCount();

            this.UsedFileTotalText = _TotalFilesCount.ToString();
            // _MissingFilesCount was already set by RebuildMediaTree; both texts are reassigned
            // from the totals.
            this.MissingFileTotalText = _MissingFilesCount.ToString();

            if (OpenExpanded && _mediaItems != null && _mediaItems.Count > 0)
            {
                Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.ExpandAll, RowData = null });
            }
            else if (_mediaItems != null && _mediaItems.Count > 0)
            {
                Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.CollapseAll, RowData = null });
            }
        }

        /// <summary>
        /// Every line is logged at Error priority. Label, format and space figures are read only
        /// when IsReady is true, since DriveInfo throws for those on a drive that is not ready; the
        /// ,15 alignment right-aligns each number in a 15-character field so the three lines line
        /// up.
        /// </summary>
        private void WriteDiskInfoToLog(DriveInfo driveInfo)
        {
            LogUtil.Log($"Drive {driveInfo.Name}", priority: ELogPriority.Error);
            LogUtil.Log($"  Drive type: {driveInfo.DriveType}", priority: ELogPriority.Error);
            if (driveInfo.IsReady == true)
            {
                LogUtil.Log($"  Volume label: {driveInfo.VolumeLabel}", priority: ELogPriority.Error);
                LogUtil.Log($"  File system: {driveInfo.DriveFormat}", priority: ELogPriority.Error);
                LogUtil.Log($"  Available space to current user:{driveInfo.AvailableFreeSpace, 15} bytes", priority: ELogPriority.Error);
                LogUtil.Log($"  Total available space:          {driveInfo.TotalFreeSpace, 15} bytes", priority: ELogPriority.Error);
                LogUtil.Log($"  Total size of drive:            {driveInfo.TotalSize, 15} bytes ", priority: ELogPriority.Error);
            }
            else
            {
                LogUtil.Log($"Drive is not ready.", priority: ELogPriority.Error);
            }

        }

        /// <summary>
        /// Finds the drive of dbPath by its first two characters: D:\data\x.db gives D:, which
        /// matches drive D:\. Empty paths and paths shorter than three characters are ignored.
        /// </summary>
        private void LogCurrentDiskInfo(string dbPath)
        {
            //Log the drive space info

            if (string.IsNullOrEmpty(dbPath) || dbPath.Length < 3)
            {
                return;
            }
            bool newUpdate = false;
            // The drive list is fetched once and kept for later calls; newUpdate records that it
            // was fetched just now.
            if (_AllDrives == null)
            {
                _AllDrives = System.IO.DriveInfo.GetDrives();
                newUpdate = true;
            }

            string fPrefix = dbPath.Substring(0, 2);

            foreach (DriveInfo drive in _AllDrives)
            {
                if (drive.Name.StartsWith(fPrefix))
                {
                    WriteDiskInfoToLog(drive);
                    return;
                }
            }

            // When a cached list had no match, it is fetched again once to pick up drives added
            // since; a second miss is logged.
            if (newUpdate == false)
            {
                _AllDrives = System.IO.DriveInfo.GetDrives();
                foreach (DriveInfo drive in _AllDrives)
                {
                    if (drive.Name.StartsWith(fPrefix))
                    {
                        WriteDiskInfoToLog(drive);
                        return;
                    }
                }
            }

  

            LogUtil.Log($"Drive info for {fPrefix} could not be found.", priority: ELogPriority.Error);

        }

        //###################################### Methods #############################################

        #region Support Methods

        private List<string> expandedFolderNodes;

        /// <summary>
        /// Only replaces expandedFolderNodes with an empty list; RebuildMediaTree does its own
        /// reset when restoring the display.
        /// </summary>
        private void SaveMediaTreePositioning()
        {
            expandedFolderNodes = new List<string>();

        }

        /// <summary>
        /// Both paths must be non-empty. Every DOCUMENT row whose FILEPATH matches the old path is
        /// given the new one and saved one by one.
        /// </summary>
        private void UpdateDocumentMediaPath(string oldPath, string newPath)
        {
            if (!String.IsNullOrEmpty(oldPath) && !String.IsNullOrEmpty(newPath))
            {
                // The old path is used as the LIKE pattern with no wildcards added, so it matches
                // rows equal to it, and any % or _ inside the path acts as a LIKE wildcard.
                IEnumerable<DOCUMENT> documents = _DataService.GetDataAccess().GetRecordList<DOCUMENT>("where FILEPATH LIKE @oPath", new { oPath = oldPath }); ;

                if (documents != null)
                {
                    foreach (DOCUMENT document in documents)
                    {
                        document.FILEPATH = newPath;
                        _DataService.GetDataAccess().UpdateRecord<DOCUMENT>(document);
                    }
                }

            }


        }



        /// <summary>
        /// Returns a one-sentence summary and leaves _mediaItems, both totals and the command
        /// states current. restoreDisplay keeps expansion and selection across the rebuild;
        /// maintainOldScrollPosition chooses between the last visible row and the selection as the
        /// scroll target.
        /// </summary>
        private string RebuildMediaTree(bool restoreDisplay, bool maintainOldScrollPosition = true)
        {

            // Records are sorted by FILEPATH before they are added to the tree.
            IEnumerable<MEDIA> mediaRecords = _DataService.GetDataAccess().GetAllRecords<MEDIA>().OrderBy(m => m.FILEPATH);

            //clear counters
            _MissingFilesCount = 0;
            _TotalFilesCount = 0;

            //set display memory

            string lastFPathSelection = string.Empty;
            long lastMediaIDSelection = -1;
            

            if (restoreDisplay)
            {
                // Expanded folders are remembered by path, because the rows themselves are
                // replaced by the rebuild.
                expandedFolderNodes = new List<string>();

                if(_mediaItems != null && _mediaItems.Count > 0)
                {
                    // Sent before the Expanded flags are read, so any handler that updates those
                    // flags does so first.
                    Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.UpdateExpandedState, RowData = null });
                    foreach (MediaTreeRecord record in _mediaItems)
                    {
                        if (record.LocType == EMediaTreeRecType.Folder && record.Expanded == true)
                        {
                            expandedFolderNodes.Add(record.FilePath);
                        }
                    }
                }
                else
                {
                    // With no previous rows there is nothing to reopen, so the restore block after
                    // the rebuild is skipped; the selection is still remembered.
                    restoreDisplay = false;
                }

                
 

                if (SelectedMediaItem != null)
                {
                    if (((MediaTreeRecord)SelectedMediaItem).LocType == EMediaTreeRecType.File)
                    {
                        // In the full view a selected file is remembered by MediaID. In the
                        // missing-only view it is remembered by its directory, so C:\Photos\a.jpg
                        // leaves C:\Photos to select. A selected folder is remembered by its path.
                        if (_displayMode == 0)
                        {
                            lastMediaIDSelection = ((MediaTreeRecord)SelectedMediaItem).MediaID;
                        }
                        else
                        {
                            lastFPathSelection = Path.GetDirectoryName(((MediaTreeRecord)SelectedMediaItem).FilePath);

                        }
                    }
                    else
                    {
                        lastFPathSelection = ((MediaTreeRecord)SelectedMediaItem).FilePath;

                    }
                }
            }


            // A new collection replaces the old one; rows captured before this point are no longer
            // part of the tree.
            _mediaItems = new MediaCollection(_DataService);


            foreach (MEDIA mediaRecord in mediaRecords)
            {
                int mediaType = mediaRecord.MEDIATYPE;
                string fpath = mediaRecord.FILEPATH == null ? "" : mediaRecord.FILEPATH;

                // Records with MEDIATYPE 1 and those whose path starts with http in any letter
                // case are left out of the tree and the totals; a null path is treated as empty.
                if (mediaType != 1 && !fpath.ToLower().StartsWith("http"))
                {
                    // In missing-only mode AddMedia is passed true.
                    _mediaItems.AddMedia(mediaRecord, _displayMode == EDisplaySelection.ShowMissingFilesOnly);
                }
            }

            // Raised by name because the field, not the property, was assigned; UpdateCommands
            // runs further down.
            RaisePropertiesChanged("MediaItems");


            if (restoreDisplay && _mediaItems != null && _mediaItems.Count > 0)
            {

                // Both restore steps go through the application dispatcher at Input priority,
                // folders being reopened before selection and scrolling.
                Application.Current.Dispatcher.Invoke((Action)(() =>
                {
                    foreach (string key in expandedFolderNodes)
                    {
                        // Each remembered path is looked up in the new collection; paths with no
                        // folder left are skipped.
                        MediaTreeRecord rec = _mediaItems.FindItemByPath(key);
                        if (rec != null)
                        {
                            Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.OpenFolder, RowData = rec });
                        }

                    }
                }), System.Windows.Threading.DispatcherPriority.Input);


                Application.Current.Dispatcher.Invoke((Action)(() =>
                {

                    MediaTreeRecord selRec = null;
                    MediaTreeRecord selItem = null;

                    if(lastMediaIDSelection > -1)
                    {
                        selRec = _mediaItems.FindItemByMediaID(lastMediaIDSelection);
                    }

                    if (!string.IsNullOrEmpty(lastFPathSelection))
                    {
                        selItem = _mediaItems.FindItemByPath(lastFPathSelection);
                    }


                    // A path match wins over a MediaID match; a file found by MediaID is also
                    // highlighted through HighlightMissingFile before it becomes the selection.
                    if (selItem != null)
                    {
                        SelectedMediaItem = selItem;
                    }
                    else if (selRec != null)
                    {
                        Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.HighlightMissingFile, RowData = selRec });
                        SelectedMediaItem = selRec;
                    }

                    if (_lastVisibleItem != null)
                    {
                        MediaTreeRecord visItem = null;
                        // With the old scroll position kept, a folder row is found again by path
                        // and a file row by MediaID, and the view scrolls to it if it is still in
                        // the tree.
                        if (maintainOldScrollPosition)
                        {
                            if (_lastVisibleItem.LocType == EMediaTreeRecType.Folder)
                            {
                                visItem = _mediaItems.FindItemByPath(_lastVisibleItem.FilePath);
                            }
                            else
                            {
                                visItem = _mediaItems.FindItemByMediaID(_lastVisibleItem.MediaID);
                            }
                            if (visItem != null)
                            {
                                Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.RestoreScrollLocation, RowData = visItem });
                            }
                        }
                        else
                        {
                            // Without the old scroll position, a selected folder is scrolled to
                            // itself and a selected file to its parent folder row.
                            if (selItem != null)
                            {
                                visItem = _mediaItems.FindItemByID(selItem.ID);
                            }
                            else if (selRec != null)
                            {
                                visItem = _mediaItems.FindItemByID(selRec.ParentID);
                            }

                            if (visItem != null)
                            {
                                Messenger.Default.Send<MediaToolOutliningMessage>(new MediaToolOutliningMessage() { Action = EOutlineAction.RestoreScrollLocation, RowData = visItem });
                            }

                        }


                    }

                }), System.Windows.Threading.DispatcherPriority.Input);



            }


            // Totals are recounted from the new collection, missing count first so HasMissingFiles
            // is correct when its text is raised.
            _MissingFilesCount = _mediaItems.GetMissingFileCount();

            this.MissingFileTotalText = _MissingFilesCount.ToString();


            this._TotalFilesCount = _mediaItems.GetTotalFileCount();

            this.UsedFileTotalText = _TotalFilesCount.ToString();


            this.UpdateCommands();
            

            string returnMessage = string.Empty;

            // With 3 missing of 120 the result is 3 of 120 file links are broken.; an empty tree
            // reports no media file links; otherwise no files were missing.
            if ( _MissingFilesCount > 0)
            {
                returnMessage = $"{this.MissingFileTotalText} of {this.UsedFileTotalText} file links are broken.";
            }
            else if(_TotalFilesCount == 0)
            {
                returnMessage = $"This database has no media file links.";
            }
            else
            {
                returnMessage = $"No files were missing.";
            }

            return returnMessage;
        }

        #endregion


        /// <summary>
        /// Asks for a search folder, validates it and starts the scan worker; every failure path
        /// returns before the worker is created.
        /// </summary>
        private void DoAsyncSearch()    
        {
            _SearchFolder = string.Empty;

            try
            {
                if (Directory.Exists(_PreferredMediaRootFolder))
                {
                    // The browser starts at the preferred root only when that folder exists.
                    FolderBrowserDialogService.StartPath = _PreferredMediaRootFolder;
                }
                bool popResult;
                popResult = FolderBrowserDialogService.ShowDialog();
                if (popResult)
                {
                    _SearchFolder = FolderBrowserDialogService.ResultPath;

                    if (Directory.Exists(_SearchFolder))
                    {
                        // A picked folder that exists becomes the preferred root for the next
                        // search.
                        PreferredMediaRootFolder = _SearchFolder;
                    }
                }
                else
                {
                    return;
                }

                // Covers a dialog that returns OK with a path that does not exist.
                if (!Directory.Exists(_SearchFolder))
                {
                    _DialogService.ShowAlertMessage("The search folder path you selected is invalid. Double check where you want to search.", "Invalid Search Path");
                    return;
                }
            }

            catch (Exception ex)
            {
                LogUtil.Log($"MediaToolViewModel - Failed Path Validation: {_SearchFolder}", priority: ELogPriority.Error);
                LogUtil.LogException(ex);
                // The folder is cleared so the check below ends the search.
                _SearchFolder = string.Empty;

                _DialogService.ShowNonCriticalExceptionMessage("An error occurred while setting up the search path.", "Make sure you have permission to access the disk location and it is not in use.", ex.Message);
            }


            if (_SearchFolder == string.Empty)
            {
                return;
            }


            // A new worker for each search with progress and cancellation support; the completion
            // handler detaches these handlers again.
            bgMediaFileScanWorker = new BackgroundWorker();
            bgMediaFileScanWorker.WorkerReportsProgress = true;
            bgMediaFileScanWorker.WorkerSupportsCancellation = true;
            bgMediaFileScanWorker.DoWork +=
                new DoWorkEventHandler(bgMediaFileScanWorker_DoWork);
            bgMediaFileScanWorker.ProgressChanged +=
                new ProgressChangedEventHandler(bgMediaFileScanWorker_ProgressChanged);
            bgMediaFileScanWorker.RunWorkerCompleted +=
                new RunWorkerCompletedEventHandler(bgMediaFileScanWorker_RunWorkerCompleted);

            // The flag is set and UpdateCommands called before the worker starts, so search,
            // locate and remove are disabled and shutdown is refused while it runs.
            _BGSearchInProgress = true;
            ProgressbarVisible = true;
            ProgressValue = 0;

            StatusMessage = "Gathering file information.";
            ShowStatusMsg = true;
            StopButtonVisible = true;

            UpdateCommands();

            DBUtils.DoEvents();
            bgMediaFileScanWorker.RunWorkerAsync();


        }


        /// <summary>
        /// Walks the path one folder at a time and reports the first one that does not exist. Blank
        /// input returns false with invalidFolder empty.
        /// </summary>
        private bool VerifyDirectory(string path, out string invalidFolder)
        {
            bool pathExists = false;
            invalidFolder = string.Empty;
            if (string.IsNullOrWhiteSpace(path))
            {
                return pathExists;
            }

            //https://stackoverflow.com/questions/4410771/when-does-directory-getaccesscontrol-throw-an-exception

            try
            {
                // Normalize the path for long path handling
                path = Path.GetFullPath(path);

                // Check and ensure each part of the path exists
                string root = Path.GetPathRoot(path);
                // For C:\a\b the root is C:\ and the parts are C:\, a, b, so the loop checks C:\a
                // and then C:\a\b; a bare root yields one empty part, so only the root is checked.
                string[] parts = new[] { root }.Concat(path.Substring(root.Length).Split(new[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar })).ToArray();
                string currentPath = parts[0];

                // A root that is a bare drive letter such as C: gets a separator, so Path.Combine
                // builds C:\a rather than C:a.
                if (currentPath.EndsWith(":") && parts.Length > 1)
                {
                    // Handle drive letters like "C:"
                    currentPath += Path.DirectorySeparatorChar;
                }

                for (int i = 1; i < parts.Length; i++)
                {
                    if (!string.IsNullOrEmpty(parts[i]))
                    {
                        currentPath = Path.Combine(currentPath, parts[i]);
                    }

                    // The first missing prefix stops the walk and is returned in invalidFolder; an
                    // empty part, as after a trailing separator, checks the current prefix again.
                    if (Directory.Exists(currentPath))
                    {
                        pathExists = true;
                        continue;
                    }
                    else
                    {
                        pathExists = false;
                        invalidFolder = currentPath;
                        return pathExists;
                    }


                }
            }
            catch (DirectoryNotFoundException ex)
            {
                LogUtil.LogException(ex);
                pathExists = false;
                Console.WriteLine($"Skipping directory: {path} - {ex.Message}");
            }
            catch (UnauthorizedAccessException ex)
            {
                LogUtil.LogException(ex);
                pathExists = false;
                Console.WriteLine($"Access denied: {path} - {ex.Message}");
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                pathExists = false;
                Console.WriteLine($"Error checking path: {ex.Message}");
            }

            return pathExists;
        }
        /// <summary>
        /// Runs on the worker thread. A failed folder check cancels the run after a warning naming
        /// the first missing folder.
        /// </summary>
        private void bgMediaFileScanWorker_DoWork(object sender, DoWorkEventArgs e)
        {


            _StopSearchFlag = false;

            string invalidDir;
            if (VerifyDirectory(_SearchFolder, out invalidDir) == false)
            {
                _DialogService.ShowWarningMessage("The following path is not valid: " + invalidDir, "Invalid Folders in Search Path");
                e.Cancel = true;
                return;
            }


            // The completion handler reads e.Result as a map from file name to the folders where a
            // file of that name was found; the worker and the event args are handed to the scanner
            // as well.
            e.Result = DuplicateFileScannerSequential.GetExistingFiles(_SearchFolder, IncludeSubFolders, 1, bgMediaFileScanWorker, e);
            // A set stop flag marks the run as cancelled even though a result was produced.
            if (_StopSearchFlag)
            {
                e.Cancel = true;
            }
            
        }
        /// <summary>
        /// Raised through the synchronization context captured by RunWorkerAsync, the UI thread
        /// here, so the bound property can be set directly.
        /// </summary>
        private void bgMediaFileScanWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {

            ProgressValue = (int)e.ProgressPercentage ;

        }


        /// <summary>
        /// Runs once the scan has ended, whether it finished, was cancelled or failed; in all three
        /// cases it hides the progress UI, rebuilds the tree, clears _BGSearchInProgress and
        /// disposes the worker.
        /// </summary>
        private void bgMediaFileScanWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            
            int recordsUpdated = 0;

            this.ProgressValue = 0;
            _ProgressUpdCycle = 0;


            this.StopButtonVisible = false;

            StatusMessage = "Searching for missing files.";
            ShowStatusMsg = true;

            DBUtils.DoEvents();
            string resultMsg;
            // Result is read only in the success branch, since RunWorkerCompletedEventArgs.Result
            // throws when the run was cancelled or failed.
            if (e.Cancelled)
            {
                MessageBox.Show("Scan canceled.");
            }
            else if (e.Error != null)
            {
                LogUtil.LogException(e.Error);
                _DialogService.ShowNonCriticalExceptionMessage("An error occurred while scanning the search folder.", "Make sure you have permission to access the disk location and it is not in use.", e.Error.Message);
            }
            else
            {

                
                Dictionary<string, List<string>> allFileData = (Dictionary<string, List<string>>)e.Result;


                // Every file row is visited, not only the missing ones, so missing thumbnails are
                // also filled in.
                foreach (MediaTreeRecord mediaRec in _mediaItems)
                {
                    if (mediaRec.LocType == EMediaTreeRecType.File)
                    {


                        // The MEDIA record is reread for each file row; its current path is kept
                        // as the old path for the DOCUMENT update.
                        MEDIA mediaData = _DataService.GetDataAccess().GetRecord<MEDIA>(mediaRec.MediaID);

                        string oldFilePath = mediaData.FILEPATH;
                        string newFileName = string.Empty;
                        bool rebuildMData = false;
                        if (mediaRec.Exists == false)
                        {

                            // A missing row is looked up by its file name in the scan result.
                            if (allFileData.ContainsKey(mediaRec.FName))
                            {

                                List<string> namesAndPaths = allFileData[mediaRec.FName];

                                // More than one folder holds that name, so the user picks one in
                                // MediaPathSelectorView.
                                if (namesAndPaths.Count > 1)
                                {

                                    _folders = new ObservableCollection<FolderItem>();

                                    foreach (string path in namesAndPaths)
                                    {
                                        // The shown text drops a leading \\?\ prefix from each
                                        // folder path.
                                        _folders.Add(new FolderItem { Text = (path.StartsWith("\\\\?\\") ? path.Substring(4) : path) });
                                    }

                                    RaisePropertiesChanged("Folders");

                                    MissingFileName = mediaRec.FName;
                                    SelectedFolder = null;

                                    MediaPathSelectorView pathSelector = new MediaPathSelectorView();

                                    pathSelector.Owner = Application.Current.MainWindow;
                                    // The dialog gets this view model as DataContext, the same
                                    // object whose Folders, MissingFileName and SelectedFolder
                                    // were just set.
                                    pathSelector.DataContext = this;
                                    Mouse.OverrideCursor = null;
                                    bool? dialogResult = pathSelector.ShowDialog();
                                    // OK with a folder picked builds the new full path; OK with no
                                    // folder picked leaves this row unchanged apart from a missing
                                    // thumbnail.
                                    if (dialogResult == true)
                                    {

                                        if (SelectedFolder != null)
                                        {
                                            newFileName = Path.Combine(SelectedFolder.Text, mediaRec.FName);
                                        }
                                    }
                                    else
                                    {
                                        //cancel the search
                                        pathSelector.Owner = null;
                                        pathSelector.Close();
                                        pathSelector = null;

                                        
                                        // Cancelling the dialog leaves the loop, so later rows are
                                        // not examined, but the tree is still rebuilt and the
                                        // result reported.
                                        break;
                                    }

                                    Mouse.OverrideCursor = Cursors.Wait;

                                    pathSelector.Owner = null;
                                    pathSelector.Close();
                                    pathSelector = null;

                                }
                                else if (namesAndPaths.Count == 1)
                                {

                                    // A single match is used without asking.
                                    newFileName = Path.Combine(namesAndPaths[0], mediaRec.FName);
                                }

                                if (!string.IsNullOrEmpty(newFileName))
                                {
                                    // Long-path prefixes are removed before saving:
                                    // \\?\UNC\server\share\a.jpg becomes \\server\share\a.jpg and
                                    // \\?\C:\x\a.jpg becomes C:\x\a.jpg.
                                    if (newFileName.StartsWith("\\\\?\\UNC\\"))
                                    {
                                        newFileName = "\\\\" + newFileName.Substring(8);
                                    }
                                    else if (newFileName.StartsWith("\\\\?\\"))
                                    {
                                        newFileName = newFileName.Substring(4);
                                    }
                                    
                                    // The row is marked present in memory; the rebuild at the end
                                    // recomputes the tree from the database anyway.
                                    mediaRec.Exists = true;
                                    mediaData.FILEPATH = newFileName; 
                                    rebuildMData = true;
                                }
                            }
                        }

                        //create thumbnails for anything missing

                        if (mediaData.THUMBNAIL == null || mediaData.THUMBNAIL.Length == 0 ||  rebuildMData == true)
                        {

                            double th;
                            double tw;
                            bool corrupt;

                            mediaData.THUMBNAIL = _MediaService.CreateThumbnailBytes(mediaData.FILEPATH, (EMediaType)mediaData.MEDIATYPE, out th, out tw, out corrupt);
                            mediaData.THUMBHEIGHT = (int)th;
                            mediaData.THUMBWIDTH = (int)tw;

                            rebuildMData = true;

                        }



                        if (rebuildMData)
                        {

                            // DOCUMENT paths are changed only when this row was actually
                            // relocated.
                            _DataService.GetDataAccess().UpdateRecord<MEDIA>(mediaData);

                            if (!string.IsNullOrEmpty(newFileName))
                            {
                                UpdateDocumentMediaPath(oldFilePath, newFileName);
                            }
                            // Counts every saved record, including rows saved only for a new
                            // thumbnail.
                            recordsUpdated++;
                        }


                        this._ProgressUpdCycle++;
                        // Every 50 file rows the bar shows records updated over all tree rows, so
                        // 10 updated of 200 rows shows 5.
                        if (_ProgressUpdCycle >= 50)
                        {
                            ProgressValue = (int)(((float)recordsUpdated / (float)MediaItems.Count) * 100);
                            DBUtils.DoEvents();
                            _ProgressUpdCycle = 0;
                        }

                    }
                }
            }

            ProgressbarVisible = false;

            ShowStatusMsg = false;
            StatusMessage = string.Empty;

            // Rebuilt with expansion, selection and the previous scroll position restored.
            RebuildMediaTree(true);


            // Cleared only after the writes and the rebuild, then the commands are refreshed.
            _BGSearchInProgress = false;


            UpdateCommands();


            Mouse.OverrideCursor = null;

            // The wording follows the count: 0 missing media files were found., 1 missing media
            // file was found and updated., or n missing media files were found and updated.
            if(recordsUpdated == 0)
            {
                resultMsg = $"{recordsUpdated} missing media files were found.";
            }
            else if (recordsUpdated == 1)
            {
                resultMsg = $"{recordsUpdated} missing media file was found and updated.";
            }
            else
            {
                resultMsg = $"{recordsUpdated} missing media files were found and updated.";
            }

            if (_logs.Warnings.Count > 0 || _logs.Errors.Count > 0)
            {
                this._DialogService.ShowLogList(_logs.Warnings, _logs.Errors);
            }

            // Handlers are detached and the worker disposed; the next search creates a new one.
            bgMediaFileScanWorker.DoWork -= new DoWorkEventHandler(bgMediaFileScanWorker_DoWork);
            bgMediaFileScanWorker.ProgressChanged -= new ProgressChangedEventHandler(bgMediaFileScanWorker_ProgressChanged);
            bgMediaFileScanWorker.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(bgMediaFileScanWorker_RunWorkerCompleted);
            bgMediaFileScanWorker.Dispose();

            this._DialogService.ShowInfoMessage(resultMsg, "Search Results");

        }





        ///////////////////////////////////////////////////////////////////// Media Info Methods /////////////////////////////////////////////////////////

        #region Media Info Methods
        private void DisplayMediaInfo(long mediaID)
        {
            // A MediaID of zero or below cannot be shown and gives a warning.
            if (mediaID <= 0)
            {
                _DialogService.ShowWarningMessage("Media item could not be identified.  Media ID missing.", "Media Info Request Failed");
                return;
            }
            else
            {

                // BuildMedia returns true whenever it does not throw; the dialog is modal and is
                // closed once ShowDialog returns.
                if (BuildMedia(mediaID))
                {

                    MediaInfoView tView = new MediaInfoView();
                    tView.Owner = Application.Current.MainWindow;

                    tView.ShowDialog();
                    tView.Close();
                }
                ;

            }
        }



        /// <summary>
        /// Fills the dialog fields for one MEDIA record and rebuilds MediaInfoSource from four link
        /// queries: document media, document links, source links and repository links.
        /// </summary>
        private bool BuildMedia(long mediaID)
        {

            MEDIA media = _DataService.GetDataAccess().GetRecord<MEDIA>(mediaID);

            FilePath = media.FILEPATH;
            FilingRef = media.FILINGREF;
            FileError = string.Empty;

            // A blank path is reported in FileError, and the file fields below then read
            // Unavailable.
            if (string.IsNullOrEmpty(FilePath))
            {
                FileError = "Media file has blank filepath.";
            }

            // For an existing file the preview is loaded, both dates are shown as day, short month
            // name and four-digit year in the current culture, and the length as raw bytes, such
            // as 2048 bytes.
            if (!string.IsNullOrEmpty(FilePath) && File.Exists(FilePath))
            {
                CultureInfo ci = CultureInfo.CurrentCulture;
                FileInfo myFileInfo = new FileInfo(FilePath);

                SetImageSource(FilePath, (EMediaType)media.MEDIATYPE);

                DateTime fdt = myFileInfo.CreationTime;
                FileCreation = fdt.ToString("d MMM yyyy", ci);
                fdt = myFileInfo.LastWriteTime;
                FileModified = fdt.ToString("d MMM yyyy", ci);
                long fLength = myFileInfo.Length;
                FileSize = fLength.ToString() + " bytes";
            }
            else
            {
                ImageSource = null;
                FileCreation = "Unavailable";
                FileModified = "Unavailable";
                FileSize = "Unavailable";
            }

            // A new collection each call, so rows from a previously shown record do not remain.
            MediaInfoSource = new ObservableCollection<MediaInfoModel>();

            IEnumerable<dynamic> mediaLinksRecords = _DataService.GetDataAccess().GetDocumentMedia(mediaID);
            if (mediaLinksRecords != null)
            {
                foreach (dynamic record in mediaLinksRecords)
                {

                    // Both options are read again for each record.
                    bool cap = _ConfigService.GetOptions().ShowMonthAllCaps;
                    EDateNameFormat format = _ConfigService.GetOptions().MonthNameFormat;


                    // A null month becomes 0 and a null day or year an empty string before
                    // FormatSingleDate builds the English date text.
                    int qmonth = (int)(record.MONTH ?? 0);
                    string qday = (record.DAY ?? "").ToString();
                    string qyear = (record.YEAR ?? "").ToString();

                    string qdate = ClzDateResources.FormatSingleDate(qmonth, EDateLanguage.dlEnglish, format, cap, qday, qyear);

                    string qevent = (record.EVENTTYPENAME ?? "").ToString();
                    string qsubj = (record.SUBJECT ?? "").ToString();
                    string qdesc = (record.DESCRIPTION ?? "").ToString();



                    // An event of type Constants.NONE_EVENTTYPE is shown with an empty event name.
                    if (record.EVENTTYPECODE != null && (long)record.EVENTTYPECODE == Constants.NONE_EVENTTYPE)
                    {
                        qevent = "";
                    }

                    long qdocId = (long)(record.DOCUMENTID ?? 0);
                    string qfileId = (record.USERFILEID ?? "").ToString();
                    string qtitle = (record.TITLE ?? "").ToString();

                    // Each document media row becomes a root row with four detail rows: event,
                    // date, subject and description.
                    MediaInfoModel mInfo = new MediaInfoModel { MClass = EMediaInfoClass.Root, FieldName = $"Info Rec ID: {qdocId} ({qfileId})", FieldData = $"Media Type: {qtitle}" };
                    MediaInfoSource.Add(mInfo);
                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Event", FieldData = qevent });
                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Date", FieldData = qdate });
                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Subject", FieldData = qsubj });
                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Description", FieldData = qdesc });


                }
            }

            string qFileLocType;

            IEnumerable<dynamic> mediaDocLinkRecords = _DataService.GetDataAccess().GetMediaDocLinks(mediaID);

            if (mediaDocLinkRecords != null)
            {
                foreach (dynamic record in mediaDocLinkRecords)
                {
                    long qid = (long)(record.DOCUMENTID ?? 0);
                    string qfileId = (record.USERFILEID ?? "").ToString();

                    string fyear = (record.YEAR ?? "").ToString();
                    string qDocLabelName = (record.SHORTLABEL ?? "").ToString();
                    // Document links get a root row with location and description details.
                    qFileLocType = $"Info Rec ID: {qid} ({qfileId})";
                    string docLabel = $"Document Type: {fyear} {qDocLabelName}";



                    MediaInfoModel mInfo = new MediaInfoModel { MClass = EMediaInfoClass.Root, FieldName = $"{qFileLocType}", FieldData = $"{docLabel}" };
                    MediaInfoSource.Add(mInfo);

                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Location", FieldData = (record.PLACESUMMARY ?? "").ToString() });
                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Description", FieldData = (record.DESCRIPTION ?? "").ToString() });

                }
            }

            IEnumerable<dynamic> mediaSrcLinks = _DataService.GetDataAccess().GetMediaSrcLinks(mediaID);
            if (mediaSrcLinks != null)
            {
                foreach (dynamic record in mediaSrcLinks)
                {
                    long qsrcId = (long)(record.SOURCEID ?? 0);
                    string qtemplate = (record.SOURCETEMPLATENAME ?? "").ToString();
                    qFileLocType = $"Source ID: {qsrcId} ({qtemplate})";
                    string qlabel = (record.SOURCELABEL ?? "").ToString();
                    string qsrcTitle = (record.SOURCETITLE ?? "").ToString();
                    // The source label is shown when present, otherwise the source title.
                    MediaInfoModel mInfo = new MediaInfoModel { MClass = EMediaInfoClass.Root, FieldName = $"{qFileLocType}", FieldData = !string.IsNullOrEmpty(qlabel) ? qlabel : qsrcTitle };
                    MediaInfoSource.Add(mInfo);
                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Title", FieldData = qsrcTitle });

                    mInfo.Details.Add(new MediaInfoModel { MClass = EMediaInfoClass.Detail, FieldName = "Author", FieldData = (record.Author ?? "").ToString() });

                }

            }

            IEnumerable<dynamic> mediaReposLinkRecords = _DataService.GetDataAccess().GetMediaReposLinks(mediaID);
            if (mediaReposLinkRecords != null)
            {
                foreach (dynamic record in mediaReposLinkRecords)
                {
                    // Repository links get a root row with the repository name and no details.
                    MediaInfoModel mInfo = new MediaInfoModel { MClass = EMediaInfoClass.Root, FieldName = "Repository", FieldData = (record.REPOSITORYNAME ?? "").ToString() };
                    MediaInfoSource.Add(mInfo);
                }

            }


            return true;
        }


        /// <summary>
        /// Loads the preview at a target height of 200 and scales it uniformly, unless the frame is
        /// smaller than 200 in both width and height: 120 by 80 is shown at its own size with
        /// Stretch.None, while 300 by 150 keeps Uniform.
        /// </summary>
        public void SetImageSource(string FilePath, EMediaType mediaType)
        {

            int desiredHeight = 200;


            try
            {

                bool corrupt = false;

                // Cleared first, so a failure or a corrupt file leaves no earlier preview on
                // screen.
                ImageSource = null;
                ImageStretch = Stretch.Uniform;

                BitmapFrame bFrame = _MediaService.GetBitmapFrame(FilePath, mediaType, desiredHeight, ref corrupt);
                if (bFrame != null)
                {
                    if (bFrame.PixelWidth < desiredHeight && bFrame.PixelHeight < desiredHeight)
                    {
                        ImageStretch = Stretch.None;
                    }
                }

                // A frame flagged as corrupt is not shown.
                if (!corrupt)
                {
                    ImageSource = bFrame;
                }


            }
            catch (Exception ex)
            {
                // Errors are logged and reported without stopping BuildMedia, so the dialog can
                // still open without a preview.
                LogUtil.Log($"Media Info View: Cannot complete the Image for: ", FilePath, priority: ELogPriority.Error);
                LogUtil.LogException(ex);
                _DialogService.ShowNonCriticalExceptionMessage(string.Format("Cannot complete the image for: {0}", FilePath), "Check to see if the media file is corrupted outside of Fenvalix. It is safe to proceed.", ex.Message);
            }

        }
        #endregion

    }
}
