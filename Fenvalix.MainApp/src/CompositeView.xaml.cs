/*
 * Hosts a DevExpress tree grid (TreeGrid with its TreeListView tRView) that shows hierarchical
 * list items and talks to a DataContext that is cast to INavigatedViewModel wherever it is used.
 * Callers configure it in steps: SetupGridColumns prepares column settings and builds a fresh
 * SortComparers set, SetupGridSorting applies saved sorts, and SetupFilter attaches a node filter
 * command; UpdateColumnSettingsFromCurrent and UpdateCurrentSortSettings read the grid state back
 * for saving. Children are loaded when a node expands, through the view model's
 * TreeGridLoadCommand, and expand buttons follow each item's CHILDCOUNT. Search matches are kept
 * as a row-handle to record-index dictionary that is rebuilt after every sort. The control
 * registers for RefreshMainDisplayMessage on construction and must be disposed to unregister.
 */
using Fenvalix.Common;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;

using System.Windows.Input;

using System.Windows.Controls;
using DevExpress.Xpf.Bars;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;
using DevExpress.Xpf.Controls;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.Data;
using DevExpress.Data.TreeList;
using DevExpress.Utils;
using DevExpress.XtraGrid;
using TreeListView = DevExpress.Xpf.Grid.TreeListView;

using System.Linq;
using System.Windows;
using Fenvalix.AccessSupport;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for CompositeView.xaml
    /// </summary>
    public partial class CompositeView : UserControl, IDisposable
    {
        /// <summary>
        /// Guards Dispose(bool) so that the unregister and cleanup run once; any later calls do
        /// nothing.
        /// </summary>
        private bool disposedValue;
        /// <summary>
        /// Set once the context-menu key bindings have been added to the view, so a later items
        /// source change does not add the same bindings again.
        /// </summary>
        private bool bGesturesLoaded;

        /// <summary>
        /// Raised on a Shift+double-click in a row, with AlternateAction set to true.
        /// </summary>
        public event System.EventHandler<EventParamArgs> ItemActionRequested;
        /// <summary>
        /// Compared with each RefreshMainDisplayMessage's ScreenType so that only messages for this
        /// screen refresh the grid.
        /// </summary>
        public EClzScreenTypes MyScreenType { get; set; }
        /// <summary>
        /// Replaced by a new instance on every SetupGridColumns call and read by
        /// tRView_CustomColumnSort to find a comparer for a column.
        /// </summary>
        public SortComparers SortComparers { get; set; }
        /// <summary>
        /// Highest 0-based node level that tRView_NodeExpanding lets expand; reset to 99 here and
        /// on every refresh message.
        /// </summary>
        public int MaxExpandAllLevel { get; set; }


        public CompositeView()
        {
            InitializeComponent();
            // The messenger holds this registration until Dispose unregisters the same handler.
            Messenger.Default.Register<RefreshMainDisplayMessage>(this, RefreshMainView);
            MaxExpandAllLevel = 99;
        }

        #region Public Methods 

        /// <summary>
        /// Walks the grid columns in their current order and, for each one, finds the first setting
        /// whose FieldName matches under MatchTests.FieldNameMatch, then copies the actual width,
        /// visibility and visible index into that setting. The same setting objects are changed in
        /// place and returned in grid column order; settings with no matching column are left out.
        /// A null grid, column list or input returns an empty collection, and an exception is
        /// logged and returns whatever was collected up to that point.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryWasPrevSet)
        {
            ObservableCollection<MainGridColumnSettings> updatedMCSettings = new ObservableCollection<MainGridColumnSettings>();

            try
            {
                if ((TreeGrid == null) || (TreeGrid.Columns == null) || (colSettings == null))
                {
                    return updatedMCSettings;
                }

                foreach (GridColumn gridCol in TreeGrid.Columns)
                {
                    foreach (MainGridColumnSettings mcsetting in colSettings)
                    {
                        if (MatchTests.FieldNameMatch(mcsetting.FieldName, gridCol.FieldName))
                        {
                            switch (mcsetting.FieldName)
                            {
                                // For these four fields IsChecked follows visibility only when
                                // primaryWasPrevSet is true; otherwise their existing IsChecked
                                // value is kept, while every other field always syncs IsChecked to
                                // visibility.
                                case "RIN":
                                case "USERID":
                                case "AFN":
                                case "FSFT":
                                    mcsetting.Width = gridCol.ActualWidth;
                                    mcsetting.Visible = gridCol.Visible;
                                    mcsetting.PositionIndex = gridCol.ActualVisibleIndex;

                                    if (primaryWasPrevSet)
                                    {
                                        mcsetting.IsChecked = mcsetting.Visible;
                                    }

                                    updatedMCSettings.Add(mcsetting);
                                    break;
                                default:
                                    mcsetting.Width = gridCol.ActualWidth;
                                    mcsetting.Visible = gridCol.Visible;
                                    mcsetting.IsChecked = mcsetting.Visible;
                                    mcsetting.PositionIndex = gridCol.ActualVisibleIndex;

                                    updatedMCSettings.Add(mcsetting);
                                    break;
                            }

                            // Leaves only the inner loop, so each grid column updates at most one
                            // setting; a duplicate setting for the same field after the first is
                            // never updated or returned.
                            break; // found a match and updated col settings, jump out of search
                        }
                    }

                }
            }
            catch (System.Exception exc)
            {
                LogUtil.Log("MainGridView: An error occurred while updating the column Settings from Current.", ELogPriority.Information);
                LogUtil.LogException(exc);
            }

            return updatedMCSettings;
        }

        /// <summary>
        /// Converts the grid's sort list into GridSortSettings in the same order; SortDir stores
        /// the ListSortDirection as an int, which SetupGridSorting casts back.
        /// </summary>
        public List<GridSortSettings> UpdateCurrentSortSettings()
        {
            List<GridSortSettings> updatedSortSettings = new List<GridSortSettings>();

            if ((TreeGrid != null) && (TreeGrid.SortInfo != null))
            {
                foreach (GridSortInfo sortInfo in TreeGrid.SortInfo)
                {
                    updatedSortSettings.Add(new GridSortSettings { MappingName = sortInfo.FieldName, SortDir = (int)sortInfo.SortOrder });
                }
            }
            return updatedSortSettings;
        }


        /// <summary>
        /// Field names are compared case-insensitively, and only visible columns count, so a sort
        /// on a hidden column is treated as not present.
        /// </summary>
        private bool ColumnsContainItem(string mappingName)
        {
            foreach (GridColumn col in TreeGrid.Columns)
            {
                if ((col.Visible) && (string.Compare(col.FieldName, mappingName, true) == 0))
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Clears the grid's current sorts and then re-adds the saved ones in list order. A null
        /// list leaves the grid unsorted, and entries whose column is missing or hidden are
        /// skipped.
        /// </summary>
        public void SetupGridSorting(List<GridSortSettings> sortSettings)
        {
            if (TreeGrid.SortInfo != null)
            {
                TreeGrid.SortInfo.Clear();
                if (sortSettings != null)
                {
                    foreach (GridSortSettings ss in sortSettings)
                    {
                        if (ColumnsContainItem(ss.MappingName))
                        {
                            TreeGrid.SortInfo.Add(new GridSortInfo { FieldName = ss.MappingName, SortOrder = (ListSortDirection)ss.SortDir });
                        }
                    }
                }
            }
        }

        public void CollapseAll()
        {
            // Collapses every node in the tree view.
            tRView.CollapseAllNodes();

        }


        /// <summary>
        /// After the grid re-sorts, the row handles stored as keys in the view model's MatchedRows
        /// no longer line up with the same records, so they are looked up again from their record
        /// indexes.
        /// </summary>
        private void TreeGrid_EndSorting(object sender, RoutedEventArgs e)
        {
            if (((INavigatedViewModel)this.DataContext).MatchedRows != null)
            {
                ResetMatchedRows(((INavigatedViewModel)this.DataContext).MatchedRows);
            }
        }

        /// <summary>
        /// Looks up a comparer by the column's field name and compares the two nodes' Content
        /// objects with it. When no comparer is found, Handled stays false and the grid sorts the
        /// column its own way.
        /// </summary>
        private void tRView_CustomColumnSort(object sender, TreeListCustomColumnSortEventArgs e)
        {

            IComparer<object> comparer = SortComparers.GetComparer(e.Column.FieldName);
            if (comparer != null)
            {
                e.Result = comparer.Compare(e.Node1.Content, e.Node2.Content);
                e.Handled = true;
            }
        }


        /// <summary>
        /// Registers a comparer in SortComparers for the given comparer type and returns Custom
        /// when one was added, or Default when none was. Example: type SCompEsfDates with field
        /// "Event2Date" becomes "RowData.Row.Event2Date", whose upper-case form starts with
        /// "ROWDATA.ROW.EVENT2", so an Event2DateComparer is added and the result is Custom.
        /// </summary>
        private ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            ColumnSortMode sortMode = ColumnSortMode.Default;

            // The prefix is added before the StartsWith checks below, which is why every checked
            // prefix begins with "ROWDATA.ROW.". Reassigning the parameter does not change the
            // caller's setting.
            FieldName = "RowData.Row." + FieldName;
            switch (SortComparerType)
            {
                case ESortComparerType.SCompRINAF:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.NumericTextUID:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextUComparer(), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.SCompE1E2E3Date:
                    SortComparers.Add(new SortComparer() { Comparer = new DocumentYearComparer(), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.SCompEsfDates:
                    // The prefixes are tried in order and the first match wins; a field that
                    // matches none of the four adds no comparer and keeps the Default sort mode.
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT1"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event1DateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT2"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event2DateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT3"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event3DateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.COLUMN3"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new EventVDateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    break;

                case ESortComparerType.SubjectName:
                    SortComparers.Add(new SortComparer() { Comparer = new SubjectNameComparer(), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.DateTime:
                    // Only fields beginning with CREATE, UPDATE or EXPDATE get a date comparer;
                    // any other field of this type adds no comparer and sorts as Default.
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.CREATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new CreatedDateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.UPDATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new UpdatedDateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EXPDATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new ExportedDateComparer(), PropertyName = FieldName });
                        sortMode = ColumnSortMode.Custom;
                    }
                    break;

                case ESortComparerType.NumericTextID:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextIDComparer(), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.SCompLocRin:
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextRINComparer(), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.PackedDate:
                    SortComparers.Add(new SortComparer() { Comparer = new PackedDateComparer(), PropertyName = FieldName });
                    sortMode = ColumnSortMode.Custom;
                    break;

                case ESortComparerType.Normal:
                default:
                    // DevExpress handles all the other column types as they expect. No need to add an additional comparer.
                    break;
            }

            return sortMode;
        }


        /// <summary>
        /// Prepares each column setting in place for display: sets a default width, the sort mode
        /// returned by AddSortComparer, the DevExpress alignment and, for four user-defined fields,
        /// a header taken from the view model. An exception is logged, and settings handled before
        /// it keep their changes.
        /// </summary>
        public void SetupGridColumns(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryExternalSet, bool includeSelectorColumn = false)
        {
            try
            {
                // A new set is created so that comparers registered for an earlier column layout
                // do not build up across calls.
                SortComparers = new SortComparers();
                ((TreeListView)TreeGrid.View).RowMinHeight = 24;
                foreach (MainGridColumnSettings mcsetting in colSettings)
                {
                    // A visible column with a width below 1 is given 100; hidden columns keep
                    // their stored width.
                    if ((mcsetting.Visible) && (mcsetting.Width < 1))
                    {
                        mcsetting.Width = 100;
                    }

                    // Records Custom or Default per column according to whether a comparer was
                    // registered for its field.
                    mcsetting.SortMode = AddSortComparer((ESortComparerType)mcsetting.SortComparerType, mcsetting.FieldName);



                    // Maps WPF TextAlignment to the DevExpress editor alignment; Justify, which
                    // has no DevExpress counterpart, becomes Default.
                    if (mcsetting.TextAlignment == TextAlignment.Left)
                    {
                        mcsetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left;
                    }
                    else if (mcsetting.TextAlignment == TextAlignment.Center)
                    {
                        mcsetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center;
                    }
                    else if (mcsetting.TextAlignment == TextAlignment.Right)
                    {
                        mcsetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right;
                    }
                    else  // mcsetting.TextAlignment == TextAlignment.Justify
                    {
                        mcsetting.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Default;
                    }
                    // These names are compared exactly and case-sensitively; ALTFIELD1, ALTFIELD2,
                    // USERFIELD1 and USERFIELD2 map to user field texts 1 to 4 in that order.
                    if (mcsetting.FieldName == "ALTFIELD1")
                    {
                        mcsetting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(1);
                    }
                    else if (mcsetting.FieldName == "ALTFIELD2")
                    {
                        mcsetting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(2);
                    }
                    else if (mcsetting.FieldName == "USERFIELD1")
                    {
                        mcsetting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(3);
                    }
                    else if (mcsetting.FieldName == "USERFIELD2")
                    {
                        mcsetting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(4);
                    }
                }

            }
            catch (System.Exception exc)
            {
                LogUtil.Log("MainGridView: An error occurred while setting up the grid columns", ELogPriority.Information);
                LogUtil.LogException(exc);
            }
        }


        /// <summary>
        /// Hands node filtering to the given command; nothing happens when the grid or its view is
        /// not yet available.
        /// </summary>
        public void SetupFilter(DevExpress.Mvvm.ICommand<DevExpress.Mvvm.Xpf.NodeFilterArgs> customFilterCommand)
        {
            if ((TreeGrid != null) && (TreeGrid.View != null))
            {
                ((TreeListView)(TreeGrid.View)).CustomNodeFilterCommand = customFilterCommand;
            }
        }


        /// <summary>
        /// Message handler. MaxExpandAllLevel is reset before the check below, so messages meant
        /// for other lists or screens also reset it.
        /// </summary>
        private void RefreshMainView(RefreshMainDisplayMessage msg)
        {
            MaxExpandAllLevel = 99;

            // figure out if this is our list
            if ((msg.ListType != EListControlTypes.Tree) || (msg.ScreenType != MyScreenType)) 
            {
                return;
            }

            // After reloading the data, the expand button on each node in the view's Nodes
            // collection is shown only when HasChildren reports a CHILDCOUNT above zero.
            if ((TreeGrid != null) && (msg.RefreshDataNeeded))
            {
                TreeGrid.RefreshData();
                foreach (TreeListNode node in ((TreeListView)TreeGrid.View).Nodes)
                {
                    node.IsExpandButtonVisible = HasChildren(node.Content) ? DefaultBoolean.True : DefaultBoolean.False;
                }
            }


        }

        /// <summary>
        /// Returns the Content of the root ancestor of the focused node, so focusing a child still
        /// reports its top-level item; returns null when no node has focus.
        /// </summary>
        public object GetCurrentContent()
        {
            TreeListNode node = ((TreeListView)TreeGrid.View).FocusedNode;

            if (node == null)
            {
                return null;
            }
            node = TreeListNodeHelper.RootNode(node);

            return node.Content;
        }

        /// <summary>
        /// Clears any selection, then focuses, selects and scrolls to the node that holds the given
        /// content, which therefore must be present in the tree.
        /// </summary>
        public void SelectNode(object content)
        {
            TreeGrid.UnselectAll();

            TreeListNode node = ((TreeListView)TreeGrid.View).GetNodeByContent(content);
            ((TreeListView)TreeGrid.View).FocusedRowHandle = node.RowHandle;
            TreeGrid.SelectItem(node.RowHandle);
            ((TreeListView)TreeGrid.View).ScrollIntoView(node.RowHandle);
        }


        /// <summary>
        /// Records a match as row handle mapped to record index; the SortedDictionary keeps its
        /// entries ordered by row handle.
        /// </summary>
        public void AddMatch(SortedDictionary<int, int> matchedRows, object content, int recordIndex)
        {
            Int32 rowHandle = ((TreeListView)TreeGrid.View).GetNodeByContent(content).RowHandle;
            // An Int32.MinValue handle is not stored and only writes a console line. Adding a
            // handle that is already a key makes SortedDictionary.Add throw.
            if (rowHandle != Int32.MinValue)
            {
                matchedRows.Add(rowHandle, recordIndex);
            }
            else
            {
                Console.WriteLine(string.Format("Handle {0} already exists.  {1}", rowHandle.ToString(), recordIndex.ToString()));
            }
            
        }


        /// <summary>
        /// Rebuilds the dictionary in place after the grid order changes, keeping each record index
        /// but finding its current row handle. Example: {5:12, 9:3}, where record 12 now sits at
        /// handle 2 and record 3 at handle 7, becomes {2:12, 7:3}.
        /// </summary>
        public void ResetMatchedRows(SortedDictionary<int, int> matchedRows)
        {
            if (matchedRows.Count > 0)
            {
                // The record indexes are copied out first because the dictionary cannot be changed
                // while it is being enumerated, and it is cleared before the new handles are
                // added.
                List<int> recordIndexes = new List<int>();

                foreach (var p in matchedRows)
                {
                    recordIndexes.Add(p.Value);
                }
                matchedRows.Clear();
                foreach (var recordIndex in recordIndexes)
                {
                    int handle = ((TreeListView)TreeGrid.View).GetNodeByContent(((INavigatedViewModel)this.DataContext).GetContentByIndex(recordIndex)).RowHandle;
                    // Records whose content no longer maps to a non-negative row handle are
                    // dropped from the matches.
                    if (handle >= 0)
                    {
                        matchedRows.Add(handle, recordIndex);
                    }
                }
            }
        }


        #endregion

        /// <summary>
        /// Null returns false; any other object must be a BaseListItemModel, or the cast throws.
        /// </summary>
        public bool HasChildren(object data)
        {
            return (data != null) && ((BaseListItemModel)data).CHILDCOUNT > 0;
        }

        #region Events 

        /// <summary>
        /// Lets the view model load a node's children just before it opens, and wraps the load in
        /// Begin/EndDataUpdate so the grid updates once instead of once per added child. Expansion
        /// is then allowed only when the node's 0-based level is at most MaxExpandAllLevel and the
        /// node has child nodes after loading.
        /// </summary>
        private void tRView_NodeExpanding(object sender, TreeListNodeAllowEventArgs e)
        {
            if (TreeGrid == null)
            {
                return;
            }

            TreeGrid.BeginDataUpdate();

            TreeListNode node = e.Node;

            if (((INavigatedViewModel)this.DataContext).TreeGridLoadCommand.CanExecute(node))
            {
                ((INavigatedViewModel)this.DataContext).TreeGridLoadCommand.Execute(node);
            }

            // if current node level {0-based}
            e.Allow = ((node.Level <= MaxExpandAllLevel) && (((BaseListItemModel)node.Content).CHILDNODES.Count > 0));

            TreeGrid.EndDataUpdate();
        }

        /// <summary>
        /// Builds the grid's context menus from the view model's ContextMenuItems. The column
        /// header menu has its default entries cleared, removes BestFit, BestFitColumns and the
        /// column chooser, and inserts the custom items at link positions starting at 4. The group
        /// panel menu lists every item in order with no positions.
        /// </summary>
        private void tRView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            List<ContextMenuItem> menuItems = ((INavigatedViewModel)this.DataContext).ContextMenuItems;

            if ((e.Customizations != null) && (menuItems != null))
            {
                if (e.MenuType == GridMenuType.Column)
                {
                    e.Customizations.Clear();

                    e.Customizations.Add(new RemoveAction { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemColumnChooser" });

                    // Insert line dividers after default listed items
                    int index = 4;

                    // Each separator or button moves the position on by one. A ShowGroupBy item
                    // leaves through continue and uses no position. The Choose Columns item gets
                    // no position, and its decrement is cancelled by the increment below. Example:
                    // starting at 4 with items A, Choose Columns and B, A is placed at 4 and B at
                    // 5.
                    foreach (ContextMenuItem c in menuItems)
                    {
                        if (c.IsSeparator)
                        {
                            BarItemLinkSeparator s = new BarItemLinkSeparator();
                            BarItemLinkActionBase.SetItemLinkIndex(s, index);
                            e.Customizations.Add(s);
                        }
                        else
                        {

                            BarButtonItem b = new BarButtonItem { Content = c.Caption, Command = c.Command };

                            if (c.GestureKey != null)
                            {
                                b.ShowKeyGesture = true;
                                // With no modifiers given, the gesture defaults to Control;
                                // c.Gesture is the display text shown beside the item.
                                b.KeyGesture = new KeyGesture((Key)c.GestureKey, c.GestureModifiers.GetValueOrDefault(ModifierKeys.Control), c.Gesture);
                            }
                            if (c.IsCheckable)
                            {
                                // For checkable items, the bool property named by CheckProperty is
                                // read from the DataContext by reflection, and when it is true the
                                // item shows AltCaption; the property must exist and hold a bool,
                                // or this line throws.
                                if ((bool)this.DataContext.GetType().GetProperty(c.CheckProperty).GetValue(this.DataContext))
                                {
                                    b.Content = c.AltCaption;
                                }
                            }

                            // The item is built but skipped here, so ShowGroupBy never appears in
                            // the column header menu.
                            if (c.CheckProperty == "ShowGroupBy")
                            {
                                continue; // show group by doesn't do anything for tree views, drop it
                            }

                            // The Choose Columns option is spaced extra apart, that # is not used
                            if (((INavigatedViewModel)this.DataContext).ChooseColumnsCommand != c.Command)
                            {
                                BarItemLinkActionBase.SetItemLinkIndex(b, index);
                            }
                            else
                            {
                                // I don't know why, but we need a lower number here to get the same effect for some reason
                                index--;
                            }
                            e.Customizations.Add(b);
                        }
                        index++;
                    }
                }
                else if (e.MenuType == GridMenuType.GroupPanel)
                {
                    if ((e.Customizations != null) && (menuItems != null))
                    {
                        e.Customizations.Clear();
                        // Unlike the column header menu, this list keeps every item, ShowGroupBy
                        // included, and uses plain separators without positions.
                        foreach (ContextMenuItem c in menuItems)
                        {
                            if (c.IsSeparator)
                            {
                                e.Customizations.Add(new BarItemSeparator());
                            }
                            else
                            {
                                BarButtonItem b = new BarButtonItem { Content = c.Caption, Command = c.Command };

                                if (c.GestureKey != null)
                                {
                                    b.ShowKeyGesture = true;
                                    b.KeyGesture = new KeyGesture((Key)c.GestureKey, c.GestureModifiers.GetValueOrDefault(ModifierKeys.Control), c.Gesture);
                                }
                                if (c.IsCheckable)
                                {
                                    if ((bool)this.DataContext.GetType().GetProperty(c.CheckProperty).GetValue(this.DataContext))
                                    {
                                        b.Content = c.AltCaption;
                                    }
                                }
                                e.Customizations.Add(b);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Ignores double-clicks when nothing is selected or when the click is on the column or
        /// group panel. In a row, Shift with a double-click raises ItemActionRequested as an
        /// alternate action and marks the event handled; a plain double-click toggles the clicked
        /// node between expanded and collapsed.
        /// </summary>
        private void tRView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            if (TreeGrid.SelectedItem == null)
            {
                return;
            }

            bool bAltAction = false;

            if (e.HitInfo.InColumnPanel || e.HitInfo.InGroupPanel)
            {
                return;
            }

            if (e.HitInfo.InRow == true)
            {
                if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
                {
                    bAltAction = true;
                    e.Handled = true;
                    if (ItemActionRequested != null)
                    {
                        ItemActionRequested?.Invoke(this, new EventParamArgs() { AlternateAction = bAltAction });
                    }
                }
                else
                {
                    TreeListNode node = ((TreeListView)TreeGrid.View).GetNodeByRowHandle(e.HitInfo.RowHandle);
                    if (node != null)
                    {
                        if (node.IsExpanded)
                        {
                            ((TreeListView)TreeGrid.View).CollapseNode(e.HitInfo.RowHandle);
                        }
                        else
                        {
                            ((TreeListView)TreeGrid.View).ExpandNode(e.HitInfo.RowHandle);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Whenever the items source changes, each node in the view's Nodes shows an expand button
        /// only when its content's CHILDCOUNT is above zero; each node's content must be a
        /// BaseListItemModel.
        /// </summary>
        private void TreeGrid_ItemsSourceChanged(object sender, ItemsSourceChangedEventArgs e)
        {
            foreach (TreeListNode node in ((TreeListView)((GridControl)e.Source).View).Nodes)
            {
                node.IsExpandButtonVisible = (((BaseListItemModel)node.Content).CHILDCOUNT > 0) ? DefaultBoolean.True : DefaultBoolean.False;
            }

            // Doing this here, because when setup when setting up grid was loaded at odd intervals 
            if (bGesturesLoaded == false)
            {
                foreach (ContextMenuItem c in ((INavigatedViewModel)this.DataContext).ContextMenuItems)
                {
                    if (c.GestureKey != null)
                    {
                        // Uses the same key and Control default as the menu items, so the shortcut
                        // shown in the menu also works when the grid has focus.
                        InputBinding ib = new KeyBinding { Gesture = new KeyGesture((Key)c.GestureKey, c.GestureModifiers.GetValueOrDefault(ModifierKeys.Control)), Command = c.Command };
                        TreeGrid.View.InputBindings.Add(ib);
                    }
                }

                bGesturesLoaded = true;
            }

        }
        #endregion


        /// <summary>
        /// On the first call with disposing true, unregisters the refresh handler so the messenger
        /// stops calling this control, and drops the TreeGrid reference; later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Messenger.Default.Unregister<RefreshMainDisplayMessage>(this, RefreshMainView); 

                    if (TreeGrid != null)
                    {
                        TreeGrid = null;
                    }
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // Runs the managed cleanup and then tells the garbage collector that no finalization
            // is needed.
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
    }
}
