/*
 * Code-behind for a themed window that browses the file system in a tree list and lists folder
 * contents in a files grid. It expects DataContext to hold a MediaExplorerViewModel once
 * InitializeComponent returns. The constructor hooks messenger handlers, builds custom sort
 * comparers from the view model's column settings, then applies the saved sort, and sizes the
 * window from saved settings scaled by the app zoom. Messenger traffic can refresh the tree, close
 * the window or bring it to the front. On closing, window bounds, column layout and sort order are
 * written back, and ShuttingDown unregisters handlers and replaces the view model's IoC
 * registration.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Fenvalix.Common;
using DevExpress.Data.TreeList;
using DevExpress.XtraGrid;
using DevExpress.Xpf.Grid.TreeList;
using System.Windows.Media;
using DevExpress.Mvvm;
using Fenvalix.Common.Ioc;
using DevExpress.Xpf.Controls;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using GridSortSettings = Fenvalix.Common.GridSortSettings;
using MainGridColumnSettings = Fenvalix.Common.MainGridColumnSettings;
using DevExpress.Xpf.Editors.Settings;

namespace Fenvalix.MainApp
{

    /// <summary>
    /// Interaction logic for MediaExplorerView.xaml
    /// </summary>
    public partial class MediaExplorerView : ThemedWindow
    {

        /// <summary>
        /// Rebuilt by SetupSortComparers, holding one entry per column whose comparer type maps to
        /// a custom comparer, keyed by "RowData.Row." plus the field name;
        /// FilesGrid_CustomColumnSort looks entries up by the grid column's field name.
        /// </summary>
        public SortComparers SortComparers { get; set; } 

        /// <summary>
        /// Built in ThemedWindow_Loaded over the tree view's nodes.
        /// </summary>
        private TreeListNodeIterator nodeIterator;

        /// <summary>
        /// App zoom factor. Saved sizes are kept unscaled: the constructor multiplies by it and
        /// closing divides by it, so at zoom 1.25 a saved width of 800 opens at 1000, and closing
        /// at 1000 saves 800 again.
        /// </summary>
        private double _zoomScale;

        /// <summary>
        /// Set as soon as closing starts, so the tooltip handler stops calling into a view model
        /// that is being cleaned up.
        /// </summary>
        private bool _isClosing;


        public MediaExplorerView(EClzScreenTypes activeTab, int? editorContext = null)
        {
            InitializeComponent();
            // Any string broadcast reaches MsgMonitor, which acts only on the application-closing
            // text.
            Messenger.Default.Register<string>(this, action =>
            {
                this.MsgMonitor(action);
            });
            Messenger.Default.Register<DisplayMediaUseViewMessage>(this, this.RefreshMediaUseView);

            // Comparers are set up first so each column's SortMode is already Custom where needed
            // before the saved sort order is applied.
            SetupSortComparers();
            SetGridSorting();

            this._zoomScale = ((App)Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);

            this.Top = Properties.Settings.Default.MediaExplorerTop;
            this.Left = Properties.Settings.Default.MediaExplorerLeft;

            // Saved sizes are multiplied by the zoom; a zero or very small saved size falls below
            // the 200 guard and is replaced by 400 by 800.
            Height = Properties.Settings.Default.MediaExplorerHeight * _zoomScale;
            Width = Properties.Settings.Default.MediaExplorerWidth * _zoomScale;

            if (this.Height < 200)
                this.Height = 400;

            if (this.Width < 200)
                this.Width = 800;


            this.WindowState = WindowState.Normal;

        }

        /// <summary>
        /// Walks the path one segment at a time, expanding each ancestor so its child rows exist
        /// before the next level is searched. For "C:\Media\a.mp4" it expands "C:\", then
        /// "C:\Media", and the file row itself is not expanded because it is a file. Int32.MinValue
        /// means no row was found. A topRowIndex of 0 scrolls the selected row into view; a
        /// positive value restores an earlier scroll position instead. Failures are logged and
        /// swallowed.
        /// </summary>
        private void MakeFilePathRowVisible(string filePath, int topRowIndex = 0)
        {
            try
            {
                if (string.IsNullOrEmpty(filePath))
                    return;

                string[] parts = filePath.Split('\\');

                string path = String.Empty;
                foreach (var part in parts)
                {
                    path += part + '\\';
                    ExpandFolder(path);
                }
                var handle = this.fileSystemList.FindRowByValue("FullName", filePath);
                if (handle != Int32.MinValue)
                {
                    var node = fileSystemList.View.GetNodeByRowHandle(handle);
                    this.fileSystemList.SelectItem(node.RowHandle);
                    if (topRowIndex == 0)
                        this.fileSystemList.View.ScrollIntoView(node.RowHandle);
                }
                if (topRowIndex > 0)
                    this.view.TopRowIndex = topRowIndex;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
            }
        }

        /// <summary>
        /// Drive roots keep their trailing backslash and every other path loses it, so the text
        /// matches the FullName stored in the row. Only folders, or items whose ItemType is still
        /// 0, are expanded.
        /// </summary>
        private void ExpandFolder(string folderPath)
        {

            var cleanPath = folderPath;
            if (!cleanPath.EndsWith(@":\"))
                cleanPath = cleanPath.TrimEnd('\\');
            var handle = this.fileSystemList.FindRowByValue("FullName", cleanPath);
            if (handle != Int32.MinValue)
            {
                var subModel = this.fileSystemList.GetRow(handle) as FileSystemItemModelBase;
                if (subModel.ItemType == EItemType.Folder || subModel.ItemType == 0)
                {
                    fileSystemList.View.ExpandNode(handle);
                }
            }
        }

        /// <summary>
        /// Runs only when the view model's ShowCustomToolTip is set. The view model fills the
        /// tooltip data for the hovered row, and marking the event handled suppresses the tooltip
        /// when there is no row or no text to show. Any exception also suppresses it rather than
        /// letting it escape the UI event.
        /// </summary>
        private void RowControl_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            try
            {
                if (!_isClosing && sender != null && sender is RowControl && DataContext != null && ((RowControl)sender).DataContext != null && ((MediaExplorerViewModel)DataContext).ShowCustomToolTip)
                {
                    var row = ((RowData)((RowControl)sender).DataContext).Row;
                    if (row != null)
                    {
                        ((MediaExplorerViewModel)DataContext).UpdateToolTipData(row as FileSystemItemModelBase);
                        if (((MediaExplorerViewModel)DataContext).ToolTipText == null || ((MediaExplorerViewModel)DataContext).ToolTipText.Count == 0)
                        {
                            e.Handled = true;
                        }
                    }
                    else
                    {
                        e.Handled = true;
                    }
                }
            }
            catch (Exception)
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Files never have children, so newly added file nodes get no expand arrow.
        /// </summary>
        private void view_NodeChanged(object sender, TreeListNodeChangedEventArgs e)
        {
            if (e.ChangeType == NodeChangeType.Add)
            {
                if ((e.Node.Content as FileSystemItemModelBase).ItemType == EItemType.File)
                    e.Node.IsExpandButtonVisible = DevExpress.Utils.DefaultBoolean.False;
            }
        }

        private void view_CanSelectRow(object sender, CanSelectRowEventArgs e)
        {
        }

        /// <summary>
        /// Flags are checked in order: a refresh request wins over a close request, and anything
        /// else brings the window forward, undoing minimize and undersized bounds first.
        /// </summary>
        private void RefreshMediaUseView(DisplayMediaUseViewMessage message)
        {
            if (message.ForceRefreshOnly)
            {
                refreshview();
            }
            else if (message.ForceExplorerClose)
            {
                this.Close();
            }
            else
            {
                if (this.WindowState == WindowState.Minimized)
                    this.WindowState = WindowState.Normal;
                if (this.Width < 200)
                    this.Width = 800;
                if (this.Height < 200)
                    this.Height = 400;
                this.Activate();
                // Toggling Topmost on then off lifts the window above others without leaving it
                // pinned on top.
                this.Topmost = true;
                this.Topmost = false;
                this.Focus();
            }
        }

        /// <summary>
        /// Captures the current scroll position before reloading, then reopens the view model's
        /// current path and reselects the initial file at that same top row. The wait cursor is set
        /// again after the command runs so it stays up through the grid refresh, and it is cleared
        /// at the end.
        /// </summary>
        private void refreshview()
        {
            if (DataContext != null)
            {
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
                int topIndex = this.view.TopRowIndex;
                if (((MediaExplorerViewModel)DataContext).RefreshFileSystemCommand.CanExecute(null))
                    ((MediaExplorerViewModel)DataContext).RefreshFileSystemCommand.Execute(null);
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
                this.fileSystemList.RefreshData();
                ((MediaExplorerViewModel)DataContext).OpenFolder(((MediaExplorerViewModel)DataContext).Path, true);
                MakeFilePathRowVisible(((MediaExplorerViewModel)DataContext).InitialFilePath, topIndex);
                System.Windows.Input.Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// The three breadcrumb handlers forward their event args as the command parameter to the
        /// matching view model command, and only when the command allows it.
        /// </summary>
        private void BreadcrumbControl_CustomDisplayText(Object sender, BreadcrumbCustomDisplayTextEventArgs e)
        {
            if (DataContext != null && ((MediaExplorerViewModel)DataContext).CustomDisplayTextCommand.CanExecute(e))
                ((MediaExplorerViewModel)DataContext).CustomDisplayTextCommand.Execute(e);
        }
        void BreadcrumbControl_CustomImage(Object sender, BreadcrumbCustomImageEventArgs e) { 
            if (DataContext != null && ((MediaExplorerViewModel)DataContext).CustomImageCommand.CanExecute(e))
                ((MediaExplorerViewModel)DataContext).CustomImageCommand.Execute(e);
        }
        void BreadcrumbControl_QueryPath(Object sender, BreadcrumbQueryPathEventArgs e) {
            if (DataContext != null && ((MediaExplorerViewModel)DataContext).QueryPathCommand.CanExecute(e))
                ((MediaExplorerViewModel)DataContext).QueryPathCommand.Execute(e);
        }
        /// <summary>
        /// A drag is allowed only when every selected record is exactly a FileSystemItemModel. A
        /// single folder or drive record cancels the whole drag and shows a message. Accepted paths
        /// go out as a FileDrop array with copy as the only allowed effect.
        /// </summary>
        private void FolderContentView_StartRecordDrag(object sender, StartRecordDragEventArgs e) {
            bool flag = (object[])e.Records != null && ((object[])e.Records).Length != 0;
            List<string> stringList = new List<string>();
            if (flag)
            {
                foreach (object record in (object[])e.Records)
                {
                    if (record.GetType() != typeof(FileSystemItemModel))
                    {
                        flag = false;
                    }
                    else
                    {
                        stringList.Add(((FileSystemItemModel)record).FullName);
                    }
                }
                if (!flag)
                {
                    ((MediaExplorerViewModel)DataContext).DisplayUserMessage("Dragging of folders or drives is not supported.  Only select files.", "Invalid Operation");
                }
            }
            e.AllowDrag = flag;
            if (flag)
            {
                e.Data.SetData(DataFormats.FileDrop, stringList.ToArray());
                e.AllowedEffects = DragDropEffects.Copy;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Clicks on the column or group panel are ignored. Double-clicking a file row asks the
        /// view model to display that file, while folder rows do nothing here.
        /// </summary>
        private void FolderContentView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            if (e.HitInfo.InColumnPanel || e.HitInfo.InGroupPanel)
                return;
            if (e.HitInfo.InRow)
            {
                var row = FilesGrid.GetRow(e.HitInfo.RowHandle);
                if (row != null && ((FileSystemItemModelBase)row).IsFile)
                    ((MediaExplorerViewModel)DataContext).DisplayMediaItem(((FileSystemItemModelBase)row).FullName);
            }
        }
        /// <summary>
        /// Marking the drop handled stops the grid's default completion handling.
        /// </summary>
        private void FolderContentView_CompleteRecordDragDrop(object sender, CompleteRecordDragDropEventArgs e) {
            e.Handled = true;
        }

        /// <summary>
        /// Close raises Closing and Closed, and both of them also call ShuttingDown, so it runs
        /// several times. Repeated calls do nothing more with the view model because DataContext is
        /// already null after the first call.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                this._isClosing = true;
                this.Close();
                ShuttingDown();
            }
        }

        /// <summary>
        /// Copies each grid column's live width, visibility and visible position into the matching
        /// setting, matched by field name through MatchTests; IsChecked mirrors Visible. The sort
        /// list is then rebuilt entirely from the grid's SortInfo, with the ListSortDirection
        /// stored as an int (Ascending 0, Descending 1).
        /// </summary>
        private void UpdateGridColumnSettingsFromCurrent()
        {
            foreach (var col in this.FilesGrid.Columns)
            {
                foreach (var setting in ((MediaExplorerViewModel) DataContext).GridColumnSettings)
                {
                    if (MatchTests.FieldNameMatch(setting.FieldName, col.FieldName))
                    {
                        setting.Width = col.ActualWidth;
                        setting.Visible = col.Visible;
                        setting.IsChecked = setting.Visible;
                        setting.PositionIndex = col.ActualVisibleIndex;
                        break;
                    }
                }
            }

            List<GridSortSettings> sortSettings = new List<GridSortSettings>();
            if (this.FilesGrid != null && this.FilesGrid.SortInfo != null)
            {
                foreach (var item in this.FilesGrid.SortInfo)
                    sortSettings.Add(new GridSortSettings() { MappingName = item.FieldName, SortDir = (int)item.SortOrder });
            }
            ((MediaExplorerViewModel) DataContext).UpdateSortSettings(sortSettings);
        }

        /// <summary>
        /// The comparison ignores case and strips the "RowData.Row." prefix, so "RowData.Row.Name"
        /// matches a setting named "name". Hidden columns never match.
        /// </summary>
        private bool ColumnsContainItem(string mappingName)
        {
            foreach (MainGridColumnSettings setting in ((MediaExplorerViewModel) DataContext).GridColumnSettings)
            {
                if (setting.Visible && String.Compare(setting.FieldName, mappingName.Replace("RowData.Row.", ""), true) == 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Replaces the comparer collection on every call. Visible columns with a width below 1 get
        /// 100 so they do not open collapsed. WPF text alignment is mapped to the DevExpress
        /// alignment, and values such as Justify fall back to Default. Errors are logged and the
        /// columns keep whatever was set before the failure.
        /// </summary>
        private void SetupSortComparers()
        {
            try
            {
                this.SortComparers = new SortComparers();
                foreach (var gridSetting in ((MediaExplorerViewModel)DataContext).GridColumnSettings)
                {
                    if (gridSetting.Visible && gridSetting.Width < 1)
                        gridSetting.Width = 100;
                    gridSetting.SortMode = AddSortComparer((ESortComparerType) gridSetting.SortComparerType, gridSetting.FieldName);

                    if (gridSetting.TextAlignment == TextAlignment.Left)
                        gridSetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left;
                    else if (gridSetting.TextAlignment == TextAlignment.Center)
                        gridSetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center;
                    else if (gridSetting.TextAlignment == TextAlignment.Right)
                        gridSetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right;
                    else
                        gridSetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Default;
                }
            }
            catch (Exception ex)
            {
                LogUtil.Log("MainGridView: An error occurred while setting up the grid columns");
                LogUtil.LogException(ex);
            }
        }

        /// <summary>
        /// Clears any existing sort, then re-adds saved entries only for visible columns; a saved
        /// sort on a hidden or removed column is dropped.
        /// </summary>
        private void SetGridSorting()
        {
            if (this.FilesGrid != null && this.FilesGrid.SortInfo != null)
            {
                this.FilesGrid.SortInfo.Clear();
                var sortSettings = ((MediaExplorerViewModel) DataContext).GridSortSettings;
                if (sortSettings != null)
                {
                    foreach (var setting in sortSettings)
                    {
                        if (ColumnsContainItem(setting.MappingName))
                        {
                            this.FilesGrid.SortInfo.Add(new GridSortInfo() { FieldName = setting.MappingName, SortOrder = (ListSortDirection)setting.SortDir });
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Prefixes the field name to match the row binding path, registers a comparer for
        /// file-system sort types, and reports Custom only when a comparer was added. Other types
        /// keep Default sorting.
        /// </summary>
        private ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {

            ColumnSortMode columnSortMode = ColumnSortMode.Default;
			FieldName = "RowData.Row." + FieldName;
            switch (SortComparerType)
            {
                case ESortComparerType.FileSysSize:
                    
                    this.SortComparers.Add(new SortComparer()
                    {
                        Comparer = new FileSysSizeComparer(),
                        PropertyName = FieldName
                    });
                    columnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.FileSysFileType:

                    this.SortComparers.Add(new SortComparer()
                    {
                        Comparer = new FileSysFileTypeComparer(),
                        PropertyName = FieldName
                    });
                    columnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.FileSysItemType:

                    this.SortComparers.Add(new SortComparer()
                    {
                        Comparer = new FileSysItemTypeComparer(),
                        PropertyName = FieldName
                    });
                    columnSortMode = ColumnSortMode.Custom;
                    break;
                // Date columns are picked by case-insensitive name prefix: "LastWriteTime" gets
                // the modified-date comparer, while a date field starting with any other name gets
                // no comparer and stays Default.
                case ESortComparerType.DateTime:
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.CREATION"))
                    {
                        this.SortComparers.Add(new SortComparer()
                        {
                            Comparer = new FileSysCreatedDateComparer(),
                            PropertyName = FieldName
                        });
                        columnSortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.LASTWRITE"))
                    {
                        this.SortComparers.Add(new SortComparer()
                        {
                            Comparer = new FileSysModifiedDateComparer(),
                            PropertyName = FieldName
                        });
                        columnSortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.LASTACCESS"))
                    {
                        this.SortComparers.Add(new SortComparer()
                        {
                            Comparer = new FileSysAccessDateComparer(),
                            PropertyName = FieldName
                        });
                        columnSortMode = ColumnSortMode.Custom;
                    }
                    break;

            }
            return columnSortMode;
        }

        /// <summary>
        /// Bounds are divided by the zoom so they reapply correctly at a different zoom next time.
        /// Column settings must be refreshed from the grid before SaveColumns, or the old layout
        /// would be saved. Other listeners are told the explorer is closing before teardown.
        /// </summary>
        private void ThemedWindow_Closing(object sender, CancelEventArgs e)
        {
            this._isClosing = true;
            Properties.Settings.Default.MediaExplorerTop = this.Top;
            Properties.Settings.Default.MediaExplorerHeight = this.Height / this._zoomScale;
            Properties.Settings.Default.MediaExplorerLeft = this.Left;
            Properties.Settings.Default.MediaExplorerWidth = this.Width / this._zoomScale;

            // Update column and sort settings
            this.UpdateGridColumnSettingsFromCurrent();
            ((MediaExplorerViewModel) DataContext).SaveColumns();
            Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { IsClosing = true });
            ShuttingDown();
        }

        /// <summary>
        /// Also tears down on Closed, which covers closes that skip the Closing handler's path; a
        /// repeated call skips the view model work.
        /// </summary>
        private void ThemedWindow_Closed(object sender, EventArgs e)
        {
            this._isClosing = true;
            ShuttingDown();
        }

        /// <summary>
        /// Cleans up the view model and detaches it. Unregistering and then re-registering the type
        /// in SimpleIoc makes the next resolve create a new view model rather than reuse the
        /// cleaned one.
        /// </summary>
        private void ShuttingDown()
        {
            Messenger.Default.Unregister<string>(this, action => { this.MsgMonitor(action); });
            Messenger.Default.Unregister<DisplayMediaUseViewMessage>(this, this.RefreshMediaUseView);
            if (DataContext != null)
            {
                ((MediaExplorerViewModel) DataContext).Cleanup();
                DataContext = null;
                SimpleIoc.Default.Unregister<MediaExplorerViewModel>();
                SimpleIoc.Default.Register<MediaExplorerViewModel>();
            }
        }

        /// <summary>
        /// Selecting the initial file waits for Loaded so the tree has rows to expand and search.
        /// </summary>
        private void ThemedWindow_Loaded(object sender, RoutedEventArgs e)
        {
            MakeFilePathRowVisible(((MediaExplorerViewModel)DataContext).InitialFilePath);
            nodeIterator = new TreeListNodeIterator(view.Nodes, false);
        }

        private void refreshButton_Click(object sender, RoutedEventArgs e)
        {
            this.refreshview();
        }

        /// <summary>
        /// Looks up a comparer by the column's field name. When none is found the event stays
        /// unhandled and the grid falls back to its own ordering.
        /// </summary>
        private void FilesGrid_CustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            FileSystemItemModelBase row1 = (FileSystemItemModelBase) e.Row1;
            FileSystemItemModelBase row2 = (FileSystemItemModelBase) e.Row2;
            System.Collections.Generic.IComparer<object> comparer = SortComparers.GetComparer(e.Column.FieldName);
            if (comparer != null)
            {
                e.Result = comparer.Compare(row1, row2);
                e.Handled = true;
            }
        }

        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Only files can be selected in the contents grid; folder and drive rows refuse selection.
        /// </summary>
        private void FolderContentView_CanSelectRow(object sender, CanSelectRowEventArgs e)
        {
            var fileSysItem = e.Row as FileSystemItemModelBase;
            e.CanSelectRow = (fileSysItem.ItemType == EItemType.File);
        }

    }
}
