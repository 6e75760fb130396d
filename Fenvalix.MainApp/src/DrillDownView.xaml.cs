/*
 * Drives a DevExpress tree-list grid (TreeGrid, viewed through its TreeListView) whose node
 * contents are BaseListItemModel objects, using a DataContext that the code casts to
 * INavigatedViewModel and AnalysisViewModel. Callers push column settings, sort settings and a
 * filter command in through the Setup methods, and read the user's current layout back through
 * UpdateColumnSettingsFromCurrent and UpdateCurrentSortSettings. SetupGridColumns must run before
 * any custom sort, because it creates the SortComparers that tRView_CustomColumnSort reads.
 * Children load through the view model as nodes expand, a map of row handles to record indexes is
 * rebuilt after each sort, and menu items and key bindings come from DrillDownContextMenuItems.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using DevExpress.Xpf.Grid;
using DevExpress.XtraGrid;
using System.Windows.Input;
using DevExpress.Data.TreeList;
using System.Collections.ObjectModel;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for DrillDownView.xaml
	/// </summary>
	public partial class DrillDownView : UserControl, IDisposable
	{
		/// <summary>
		/// Raised only by a Shift+double-click on a grid row, with AlternateAction set to true; a
		/// plain double-click toggles expansion instead and does not raise it.
		/// </summary>
		public event EventHandler<EventParamArgs> ItemActionRequested;

		/// <summary>
		/// Compared against each RefreshMainDisplayMessage's ScreenType, so only messages for this
		/// screen refresh this grid.
		/// </summary>
		public EClzScreenTypes MyScreenType { get; set; }
		/// <summary>
		/// Replaced with a new instance on every SetupGridColumns call, so comparers from an
		/// earlier column setup never survive into the next one.
		/// </summary>
		public SortComparers SortComparers { get; set; }

        /// <summary>
        /// Deepest node level that tRView_NodeExpanding lets expand; the constructor and every
        /// refresh message set it back to 99.
        /// </summary>
        public int MaxExpandAllLevel { get; set; }

        /// <summary>
        /// Backing field for AnalysisFieldType; the property adds no logic around it.
        /// </summary>
        EAnalysisFieldType _analysisFieldType;
        public EAnalysisFieldType AnalysisFieldType 
        { 
            get 
            {
                return _analysisFieldType; 
            } 
            set 
            { 
                _analysisFieldType = value; 
            } 
        }

        /// <summary>
        /// The field type is fixed at construction; the Messenger registration made here stays live
        /// until Dispose unregisters it, so the control keeps receiving refresh messages until
        /// then.
        /// </summary>
        public DrillDownView(EAnalysisFieldType analysisFieldType)
        {
            InitializeComponent();
            Messenger.Default.Register<RefreshMainDisplayMessage>(this, RefreshMainView);

            AnalysisFieldType = analysisFieldType;
            MaxExpandAllLevel = 99;
        }

        #region Column Settings

        /// <summary>
        /// Writes the grid's live width, visibility and visible position back into the matching
        /// settings objects and returns them in grid-column order. Settings with no matching column
        /// are left out, and the returned entries are the same objects that were passed in, now
        /// changed. For example, grid columns [RIN, NAME] and settings [NAME, RIN, X] give [RIN,
        /// NAME]; X is dropped.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryWasPrevSet)
        {
            ObservableCollection<MainGridColumnSettings> columns = new ObservableCollection<MainGridColumnSettings>();
            try
            {
                // A missing grid or missing settings yields an empty collection rather than null.
                if (TreeGrid == null || TreeGrid.Columns == null || colSettings == null)
                    return columns;

                foreach (GridColumn col in TreeGrid.Columns)
                {

                    foreach (MainGridColumnSettings cs in colSettings)
                    {
                        // MatchTests.FieldNameMatch decides what counts as a match; only the first
                        // matching settings entry is updated, because of the break after the
                        // switch.
                        if (MatchTests.FieldNameMatch(cs.FieldName, col.FieldName))
                        {
                            switch (cs.FieldName)
                            {
                                // For these four fields IsChecked follows visibility only when
                                // primaryWasPrevSet is true; otherwise their checked state is kept
                                // as it was.
                                case "RIN":
                                case "USERID":
                                case "AFN":
                                case "FSFT":
                                    cs.Width = col.ActualWidth;
                                    cs.Visible = col.Visible;
                                    cs.PositionIndex = col.ActualVisibleIndex;
                                    if (primaryWasPrevSet)
                                        cs.IsChecked = cs.Visible;
                                    columns.Add(cs);
                                    break;
                                default:
                                    cs.Width = col.ActualWidth;
                                    cs.Visible = col.Visible;
                                    // Every other field always has its checked state mirror
                                    // whether the column is currently visible.
                                    cs.IsChecked = cs.Visible;
                                    cs.PositionIndex = col.ActualVisibleIndex;
                                    columns.Add(cs);
                                    break;
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // On an exception the columns collected so far are still returned, so the result
                // can be shorter than the grid's column list.
                LogUtil.Log("MainGridView: An error occurred while updating the drill down column Settings from Current.", ELogPriority.Information);
                LogUtil.LogException(ex);
            }

            return columns;
        }

        #endregion

        #region Setup Grid Sorting

        /// <summary>
        /// Captures the grid's sort columns in SortInfo order, storing each direction as the
        /// integer value of its enum so SetupGridSorting can cast it back. Returns an empty list
        /// when there is no sort information.
        /// </summary>
        public List<GridSortSettings> UpdateCurrentSortSettings()
        {
            List<GridSortSettings> settings = new List<GridSortSettings>();
            if (TreeGrid != null && TreeGrid.SortInfo != null)
            {
                foreach (GridSortInfo sti in TreeGrid.SortInfo)
                {
                    settings.Add(new GridSortSettings()
                    {
                        MappingName = sti.FieldName,
                        SortDir = (int)sti.SortOrder
                    });
                }
            }

            return settings;
        }

        /// <summary>
        /// Matches case-insensitively, and only against visible columns, so a sort on a hidden
        /// column is treated as absent.
        /// </summary>
        bool ColumnsContainItem(string mappingName)
        {
            foreach (GridColumn col in TreeGrid.Columns)
            {
                // Check field names only; The mappingName in this case (Selector) can be null
                // If the mapping name is not found among the columns, the grid will throw an exception
                if (col.Visible && string.Compare(col.FieldName, mappingName, true) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Replaces the whole sort state: existing sort info is cleared first, then entries are
        /// re-added in list order, skipping any whose column is not a visible grid column. A null
        /// list leaves the grid unsorted.
        /// </summary>
        public void SetupGridSorting(List<GridSortSettings> sortSettings)
        {
            if (this.TreeGrid.SortInfo == null)
                return;

            this.TreeGrid.SortInfo.Clear();

            if (sortSettings != null)
            {
                foreach (GridSortSettings ss in sortSettings)
                {
                    if (ColumnsContainItem(ss.MappingName))
                    {
                        this.TreeGrid.SortInfo.Add(new GridSortInfo()
                        {
                            FieldName = ss.MappingName,
                            SortOrder = (ListSortDirection)ss.SortDir
                        });
                    }
                }
            }
        }

        #endregion

        #region Rebuild the Grid

        public void CollapseAll()
        {
            tRView.CollapseAllNodes();
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// After a sort the row handles no longer point at the same records, so the matched-row map
        /// is rebuilt from its record indexes; with no map present nothing is done.
        /// </summary>
        private void TreeGrid_EndSorting(object sender, RoutedEventArgs e)
        {
            // Case 1009: reset matches to reflect the current indexing of the content
            if (((INavigatedViewModel)this.DataContext).MatchedRows != null)
                ResetMatchedRows(((INavigatedViewModel)this.DataContext).MatchedRows);
        }

        /// <summary>
        /// Looks up a comparer by the column's field name and, when one exists, compares the two
        /// nodes' whole content objects rather than cell values; with no comparer the event is left
        /// unhandled and the grid's default ordering applies.
        /// </summary>
        private void tRView_CustomColumnSort(object sender, DevExpress.Xpf.Grid.TreeList.TreeListCustomColumnSortEventArgs e)
        {
            IComparer<object> comparer = SortComparers.GetComparer(e.Column.FieldName);

            if (comparer != null)
            {
                e.Result = comparer.Compare(e.Node1.Content, e.Node2.Content);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Registers the comparer for one column under the name "RowData.Row." plus the field name,
        /// and returns Custom when a comparer was added or Default when none was. The first
        /// matching case or prefix wins. For example, EventDate with "EVENT1DATE" becomes
        /// "RowData.Row.EVENT1DATE"; its upper-case form starts with "ROWDATA.ROW.EVENT1", so
        /// Event1DateComparer is added and Custom is returned.
        /// </summary>
        DevExpress.XtraGrid.ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName )
        {
            DevExpress.XtraGrid.ColumnSortMode sortMode = DevExpress.XtraGrid.ColumnSortMode.Default;
            FieldName = "RowData.Row." + FieldName;
            switch (SortComparerType)
            {
                case ESortComparerType.TextA:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextAComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.TextU:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextUComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.Year:
                    SortComparers.Add(new SortComparer { Comparer = new DocumentYearComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.EventDate:
                    // Prefix tests run on the upper-cased name, so field-name case does not
                    // matter; an EventDate field matching none of the four prefixes gets no
                    // comparer and stays Default.
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT1"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new Event1DateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT2"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new Event2DateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT3"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new Event3DateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.COLUMN1"))
                    {
                        // A COLUMN1 field of type EventDate is sorted with EventVDateComparer.
                        SortComparers.Add(new SortComparer { Comparer = new EventVDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    break;
                case ESortComparerType.SubjectName:
                    SortComparers.Add(new SortComparer { Comparer = new SubjectNameComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.DateTime:
                    // As with EventDate, a DateTime field outside the three listed prefixes gets
                    // no comparer and keeps Default sorting.
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.CREATE"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new CreatedDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.UPDATE"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new UpdatedDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EXPDATE"))
                    {
                        SortComparers.Add(new SortComparer { Comparer = new ExportedDateComparer(), PropertyName = FieldName });
                        sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    }
                    break;
                case ESortComparerType.NumericTextID:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextIDComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericTextRIN:
                    SortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
                case ESortComparerType.PackedDate:
                    SortComparers.Add(new SortComparer { Comparer = new PackedDateComparer(), PropertyName = FieldName });
                    sortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                    break;
            }
            // Enum values with no case here also fall through to Default.
            return sortMode;
        }

        /// <summary>
        /// Prepares the settings objects for display: each gets a sort mode and comparer, a
        /// DevExpress alignment, and for four user fields a header text taken from the view model.
        /// The settings are changed in place; the includeSelectorColumn and primaryExternalSet
        /// parameters are not read in this method.
        /// </summary>
        public void SetupGridColumns(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryExternalSet, bool includeSelectorColumn = false)
        {
            try
            {
                // Rebuilt before the loop because AddSortComparer adds into this collection for
                // every setting.
                SortComparers = new SortComparers();
                ((TreeListView)TreeGrid.View).RowMinHeight = 24;
                foreach (MainGridColumnSettings setting in colSettings)
                {
                    // Only visible columns get a width fix, so a visible column whose width is
                    // zero or negative shows at 100; hidden columns keep their stored width.
                    if (setting.Visible)
                    {
                        if (setting.Width < 1)
                            setting.Width = 100;
                    }

                    setting.SortMode = AddSortComparer((ESortComparerType)setting.SortComparerType, setting.FieldName);

                    // Maps WPF text alignment onto the DevExpress editor alignment; any other
                    // value, such as Justify, becomes Default.
                    if (setting.TextAlignment == System.Windows.TextAlignment.Left)
                        setting.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left;
                    else if (setting.TextAlignment == System.Windows.TextAlignment.Center)
                        setting.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center;
                    else if (setting.TextAlignment == System.Windows.TextAlignment.Right)
                        setting.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right;
                    else
                        setting.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default;

                    // Case 1411, Case 1413
                    if (setting.FieldName == "ALTFIELD1")
                        setting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(1) + Environment.NewLine + "(Subject)";
                    else if (setting.FieldName == "ALTFIELD2")
                        setting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(2) + Environment.NewLine + "(Subject)";
                    else if (setting.FieldName == "USERFIELD1")
                        setting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(3) + Environment.NewLine + "(Info Record)";
                    else if (setting.FieldName == "USERFIELD2")
                        setting.HeaderText = ((INavigatedViewModel)this.DataContext).GetUserFieldText(4) + Environment.NewLine + "(Info Record)";
                }
            }
            catch (Exception ex)
            {
                // A failure stops the loop, so settings after the failing one keep their previous
                // sort mode, alignment and header.
                LogUtil.Log("MainGridView: An error occurred while setting up the grid columns", ELogPriority.Information);
                LogUtil.LogException(ex);
            }
        }

        #endregion

        #region Setup Filter

        /// <summary>
        /// Hands node filtering to the given command; nothing is set if the grid or its view is not
        /// there yet.
        /// </summary>
        public void SetupFilter(ICommand<NodeFilterArgs> customFilterCommand)
        {
            if(TreeGrid != null && TreeGrid.View != null)
                ((TreeListView)TreeGrid.View).CustomNodeFilterCommand = customFilterCommand;
        }
        /// <summary>
        /// Message handler registered in the constructor. The expand limit is reset for every
        /// message, even those aimed at other screens or list types, while the data refresh runs
        /// only for a tree list on this screen that asks for new data.
        /// </summary>
        private void RefreshMainView(RefreshMainDisplayMessage msg)
        {
            MaxExpandAllLevel = 99;
            if (msg.ListType == EListControlTypes.Tree && msg.ScreenType == this.MyScreenType)
            {
                if (TreeGrid != null && msg.RefreshDataNeeded)
                {
                    // After the reload, expand buttons are set again from each node's CHILDCOUNT,
                    // so nodes whose children are not loaded yet can still show a button.
                    TreeGrid.RefreshData();
                    foreach (TreeListNode node in ((TreeListView)TreeGrid.View).Nodes)
                    {
                        node.IsExpandButtonVisible = (HasChildren(node.Content)) ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False;
                    }
                }
            }
        }

        #endregion

        #region Selection Navigation

        /// <summary>
        /// Returns null when no node has focus; otherwise returns the content of the focused node's
        /// root.
        /// </summary>
        public object GetCurrentContent()
        {
            // The focussed node needs to be the parent node of the current content
            // to ensure that any WL selection does not include any child content.
            // Case 1116.
            TreeListNode focNode = ((TreeListView)TreeGrid.View).FocusedNode;
            if (focNode == null)
                return null;
            focNode = TreeListNodeHelper.RootNode(focNode);

            return focNode.Content;
        }

        /// <summary>
        /// Clears any multi-selection, then focuses, selects and scrolls to the node holding this
        /// content, so only that row ends up selected.
        /// </summary>
        public void SelectNode(object content)
        {
            // clear selection first
            TreeGrid.UnselectAll();
            TreeListNode tln = ((TreeListView)TreeGrid.View).GetNodeByContent(content);
            ((TreeListView)TreeGrid.View).FocusedRowHandle = tln.RowHandle;
            TreeGrid.SelectItem(tln.RowHandle);
            ((TreeListView)TreeGrid.View).ScrollIntoView(tln.RowHandle);
        }

        #endregion

        #region Match List Controls

        /// <summary>
        /// Records content's current row handle as the key and its record index as the value; the
        /// map is sorted by handle, so iteration follows row-handle order. A handle of
        /// Int32.MinValue is not stored, and a handle that is already a key makes
        /// SortedDictionary.Add throw.
        /// </summary>
        public void AddMatch(SortedDictionary<int, int> matchedRows, object content, int recordIndex)
        {
            int handle = ((TreeListView)TreeGrid.View).GetNodeByContent(content).RowHandle;
            if (handle != Int32.MinValue)
                matchedRows.Add(handle, recordIndex);
            else
                Console.WriteLine(string.Format("Handle {0} already exists.  {1}", handle.ToString(), recordIndex.ToString()));
        }

        // Case 1009
        public void ResetMatchedRows(SortedDictionary<int, int> matchedRows)
        {
            // Record indexes are the stable part of each match, so they are kept and the handles
            // are worked out again for the current order. For example, {5: 12, 9: 30} after a
            // re-sort that puts record 12 at handle 2 and record 30 at handle 7 becomes {2: 12, 7:
            // 30}.
            if (matchedRows.Count > 0)
            {
                // Get existing row matches
                List<int> matchIndexes = new List<int>();
                foreach (KeyValuePair<int, int> kvp in matchedRows)
                {
                    matchIndexes.Add(kvp.Value);
                }

                // The dictionary is cleared and refilled in place rather than replaced, so any
                // other holder of the same reference, such as the view model's MatchedRows, sees
                // the new handles.
                matchedRows.Clear();  // clear the key matches; the row indexes will be updated below.

                // Update the matched row list
                foreach (int idx in matchIndexes)
                {
                    int handle = ((TreeListView)TreeGrid.View).GetNodeByContent(((INavigatedViewModel)this.DataContext).GetContentByIndex(idx)).RowHandle;
                    // Records that no longer map to a row with a non-negative handle are dropped
                    // from the matches.
                    if (handle >= 0)
                        matchedRows.Add(handle, idx);
                }
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Null content counts as having no children; any other content must be a
        /// BaseListItemModel, and only its CHILDCOUNT is read, not the loaded child nodes.
        /// </summary>
        public bool HasChildren(object data)
        {
            return (data == null) ? false : ((BaseListItemModel)data).CHILDCOUNT > 0;
        }

        /// <summary>
        /// Loads a node's children on demand before deciding whether it may open. The load runs
        /// inside BeginDataUpdate/EndDataUpdate, so the grid applies the new child rows in one
        /// update instead of redrawing after each change.
        /// </summary>
        private void tRView_NodeExpanding(object sender, DevExpress.Xpf.Grid.TreeList.TreeListNodeAllowEventArgs e)
        {
            if (TreeGrid != null)
            {
                TreeGrid.BeginDataUpdate();

                var node = e.Node;

                if (((INavigatedViewModel)this.DataContext).TreeGridLoadCommand.CanExecute(node))
                {
                    ((INavigatedViewModel)this.DataContext).TreeGridLoadCommand.Execute(node);
                }
                // Expansion is allowed only when the node is within MaxExpandAllLevel and the load
                // has left at least one entry in CHILDNODES; a node whose CHILDCOUNT is positive
                // but which loads no children stays closed.
                e.Allow = ((node.Level <= MaxExpandAllLevel) && ((BaseListItemModel)node.Content).CHILDNODES.Count > 0);

                TreeGrid.EndDataUpdate();
            }
        }

        /// <summary>
        /// Builds the column-header and group-panel context menus from the view model's
        /// DrillDownContextMenuItems, replacing the grid's default customizations; if either the
        /// list or the customizations are missing, the default menu is left as it is.
        /// </summary>
        private void tRView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            List<ContextMenuItem> cms = ((AnalysisViewModel)this.DataContext).DrillDownContextMenuItems;
            if (e.Customizations != null && cms != null)
            {
                if (e.MenuType == DevExpress.Xpf.Grid.GridMenuType.Column)
                {
                    e.Customizations.Clear();

                    // Removing default DataControlBase customizations.
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemColumnChooser" });

                    //Create Custom Context Menu

                    int placementIndex = 4;
                    foreach (ContextMenuItem cm in cms)
                    {
                        if (cm.IsSeparator)
                        {
                            DevExpress.Xpf.Bars.BarItemLinkSeparator sep = new DevExpress.Xpf.Bars.BarItemLinkSeparator();
                            DevExpress.Xpf.Bars.BarItemLinkActionBase.SetItemLinkIndex(sep, placementIndex);
                            e.Customizations.Add(sep);
                        }
                        else
                        {
                            DevExpress.Xpf.Bars.BarButtonItem item = new DevExpress.Xpf.Bars.BarButtonItem()
                            {
                                Content = cm.Caption,
                                Command = cm.Command
                            };

                            // Shows the shortcut text on the menu item; the working key binding is
                            // added separately in TreeGrid_ItemsSourceChanged. Missing modifiers
                            // default to Control.
                            if (cm.GestureKey != null)
                            {
                                item.ShowKeyGesture = true;
                                item.KeyGesture = new System.Windows.Input.KeyGesture(
                                    (System.Windows.Input.Key)(cm.GestureKey ?? Key.Space),
                                    (System.Windows.Input.ModifierKeys)(cm.GestureModifiers ?? ModifierKeys.Control),
                                    cm.Gesture);
                            }

                            if (cm.IsCheckable)
                            {
                                // Reads a boolean view-model property by name through reflection;
                                // when it is true the item shows its alternate caption, as a
                                // toggle label. CheckProperty must name a boolean property on the
                                // DataContext.
                                if ((bool)this.DataContext.GetType().GetProperty(cm.CheckProperty).GetValue(this.DataContext, null))
                                {
                                    item.Content = cm.AltCaption;
                                }
                            }

                            // The ShowGroupBy item is left out of the column menu only; skipping
                            // the increment below lets the next item take its slot.
                            if (cm.CheckProperty == "ShowGroupBy")
                                continue;

                            // Items get explicit positions, except the Choose Columns command,
                            // which gets no index and so is appended after them. Decrementing here
                            // cancels the increment below, so the next item takes the slot it
                            // would have used. For [A, separator, Choose, B]: A at 4, separator at
                            // 5, Choose appended, B at 6.
                            if (((INavigatedViewModel)this.DataContext).ChooseColumnsCommand != cm.Command)
                            {
                                DevExpress.Xpf.Bars.BarItemLinkActionBase.SetItemLinkIndex(item, placementIndex);
                            }
                            else
                            {
                                // Move Choose Column menu item to the end of the menu
                                placementIndex--;
                            }

                            e.Customizations.Add(item);
                        }

                        placementIndex++;
                    }
                }
                else if (e.MenuType == DevExpress.Xpf.Grid.GridMenuType.GroupPanel)
                {
                    // The group-panel menu lists every item, ShowGroupBy included, in list order
                    // with no explicit positions, using plain separators.
                    if (e.Customizations != null && cms != null)
                    {
                        e.Customizations.Clear();

                        foreach (ContextMenuItem cm in cms)
                        {
                            if (cm.IsSeparator)
                            {
                                e.Customizations.Add(new DevExpress.Xpf.Bars.BarItemSeparator());
                            }
                            else
                            {
                                DevExpress.Xpf.Bars.BarButtonItem item = new DevExpress.Xpf.Bars.BarButtonItem()
                                {
                                    Content = cm.Caption,
                                    Command = cm.Command
                                };

                                if (cm.GestureKey != null)
                                {
                                    item.ShowKeyGesture = true;
                                    item.KeyGesture = new System.Windows.Input.KeyGesture(
                                        (System.Windows.Input.Key)(cm.GestureKey ?? Key.Space),
                                        (System.Windows.Input.ModifierKeys)(cm.GestureModifiers ?? ModifierKeys.Control),
                                        cm.Gesture);
                                }

                                if (cm.IsCheckable)
                                {
                                    if ((bool)this.DataContext.GetType().GetProperty(cm.CheckProperty).GetValue(this.DataContext, null))
                                    {
                                        item.Content = cm.AltCaption;
                                    }
                                }

                                e.Customizations.Add(item);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Double-clicks that land on the column or group panel, or that happen with no selected
        /// item, do nothing; elsewhere in a row, Shift+double-click asks listeners for the
        /// alternate item action and a plain double-click opens or closes the clicked node.
        /// </summary>
        private void tRView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            if (TreeGrid.SelectedItem == null)
                return;

            if (e.HitInfo.InColumnPanel || e.HitInfo.InGroupPanel)
                return;

            bool _bAlternateAction = false;

            if (e.HitInfo.InRow)
            {
                // Either Shift key counts; the event is marked handled so the grid does no further
                // double-click processing of its own.
                if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))   // shift double-click
                {
                    _bAlternateAction = true;
                    e.Handled = true;

                    if (this.ItemActionRequested != null)
                    {
                        this.ItemActionRequested(this, new EventParamArgs() { AlternateAction = _bAlternateAction });
                    }
                }
                else
                {
                    // get the focused node in the tree
                    // if the node is expanded, collapse it
                    // if the node is collapsed, expand it

                    var node = ((TreeListView)TreeGrid.View).GetNodeByRowHandle(e.HitInfo.RowHandle);
                    // The toggle acts on the node under the mouse, found from the hit row handle,
                    // not on the selected item that was checked above.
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
 
                    return;
                }
            }
        }
        #endregion

        /// <summary>
        /// Makes the key bindings be added only once per control, even though the items source can
        /// change many times.
        /// </summary>
        bool bGesturesLoaded = false;

        /// <summary>
        /// Runs when the grid gets new data: expand buttons are set from each node's CHILDCOUNT,
        /// which assumes every node's content is a BaseListItemModel, and then, on first call only,
        /// one key binding per menu item with a gesture key is added to the view.
        /// </summary>
        private void TreeGrid_ItemsSourceChanged(object sender, DevExpress.Xpf.Grid.ItemsSourceChangedEventArgs e)
        {
            foreach (var node in ((DevExpress.Xpf.Grid.TreeListView)((DevExpress.Xpf.Grid.GridControl)e.Source).View).Nodes)
            {
                node.IsExpandButtonVisible = (((BaseListItemModel)node.Content).CHILDCOUNT > 0) ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False;
            }

            if (!bGesturesLoaded)
            {

                List<ContextMenuItem> cms = ((AnalysisViewModel)this.DataContext).DrillDownContextMenuItems;
                foreach (ContextMenuItem cm in cms)
                {
                    if (cm.GestureKey != null)
                    {
                        // Uses the same key and Control-by-default modifier as the menu's
                        // displayed shortcut, so the shown gesture and the working binding agree.
                        KeyBinding keyBinding = new KeyBinding
                        {
                            Gesture = new System.Windows.Input.KeyGesture((System.Windows.Input.Key)(cm.GestureKey ?? Key.Space), (System.Windows.Input.ModifierKeys)(cm.GestureModifiers ?? ModifierKeys.Control)),
                            Command = (System.Windows.Input.ICommand)(cm.Command)
                        };

                        this.TreeGrid.View.InputBindings.Add(keyBinding);
                    }
                }

                bGesturesLoaded = true;
            }
        }

        #region IDisposable Support

        private bool disposedValue = false;

        /// <summary>
        /// Standard dispose pattern: the flag makes later calls do nothing, and only an explicit
        /// Dispose (disposing true) unregisters from the Messenger and releases the grid reference.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Without this the Messenger would keep calling RefreshMainView for this
                    // control after it is disposed.
                    Messenger.Default.Unregister<RefreshMainDisplayMessage>(this, RefreshMainView);

                    if (TreeGrid != null)
                        TreeGrid = null;
                }

                disposedValue = true;
            }
        }

        /// <summary>
        /// Runs the managed cleanup once and tells the garbage collector that no finalizer needs to
        /// run for this object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

    }
}
