/*
 * A view model for a file browser panel that lists folders and media files, drives a breadcrumb
 * path bar and keeps back, forward and up navigation. Setting Path is the central step: it
 * normalizes the text, records the previous folder in the history, and calls OpenFolder to refill
 * FolderContentSource. Files under folders known to the database get a media ID, which feeds
 * tooltips and attaching media to an open editor. Grid column settings are loaded once from the
 * database or built as defaults, and SaveColumns writes them back. The panel answers shutdown
 * checks through the messenger, and Cleanup must run at the end to store the last folder and
 * unregister.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Controls;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.XtraGrid;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
#pragma warning disable CA1416
namespace Fenvalix.MainApp
{
    /// <summary>
    /// Also serves as the child selector for the breadcrumb tree, through the explicit
    /// SelectChildren implementation.
    /// </summary>
    public class MediaExplorerViewModel : FenvalixPanelViewModel, IChildSelector
    {
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IMediaService _MediaService;
        /// <summary>
        /// Text lines for the row tooltip, filled by UpdateToolTipData.
        /// </summary>
        private List<string> _toolTipText = new List<string>();
        /// <summary>
        /// Folders that hold media known to the database. GetFenvalixMediaID matches file paths
        /// against these prefixes, and the list is reloaded on each refresh.
        /// </summary>
        private List<string> _existingMediaFilePaths = new List<string>();
        /// <summary>
        /// Set to false only while an attach message is being sent. ShutdownActionMessageMonitor
        /// reports the inverse, so a shutdown check made during an attach sees the panel as busy.
        /// </summary>
        public bool CanClose { get; set; } = true;
        /// <summary>
        /// Holds the earlier paths. The Path setter pushes the path it replaces here, and Back pops
        /// from this stack.
        /// </summary>
        private Stack<string> ForwardStack = new Stack<string>();
        /// <summary>
        /// Holds the paths that Back left. Forward pops from this stack, and a fresh OpenFolder
        /// clears it.
        /// </summary>
        private Stack<string> BackStack = new Stack<string>();
        /// <summary>
        /// Last folder shown. Cleanup stores it as the system value that the constructor reads back
        /// on the next start.
        /// </summary>
        private string _initialFilePath;
        private EClzScreenTypes _ScreenTabTypes;
        /// <summary>
        /// Null when no editor context is set. IsEditorLive and CurrentEditContext both read this
        /// field.
        /// </summary>
        private int? _editorContext;

        public MediaExplorerViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
            this.CustomDisplayTextCommand = new DelegateCommand<BreadcrumbCustomDisplayTextEventArgs>(CustomDisplayText, CanDisplayText);
            this.CustomImageCommand = new DelegateCommand<BreadcrumbCustomImageEventArgs>(CustomImage, CanCustomImage);
            this.QueryPathCommand = new DelegateCommand<BreadcrumbQueryPathEventArgs>(QueryPath, CanQueryPath);
            // Shutdown confirmation requests arrive as callbacks under this token, and
            // ShutdownActionMessageMonitor answers them.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, this.ShutdownActionMessageMonitor);
            Messenger.Default.Register<EditorStatusMessage>(this, this.UpdateCommandStatus);
            this.BackCommand = new DelegateCommand(Back, CanBack);
            this.ForwardCommand = new DelegateCommand(Forward, CanForward);
            this.UpCommand = new DelegateCommand(Up, CanUp);
            this.OpenCommand = new DelegateCommand(Open, CanOpen);
            // Root is the pseudo-folder name that OpenFolder fills from FileSystemSource instead
            // of from the disk.
            this.Root = "Home";
            this.FolderContentSource = new ObservableCollectionCore<FileSystemItemModelBase>();
            this.RefreshFileSystemCommand = new DelegateCommand(this.ExecutesRefreshCommand, this.CanExecRefreshCmd);
            this.AddCheckedMediaCommand = new DelegateCommand(this.ExecutesAddCkdMediaCommand, this.CanExecAddCkdMediaCmd);
            this.DisplayFileCommand = new DelegateCommand(this.ExecutesDisplayFileCommand, this.CanExecDisplayFileCmd);

            // Start folder fallback order: the stored last path, then the media path, then Root. A
            // value of "\" or an empty value counts as missing at both stages. The final check
            // also sends a folder that no longer exists to Root.
            _initialFilePath = _DataService.GetDataAccess().GetSystemValue("LastMediaExplorerPath");
            if (String.IsNullOrEmpty(_initialFilePath) || _initialFilePath == "\\")
                _initialFilePath = _DataService.GetDataAccess().GetMediaPath();
            if (string.IsNullOrEmpty(_initialFilePath) || _initialFilePath == "\\" || !Directory.Exists(_initialFilePath))
                _initialFilePath = this.Root;

            // Runs before Path is assigned, so FileSystemSource already exists when OpenFolder
            // lists Root. At this point Path is still null, so the refresh leaves _initialFilePath
            // alone.
            ExecutesRefreshCommand();                   // Load the file system data.
            // Both folder items are null here, so the SelectedFolderItem setter cannot navigate on
            // its own before Path is set below.
            SelectedFolderItem = null;
            CurrentFolderItem = null;
            // Goes through the Path setter, which opens the folder and fills the grid.
            Path = _initialFilePath;
        }

        #region AppColumnOptions

        // Handlers for column visibility. These adjust the actual column visible state, then call to reset the columns.
        public bool ShowCustomToolTip => true;
        /// <summary>
        /// Each setter raises its change notification so the bound tooltip view refreshes.
        /// </summary>
        public List<string> ToolTipText { get => _toolTipText; set { _toolTipText = value; RaisePropertyChanged("ToolTipText"); } }
        public byte[] ToolTipImage { get => _toolTipimage; set { _toolTipimage = value; RaisePropertyChanged("ToolTipImage"); } }
        public FileSystemItemModelBase SelectedItem { get => _selectedItem; set { _selectedItem = value; RaisePropertyChanged("SelectedItem"); } }
        /// <summary>
        /// Created on first read, so bindings and the command checks never see null from the
        /// getter. The command checks read the field directly, so there null still means no
        /// selection.
        /// </summary>
        public ObservableCollection<Object> SelectedItems
        {
            get
            {
                if (_selectedItems == null)
                    _selectedItems = new ObservableCollection<Object>();
                return _selectedItems;
            }
            set { _selectedItems = value; RaisePropertyChanged("SelectedItems"); }
        }
        public FileSystemItemModelBase CurrentItem
        {
            get => _currentItem;

            set
            {
                _currentItem = value;

                // Opening a folder row navigates into it. File rows only become the current item.
                if (_currentItem != null && _currentItem.ItemType != EItemType.File)
                    Path = _currentItem.FullName;

                RaisePropertyChanged("CurrentItem");
            }
        }
        public ObservableCollection<MainGridColumnSettings> GridColumnSettings { get => _GridColSettings; set { _GridColSettings = value; RaisePropertyChanged("GridColumnSettings"); } }
        public List<GridSortSettings> GridSortSettings { get => _GridSortSettings; set { _GridSortSettings = value; RaisePropertyChanged("GridSortSettings"); } }
        /// <summary>
        /// Each Show property reads and toggles Visible on the matching column setting. It then
        /// rebuilds the grid columns and sends a refresh-only DisplayMediaUseViewMessage to other
        /// listeners.
        /// </summary>
        public bool ShowSize
        {
            get => FindGridSetting("Size").Visible;
            set { FindGridSetting("Size").Visible = value; RaisePropertyChanged("ShowSize"); RaisePropertyChanged("GridColumnSettings"); ResetGridColumns(); Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { ForceRefreshOnly = true }); }
        }
        public bool ShowType
        {
            get => FindGridSetting("FileType").Visible;
            set { FindGridSetting("FileType").Visible = value; RaisePropertyChanged("ShowType"); RaisePropertyChanged("GridColumnSettings"); ResetGridColumns(); Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { ForceRefreshOnly = true }); }
        }
        public bool ShowModified
        {
            get => FindGridSetting("LastWriteDateStr").Visible;
            set { FindGridSetting("LastWriteDateStr").Visible = value; RaisePropertyChanged("ShowModified"); RaisePropertyChanged("GridColumnSettings"); ResetGridColumns(); Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { ForceRefreshOnly = true }); }
        }
        public bool ShowCreated
        {
            get => FindGridSetting("CreationDateStr").Visible;
            set { FindGridSetting("CreationDateStr").Visible = value; RaisePropertyChanged("ShowCreated"); RaisePropertyChanged("GridColumnSettings"); ResetGridColumns(); Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { ForceRefreshOnly = true }); }
        }
        public bool ShowAccessed
        {
            get => FindGridSetting("LastAccessDateStr").Visible;
            set { FindGridSetting("LastAccessDateStr").Visible = value; RaisePropertyChanged("ShowAccessed"); RaisePropertyChanged("GridColumnSettings"); ResetGridColumns(); Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { ForceRefreshOnly = true }); }
        }

        public MainGridColumnSettings FindGridSetting(string fieldName)
        {
            // Finds the position of the first setting whose FieldName matches. An unknown name
            // yields -1, and the indexer then throws.
            int index = _GridColSettings.Select((item, idx) => new { item, idx }).FirstOrDefault(x => x.item.FieldName == fieldName)?.idx ?? -1;
            return _GridColSettings[index];
        }

        // This little twist forces the setting to refresh which recalculates the grid columns
        public void ResetGridColumns()
        {
            // Setting the property to null and then back to the same collection raises two change
            // notifications. That makes the bound grid rebuild its columns even though the
            // instance is unchanged.
            var SaveCollection = _GridColSettings;
            GridColumnSettings = null;
            GridColumnSettings = SaveCollection;
        }
        #endregion

        public bool IsEditorLive()          // Is it safe to do attribute updates in the media explorer
        {
            // True whenever any editor context value has been assigned.
            return _editorContext != null;
        }

        public EEditorContext CurrentEditContext()
        {
            // An unset context maps to ECTX_NONE. Any other stored integer is cast to the enum
            // directly.
            return _editorContext == null ? EEditorContext.ECTX_NONE : (EEditorContext)_editorContext;
        }


        public string GetInitialFilePath() { return _initialFilePath; }

        private bool CanExecAddCkdMediaCmd()
        {
            // Only runs the check when there is a selection. The answer then depends on whether a
            // handler of the editor-active request reports true.
            if (_selectedItems == null || _selectedItems.Count == 0)                                    //  No selected items
                return false;

            // Send delivers the callback to the handlers before it returns. If no handler answers,
            // EditorOpen stays false and the command is disabled.
            bool EditorOpen = false;
            Messenger.Default.Send<Action<bool>>((result) => { EditorOpen = result; }, "EDITOR ACTIVE CHECK");
            return EditorOpen;
        }

        private void ExecutesAddCkdMediaCommand()
        {
            AttachMediaMessage attachMsg = new AttachMediaMessage()
            {
                MediaFilePaths = new List<FileSystemItemModelBase>()
            };

            // Every selected grid row is passed on as a file system item, folders included.
            foreach (Object row in _selectedItems)
                attachMsg.MediaFilePaths.Add((FileSystemItemModelBase)row);

            // The attach message is only sent if a handler confirms an active editor. CanClose is
            // held false for the duration of the send and restored afterwards.
            Messenger.Default.Send<Action<bool>>((result) =>
            {
                if (result)
                {
                    CanClose = false;
                    Messenger.Default.Send<AttachMediaMessage>(attachMsg);
                }
            },
            "EDITOR ACTIVE CHECK");
            CanClose = true;
        }
        public DelegateCommand<BreadcrumbCustomDisplayTextEventArgs> CustomDisplayTextCommand { get; set; }
        public DelegateCommand<BreadcrumbCustomImageEventArgs> CustomImageCommand { get; set; }
        public DelegateCommand<BreadcrumbQueryPathEventArgs> QueryPathCommand { get; set; }
        public DelegateCommand BackCommand { get; set; }
        public DelegateCommand ForwardCommand { get; set; }
        public DelegateCommand UpCommand { get; set; }
        public DelegateCommand OpenCommand { get; set; }
        public DelegateCommand RefreshFileSystemCommand { get; set; }
        public DelegateCommand AddCheckedMediaCommand { get; set; }
        public DelegateCommand DisplayFileCommand { get; set; }
        /// <summary>
        /// Plain stores with no change notification. Setting these does not refresh bindings or
        /// command states.
        /// </summary>
        public EClzScreenTypes ActiveTabType { get => _ScreenTabTypes; set { _ScreenTabTypes = value; } }
        public int? EditorContext { get => _editorContext; set { _editorContext = value; } }
        public string Root { get; private set; }
        public string Path
        {
            get => _path;
            set
            {
                // A null value is ignored. Any other value is first given a trailing backslash
                // unless it is Root, so "C:\Media" becomes "C:\Media\".
                if (value == null)
                    return;

                if (value != Root && !value.EndsWith(@"\"))
                {
                    value += @"\";
                }

                // For a folder that does not exist, _path is left unchanged. The notification
                // still fires, so the bound path bar re-reads the old value.
                if (value != Root && !Directory.Exists(value))
                {
                    RaisePathChanged();
                    return;
                }

                // The previous path goes onto the history stack, so Back can return to it. The
                // first assignment has no previous path to push.
                if (_path != null)
                {
                    ForwardStack.Push(_path);
                }

                _path = value;

                // The wait cursor is shown only while the folder is being listed.
                Mouse.OverrideCursor = Cursors.Wait;
                this.OpenFolder(value);
                Mouse.OverrideCursor = null;

                RaisePathChanged();
            }
        }
        private bool CanExecRefreshCmd()
        {
            return true;
        }

        private void ExecutesRefreshCommand()
        {
            try
            {
                // Keeps the current folder as the initial path, so Cleanup saves it.
                if (!string.IsNullOrEmpty(this.Path))
                    InitialFilePath = this.Path;

                CurrentItem = null;
                SelectedItem = null;
                this.SelectedItems.Clear();

                // Column settings are built only when none are loaded yet, so a refresh keeps any
                // column changes made in this session.
                if (_GridColSettings == null || _GridColSettings.Count == 0)
                {
                    MainGridSettings setupResults = SetupExplorerColumns();
                    // A null result from deserializing leaves empty column and sort lists rather
                    // than null ones.
                    if (setupResults == null)
                    {
                        _GridColSettings = new ObservableCollection<MainGridColumnSettings>();
                        _GridSortSettings = new List<GridSortSettings>();
                    }
                    else
                    {
                        _GridColSettings = new ObservableCollection<MainGridColumnSettings>(setupResults.Columns);
                        _GridSortSettings = setupResults.SortDescriptions;
                        if (_GridSortSettings == null)
                            _GridSortSettings = new List<GridSortSettings>();
                    }
                }


                // An existing source is cleared and reloaded in place. Otherwise a new FileSystem
                // is created with this view model.
                if (this.FileSystemSource != null)
                {
                    this.FileSystemSource.ClearFileSysData();
                    DBUtils.DoEvents();
                    this.FileSystemSource.ReloadFileSysData();
                }
                else
                    this.FileSystemSource = new FileSystem(this);

                    // I've built a list of the folders that contain ROOT media paths. Use this when opening a folder so I don't open Media Explorer for other media
                    // elsewhere on the disk.
                    if (_DataService.FenvalixDBReady())
                    _existingMediaFilePaths = _DataService.GetDataAccess().GetUniqueMediaFolders();
                else
                    _existingMediaFilePaths.Clear();

                RaisePropertiesChanged("FileSystemSource");
                // Re-evaluates the two command states now that the selection has been cleared.
                UpdateCommandStatus(null);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowNonCriticalExceptionMessage("An error occurred while gather the file system data.", "Contact Fenvalix support.", ex.Message, true);
            }
        }

        private void ExecutesDisplayFileCommand()
        {
            // Uses SelectedItem, which CanExecDisplayFileCmd has checked to be a single file.
            this.DisplayMediaItem(this.SelectedItem.FullName);
        }

        private bool CanExecDisplayFileCmd()
        {
            // Enabled only for exactly one selected row that is a file. SelectedItem is read only
            // after the count check passes.
            return this.SelectedItems != null && this.SelectedItems.Count == 1 && this.SelectedItem.IsFile;
        }

        public void DisplayUserMessage(string message, string title)
        {
            _DialogService.ShowWarningMessage(message, title);
        }

        public void DisplayMediaItem(string filePath)
        {
            // The media type is worked out from the path and then passed to the display call.
            EMediaType mediaType = _MediaService.DetermineMediaType(filePath);
            _MediaService.DisplayFile(filePath, mediaType);
        }

        public long? GetFenvalixMediaID(string filePath)
        {
            // A database lookup happens only for files whose path starts with one of the known
            // media folders. For example, with "D:\Media\" listed, "D:\Media\a.jpg" is looked up,
            // while "C:\Temp\a.jpg" returns null without a query.
            foreach (string medPath in _existingMediaFilePaths)
            {
                if (filePath.StartsWith(medPath))
                    return _DataService.GetDataAccess().GetMediaIDByPath(filePath);
            }
            return null;
        }

        // When the media explorer is called from affidavit editing, we know there is a configuration setting that contains the printable columns.
        // However, when calling from the browse button on Directors, we may not have the same settings (as the settings are against the affidavits
        // grid on the Affidavits form (not the grid on the directors form) so we need to handle that if the settings aren't found.
        // No deeply saved settings so lets dynamically build up a minimal set of functionality.
        private MainGridSettings SetupExplorerColumns()
        {
            // A stored column set for the explorer group takes priority. The hard-coded columns
            // below are used only when none is found.
            CUSTOMCOLUMNSET mgSet = _DataService.GetDataAccess().GetColumnSetByCode(Constants.MEDIA_EXPLR_GROUP);
            MainGridSettings results;
            if (mgSet == null)
            {
                List<MainGridColumnSettings> columns = new List<MainGridColumnSettings>();
                List<GridSortSettings> sorts = new List<GridSortSettings>();
                results = new MainGridSettings() { Columns = columns, SortDescriptions = sorts };

                // Seven default columns. Created and Accessed start hidden with PositionIndex -1,
                // while the visible ones take positions 0 to 4. All of them use custom sorting
                // through the comparer type given.
                columns.Add(new MainGridColumnSettings() { HeaderText = string.Empty, FieldName = "ItemType", Width = 32, TextAlignment = System.Windows.TextAlignment.Center, SortComparerType = (int)ESortComparerType.FileSysItemType, Visible = true, CtrlType = EInfoControlType.Image, AllowEditing = false, AllowSorting = true, ColumnID = (int)0, PositionIndex = (int)0, SortMode = ColumnSortMode.Custom });
                columns.Add(new MainGridColumnSettings() { HeaderText = "Name", FieldName = "Name", Width = 250, TextAlignment = System.Windows.TextAlignment.Left, SortComparerType = (int)ESortComparerType.FileSysItemType, Visible = true, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, ColumnID = (int)1, PositionIndex = (int)1, SortMode = ColumnSortMode.Custom, DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left});
                columns.Add(new MainGridColumnSettings() { HeaderText = "Size", FieldName = "Size", Width = 80,  TextAlignment = System.Windows.TextAlignment.Right, SortComparerType = (int)ESortComparerType.FileSysSize, Visible = true, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, ColumnID = (int)2, PositionIndex = (int)2, SortMode = ColumnSortMode.Custom, DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right});
                columns.Add(new MainGridColumnSettings() { HeaderText = "Type", FieldName = "FileType", Width = 80,  TextAlignment = System.Windows.TextAlignment.Center, SortComparerType = (int)ESortComparerType.FileSysFileType, Visible = true, CtrlType = EInfoControlType.Editbox, AllowEditing = false, AllowSorting = true, ColumnID = (int)3, PositionIndex = (int)3, SortMode = ColumnSortMode.Custom, DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center });
                columns.Add(new MainGridColumnSettings() { HeaderText = "Created", FieldName = "CreationDateStr", Width = 100, TextAlignment = System.Windows.TextAlignment.Left, SortComparerType = (int)ESortComparerType.DateTime, Visible = false, CtrlType = EInfoControlType.DateEditor, AllowEditing = false, AllowSorting = true, ColumnID = (int)4, PositionIndex = -1, SortMode = ColumnSortMode.Custom, DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left });
                columns.Add(new MainGridColumnSettings() { HeaderText = "Modified", FieldName = "LastWriteDateStr", Width = 100, TextAlignment = System.Windows.TextAlignment.Left, SortComparerType = (int)ESortComparerType.DateTime, Visible = true, CtrlType = EInfoControlType.DateEditor, AllowEditing = false, AllowSorting = true, ColumnID = (int)5, PositionIndex = (int)4, SortMode = ColumnSortMode.Custom, DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left });
                columns.Add(new MainGridColumnSettings() { HeaderText = "Accessed", FieldName = "LastAccessDateStr", Width = 100, TextAlignment = System.Windows.TextAlignment.Left, SortComparerType = (int)ESortComparerType.DateTime, Visible = false, CtrlType = EInfoControlType.DateEditor, AllowEditing = false, AllowSorting = true, ColumnID = (int)6, PositionIndex = -1, SortMode = ColumnSortMode.Custom, DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left });
            }
            else
            {
                // The stored XML or text in GRIDCOLUMNS is turned back into the same
                // MainGridSettings shape that SaveColumns writes.
                results = Serializer.Deserialize<MainGridSettings>(mgSet.GRIDCOLUMNS) as MainGridSettings;
            }
            return results;
        }

        public void SaveColumns()
        {
            try
            {
                // Current columns and sort settings are stored under the same group code that
                // SetupExplorerColumns reads, so the next load uses them.
                var settingsToStore = new MainGridSettings()
                {
                    Columns = _GridColSettings.ToList(),
                    SortDescriptions = this._GridSortSettings
                };

                string mfSettings = Serializer.Serialize(settingsToStore);
                SQLiteDataAccess SQLDB = _DataService.GetDataAccess();
                // Nothing is saved when no data access object is returned. Errors are logged and
                // shown instead of being thrown.
                if (SQLDB != null)
                    SQLDB.UpdateCustomColumnSettings(mfSettings, "", Constants.MEDIA_EXPLR_GROUP);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occurred while saving the grid column configuration.", "Contact Fenvalix support.", ex, true);
            }
        }

        public void UpdateSortSettings(List<GridSortSettings> sortSettings)
        {
            // Only keeps the new sorts in memory. They are persisted on the next SaveColumns call.
            this._GridSortSettings = sortSettings;
        }

        private void ExtractGridColumnDetails()
        {

        }

        public string InitialFilePath
        {
            get => _initialFilePath;
            set
            {
                _initialFilePath = value;
                RaisePropertyChanged("InitialFilePath");
            }
        }

        private FileSystem _fileSystemSource;
        public FileSystem FileSystemSource
        {
            get => _fileSystemSource;
            set
            {
                _fileSystemSource = value;
                RaisePropertyChanged("FileSystemSource");
            }
        }

        private byte[] _toolTipimage;
        private FileSystemItemModelBase _selectedItem;
        private ObservableCollection<Object> _selectedItems;
        private FileSystemItemModelBase _LastFilePath;

        private ObservableCollection<MainGridColumnSettings> _GridColSettings;
        private List<GridSortSettings> _GridSortSettings;

        private string _path;

        private FileSystemItemModelBase _selectedFolderItem;
        private FileSystemItemModelBase _currentFolderItem;


        public FileSystemItemModelBase SelectedFolderItem
        {
            get => _selectedFolderItem;
            set
            {
                _selectedFolderItem = value;
                // Navigation happens only once a current folder item exists, so the null
                // assignments in the constructor do not change the folder.
                if (_selectedFolderItem != null && _currentFolderItem != null)
                {
                    this.Path = _selectedFolderItem.FullName;
                }
                RaisePropertyChanged(nameof(SelectedFolderItem));
            }
        }

        public FileSystemItemModelBase CurrentFolderItem
        {
            get => _currentFolderItem;
            set
            {
                _currentFolderItem = value;
                RaisePropertyChanged(nameof(CurrentFolderItem));
            }
        }

        public bool IsLoading { get; set; }
        public string SearchText { get; set; }
        
        private ObservableCollection<FileSystemItemModelBase> _folderContentSource;
        private FileSystemItemModelBase _currentItem;

        public ObservableCollection<FileSystemItemModelBase> FolderContentSource
        {
            get => _folderContentSource;
            set
            {
                _folderContentSource = value;
                RaisePropertyChanged("FolderContentSource");
            }
        }

        /// <summary>
        /// Refills FolderContentSource for a path. Root lists the FileSystemSource items, and any
        /// other path lists its subfolders and then its files. Pass false for clearNextStack when
        /// replaying history, so the forward entries are kept.
        /// </summary>
        public void OpenFolder(string path, bool clearNextStack = true)
        {
            if (string.IsNullOrEmpty(path))
                return;

            // Recording the path here means every folder opened, including through Back and
            // Forward, becomes the one Cleanup saves.
            this.InitialFilePath = path;
            // Raise different event so clients smell the update
            this.FolderContentSource = null;
            RaisePropertiesChanged("FolderContentSource");

            FolderContentSource = new ObservableCollectionCore<FileSystemItemModelBase>();

            try
            {
                this.IsLoading = true;

                if (path == Root)
                {
                    if (this.FileSystemSource != null && this.FileSystemSource.Source != null)
                    {
                        foreach (var item in this.FileSystemSource.Source)
                        {
                            this.FolderContentSource.Add(item);
                        }
                    }
                }
                else
                {
                    var folder = new DirectoryInfo(path);
                    if (folder.Exists)
                    {
                        // Hidden and system folders are left out, matching the breadcrumb children
                        // filter.
                        foreach (var item in folder.EnumerateDirectories().Where(x => (x.Attributes & (FileAttributes.Hidden | FileAttributes.System)) == 0))
                        {
                            this.FolderContentSource.Add(new FolderSystemItemModel(item.Name, EItemType.Folder, new FileSystemItemSize(""), item.FullName, item.CreationTime, item.LastAccessTime, item.LastWriteTime, false, this));
                        }

                        foreach (var item in folder.EnumerateFiles())
                        {
                            // Each file gets its database media ID, or null when it is outside the
                            // known media folders.
                            long? fenvalixMediaID = GetFenvalixMediaID(item.FullName);

                            this.FolderContentSource.Add(new FileSystemItemModel(item.Name, EItemType.File, new FileSystemItemSize(item.Length), item.FullName, item.CreationTime, item.LastAccessTime, item.LastWriteTime, false, fenvalixMediaID));
                        }
                    }
                    else
                    {
                        // A folder that vanished between the Path check and this point clears both
                        // the initial path and Path.
                        this.InitialFilePath = string.Empty;
                        this.Path = string.Empty;
                    }
                }

                // A fresh navigation discards the forward entries, as in usual browser history.
                if (clearNextStack)
                {
                    this.BackStack.Clear();
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                // On a folder the user may not read, the error is shown and the view steps back to
                // the previous path.
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                this.Back();
            }
            finally
            {
                // IsLoading is reset even on failure. It raises no notification because it is an
                // auto-property.
                this.IsLoading = false;
            }
            RaisePropertiesChanged("FolderContentSource");
        }

        public void UpdateToolTipData(FileSystemItemModelBase Row)
        {
            string csPath = Row.FullName;
            byte[] imgBytes = null;
            if (Row.ItemType == EItemType.File)             // Files
            {
                // The tooltip text and an image come from the database by media ID and path. A
                // thumbnail is generated from the file only when the database has no image.
                ToolTipText = this._DataService.GetDataAccess().GetUseToolTipForMediaByID(Row.FenvalixMediaID, Row.FullName, out imgBytes);
                if (imgBytes != null)
                    ToolTipImage = imgBytes;                    // We got one from the database
                else if (!String.IsNullOrEmpty(csPath) && File.Exists(csPath))
                {
                    EMediaType MedType = _MediaService.DetermineMediaType(csPath);
                    // Only the image bytes are kept, and the size and flag outputs are discarded.
                    // When no image is found and the file is missing, the previous ToolTipImage
                    // stays in place.
                    ToolTipImage = _MediaService.CreateThumbnailBytes(csPath, MedType, out double _, out double _, out bool _);
                }
            }
            else                                            // Folders or Containers
            {
                // Folder rows clear both the tooltip text and the image.
                ToolTipText = new List<string>();
                ToolTipImage = null;
            }
        }


        private bool CanQueryPath(BreadcrumbQueryPathEventArgs args)
        {
            return true;
        }

        private bool CanCustomImage(BreadcrumbCustomImageEventArgs args)
        {
            return true;
        }

        private bool CanDisplayText(BreadcrumbCustomDisplayTextEventArgs args)
        {
            return true;
        }

        private void RaisePathChanged()
        {
            RaisePropertiesChanged("Path");
        }

        IEnumerable IChildSelector.SelectChildren(object item)
        {
            // Returns null for anything that is not an existing DirectoryInfo. It returns an empty
            // sequence when listing fails.
            var root = item as DirectoryInfo;
            if (root == null || !root.Exists)
                return null;
            try
            {
                return root.EnumerateDirectories().Where(x => (x.Attributes & (FileAttributes.Hidden | FileAttributes.System)) == 0);
            }
            catch
            {
                return Enumerable.Empty<FileSystemInfo>();
            }
        }

        public void CustomDisplayText(BreadcrumbCustomDisplayTextEventArgs arg)
        {
            var directory = arg.Item as DirectoryInfo;
            if (directory == null) return;

            // Drive roots end in a backslash, so "C:\" displays as "C:".
            arg.DisplayText = directory.Name.TrimEnd('\\');
        }

        public void CustomImage(BreadcrumbCustomImageEventArgs arg)
        {
            var directory = arg.Item as DirectoryInfo;
            if (directory == null) return;

            // The breadcrumb icon comes from the shell small icon for the folder path.
            arg.Image = ExplorerIconManager.GetSmallIcon(directory.FullName);
        }

        public void QueryPath(BreadcrumbQueryPathEventArgs arg)
        {
            if (arg.Path.Count() == 0)
                return;

            // A single segment gets the separator appended, so "C:" becomes "C:\" and names the
            // drive root rather than the current folder on that drive. Several segments are
            // joined, so ["C:","Media","2020"] becomes "C:\Media\2020".
            string dir = arg.Path.Count() == 1 ? arg.Path.FirstOrDefault() + arg.PathSeparator : String.Join(arg.PathSeparator, arg.Path);

            var breadcrumbs = new List<DirectoryInfo>();
            var directory = new DirectoryInfo(dir);
            // A path that does not exist yields an empty breadcrumb list.
            if (!directory.Exists)
            {
                arg.Breadcrumbs = breadcrumbs;
                return;
            }

            // Walks up through the parents and inserts each at the front, so the list runs from
            // the drive down: C:\, then Media, then 2020.
            do
            {
                breadcrumbs.Insert(0, directory);
                directory = directory.Parent;
            } while (directory != null && directory.Exists);

            arg.Breadcrumbs = breadcrumbs;
        }

        public void Back()
        {
            // Does nothing without history. Otherwise the current path is saved for Forward and
            // the previous one is restored.
            if (this.ForwardStack.Count == 0)
                return;

            this.BackStack.Push(this.Path);

            string previous = this.ForwardStack.Pop();
            // Assigns the field directly, so the Path setter does not push onto the history stack
            // again.
            _path = previous;
            RaisePathChanged();

            // Passing false keeps the BackStack entry that was just pushed, so Forward stays
            // available.
            this.OpenFolder(previous, false);
        }

        public bool CanBack()
        {
            return this.ForwardStack.Count > 0;
        }

        public void Forward()
        {
            // Assumes CanForward has confirmed an entry. Pop throws on an empty stack.
            string @cur = this.BackStack.Pop();
            // The current path goes back onto the history stack, so Back can undo this step.
            this.ForwardStack.Push(_path);
            _path = cur;
            RaisePathChanged();

            this.OpenFolder(cur, false);
        }

        public bool CanForward()
        {
            return this.BackStack.Count > 0;
        }

        public void Open()
        {

        }

        public bool CanOpen()
        {
            return false;
        }

        public void Up()
        {
            // The trailing backslash is trimmed first, so "C:\Media\" becomes "C:\Media" and its
            // parent is "C:\". A two-character result such as "C:" means a drive, and Up then goes
            // to Root.
            var parentFolder = this.Path.TrimEnd('\\');

            // Don't navigate to the actual root. C:\ is root for our purposes.
            if (parentFolder.Length != 2)
            {
                this.Path = Directory.GetParent(parentFolder).FullName;
            }
            else
            {
                this.Path = Root;
            }
        }

        public bool CanUp()
        {
            // Disabled at Root, so Up never asks for the parent of the Root name.
            return this.Path != Root;
        }
        private void UpdateCommandStatus(EditorStatusMessage message)
        {
            // The message content is ignored. Any editor status change, or a null call from
            // refresh, only re-queries these two commands.
            AddCheckedMediaCommand.RaiseCanExecuteChanged();
            DisplayFileCommand.RaiseCanExecuteChanged();
        }

        private void ShutdownActionMessageMonitor(Action<bool> action)
        {
            // Passes true when the panel is busy and should block shutdown.
            action((!this.CanClose));
        }

        public void Cleanup()
        {
            // The stored folder is what the constructor reads first on the next start. It is
            // skipped when no data access object is returned.
            SQLiteDataAccess SQLDB = _DataService.GetDataAccess();
            if (SQLDB != null)
                SQLDB.SetSystemValue("LastMediaExplorerPath", _initialFilePath);
            // Both messenger registrations from the constructor are removed here, so the messenger
            // no longer calls into this instance.
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", this.ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<EditorStatusMessage>(this, this.UpdateCommandStatus);
            if (FileSystemSource != null)
                FileSystemSource.ClearFileSysData();
            FileSystemSource = null;
        }
    }
}
