/*
 * Hosts a DevExpress grid (childInfoGrid) for one child list type, chosen by MyScreenType, and
 * keeps its columns, sorting, hidden-row filter and context menus in step with the rest of the
 * app. Messenger messages for best-fit and show-hidden are accepted only when their ChildListType
 * equals MyScreenType. SetupGridColumns rebuilds SortComparers and fills in each column setting,
 * and OnCustomColumnSort later looks comparers up by field name. UpdateColumnSettingsFromCurrent
 * and UpdateCurrentSortSettings read the live grid back into settings that SetupGridColumns and
 * SetupGridSorting can apply again. Dispose unregisters both messenger handlers and detaches the
 * grid.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.Xpf.Grid;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xaml;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for InfoGridView.xaml
    /// </summary>
    public partial class InfoGridView : UserControl, IDisposable
    {
        /// <summary>
        /// Raised on a row double-click, with AlternateAction true when either Shift key is held.
        /// </summary>
        public event EventHandler<EventParamArgs> GridActionRequested;
        /// <summary>
        /// Compared with the ChildListType of incoming messages; messages carrying a different type
        /// are ignored.
        /// </summary>
        public EChildListTabType MyScreenType { get; set; }
        /// <summary>
        /// Null until SetupGridColumns assigns a new collection, and replaced on each later call.
        /// </summary>
        public SortComparers SortComparers { get; set; }
        private Guid InfoGridViewGuid = Guid.NewGuid();
        /// <summary>
        /// Guards Dispose so that a second call does nothing.
        /// </summary>
        private bool _disposedValue;
        /// <summary>
        /// Passed into the SetShowHiddenMessage that SetupGridColumns builds for itself, which
        /// chooses whether SetHiddenRows acts.
        /// </summary>
        private EEditorContext _editorContext;

        public InfoGridView(EEditorContext editorContext)
        {
            InitializeComponent();

            _editorContext = editorContext;
            // Registered with this control as recipient; Dispose unregisters the same handlers.
            Messenger.Default.Register<SetShowHiddenMessage>(this, SetHiddenRows);
            Messenger.Default.Register<BestFitColumnsMessage>(this, ApplyBestFitColumns);

        }

        private void ApplyBestFitColumns(BestFitColumnsMessage obj)
        {
            // Both the list kind and the child list type must match, so best-fit requests for
            // other lists or tree views leave this grid alone.
            if (obj.ListType == EListControlTypes.Grid && obj.ChildListType == this.MyScreenType)
            {
                if (childInfoGrid is not null)
                {
                    // The cast assumes the grid's view is a TableView; any other view type throws
                    // InvalidCastException here.
                    var view = (TableView)childInfoGrid.View;
                    view.BestFitColumns();
                }
            }
        }

        private void SetHiddenRows(SetShowHiddenMessage msg)
        {
            if (msg.ChildListType == MyScreenType)
            {

                // Only the Document, Source and Repository contexts touch the filter; any other
                // context falls out of the switch and does nothing.
                switch (msg.EditorContext)
                {
                    case EEditorContext.Document:
                    case EEditorContext.Source:
                    case EEditorContext.Repository:
                        // Null when the grid has no HIDDEN column, in which case neither branch
                        // runs and the filter is left unchanged.
                        var hCol = childInfoGrid.Columns["RowData.Row.HIDDEN"];

                        if (msg.ShowHidden && hCol != null)  // Show all rows
                        {
                            // Clears only the filter on the HIDDEN column, so every row shows
                            // whatever its flag.
                            childInfoGrid.ClearColumnFilter("RowData.Row.HIDDEN");
                        }
                        else if (hCol != null)  // Otherwise, hide them
                        {
                            // Sets the grid's whole FilterString to this one condition, so only
                            // rows whose HIDDEN value is False remain.
                            childInfoGrid.FilterString = "([RowData.Row.HIDDEN] = False)";
                        }

                        return;
                }
            }
        }

        /// <summary>
        /// Walks the grid's columns and, for each, takes the first setting whose field name
        /// matches, writing back width, visibility and visible index. The setting objects are
        /// changed in place and added to the new collection, so the result shares them with
        /// colSettings, follows grid column order, and drops settings that match no column. For
        /// RIN, USERID, AFN and FSFT, IsChecked follows Visible only when primaryWasPrevSet is
        /// true; every other matched column always copies Visible into IsChecked.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryWasPrevSet)
        {
            var newColSet = new ObservableCollection<MainGridColumnSettings>();

            // Returns an empty collection rather than null, so callers can iterate the result
            // without a null check.
            if (childInfoGrid is null || childInfoGrid.Columns is null || colSettings is null)
            {
                LogUtil.Log("InfoGridView.UpdateColumnSettingsFromCurrent:  Returned empty col set due to null childInfoGrid or colSettings", Common.ELogPriority.Warning);
                return newColSet;
            }

            // Note that the columns will only exist if they are currently visible, which is what we want, because we only want to remember visible columns.
            foreach (GridColumn col in childInfoGrid.Columns)
            {
                foreach (MainGridColumnSettings setting in colSettings)
                {
                    if (MatchTests.FieldNameMatch(setting.FieldName, col.FieldName))  // We found the data column
                    {
                        switch (setting.FieldName)  // Populate the data column and add it to the new collection
                        {
                            case "RIN":
                            case "USERID":
                            case "AFN":
                            case "FSFT":
                                setting.Width = col.ActualWidth;
                                setting.Visible = col.Visible;
                                setting.PositionIndex = col.ActualVisibleIndex;
                                if (primaryWasPrevSet)
                                {
                                    setting.IsChecked = setting.Visible;
                                }
                                newColSet.Add(setting);
                                break;

                            default:
                                setting.Width = col.ActualWidth;
                                setting.Visible = col.Visible;
                                setting.IsChecked = setting.Visible;
                                setting.PositionIndex = col.ActualVisibleIndex;
                                newColSet.Add(setting);
                                break;
                        }
                        // Leaves the inner loop at the first match, so each grid column adds at
                        // most one setting.
                        break;
                    }
                }

            }

            return newColSet;
        }

        /// <summary>
        /// Captures the grid's sort list in order. SortDir holds the ListSortDirection cast to int
        /// (Ascending 0, Descending 1), which SetupGridSorting casts back.
        /// </summary>
        public List<GridSortSettings> UpdateCurrentSortSettings()
        {
            var sortList = new List<GridSortSettings>();
            if (childInfoGrid is not null && childInfoGrid.SortInfo is not null)
            {
                foreach (GridSortInfo sortInfo in childInfoGrid.SortInfo)
                {
                    var sortSetting = new GridSortSettings() { MappingName = sortInfo.FieldName, SortDir = (int)sortInfo.SortOrder };
                    sortList.Add(sortSetting);
                }
            }

            return sortList;
        }

        /// <summary>
        /// Case-insensitive match on field name that counts only visible columns. It reads
        /// childInfoGrid without a null check; its one caller checks first.
        /// </summary>
        private bool ColumnsContainItem(string mappingName)
        {
            foreach (GridColumn col in childInfoGrid.Columns)
            {
                if (col.Visible && string.Compare(col.FieldName, mappingName, true) == 0)
                {
                    return true;
                }
            }

            return false;

        }

        /// <summary>
        /// Clears the current sort before adding anything, so a null or empty list leaves the grid
        /// unsorted. Entries are added in list order, which sets their sort priority. Entries whose
        /// column is missing or hidden are skipped.
        /// </summary>
        public void SetupGridSorting(List<GridSortSettings> sortSettings)
        {
            if (childInfoGrid is not null && childInfoGrid.SortInfo is not null)
            {
                childInfoGrid.SortInfo.Clear();

                if (sortSettings is not null)
                {
                    foreach (var sortSetting in sortSettings)
                    {
                        if (ColumnsContainItem(sortSetting.MappingName))
                        {
                            childInfoGrid.SortInfo.Add(new GridSortInfo() { FieldName = sortSetting.MappingName, SortOrder = (System.ComponentModel.ListSortDirection)sortSetting.SortDir });
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Registers a comparer for the column in SortComparers under the prefixed field name and
        /// returns the sort mode for that column. Custom is returned only when a comparer was
        /// registered on a path that sets it; every other path returns Default.
        /// </summary>
        private DevExpress.XtraGrid.ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            DevExpress.XtraGrid.ColumnSortMode sortMode = DevExpress.XtraGrid.ColumnSortMode.Default;
            // The prefix makes the key match the grid column's FieldName that OnCustomColumnSort
            // looks up. For example "EVENT1DATE" becomes "RowData.Row.EVENT1DATE", and its
            // upper-case form passes the ROWDATA.ROW.EVENT1 test below.
            FieldName = "RowData.Row." + FieldName;
            switch (SortComparerType)
            {
                case ESortComparerType.NumericTextAltID:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextAComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericTextUID:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextUComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.Year:
                    SortComparers.Add(new SortComparer() { Comparer = new DocumentYearComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                // The comparer depends on the field name: EVENT1, EVENT2 and EVENT3 prefixes, or
                // exactly TARGETDATE. A name matching none registers nothing and stays Default.
                case ESortComparerType.EventDate:
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT1"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event1DateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT2"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event2DateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT3"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event3DateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper() == "ROWDATA.ROW.TARGETDATE")
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new TargetDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }

                    break;
                case ESortComparerType.SubjectName:
                    SortComparers.Add(new SortComparer() { Comparer = new SubjectNameComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                // CREATE and UPDATE prefixes choose the created or updated comparer; any other
                // DateTime column registers nothing and stays Default.
                case ESortComparerType.DateTime:
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.CREATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new CreatedDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.UPDATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new UpdatedDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    break;
                // This case and NumericTextRIN register a comparer but do not change sortMode,
                // which stays Default.
                case ESortComparerType.NumericTextID:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextIDComparer(), PropertyName = FieldName });
                    break;
                case ESortComparerType.NumericTextRIN:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextRINComparer(), PropertyName = FieldName });
                    break;
                case ESortComparerType.PackedDate:
                    SortComparers.Add(new SortComparer() { Comparer = new PackedDateComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                // An unknown comparer type registers nothing.
                default:
                    break;
            }
            return sortMode;
        }

        /// <summary>
        /// Prepares the table view and fills in each column setting in place: default width, sort
        /// mode with its comparer, DevExpress alignment and best-fit rules. An exception is logged
        /// and not rethrown, and the hidden-row filter step after the try block still runs.
        /// </summary>
        public void SetupGridColumns(ObservableCollection<MainGridColumnSettings> colSettings, bool includeSelectorColumn = false)
        {
            try
            {
                // A new collection here means comparers from an earlier call do not build up as
                // duplicates.
                SortComparers = new SortComparers();
                var view = ((TableView)childInfoGrid.View);
                view.RowMinHeight = 24;

                view.ShowCheckBoxSelectorColumn = includeSelectorColumn;
                view.RetainSelectionOnClickOutsideCheckBoxSelector = false;

                view.CheckBoxSelectorColumnWidth = 50;

                foreach (MainGridColumnSettings src in colSettings)
                {
                    // Only visible columns with a width below 1 get the width of 100; hidden
                    // columns keep the width they had.
                    if (src.Visible && src.Width < 1)
                    {
                        src.Width = 100;
                    }
                    // Sets up the comparer and the column's sort mode in one call;
                    // SortComparerType is stored as an int and cast to the enum.
                    src.SortMode = AddSortComparer((ESortComparerType)src.SortComparerType, src.FieldName);
                    // Maps the WPF alignment onto the DevExpress one; Justify and any other value
                    // fall through to Default.
                    if (src.TextAlignment == System.Windows.TextAlignment.Left)
                    {
                        src.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left;
                    }
                    else if (src.TextAlignment == System.Windows.TextAlignment.Center)
                    {
                        src.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center;
                    }
                    else if (src.TextAlignment == System.Windows.TextAlignment.Right)
                    {
                        src.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right;
                    }
                    else
                    {
                        src.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Default;
                    }

                    // ID columns fit to their header text only, ALTERNATEID also gets a minimum
                    // width of 80, and the long free-text columns are left out of best-fit.
                    switch (src.MappingName)
                    {
                        case "DOCUMENTID":
                        case "SOURCEID":
                        case "REPOSITORYID":
                        case "SUBJECTID":
                        case "PROJECTID":
                        case "RESEARCHOBJECTIVEID":
                        case "TASKID":
                            src.BestFitArea = BestFitArea.Header;
                            break;

                        case "ALTERNATEID":
                            src.BestFitArea = BestFitArea.Header;
                            src.MinWidth = 80;
                            break;

                        case "COMMENTS":
                        case "DESCRIPTION":
                        case "REMARKS":
                            src.AllowBestFit = false;
                            break;

                        default:
                            break;
                    }

                }

            }
            catch (Exception ex)
            {
                LogUtil.Log("MainGridView: An error occurred while setting up the grid columns", Common.ELogPriority.Information);
                LogUtil.LogException(ex);
            }

            // Calls SetHiddenRows directly rather than through the messenger, so only this view is
            // affected. With ShowHidden false, a Document, Source or Repository context starts
            // with hidden rows filtered out.
            if (childInfoGrid.Columns["RowData.Row.HIDDEN"] != null)
            {
                var msg = new SetShowHiddenMessage() { ChildListType = this.MyScreenType, EditorContext = this._editorContext, ShowHidden = false };
                SetHiddenRows(msg);
            }
        }

        /// <summary>
        /// Only the disposing path releases anything; the flag is set either way, so later calls do
        /// nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    Messenger.Default.Unregister<SetShowHiddenMessage>(this, SetHiddenRows);
                    Messenger.Default.Unregister<BestFitColumnsMessage>(this, ApplyBestFitColumns);

                    if (childInfoGrid != null)
                    {
                        // Removes the grid from the layout, clears Content and drops the field, so
                        // later code that null-checks childInfoGrid skips its work.
                        rootGrid.Children.Remove(childInfoGrid);
                        this.Content = null;
                        childInfoGrid.ReleaseMouseCapture();
                        childInfoGrid = null;
                    }

                }
                _disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Finds the comparer by the column's FieldName, the same prefixed key AddSortComparer
        /// stored. With no comparer, Handled stays false and the grid sorts the column its own way.
        /// </summary>
        private void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            var cmp = SortComparers.GetComparer(e.Column.FieldName);
            if (cmp != null)
            {
                e.Result = cmp.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }
        }

        private void TCIView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            bool alternateAction = false;

            if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
            {
                alternateAction = true;
            }
            // Marked handled before the event is raised, so the grid does no further processing of
            // the double-click.
            e.Handled = true;

            if (GridActionRequested != null)
            {
                GridActionRequested?.Invoke(this, new EventParamArgs() { AlternateAction = alternateAction });
            }

        }

        private void TCIView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (e.Customizations != null)
            {
                if (e.MenuType == GridMenuType.Column)
                {
                    // Clear the standard column menu
                    e.Customizations.Clear();
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemSortAscending" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemSortDescending" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemClearSorting" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemColumnChooser" });

                    // Starting mid-list of the desired position...
                    int idx = 4;     // 4 is the number of separators we use prior to the first data item

                    // Add our context menu items
                    var menuItems = ((IInfoGridViewModel)this.DataContext).CtrlContextMenuItems ?? new List<ContextMenuItem>();
                    // Each item gets the next menu slot, starting at 4. The best-fit item is added
                    // without an index, and idx is lowered first so that its idx++ leaves the
                    // count unchanged. Example: items A, BestFit, B give A slot 4, BestFit no
                    // slot, and B slot 5. A separator also uses up a slot.
                    foreach (ContextMenuItem item in menuItems)
                    {
                        if (item.IsSeparator)
                        {
                            var separator = new BarItemLinkSeparator();
                            BarItemLinkActionBase.SetItemLinkIndex(separator, idx);
                            e.Customizations.Add(separator);
                        }
                        else
                        {
                            var menuItem = new BarButtonItem { Content = item.Caption, Command = item.Command };
                            if (item.IsCheckable)
                            {
                                // Reads the bool property named by CheckProperty from the
                                // DataContext by reflection. The property must exist and be a
                                // bool, or this line throws. When it is true, AltCaption replaces
                                // Caption.
                                var isChecked = (bool)DataContext.GetType().GetProperty(item.CheckProperty).GetValue(DataContext);
                                if (isChecked)
                                {
                                    menuItem.Content = item.AltCaption;
                                }
                            }
                            // The continue also skips idx++, so a skipped ShowGroupBy item takes
                            // no slot.
                            if (item.CheckProperty == "ShowGroupBy") continue;  // For now at least, we don't have any use for this.

                            // Our grid always has at least one column sorted, so we want BestFit to appear above the sort-by items.
                            if (((IInfoGridViewModel)this.DataContext).BestFitColumnsCommand != item.Command)
                            {
                                // Pins the item at the current slot; the best-fit item skips this
                                // and is placed by the menu without an index.
                                BarItemLinkActionBase.SetItemLinkIndex(menuItem, idx);

                            } else
                            {
                                idx--;
                            }
                            e.Customizations.Add(menuItem);
                        }
                        idx++;
                    }
                }
                else if (e.MenuType == GridMenuType.RowCell)
                {
                    // The row menu is cleared and rebuilt with no indexes, so its items appear in
                    // the order of RowContextMenuItems.
                    e.Customizations.Clear();

                    // A null item list becomes an empty one, which leaves the row menu empty.
                    var menuItems = ((IInfoGridViewModel)DataContext).RowContextMenuItems ?? new List<ContextMenuItem>();
                    foreach (var item in menuItems)
                    {
                        if (item.IsSeparator)
                        {
                            e.Customizations.Add(new BarItemSeparator());
                        }
                        else
                        {
                            var menuItem = new BarButtonItem { Content = item.Caption, Command = item.Command };
                            if (item.IsCheckable)
                            {
                                var isChecked = (bool)DataContext.GetType().GetProperty(item.CheckProperty).GetValue(DataContext);
                                if (isChecked)
                                {
                                    menuItem.Content = item.AltCaption;
                                }
                            }

                            e.Customizations.Add(menuItem);
                        }
                    }
                }


            }
        }
    }
}
