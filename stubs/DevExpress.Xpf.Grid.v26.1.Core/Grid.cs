// Stands in for DevExpress WPF grid controls (DevExpress.Xpf.Grid, not served here): WPF base classes with the members the views use.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid.TreeList;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid.TreeList")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/gantt", "DevExpress.Xpf.Gantt")]

namespace DevExpress.Xpf.Grid
{
    [Flags]
    public enum BestFitArea { None = 0, Header = 1, View = 2, Footer = 4, Rows = 8, All = 15 }
    public enum MultiSelectMode { None, Row, MultipleRow, Cell }
    public enum AutoGenerateColumnsMode { None, AddNew, KeepOld, RemoveOld }
    public enum NewItemRowPosition { None, Top, Bottom }
    public enum GridViewNavigationStyle { Row, Cell, None }
    public enum TreeDerivationMode { Selfreference, HierarchicalDataTemplate, ChildNodesSelector }
    public enum BestFitMode { Default, AllRows, VisibleRows, DistinctValues, Smart }
    public enum GridMenuType { None, Column, GroupPanel, RowCell, TotalSummary, GroupFooter, FixedTotalSummary, Band }

    public class GridViewHitInfoBase
    {
        public int RowHandle { get; set; } = int.MinValue;
        public GridColumn Column { get; set; }
        public bool InColumnPanel { get; set; }
        public bool InGroupPanel { get; set; }
        public bool InRow => RowHandle != int.MinValue;
        public bool InRowCell => InRow && Column != null;
    }

    public class TableViewHitInfo : GridViewHitInfoBase
    {
        public bool InBandPanel { get; set; }
        public bool InColumnHeader { get; set; }
        public GridControlBand Band { get; set; }
    }
    public class CardViewHitInfo : GridViewHitInfoBase { }
    public class TreeListViewHitInfo : GridViewHitInfoBase { }

    public class RowData
    {
        public object Row { get; set; }
    }

    public class EditorEventArgsBase : RoutedEventArgs
    {
        public GridColumn Column { get; set; }
        public int RowHandle { get; set; }
        public object Row { get; set; }
    }

    public class ActivationActionEventArgsBase : EditorEventArgsBase
    {
        public Editors.ActivationAction ActivationAction { get; set; }
        public EditorEventArgsBase EditorEventArgsBase => this;
    }

    static class DependencyProperties
    {
        internal static DependencyProperty Register<TOwner, T>(string name) => DependencyProperty.Register(name, typeof(T), typeof(TOwner));
    }

    public enum GridColumnUnitType { Auto, Pixel, Star }

    [TypeConverter(typeof(GridColumnWidthConverter))]
    public struct GridColumnWidth
    {
        public GridColumnWidth(double value, GridColumnUnitType unitType = GridColumnUnitType.Pixel) { Value = value; UnitType = unitType; }
        public double Value { get; }
        public GridColumnUnitType UnitType { get; }
        public static implicit operator GridColumnWidth(double value) => new GridColumnWidth(value);
        public static implicit operator double(GridColumnWidth width) => width.Value;
    }

