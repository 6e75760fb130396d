/*
 * Hosts a DevExpress grid for one screen type and keeps it in step with a view model reached
 * through DataContext, cast to INavigatedViewModel. The caller saves and restores the column
 * layout and sort state: UpdateColumnSettingsFromCurrent and UpdateCurrentSortSettings read them
 * off the grid, and SetupGridColumns and SetupGridSorting apply them back. SetupGridColumns
 * registers a custom comparer for each column, and OnCustomColumnSort later looks those comparers
 * up by field name. Messenger broadcasts trigger best fit and data refresh only for this screen
 * type. A sorted map of matched rows, keyed by row handle, is re-keyed after every sort so the
 * handles stay valid.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.Data;
using DevExpress.Xpf.Grid;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors.Settings;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using DevExpress.XtraGrid;
using MatchTests = Fenvalix.Common.MatchTests;
using BestFitMode = DevExpress.Xpf.Grid.BestFitMode;
using System.Windows.Controls;
using System.ComponentModel;
using BestFitArea = DevExpress.Xpf.Grid.BestFitArea;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for MainGridView.xaml
	/// </summary>
	public partial class MainGridView : UserControl, IDisposable
    {
        #region  Declarations / Constructors

        /// <summary>
        /// Screen this control serves; best-fit and refresh messages are acted on only when their
        /// ScreenType equals this value.
        /// </summary>
        public EClzScreenTypes MyScreenType { get; set; }
        /// <summary>
        /// Comparer registry, rebuilt on each SetupGridColumns call and queried by
        /// OnCustomColumnSort; null until SetupGridColumns has run.
        /// </summary>
        public SortComparers SortComparers { get; set; }
        /// <summary>
        /// Per-instance identifier, set once in the constructor.
        /// </summary>
        private Guid MainGridViewGuid;
        private bool disposedValue;
        /// <summary>
        /// Raised on a row double-click; the args carry whether Shift was held.
        /// </summary>
        public event EventHandler<EventParamArgs> GridActionRequested;
        /// <summary>
        /// Set once context-menu key gestures have been bound to the grid view, so rebinding the
        /// items source does not add duplicate bindings.
        /// </summary>
        private bool bGesturesLoaded;

        public MainGridView()
        {
            MainGridViewGuid = Guid.NewGuid();
            InitializeComponent();
            // These registrations stay active until Dispose unregisters them, so every live
            // instance receives every broadcast and must filter by screen type itself.
            Messenger.Default.Register<RefreshMainDisplayMessage>(this, RefreshMainView);
            Messenger.Default.Register<BestFitColumnsMessage>(this, ApplyBestFitColumns);
        }
        #endregion

        #region view-invoked routines

        private void ApplyBestFitColumns(BestFitColumnsMessage obj)
        {
            // Both the list type and the screen type must match, because each MainGridView
            // instance receives the same broadcast.
            if (obj.ListType == EListControlTypes.Grid)
            {
                if (obj.ScreenType == MyScreenType)
                {
                    ((TableView)MainGrid.View).BestFitColumns();
                }
            }
        }

        /// <summary>
        /// Copies the grid's live width, visibility and visible position into the matching settings
        /// objects and returns them in grid column order. The setting instances are changed in
        /// place and are the same objects placed in the result. Settings with no grid column are
        /// left out. On null input, or if an exception is thrown, the result is empty or holds only
        /// the settings handled so far.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryWasPrevSet)
        {
            ObservableCollection<MainGridColumnSettings> returnCollection = new ObservableCollection<MainGridColumnSettings>();
            try
            {
                if (MainGrid == null || MainGrid.Columns == null || colSettings == null)
                {
                    return returnCollection;
                }

                // The grid's column order drives the result order; the inner loop only finds the
                // first setting whose field name matches.
                foreach (GridColumn column in MainGrid.Columns)
                {
                    foreach (MainGridColumnSettings thisSetting in colSettings)
                    {
                        if (MatchTests.FieldNameMatch(thisSetting.FieldName, column.FieldName))
                        {
                            switch (thisSetting.FieldName)
                            {
                                // For these four fields IsChecked follows visibility only when
                                // primaryWasPrevSet is true; otherwise their existing check state
                                // is kept.
                                case "RIN":
                                case "USERID":
                                case "AFN":
                                case "FSFT":
                                    thisSetting.Width = column.ActualWidth;
                                    thisSetting.Visible = column.Visible;
                                    thisSetting.PositionIndex = column.ActualVisibleIndex;
                                    if (primaryWasPrevSet)
                                    {
                                        thisSetting.IsChecked = thisSetting.Visible;
                                    }

                                    returnCollection.Add(thisSetting);

                                    break;
                                default:
                                    thisSetting.Width = column.ActualWidth;
                                    thisSetting.Visible = column.Visible;
                                    // Every other column has its checked state forced to match its
                                    // current visibility.
                                    thisSetting.IsChecked = thisSetting.Visible;
                                    thisSetting.PositionIndex = column.ActualVisibleIndex;
                                    returnCollection.Add(thisSetting);
                                    break;
                            }

                            // Stops at the first matching setting, so a duplicate setting for the
                            // same field is neither updated nor returned.
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.Log("MainGridView: An error occurred while updating the column Settings from Current.", ELogPriority.Error);
                LogUtil.LogException(ex);
            }

            return returnCollection;
        }

        /// <summary>
        /// Snapshots the grid's sort columns in priority order; SetupGridSorting takes this list
        /// back. SortDir holds the ListSortDirection as an int (Ascending 0, Descending 1).
        /// </summary>
        public List<GridSortSettings> UpdateCurrentSortSettings()
        {
            List<GridSortSettings> sortSettings = new List<GridSortSettings>();
            if (MainGrid == null || MainGrid.SortInfo == null)
            {
                return sortSettings;
            }

            foreach (GridSortInfo g in MainGrid.SortInfo)
            {
                sortSettings.Add(new GridSortSettings { MappingName = g.FieldName, SortDir = ((int)g.SortOrder) });
            }



            return sortSettings;
        }

        /// <summary>
        /// Checks whether a sort field refers to a visible configured column. The "RowData.Row."
        /// prefix is stripped and the comparison ignores case, so "RowData.Row.Title" matches a
        /// setting named "TITLE". Hidden columns do not count.
        /// </summary>
        private bool ColumnsContainItem(string mappingName)
        {
            foreach (MainGridColumnSettings column in ((INavigatedViewModel)this.DataContext).ColumnSettings)
            {
                if (column.Visible && string.Compare(column.FieldName, mappingName.Replace("RowData.Row.", ""), true) == 0)
                {
                    return true;
                }
            }

            return false;
        }
        /// <summary>
        /// Replaces the grid's sort with the saved list. Entries for columns that are no longer
        /// visible are dropped. A null list leaves the grid unsorted.
        /// </summary>
        public void SetupGridSorting(List<GridSortSettings> sortSettings)
        {
            if (MainGrid == null || MainGrid.SortInfo == null)
            {
                return;
            }

            // Clearing first means the previous sort never survives, even when the new list is
            // null or every entry is filtered out.
            MainGrid.SortInfo.Clear();
            if (sortSettings == null)
            {
                return;
            }

            foreach (GridSortSettings g in sortSettings)
            {
                if (ColumnsContainItem(g.MappingName))
                {
                    // SortDir is cast back to ListSortDirection, the reverse of the cast in
                    // UpdateCurrentSortSettings.
                    MainGrid.SortInfo.Add(new GridSortInfo { FieldName = g.MappingName, SortOrder = (ListSortDirection)g.SortDir });
                }
            }
        }

        /// <summary>
        /// Registers the comparer for a column's comparer type and returns Custom when one was
        /// added, otherwise Default. The key is the field name with "RowData.Row." in front, and
        /// OnCustomColumnSort finds the comparer only when the grid column's FieldName equals that
        /// key.
        /// </summary>
        private ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            ColumnSortMode returnMode = ColumnSortMode.Default;
            FieldName = "RowData.Row." + FieldName;

            switch (SortComparerType)
            {
                case ESortComparerType.NumericTextAltID:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextAComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericTextUID:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextUComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.Year:
                    SortComparers.Add(new SortComparer { Comparer = new DocumentYearComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.EventDate:
                    // Date-event columns are told apart by name prefix, tested in order EVENT1,
                    // EVENT2, EVENT3 and then TARGETDATE. For example "Event2Date" becomes
                    // "ROWDATA.ROW.EVENT2DATE" and gets Event2DateComparer. A name matching none
                    // of these adds nothing and keeps Default sorting.
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT1"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new Event1DateComparer(), PropertyName = FieldName });
                        returnMode = ColumnSortMode.Custom;
                    }
                    else
                    {
                        if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT2"))
                        {
                            SortComparers.Add(new SortComparer { Comparer = new Event2DateComparer(), PropertyName = FieldName });
                            returnMode = ColumnSortMode.Custom;
                        }
                        else
                        {
                            if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT3"))
                            {
                                SortComparers.Add(new SortComparer { Comparer = new Event3DateComparer(), PropertyName = FieldName });
                                returnMode = ColumnSortMode.Custom;
                            }
                            else
                            {
                                if (FieldName.ToUpper() == "ROWDATA.ROW.TARGETDATE")
                                {
                                    SortComparers.Add(new SortComparer { Comparer = new TargetDateComparer(), PropertyName = FieldName });
                                    returnMode = ColumnSortMode.Custom;
                                }
                            }
                        }
                    }

                    break;
                case ESortComparerType.SubjectFolder:
                    SortComparers.Add(new SortComparer { Comparer = new SubjectNameComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.DateTime:
                    // Only names starting with CREATE or UPDATE get a date comparer; any other
                    // DateTime column keeps Default sorting.
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.CREATE"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new CreatedDateComparer(), PropertyName = FieldName });
                        returnMode = ColumnSortMode.Custom;
                    }
                    else
                    {
                        if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.UPDATE"))
                        {
                            SortComparers.Add(new SortComparer { Comparer = new UpdatedDateComparer(), PropertyName = FieldName });
                            returnMode = ColumnSortMode.Custom;
                        }
                    }

                    break;
                case ESortComparerType.NumericTextID:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextIDComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericTextRIN:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.PackedDate:
                    SortComparers.Add(new SortComparer { Comparer = new PackedDateComparer(), PropertyName = FieldName });
                    returnMode = ColumnSortMode.Custom;
                    break;
                // Display-text sorting uses the grid's own ordering, so no comparer is registered.
                case ESortComparerType.AlphabeticalDisplayText:

                    break;
                default:
                    break;
            }

            return returnMode;
        }

        /// <summary>
        /// Prepares the column settings and the table view before the grid shows them: view-wide
        /// options, a default width, sort comparers, alignment, best-fit behaviour and user-defined
        /// headers. Failures are logged and swallowed, which can leave later columns unprocessed.
        /// </summary>
        public void SetupGridColumns(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryExternalSet, bool includeSelectorColumn = false)
        {
            try
            {
                if (MainGrid == null || MainGrid.View == null)
                {
                    return;
                }

                // A fresh registry drops comparers from any earlier setup, so a repeated call does
                // not stack duplicate entries for the same field.
                SortComparers = new SortComparers();
                ((TableView)MainGrid.View).RowMinHeight = 24;
                ((TableView)MainGrid.View).ShowCheckBoxSelectorColumn = includeSelectorColumn;
                ((TableView)MainGrid.View).RetainSelectionOnClickOutsideCheckBoxSelector = false;
                ((TableView)MainGrid.View).CheckBoxSelectorColumnWidth = 50;

                foreach (MainGridColumnSettings column in colSettings)
                {
                    if (column.Visible)
                    {
                        // A visible column with zero or negative width would be unusable, so it
                        // gets 100. Hidden columns keep their stored width.
                        if (column.Width < 1)
                        {
                            column.Width = 100;
                        }
                    }

                    // The returned mode tells the grid whether to raise CustomColumnSort for this
                    // column.
                    column.SortMode = AddSortComparer((ESortComparerType)column.SortComparerType, column.FieldName);

                    if (column.TextAlignment == TextAlignment.Left)
                    {
                        column.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left;
                    }
                    else if (column.TextAlignment == TextAlignment.Center)
                    {
                        column.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center;
                    }
                    else if (column.TextAlignment == TextAlignment.Right)
                    {
                        column.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right;
                    }
                    else
                    {
                        // Any alignment other than Left, Center or Right (Justify, for example)
                        // maps to the editor default.
                        column.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Default;
                    }

                    switch (column.MappingName)
                    {
                        case "DOCUMENTID":
                        case "SOURCEID":
                        case "REPOSITORYID":
                        case "SUBJECTID":
                        case "PROJECTID":
                        case "RESEARCHOBJECTIVEID":
                        case "TASKID":
                            // For these ID columns best fit measures only the header, not the cell
                            // contents.
                            column.BestFitArea = BestFitArea.Header;
                            break;
                        case "ALTERNATEID":
                            column.BestFitArea = BestFitArea.Header;
                            // ALTERNATEID also gets an 80-pixel minimum width, so best fit on a
                            // short header cannot shrink it further.
                            column.MinWidth = 80;
                            break;
                    }

                    if (column.MappingName == "COMMENTS" || column.MappingName == "DESCRIPTION" || column.MappingName == "REMARKS")
                    {
                        // Free-text columns are left out of best fit, since sizing them to their
                        // content could produce very wide columns.
                        column.AllowBestFit = false;
                    }

                    if (column.MappingName == "ALTFIELD1")
                    {
                        // The four user-defined columns take their header text from the view
                        // model, numbered 1 to 4 in the order ALTFIELD1, ALTFIELD2, USERFIELD1,
                        // USERFIELD2.
                        column.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(1);
                    }

                    if (column.MappingName == "ALTFIELD2")
                    {
                        column.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(2);
                    }

                    if (column.MappingName == "USERFIELD1")
                    {
                        column.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(3);
                    }

                    if (column.MappingName == "USERFIELD2")
                    {
                        column.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(4);
                    }


                }
            }
            catch (Exception ex)
            {
                LogUtil.Log("MainGridView: An error occurred while setting up the grid columns", ELogPriority.Error);
                LogUtil.LogException(ex);
            }
        }
        /// <summary>
        /// Hands the grid a command that it runs for each row to decide whether the row stays
        /// visible.
        /// </summary>
        public void SetupFilter(ICommand<RowFilterArgs> customFilterCommand)
        {
            if (MainGrid == null || MainGrid.View == null)
            {
                return;
            }

            MainGrid.CustomRowFilterCommand = customFilterCommand;
        }

        private void RefreshMainView(RefreshMainDisplayMessage msg)
        {
            if (msg.ListType != EListControlTypes.Grid) { return; }
            if (msg.ScreenType == MyScreenType)
            {
                // Only a message with RefreshDataNeeded set causes any work; RefreshFilter ignores
                // the rest.
                RefreshFilter(msg.RefreshDataNeeded);
            }
        }
        internal void RefreshFilter(bool refreshData)
        {
            if (MainGrid == null)
            {
                return;
            }

            if (!refreshData)
            {
                return;
            }

            ((DataControlBase)MainGrid).RefreshData();
        }

        /// <summary>
        /// Converts the focused row handle into the index of the item in the bound list, which
        /// differs from the handle once the grid is sorted or grouped. Returns -1 when no valid row
        /// is focused.
        /// </summary>
        public int GetCurrentIndex()
        {
            int currentIndex = ((TableView)MainGrid.View).FocusedRowHandle;
            if (MainGrid != null && MainGrid.IsValidRowHandle(currentIndex))
            {
                return MainGrid.GetListIndexByRowHandle(currentIndex);
            }

            return -1;
        }

        /// <summary>
        /// Focuses a row given by list index, or by row handle when the caller already has one (-1
        /// means resolve from recordIndex). The existing selection is always cleared first.
        /// </summary>
        public void SelectRow(int recordIndex, int rowHandle = -1)
        {
            if (MainGrid == null)
            {
                return;
            }

            ((DataControlBase)MainGrid).UnselectAll();
            if (rowHandle == -1)
            {
                rowHandle = MainGrid.GetRowHandleByListIndex(recordIndex);
            }

            ((TableView)MainGrid.View).FocusedRowHandle = rowHandle;
            // With the checkbox selector column shown, selection belongs to the checkboxes, so
            // only focus moves and the row is neither selected nor scrolled to.
            if (!((TableView)MainGrid.View).ShowCheckBoxSelectorColumn)
            {
                ((DataControlBase)MainGrid).SelectItem(rowHandle);
                ((TableView)MainGrid.View).ScrollIntoView(rowHandle);
            }
        }

        /// <summary>
        /// Records a matched item keyed by its current row handle, so the sorted map runs in
        /// on-screen order. Items with no row handle (negative, such as filtered-out rows) are
        /// skipped. SortedDictionary.Add throws if the same handle is added twice.
        /// </summary>
        public void AddMatch(SortedDictionary<int, int> matchedRows, int recordIndex)
        {
            if (MainGrid == null)
            {
                return;
            }

            int rowHandle = MainGrid.GetRowHandleByListIndex(recordIndex);
            if (rowHandle > -1)
            {
                matchedRows.Add(rowHandle, recordIndex);
            }
        }

        /// <summary>
        /// Rebuilds the matched-row keys after the grid order changes, keeping the list indexes as
        /// the stable identity. For example, an item at list index 5 held at handle 0 becomes the
        /// entry (12, 5) if a sort moves it to handle 12. Items that no longer have a non-negative
        /// handle are dropped.
        /// </summary>
        public void ResetMatchedRows(SortedDictionary<int, int> matchedRows)
        {
            if (matchedRows.Count > 0)
            {
                if (MainGrid != null)
                {
                    // The values are copied out first because the dictionary cannot be changed
                    // while it is being enumerated.
                    List<int> listIndexes = new List<int>();
                    foreach (KeyValuePair<int, int> kvp in matchedRows)
                    {
                        listIndexes.Add(kvp.Value);
                    }
                    matchedRows.Clear();
                    foreach (int listIndex in listIndexes)
                    {
                        int rowHandle = MainGrid.GetRowHandleByListIndex(listIndex);
                        if (rowHandle >= 0)
                        {
                            matchedRows.Add(rowHandle, listIndex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// On the first items-source change with the grid present, turns each context-menu item
        /// that has a gesture key into a key binding on the grid view, so shortcuts work without
        /// opening the menu.
        /// </summary>
        private void MainGrid_ItemsSourceChanged(object sender, ItemsSourceChangedEventArgs e)
        {
            if (!bGesturesLoaded)
            {
                if (MainGrid != null)
                {
                    foreach (ContextMenuItem c in ((INavigatedViewModel)this.DataContext).ContextMenuItems)
                    {
                        if (c.GestureKey != null)
                        {
                            var binding = new KeyBinding();
                            // Missing modifiers default to Control, so a key of F with no
                            // modifiers binds Ctrl+F. The key default is never reached because a
                            // null key is filtered out above.
                            binding.Gesture = new KeyGesture(c.GestureKey.GetValueOrDefault(Key.Space), c.GestureModifiers.GetValueOrDefault(ModifierKeys.Control));
                            binding.Command = c.Command;
                            var newBinding = (InputBinding)binding;
                            MainGrid.View.InputBindings.Add(newBinding);
                        }
                    }
                    // Set only after the grid was present, so a change seen before the grid exists
                    // does not block a later attempt.
                    bGesturesLoaded = true;
                }
            }
        }
        /// <summary>
        /// Standard dispose pattern; disposedValue makes repeated calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Unregistering stops the static Messenger from delivering to this control and
                    // keeping it reachable.
                    Messenger.Default.Unregister<RefreshMainDisplayMessage>(this, RefreshMainView);
                    Messenger.Default.Unregister<BestFitColumnsMessage>(this, ApplyBestFitColumns);
                    if (MainGrid != null)
                    {
                        MainGrid = null;
                    }
                }
                disposedValue = true;
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region  Grid and Column Events/Methods

        /// <summary>
        /// Supplies the result for columns whose sort mode is Custom. When no comparer is
        /// registered under the column's FieldName, the event is left unhandled and the grid sorts
        /// normally.
        /// </summary>
        private void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            IComparer<object> comparer = SortComparers.GetComparer(e.Column.FieldName);
            if (null != comparer)
            {
                e.Result = comparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Rebuilds the context menus from the view model's items. The column-header menu keeps the
        /// grid's own items, minus best fit and the column chooser, and inserts the view-model
        /// items from position 7 on. The row-cell menu is replaced outright by the same items.
        /// </summary>
        private void tRView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            List<ContextMenuItem> contextMenuItems = ((INavigatedViewModel)this.DataContext).ContextMenuItems;
            if (e.Customizations == null)
            {
                return;
            }

            if (contextMenuItems == null)
            {
                return;
            }

            if (e.MenuType == GridMenuType.Column)
            {
                //Remove Best Fit Column Items
                e.Customizations.Clear();
                e.Customizations.Add(new RemoveAction { ElementName = "BestFit" });
                e.Customizations.Add(new RemoveAction { ElementName = "BestFitColumns" });
                e.Customizations.Add(new RemoveAction { ElementName = "ItemColumnChooser" });
                // Position in the header menu where the first view-model item is inserted; it
                // advances by one per inserted item so items keep their list order.
                int insertIndex = 7;
                foreach (ContextMenuItem contextMenuItem in contextMenuItems)
                {
                    if (contextMenuItem.IsSeparator)
                    {
                        BarItemLinkSeparator separatorLink = new BarItemLinkSeparator();
                        BarItemLinkActionBase.SetItemLinkIndex(separatorLink, insertIndex);

                        e.Customizations.Add(separatorLink);
                    }
                    else
                    {
                        BarButtonItem item = new BarButtonItem
                        {
                            Content = contextMenuItem.Caption,
                            Command = contextMenuItem.Command,
                        };

                        if (contextMenuItem.GestureKey != null)
                        {
                            Key gestureKey = contextMenuItem.GestureKey.GetValueOrDefault(Key.Space);
                            ModifierKeys modifiers = contextMenuItem.GestureModifiers.GetValueOrDefault(ModifierKeys.Control);
                            item.ShowKeyGesture = true;
                            item.KeyGesture = new KeyGesture(gestureKey, modifiers, contextMenuItem.Gesture);
                        }

                        if (contextMenuItem.IsCheckable)
                        {
                            // Checkable items read a bool property named by CheckProperty from the
                            // DataContext by reflection; when it is true, the alternate caption is
                            // shown.
                            if (((bool)this.DataContext.GetType().GetProperty(contextMenuItem.CheckProperty).GetValue(this.DataContext)))
                            {
                                item.Content = contextMenuItem.AltCaption;
                            }
                        }

                        if (contextMenuItem.CheckProperty == "ShowGroupBy")
                        {
                            // The group-by toggle is left out of the header menu. Continuing here
                            // also skips the index increment, so no gap is left.
                            continue;
                        }
                        // The best-fit command gets no link index and is appended at the end
                        // instead. The decrement cancels the increment below, so the next item
                        // takes the freed position.
                        if (((INavigatedViewModel)this.DataContext).BestFitColumnsCommand != contextMenuItem.Command)
                        {
                            BarItemLinkActionBase.SetItemLinkIndex(item, insertIndex);
                        }
                        else
                        {
                            insertIndex--;
                        }

                        e.Customizations.Add(item);
                    }

                    insertIndex++;
                }
            }
            else
            {
                // Row-cell menus get every item, including group-by and best fit, in list order
                // with plain separators and no explicit positions.
                if ((e.MenuType == GridMenuType.RowCell) && (e.Customizations != null) && (contextMenuItems != null))
                {
                    e.Customizations.Clear();
                    foreach (ContextMenuItem contextMenuItem in contextMenuItems)
                    {
                        if (contextMenuItem.IsSeparator)
                        {
                            e.Customizations.Add(new BarItemSeparator());
                        }
                        else
                        {
                            BarButtonItem item = new BarButtonItem
                            {
                                Content = contextMenuItem.Caption,
                                Command = contextMenuItem.Command,
                            };

                            if (contextMenuItem.GestureKey != null)
                            {
                                Key gestureKey = contextMenuItem.GestureKey.GetValueOrDefault(Key.Space);
                                ModifierKeys modifiers = contextMenuItem.GestureModifiers.GetValueOrDefault(ModifierKeys.Control);
                                item.ShowKeyGesture = true;
                                item.KeyGesture = new KeyGesture(gestureKey, modifiers, contextMenuItem.Gesture);
                            }

                            if (contextMenuItem.IsCheckable)
                            {
                                if (((bool)this.DataContext.GetType().GetProperty(contextMenuItem.CheckProperty).GetValue(this.DataContext)))
                                {
                                    item.Content = contextMenuItem.AltCaption;
                                }
                            }

                            e.Customizations.Add(item);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Turns a row double-click into GridActionRequested. Shift on either side requests the
        /// alternate action. The event is marked handled so the grid does no default double-click
        /// handling.
        /// </summary>
        private void tRView_RowDoubleClick(object sender, DevExpress.Xpf.Grid.RowDoubleClickEventArgs e)
        {

            bool alternateAction = false;
            if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
            {
                alternateAction = true;
            }

            e.Handled = true;
            if (null != GridActionRequested)
            {
                this.GridActionRequested?.Invoke(this, new EventParamArgs { AlternateAction = alternateAction });
            }
        }

        #endregion

        /// <summary>
        /// Sorting changes row handles, so the matched-row map is re-keyed as soon as sorting ends.
        /// </summary>
        private void MainGrid_EndSorting(object sender, RoutedEventArgs e)
        {
            if (((INavigatedViewModel)this.DataContext).MatchedRows != null)
            {
                ResetMatchedRows(((INavigatedViewModel)this.DataContext).MatchedRows);
            }
        }

        /// <summary>
        /// When the view model asks for custom tooltips, passes the hovered row's data item to it
        /// so it can prepare hint text. A row with no data item marks the event handled, which
        /// stops that tooltip from opening.
        /// </summary>
        private void RowControl_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            if (sender != null && sender is RowControl && ((INavigatedViewModel)this.DataContext).ShowCustomToolTip)
            {
                object dataContext = ((RowControl)sender).DataContext;
                Type modelType1 = dataContext.GetType();
                RowData modelRowDataRow = (RowData)((RowControl)sender).DataContext;
                object modelRow = modelRowDataRow.Row;
                if (modelRow != null)
                {
                    ((SubjectSelectorViewModel)this.DataContext).UpdateHintData(modelRow);
                }
                else
                {
                    e.Handled = true;
                }
            }
        }
    }
}