    public class GridColumnWidthConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) => sourceType == typeof(string);
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            var s = ((string)value).Trim();
            if (s == "Auto") return new GridColumnWidth(0, GridColumnUnitType.Auto);
            if (s.EndsWith("*")) return new GridColumnWidth(s.Length == 1 ? 1 : double.Parse(s.TrimEnd('*'), culture), GridColumnUnitType.Star);
            return new GridColumnWidth(double.Parse(s, culture));
        }
    }

    public class BaseColumn : FrameworkContentElement
    {
        public int VisibleIndex { get; set; }
    }

    public class ColumnBase : BaseColumn
    {
        public string FieldName { get; set; }
    }

    public class GridColumnCollection : ObservableCollection<GridColumn>
    {
        public GridColumn this[string fieldName] { get { foreach (var c in this) if (c.FieldName == fieldName) return c; return null; } }
    }

    public class GridSortInfo
    {
        public string FieldName { get; set; }
        public int SortIndex { get; set; }
        public ListSortDirection SortOrder { get; set; }
    }

    public class GridSortInfoCollection : ObservableCollection<GridSortInfo> { }

    public class GridColumnData : DependencyObject
    {
        public GridColumn Column { get; set; }
    }

    public class EditGridCellData : GridColumnData
    {
        public object Row { get; set; }
        public RowData RowData { get; set; }
        public object Value { get; set; }
    }

    public class GridCellData : EditGridCellData { }

    public class GridCard : Control { }

    public class GridColumn : ColumnBase
    {
        public object Header { get; set; }
        /// <summary>
        /// ActualHeaderWidth and ActualWidth return the declared Width value, so an Auto column
        /// gives 0 and a star column gives its star factor. DevExpress returns the column's
        /// laid-out pixel width.
        /// </summary>
        public double ActualHeaderWidth => Width.Value;
        public object HeaderCaption => Header ?? FieldName;
        public object HeaderToolTip { get; set; }
        public DataTemplate HeaderTemplate { get; set; }
        public System.Windows.Data.BindingBase Binding { get; set; }
        public int ActualVisibleIndex { get; internal set; }
        public double ActualWidth => Width.Value;
        public bool FixedWidth { get; set; }
        public Utils.DefaultBoolean AllowSorting { get; set; } = Utils.DefaultBoolean.Default;
        public Utils.DefaultBoolean AllowEditing { get; set; } = Utils.DefaultBoolean.Default;
        public HorizontalAlignment HorizontalHeaderContentAlignment { get; set; }
        public GridColumnWidth Width { get; set; }
        public double MaxWidth { get; set; }
        public bool Visible { get; set; } = true;
        public XtraGrid.ColumnSortMode SortMode { get; set; }
        public Data.ColumnSortOrder SortOrder { get; set; }
        public object EditSettings { get; set; }
    }

    public class DataViewBase : Control
    {
        public int FocusedRowHandle { get; set; }
        public bool ShowGroupPanel { get; set; } = true;
        /// <summary>
        /// ScrollIntoView does nothing here, while DevExpress scrolls the view to the row.
        /// </summary>
        public void ScrollIntoView(int rowHandle) { }
        /// <summary>
        /// VisibleColumns stays an empty list unless filled by hand. DevExpress fills it with the
        /// view's shown columns in display order.
        /// </summary>
        public System.Collections.Generic.IList<GridColumn> VisibleColumns { get; } = new System.Collections.Generic.List<GridColumn>();
        public bool AllowEditing { get; set; } = true;
        public bool AllowPerPixelScrolling { get; set; }
        public bool AllowSorting { get; set; } = true;
        public bool ShowColumnHeaders { get; set; } = true;
        public bool ReadOnly { get; set; }
        public NewItemRowPosition NewItemRowPosition { get; set; }
        public GridViewNavigationStyle NavigationStyle { get; set; }
        public Style RowStyle { get; set; }
        public Bars.BarManagerActionCollection RowCellMenuCustomizations { get; } = new Bars.BarManagerActionCollection();
        /// <summary>
        /// This stub never raises any of these events. DevExpress raises them as the user edits
        /// cells, opens menus, double-clicks rows and drags records.
        /// </summary>
        public event EventHandler<CellValueChangedEventArgs> CellValueChanged;
        public event EventHandler<CellValueChangedEventArgs> CellValueChanging;
        public event EventHandler<GetActiveEditorNeedsKeyEventArgs> GetActiveEditorNeedsKey;
        public event EventHandler<GridMenuEventArgs> ShowGridMenu;
        public event EventHandler<RowDoubleClickEventArgs> RowDoubleClick;
        public event EventHandler<StartRecordDragEventArgs> StartRecordDrag;
        public event EventHandler<CompleteRecordDragDropEventArgs> CompleteRecordDragDrop;
    }

    public class GridViewBase : DataViewBase
    {
        public static readonly DependencyProperty ValidateCellCommandProperty = DependencyProperties.Register<GridViewBase, System.Windows.Input.ICommand>("ValidateCellCommand");
        public System.Windows.Input.ICommand ValidateCellCommand { get => (System.Windows.Input.ICommand)GetValue(ValidateCellCommandProperty); set => SetValue(ValidateCellCommandProperty, value); }
    }

    public class TableView : GridViewBase
    {
        public bool AllowFixedColumnMenu { get; set; }
        public bool AllowMoveColumnToDropArea { get; set; }
        public bool AutoWidth { get; set; }
        public bool PrintAutoWidth { get; set; }
        public bool PrintSelectedRowsOnly { get; set; }
        public double RowMinHeight { get; set; }
        public bool ShowCheckBoxSelectorColumn { get; set; }
        public double FixedNoneContentWidth { get; set; }
        /// <summary>
        /// CommitEditing, SelectCell, ShowEditor and BestFitColumns do nothing here. DevExpress
        /// posts the editor's value, selects the cell, opens the editor and sizes the columns to
        /// their content.
        /// </summary>
        public void CommitEditing() { }
        public void SelectCell(int rowHandle, GridColumn column) { }
        public void ShowEditor() { }
        public void MoveFocusedRow(int visibleIndex) => FocusedRowHandle = visibleIndex;
        /// <summary>
        /// Hit tests return an empty result whose RowHandle is int.MinValue, so InRow, InRowCell
        /// and every flag read false wherever the point lies. DevExpress reports the element under
        /// the point.
        /// </summary>
        public TableViewHitInfo CalcHitInfo(DependencyObject d) => new TableViewHitInfo();
        public TableViewHitInfo CalcHitInfo(Point point) => new TableViewHitInfo();
        public bool ShowIndicator { get; set; }
        public bool RetainSelectionOnClickOutsideCheckBoxSelector { get; set; }
        public double CheckBoxSelectorColumnWidth { get; set; }
        public double FixedLeftContentWidth { get; set; }
        public void BestFitColumns() { }
        /// <summary>
        /// This stub never raises these events, unlike DevExpress.
        /// </summary>
        public event AddingNewEventHandler AddingNewRow;
        public event EventHandler<CanSelectRowEventArgs> CanSelectRow;
        public event EventHandler<ColumnHeaderClickEventArgs> ColumnHeaderClick;
        public event EventHandler<EditorEventArgs> HiddenEditor;
        public event EventHandler<RowEditFinishedEventArgs> RowEditFinished;
        public event EventHandler<ShowingEditorEventArgs> ShowingEditor;
    }

    public class CardView : GridViewBase
    {
        readonly System.Collections.Generic.HashSet<int> collapsed = new System.Collections.Generic.HashSet<int>();
        public bool IsCardExpanded(int rowHandle) => !collapsed.Contains(rowHandle);
        public void CollapseCard(int rowHandle) => collapsed.Add(rowHandle);
        public void ExpandCard(int rowHandle) => collapsed.Remove(rowHandle);
        /// <summary>
        /// CollapseAllCards does nothing, so any card not collapsed one by one stays expanded.
        /// DevExpress collapses every card.
        /// </summary>
        public void CollapseAllCards() { }
        public void ExpandAllCards() => collapsed.Clear();
        public DataTemplate CardTemplate { get; set; }
        /// <summary>
        /// As in TableView, hit tests here report no row or column, unlike DevExpress.
        /// </summary>
        public CardViewHitInfo CalcHitInfo(DependencyObject d) => new CardViewHitInfo();
        public CardViewHitInfo CalcHitInfo(Point point) => new CardViewHitInfo();
    }

    public class TreeListView : DataViewBase
    {
        public static readonly DependencyProperty FocusedRowProperty = DependencyProperties.Register<TreeListView, object>("FocusedRow");
        public object FocusedRow { get => GetValue(FocusedRowProperty); set => SetValue(FocusedRowProperty, value); }
        public bool AllowConditionalFormattingMenu { get; set; }
        public bool AllowDragDrop { get; set; }
        public System.Windows.Media.Brush AlternateRowBackground { get; set; }
        public bool AutoExpandAllNodes { get; set; }
        public bool AutoWidth { get; set; }
        public string CheckBoxFieldName { get; set; }
        public string ChildNodesPath { get; set; }
        public bool ExpandCollapseNodesOnClick { get; set; }
        public string ExpandStateFieldName { get; set; }
        public bool ShowCheckboxes { get; set; }
        public bool ShowValidationAttributeErrors { get; set; }
        public TreeDerivationMode TreeDerivationMode { get; set; }
        public double RowMinHeight { get; set; }
        public bool PrintSelectedRowsOnly { get; set; }
        public bool PrintColumnHeaders { get; set; } = true;
        public System.Windows.Input.ICommand CustomNodeFilterCommand { get; set; }
        public TreeListNode FocusedNode { get; set; }
        public TreeListNode GetNodeByContent(object content) => All().Find(n => Equals(n.Content, content));
        /// <summary>
        /// Node lookups walk Nodes depth first and include collapsed branches, so a visible index
        /// here also counts hidden children. DevExpress counts only the rows it shows.
        /// </summary>
        public int GetNodeVisibleIndex(TreeListNode node) => All().IndexOf(node);
        public void ExpandAllNodes() { foreach (var n in Nodes) n.ExpandAll(); }
        public void CollapseAllNodes() { foreach (var n in Nodes) n.CollapseAll(); }
        public void CheckAllNodes() => All().ForEach(n => n.IsChecked = true);
        public void UncheckAllNodes() => All().ForEach(n => n.IsChecked = false);
        /// <summary>
        /// SelectCell, PostEditor and ScrollIntoView do nothing here. DevExpress selects the cell,
        /// posts the editor's value and scrolls to the node.
        /// </summary>
        public void SelectCell(int rowHandle, GridColumn column) { }
        public void PostEditor() { }
        public void ScrollIntoView(TreeListNode node) { }
        /// <summary>
        /// ExportToXlsx always throws NotSupportedException, while DevExpress writes the tree to an
        /// .xlsx file.
        /// </summary>
        public void ExportToXlsx(string filePath, XtraPrinting.XlsxExportOptions options) => throw new NotSupportedException("Export is not available in this build");
        public IChildNodesSelector ChildNodesSelector { get; set; }
        /// <summary>
        /// Nodes starts empty and is not built from ItemsSource as it is in DevExpress. Node
        /// lookup, expanding and checking therefore reach only nodes that were added by hand.
        /// </summary>
        public TreeListNodeCollection Nodes { get; } = new TreeListNodeCollection();
        public RowData FocusedRowData { get; } = new RowData();
        public int TopRowIndex { get; set; }
        System.Collections.Generic.List<TreeListNode> All() { var l = new System.Collections.Generic.List<TreeListNode>(); void Add(TreeListNodeCollection ns) { foreach (var n in ns) { l.Add(n); Add(n.Nodes); } } Add(Nodes); return l; }
        public TreeListNode GetNodeByRowHandle(int rowHandle) => All().Find(n => n.RowHandle == rowHandle);
        public TreeListNode GetNodeByVisibleIndex(int visibleIndex) { var l = All(); return visibleIndex >= 0 && visibleIndex < l.Count ? l[visibleIndex] : null; }
        public void ExpandNode(int rowHandle) { var n = GetNodeByRowHandle(rowHandle); if (n != null) n.IsExpanded = true; }
        public void CollapseNode(int rowHandle) { var n = GetNodeByRowHandle(rowHandle); if (n != null) n.IsExpanded = false; }
        /// <summary>
        /// GetSelectedRowHandles always returns an empty array, whatever is selected, while
        /// DevExpress returns the selected rows' handles.
        /// </summary>
        public int[] GetSelectedRowHandles() => new int[0];
        public TreeListViewHitInfo CalcHitInfo(DependencyObject d) => new TreeListViewHitInfo();
        public TreeListViewHitInfo CalcHitInfo(Point point) => new TreeListViewHitInfo();
        /// <summary>
        /// This stub never raises the events declared here, unlike DevExpress.
        /// </summary>
        public new event EventHandler<TreeList.TreeListCellValueChangedEventArgs> CellValueChanged;
        public new event EventHandler<TreeList.TreeListCellValueChangedEventArgs> CellValueChanging;
        public event EventHandler<TreeList.TreeListCustomColumnSortEventArgs> CustomColumnSort;
        public event EventHandler<DragRecordOverEventArgs> DragRecordOver;
        public event EventHandler<DropRecordEventArgs> DropRecord;
        public event EventHandler<GetIsEditorActivationActionEventArgs> GetIsEditorActivationAction;
        public event EventHandler<ProcessEditorActivationActionEventArgs> ProcessEditorActivationAction;
        public event EventHandler<TreeListEditorEventArgs> HiddenEditor;
        public event EventHandler<TreeListNodeEventArgs> NodeCheckStateChanged;
        public event EventHandler<TreeListNodeEventArgs> NodeExpanded;
        public event EventHandler<TreeList.TreeListNodeAllowEventArgs> NodeExpanding;
        public event EventHandler<TreeListShowingEditorEventArgs> ShowingEditor;
        public event EventHandler<TreeList.TreeListCellValidationEventArgs> ValidateCell;
    }

    [ContentProperty("Columns")]
    public class DataControlBase : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperties.Register<DataControlBase, object>("ItemsSource");
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperties.Register<DataControlBase, object>("SelectedItem");
        public static readonly DependencyProperty CurrentItemProperty = DependencyProperties.Register<DataControlBase, object>("CurrentItem");
        public static readonly DependencyProperty ColumnsSourceProperty = DependencyProperties.Register<DataControlBase, IEnumerable>("ColumnsSource");
        public static readonly DependencyProperty CustomRowFilterCommandProperty = DependencyProperties.Register<DataControlBase, System.Windows.Input.ICommand>("CustomRowFilterCommand");
        public static readonly DependencyProperty SelectedItemsProperty = DependencyProperties.Register<DataControlBase, IList>("SelectedItems");
        public DataControlBase() { SelectedItems = new ObservableCollection<object>(); }
        /// <summary>
        /// FilterString is only stored, and ClearColumnFilter does nothing, so rows are never
        /// filtered here. DevExpress filters the rows by these settings.
        /// </summary>
        public string FilterString { get; set; }
        public void ClearColumnFilter(string fieldName) { }
        public void ClearColumnFilter(GridColumn column) { }
        /// <summary>
        /// Row handles, list indexes and visible indexes are all the row's index in ItemsSource
        /// here. In DevExpress they differ once rows are sorted, filtered or grouped.
        /// </summary>
        public int GetListIndexByRowHandle(int rowHandle) => rowHandle;
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
        public object CurrentItem { get => GetValue(CurrentItemProperty); set => SetValue(CurrentItemProperty, value); }
        public IEnumerable ColumnsSource { get => (IEnumerable)GetValue(ColumnsSourceProperty); set => SetValue(ColumnsSourceProperty, value); }
        public GridColumnCollection Columns { get; } = new GridColumnCollection();
        public IList SelectedItems { get => (IList)GetValue(SelectedItemsProperty); set => SetValue(SelectedItemsProperty, value); }
        public System.Windows.Input.ICommand CustomRowFilterCommand { get => (System.Windows.Input.ICommand)GetValue(CustomRowFilterCommandProperty); set => SetValue(CustomRowFilterCommandProperty, value); }
        /// <summary>
        /// RefreshData, BeginDataUpdate, EndDataUpdate, BeginSelection and EndSelection do nothing
        /// here. DevExpress reloads the data and holds back updates between each Begin call and its
        /// End call.
        /// </summary>
        public void RefreshData() { }
        public void UnselectAll() => SelectedItems.Clear();
        public void SelectAll() { SelectedItems.Clear(); if (ItemsSource is IEnumerable e) foreach (var r in e) SelectedItems.Add(r); }
        public void BeginDataUpdate() { }
        public void EndDataUpdate() { }
        public bool IsValidRowHandle(int rowHandle) => GetRow(rowHandle) != null;
        public int GetRowHandleByListIndex(int listIndex) => listIndex;
        public int FindRowByValue(string fieldName, object value)
        {
            if (ItemsSource is IList l) for (int i = 0; i < l.Count; i++) if (Equals(TypeDescriptor.GetProperties(l[i])[fieldName]?.GetValue(l[i]), value)) return i;
            return int.MinValue;
        }
        public int FindRowByValue(GridColumn column, object value) => FindRowByValue(column.FieldName, value);
        public void SetCellValue(int rowHandle, string fieldName, object value) { var r = GetRow(rowHandle); if (r != null) TypeDescriptor.GetProperties(r)[fieldName]?.SetValue(r, value); }
        /// <summary>
        /// SortInfo is only kept, and rows are never sorted here, unlike DevExpress.
        /// </summary>
        public GridSortInfoCollection SortInfo { get; } = new GridSortInfoCollection();
        public GridColumn CurrentColumn { get; set; }
        public DataViewBase View { get; set; }
        public AutoGenerateColumnsMode AutoGenerateColumns { get; set; }
        public MultiSelectMode SelectionMode { get; set; }
        public bool ShowBorder { get; set; }
        public void BeginSelection() { }
        public void EndSelection() { }
        public void SelectItem(int rowHandle) { var r = GetRow(rowHandle); if (r != null && !SelectedItems.Contains(r)) SelectedItems.Add(r); }
        /// <summary>
        /// VisibleRowCount counts every item of ItemsSource when it is a collection, and gives 0
        /// otherwise. Unlike DevExpress, it ignores filtering and grouping.
        /// </summary>
        public int VisibleRowCount => (ItemsSource as ICollection)?.Count ?? 0;
        public int[] GetSelectedRowHandles() { var h = new System.Collections.Generic.List<int>(); foreach (var r in SelectedItems) h.Add(FindRow(r)); return h.ToArray(); }
        public int GetRowHandleByVisibleIndex(int visibleIndex) => visibleIndex;
        public object GetCellValue(int rowHandle, GridColumn column)
        {
            var row = GetRow(rowHandle);
            return row == null ? null : TypeDescriptor.GetProperties(row)[column.FieldName]?.GetValue(row);
        }
        public int FindRow(object value) => (ItemsSource as IList)?.IndexOf(value) ?? -1;
        public object GetRow(int rowHandle) => ItemsSource is IList l && rowHandle >= 0 && rowHandle < l.Count ? l[rowHandle] : null;
        /// <summary>
        /// This stub never raises these events, unlike DevExpress.
        /// </summary>
        public event EventHandler<CurrentItemChangedEventArgs> CurrentItemChanged;
        public event EventHandler<CustomColumnSortEventArgs> CustomColumnSort;
        public event RoutedEventHandler EndSorting;
        public event EventHandler<ItemsSourceChangedEventArgs> ItemsSourceChanged;
        public event EventHandler<SelectedItemChangedEventArgs> SelectedItemChanged;
    }

    public class GridControl : DataControlBase
    {
        public ObservableCollection<GridControlBand> Bands { get; } = new ObservableCollection<GridControlBand>();
    }

    public class TreeListControl : DataControlBase
    {
        public new TreeListView View { get => (TreeListView)base.View; set => base.View = value; }
    }

    public class BandBase : FrameworkContentElement
    {
        public object Header { get; set; }
        public BandBase ParentBand { get; set; }
        public int VisibleIndex { get; set; }
        public ObservableCollection<GridControlBand> Bands { get; } = new ObservableCollection<GridControlBand>();
        public ObservableCollection<GridColumn> Columns { get; } = new ObservableCollection<GridColumn>();
    }

    public class GridControlBand : BandBase { }

    public class TreeViewControl : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperties.Register<TreeViewControl, object>("ItemsSource");
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperties.Register<TreeViewControl, object>("SelectedItem");
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
        public string ChildNodesPath { get; set; }
        public TreeListNode CurrentNode { get; set; }
        public TreeListNodeCollection Nodes { get; } = new TreeListNodeCollection();
        System.Collections.Generic.List<TreeListNode> All() { var l = new System.Collections.Generic.List<TreeListNode>(); void Add(TreeListNodeCollection ns) { foreach (var n in ns) { l.Add(n); Add(n.Nodes); } } Add(Nodes); return l; }
        public void ExpandAllNodes() { foreach (var n in Nodes) n.ExpandAll(); }
        public void CollapseAllNodes() { foreach (var n in Nodes) n.CollapseAll(); }
        public int FindRow(object row) => All().FindIndex(n => Equals(n.Content, row));
        public void ScrollIntoView(int rowHandle) { }
        public TreeListNode GetNodeByRowHandle(int rowHandle) => All().Find(n => n.RowHandle == rowHandle);
    }

    public class TreeListNodeCollection : Collection<TreeListNode> { }

    public class TreeListNode : Data.TreeList.TreeListNodeBase
    {
        public bool IsExpanded { get; set; }
        public bool? IsChecked { get; set; }
        public Utils.DefaultBoolean IsExpandButtonVisible { get; set; }
        public int Level => ParentNode == null ? 0 : ParentNode.Level + 1;
        public TreeListNode ParentNode { get; set; }
        public TreeListNodeCollection Nodes { get; } = new TreeListNodeCollection();
        public bool HasChildren => Nodes.Count > 0;
        public void ExpandAll() { IsExpanded = true; foreach (var n in Nodes) n.ExpandAll(); }
        public void CollapseAll() { IsExpanded = false; foreach (var n in Nodes) n.CollapseAll(); }
    }

    public class TreeListNodeIterator : IEnumerator
    {
        readonly System.Collections.Generic.List<TreeListNode> all = new System.Collections.Generic.List<TreeListNode>();
        int i = -1;
        /// <summary>
        /// visibleOnly is ignored, so the iterator always visits every node depth first, including
        /// the children of collapsed nodes. DevExpress skips those children when visibleOnly is
        /// true.
        /// </summary>
        public TreeListNodeIterator(System.Collections.Generic.IEnumerable<TreeListNode> nodes, bool visibleOnly) { Add(nodes); }
        void Add(System.Collections.Generic.IEnumerable<TreeListNode> nodes) { foreach (var n in nodes) { all.Add(n); Add(n.Nodes); } }
        public object Current => all[i];
        public bool MoveNext() => ++i < all.Count;
        public void Reset() => i = -1;
    }

    public class RowControl : Control { }

    public class TreeListRowData : RowData
    {
        public bool IsExpanded { get; set; }
        public TreeListNode Node { get; set; }
    }

    public abstract class TreeListNodeImageSelector
    {
        public abstract System.Windows.Media.ImageSource Select(TreeListRowData rowData);
    }

    public interface IChildNodesSelector
    {
        IEnumerable SelectChildren(object item);
    }

    public class CurrentItemChangedEventArgs : RoutedEventArgs
    {
        public object NewItem { get; set; }
        public object OldItem { get; set; }
    }

    public class SelectedItemChangedEventArgs : CurrentItemChangedEventArgs { }

    public class ItemsSourceChangedEventArgs : RoutedEventArgs
    {
        public object NewItemsSource { get; set; }
        public object OldItemsSource { get; set; }
    }

    public class CustomColumnSortEventArgs : EventArgs
    {
        public GridColumn Column { get; set; }
        public object Value1 { get; set; }
        public object Value2 { get; set; }
        public int ListSourceRowIndex1 { get; set; }
        public int ListSourceRowIndex2 { get; set; }
        public object Row1 { get; set; }
        public object Row2 { get; set; }
        public int Result { get; set; }
        public bool Handled { get; set; }
        public ListSortDirection SortOrder { get; set; }
    }

    public class RowEventArgs : RoutedEventArgs
    {
        public int RowHandle { get; set; }
        public object Row { get; set; }
    }

    public class CellValueEventArgs : RowEventArgs
    {
        public GridColumn Column { get; set; }
        public object Value { get; set; }
    }

    public class CellValueChangedEventArgs : CellValueEventArgs
    {
        public object OldValue { get; set; }
    }

    public class CanSelectRowEventArgs : RowEventArgs
    {
        public bool CanSelectRow { get; set; } = true;
    }

    public class RowEditFinishedEventArgs : RowEventArgs { }

    public class ColumnHeaderClickEventArgs : RoutedEventArgs
    {
        public GridColumn Column { get; set; }
        public bool AllowSorting { get; set; } = true;
    }

    public class EditorEventArgs : EditorEventArgsBase
    {
        public object Editor { get; set; }
    }

    public class ShowingEditorEventArgs : EditorEventArgs
    {
        public bool Cancel { get; set; }
    }

    public class GetActiveEditorNeedsKeyEventArgs : RoutedEventArgs
    {
        public GridColumn Column { get; set; }
        public FrameworkElement TemplateChild { get; set; }
        public System.Windows.Input.Key Key { get; set; }
        public bool NeedsKey { get; set; }
    }

    public class GridMenuEventArgs : RoutedEventArgs
    {
        public GridMenuType MenuType { get; set; }
        public Bars.BarManagerActionCollection Customizations { get; } = new Bars.BarManagerActionCollection();
    }

    public class RowDoubleClickEventArgs : RoutedEventArgs
    {
        public GridViewHitInfoBase HitInfo { get; set; } = new GridViewHitInfoBase();
    }

    public class GetIsEditorActivationActionEventArgs : ActivationActionEventArgsBase
    {
        public bool IsActivationAction { get; set; }
    }

    public class ProcessEditorActivationActionEventArgs : ActivationActionEventArgsBase
    {
        public bool RaiseEventAgain { get; set; }
    }

    public class TreeListEditorEventArgs : EditorEventArgs
    {
        public TreeListNode Node { get; set; }
    }

    public class TreeListShowingEditorEventArgs : TreeListEditorEventArgs
    {
        public bool Cancel { get; set; }
    }
}

namespace DevExpress.Xpf.Grid.TreeList
{
    public class TreeListNodeEventArgs : RoutedEventArgs
    {
        public TreeListNode Node { get; set; }
        public object Row { get; set; }
    }

    public enum NodeChangeType { Add, Remove, Expand, Collapse, CheckBox, Content }

    public class TreeListNodeChangedEventArgs : TreeListNodeEventArgs
    {
        public NodeChangeType ChangeType { get; set; }
    }

    public class TreeListCellValueChangedEventArgs : CellValueChangedEventArgs
    {
        public TreeListNode Node { get; set; }
    }

    public class TreeListCustomColumnSortEventArgs : CustomColumnSortEventArgs
    {
        public TreeListNode Node1 { get; set; }
        public TreeListNode Node2 { get; set; }
    }

    public class TreeListNodeAllowEventArgs : TreeListNodeEventArgs
    {
        public bool Allow { get; set; } = true;
    }

    public class TreeListCellValidationEventArgs : CellValueChangedEventArgs
    {
        public TreeListNode Node { get; set; }
        public bool IsValid { get; set; } = true;
        public object ErrorContent { get; set; }
    }
}

namespace DevExpress.Xpf.Core
{
    public enum DropPosition { Append, Before, After, Inside }

    public class RecordDragDropData
    {
        public object[] Records { get; set; }
    }

    public class StartRecordDragEventArgs : RoutedEventArgs
    {
        public object[] Records { get; set; }
        public IDataObject Data { get; set; }
        public bool AllowDrag { get; set; } = true;
        public DragDropEffects AllowedEffects { get; set; }
    }

    public class CompleteRecordDragDropEventArgs : RoutedEventArgs
    {
        public object[] Records { get; set; }
        public DragDropEffects Effects { get; set; }
    }

    public class DragRecordOverEventArgs : RoutedEventArgs
    {
        public IDataObject Data { get; set; }
        public object TargetRecord { get; set; }
        public DragDropEffects Effects { get; set; }
        public bool IsFromOutside { get; set; }
        public DropPosition DropPosition { get; set; }
        public Type GetRecordType() => (Data?.GetData(typeof(RecordDragDropData)) as RecordDragDropData)?.Records?.Length > 0 ? ((RecordDragDropData)Data.GetData(typeof(RecordDragDropData))).Records[0].GetType() : null;
    }

    public class DropRecordEventArgs : DragRecordOverEventArgs { }
}

namespace DevExpress.Xpf.Gantt
{
    public enum TimescaleUnit { None, Year, Semester, Quarter, Month, Week, Day, Hour, Minute, Second }

    public class TimescaleRuler
    {
        public TimescaleRuler(TimescaleUnit unit, int count, double minPixelsPerUnit, double maxPixelsPerUnit, IFormatProvider formatProvider = null)
        {
            // minPixelsPerUnit and maxPixelsPerUnit are dropped here, whereas DevExpress keeps
            // them as the ruler's pixel limits.
            Unit = unit; Count = count; FormatProvider = formatProvider;
        }
        public TimescaleUnit Unit { get; }
        public int Count { get; }
        public IFormatProvider FormatProvider { get; }
    }

    public class RequestTimescaleRulersEventArgs : RoutedEventArgs
    {
        public TimeSpan Zoom { get; set; }
        public Visibility NonworkingDayVisibility { get; set; }
        public Visibility NonworkingTimeVisibility { get; set; }
        public Collection<TimescaleRuler> TimescaleRulers { get; } = new Collection<TimescaleRuler>();
    }

    public class GanttView : Grid.DataViewBase
    {
        public DataTemplate TaskContentTemplate { get; set; }
        public Mvvm.DateTimeRange? PrintDateRange { get; set; }
        public TimeSpan Zoom { get; set; } = TimeSpan.FromDays(1);
        public void ZoomIn() => Zoom = TimeSpan.FromTicks(Zoom.Ticks / 2);
        public void ZoomOut() => Zoom = TimeSpan.FromTicks(Zoom.Ticks * 2);
        /// <summary>
        /// FitRangeToWidth does nothing here. DevExpress changes the zoom so that the range fills
        /// the view's width.
        /// </summary>
        public void FitRangeToWidth(DateTime start, DateTime end) { }
        public void ExportToImage(string path) => throw new NotSupportedException("Export is not available in this build");
        /// <summary>
        /// This stub never raises RequestTimescaleRulers, so the rulers are never asked for.
        /// </summary>
        public event EventHandler<RequestTimescaleRulersEventArgs> RequestTimescaleRulers;
    }

    public class GanttControl : Grid.DataControlBase
    {
        public new GanttView View { get => (GanttView)base.View; set => base.View = value; }
    }
}
