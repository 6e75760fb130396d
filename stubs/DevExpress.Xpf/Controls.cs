// Stands in for DevExpress WPF editors, bars, docking, accordion and other controls (not served here): WPF base classes with the members the views use.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors.Settings")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/bars", "DevExpress.Xpf.Bars")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/accordion", "DevExpress.Xpf.Accordion")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/controls", "DevExpress.Xpf.Controls")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/docking", "DevExpress.Xpf.Docking")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/pdf", "DevExpress.Xpf.PdfViewer")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/pivotgrid", "DevExpress.Xpf.PivotGrid")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/printing", "DevExpress.Xpf.Printing")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/propertygrid", "DevExpress.Xpf.PropertyGrid")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/richedit", "DevExpress.Xpf.RichEdit")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/spreadsheet", "DevExpress.Xpf.Spreadsheet")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/reports/userdesigner", "DevExpress.Xpf.Reports.UserDesigner")]

namespace DevExpress.Xpf.Editors
{
    static class DependencyProperties
    {
        internal static DependencyProperty Register<TOwner, T>(string name) => DependencyProperty.Register(name, typeof(T), typeof(TOwner));
    }

    public interface IBaseEdit { }

    public enum ActivationAction { KeyDown, KeyPress, KeyUp, DisplayTextChanged, EditingValueChanged, SingleClick, DoubleClick, ClickEdit, KeyEdit, ShowEditor, Focus, FocusTabbing, TabbingWithoutFocus, ExpandRowAction, CollapseRowAction }

    public class ListBoxEditItem : ListBoxItem { }
    public class CheckEditBox : System.Windows.Controls.Primitives.ToggleButton { }
    public class EditorControl : Control { }

    public class BaseEdit : Control, IBaseEdit
    {
        public static readonly DependencyProperty EditValueProperty = DependencyProperties.Register<BaseEdit, object>("EditValue");
        public static readonly DependencyProperty IsReadOnlyProperty = DependencyProperties.Register<BaseEdit, bool>("IsReadOnly");
        /// <summary>
        /// EditValue is a plain dependency property here: setting it never raises EditValueChanged
        /// or Validate, and nothing updates the displayed text. In DevExpress, a change of
        /// EditValue raises EditValueChanged and runs validation.
        /// </summary>
        public object EditValue { get => GetValue(EditValueProperty); set => SetValue(EditValueProperty, value); }
        public bool IsReadOnly { get => (bool)GetValue(IsReadOnlyProperty); set => SetValue(IsReadOnlyProperty, value); }
        public FrameworkElement EditCore { get; protected set; }
        protected virtual void OnEditCoreAssigned() { }
        protected virtual EditStrategy.EditStrategyBase CreateEditStrategy() => new EditStrategy.EditStrategyBase(this);
        public event EventHandler<EditValueChangedEventArgs> EditValueChanged;
        public event EventHandler<ValidationEventArgs> Validate;
        public static readonly RoutedEvent CustomDisplayTextEvent = EventManager.RegisterRoutedEvent("CustomDisplayText", RoutingStrategy.Direct, typeof(CustomDisplayTextEventHandler), typeof(BaseEdit));
        public event CustomDisplayTextEventHandler CustomDisplayText { add => AddHandler(CustomDisplayTextEvent, value); remove => RemoveHandler(CustomDisplayTextEvent, value); }
    }

    public delegate void CustomDisplayTextEventHandler(object sender, CustomDisplayTextEventArgs e);

    public class TextEditBase : BaseEdit
    {
        /// <summary>
        /// Text is a plain auto-property that is not linked to EditValue, so setting one leaves the
        /// other unchanged. In DevExpress TextEdit, Text and EditValue are kept in step.
        /// </summary>
        public string Text { get; set; }
        public string EditText { get => Text; set => Text = value; }
        public bool AcceptsReturn { get; set; }
        public void SelectAll() { SelectionStart = 0; SelectionLength = Text?.Length ?? 0; }
        public int SelectionStart { get; set; }
        public int SelectionLength { get; set; }
        public int CaretIndex { get; set; }
        public TextWrapping TextWrapping { get; set; }
        protected virtual void Paste(object sender, ExecutedRoutedEventArgs e) { }
    }

    public class TextEdit : TextEditBase
    {
        public string NullText { get; set; }
        public bool ShowNullText { get; set; }
        public bool ShowNullTextIfFocused { get; set; }
        public object NullValue { get; set; }
    }

    public class ButtonEdit : TextEdit
    {
        public event RoutedEventHandler DefaultButtonClick;
    }

    public class PopupBaseEdit : ButtonEdit
    {
        public bool IsPopupOpen { get; set; }
        protected Popups.EditorPopupBase Popup { get; set; }
        public FrameworkElement PopupElement { get; protected set; }
        /// <summary>
        /// Only the IsPopupOpen flag is cleared. No popup exists, and OnPopupOpened and
        /// OnPopupClosed are never called, whereas the DevExpress editor really closes its dropdown
        /// and runs those hooks.
        /// </summary>
        public void ClosePopup() => IsPopupOpen = false;
        protected virtual void OnPopupOpened() { }
        protected virtual void OnPopupClosed() { }
    }

    public class LookUpEditBase : PopupBaseEdit
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperties.Register<LookUpEditBase, object>("ItemsSource");
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public string DisplayMember { get; set; }
        public string ValueMember { get; set; }
    }

    public class ComboBoxEdit : LookUpEditBase
    {
        /// <summary>
        /// SelectedIndex is independent of ItemsSource and EditValue, so changing it selects
        /// nothing. In DevExpress ComboBoxEdit, setting SelectedIndex updates EditValue from the
        /// items.
        /// </summary>
        public int SelectedIndex { get; set; } = -1;
        public string SeparatorString { get; set; }
    }
    public class DateEdit : PopupBaseEdit { }
    public class MemoEdit : PopupBaseEdit { }
    public class AutoSuggestEdit : TextEdit
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperties.Register<AutoSuggestEdit, object>("ItemsSource");
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public string DisplayMember { get; set; }
    }
    public class ListBoxEdit : BaseEdit
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperties.Register<ListBoxEdit, object>("ItemsSource");
        public static readonly DependencyProperty SelectedIndexProperty = DependencyProperties.Register<ListBoxEdit, int>("SelectedIndex");
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public int SelectedIndex { get => (int)GetValue(SelectedIndexProperty); set => SetValue(SelectedIndexProperty, value); }
    }
    public class SearchControl : Control
    {
        public static readonly DependencyProperty SearchTextProperty = DependencyProperties.Register<SearchControl, string>("SearchText");
        public string SearchText { get => (string)GetValue(SearchTextProperty); set => SetValue(SearchTextProperty, value); }
    }
    /// <summary>
    /// This derives from the WPF CheckBox, so it has IsChecked but no EditValue, EditValueChanged
    /// or validation. The DevExpress CheckEdit is a BaseEdit editor.
    /// </summary>
    public class CheckEdit : CheckBox { }

    public enum RatingPrecision { Full, Half, Exact }

    public class RatingControl : Control
    {
        public string ToolTipStringFormat { get; set; }
        public bool AllowHover { get; set; }
    }

    public class RatingEdit : BaseEdit
    {
        public static readonly DependencyProperty ItemsCountProperty = DependencyProperties.Register<RatingEdit, int>("ItemsCount");
        public static readonly DependencyProperty PrecisionProperty = DependencyProperties.Register<RatingEdit, RatingPrecision>("Precision");
        public int ItemsCount { get => (int)GetValue(ItemsCountProperty); set => SetValue(ItemsCountProperty, value); }
        public RatingPrecision Precision { get => (RatingPrecision)GetValue(PrecisionProperty); set => SetValue(PrecisionProperty, value); }
        public double Value { get => EditValue is double d ? d : 0; set => EditValue = value; }
    }

    public class EditValueChangedEventArgs : RoutedEventArgs
    {
        public object OldValue { get; set; }
        public object NewValue { get; set; }
    }

    public class ValidationEventArgs : RoutedEventArgs
    {
        public object Value { get; set; }
        public bool IsValid { get; set; } = true;
        public object ErrorContent { get; set; }
        public XtraEditors.DXErrorProvider.ErrorType ErrorType { get; set; }
    }

    public class CustomDisplayTextEventArgs : RoutedEventArgs
    {
        public object EditValue { get; set; }
        public string DisplayText { get; set; }
    }
}

namespace DevExpress.XtraEditors.DXErrorProvider
{
    public enum ErrorType { None, Default, Information, Warning, Critical }
}

namespace DevExpress.Xpf.Editors.EditStrategy
{
    public class EditStrategyBase
    {
        public EditStrategyBase(BaseEdit editor) { }
        public virtual void UpdateDisplayText() { }
    }

    public class TextEditStrategy : EditStrategyBase
    {
        public TextEditStrategy(TextEdit editor) : base(editor) { }
    }

    public class ComboBoxEditStrategy : TextEditStrategy
    {
        public ComboBoxEditStrategy(ComboBoxEdit editor) : base(editor) { }
    }
}

namespace DevExpress.Xpf.Editors.Popups
{
    public class EditorPopupBase : System.Windows.Controls.Primitives.Popup { }
    public class PopupListBox : ListBox { }
}

namespace DevExpress.Xpf.Editors.Settings
{
    public enum EditSettingsHorizontalAlignment { Default, Left, Right, Center, Stretch }

    public class BaseEditSettings : DependencyObject
    {
        public EditSettingsHorizontalAlignment HorizontalContentAlignment { get; set; }
    }

    public class TextEditSettings : BaseEditSettings
    {
        public TextTrimming TextTrimming { get; set; }
        public bool ShowTooltipForTrimmedText { get; set; }
        public bool AcceptsReturn { get; set; }
        public bool ValidateOnEnterKeyPressed { get; set; }
        public bool ValidateOnTextInput { get; set; }
    }

    public class ComboBoxEditSettings : TextEditSettings
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(object), typeof(ComboBoxEditSettings));
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public string DisplayMember { get; set; }
        public string ValueMember { get; set; }
    }

    public class CheckEditSettings : BaseEditSettings { }

    public enum ShowMenuMode { Hover, Always }

    public class ImageEditSettings : BaseEditSettings
    {
        public bool AllowNullInput { get; set; }
        public bool ShowMenu { get; set; } = true;
        public ShowMenuMode ShowMenuMode { get; set; }
        public double MaxWidth { get; set; }
    }

    public delegate IBaseEdit CreateEditorMethod();
    public delegate BaseEditSettings CreateEditorSettingsMethod();

    public class EditorSettingsProvider
    {
        readonly System.Collections.Generic.Dictionary<Type, CreateEditorSettingsMethod> editors = new System.Collections.Generic.Dictionary<Type, CreateEditorSettingsMethod>();
        public static EditorSettingsProvider Default { get; } = new EditorSettingsProvider();
        /// <summary>
        /// Only the settings factory is stored: the editor type's factory and editSettingsType are
        /// ignored, and nothing reads the dictionary. In DevExpress, registration lets grids and
        /// bars create the custom editor from its settings.
        /// </summary>
        public void RegisterUserEditor(Type editorType, Type editSettingsType, CreateEditorMethod createEditor, CreateEditorSettingsMethod createEditorSettings) => editors[editorType] = createEditorSettings;
    }

    public class RatingEditSettings : BaseEditSettings
    {
        protected virtual void AssignToEditCore(IBaseEdit edit) { }
        protected void SetValueFromSettings(DependencyProperty property, Action setter) { if (ReadLocalValue(property) != DependencyProperty.UnsetValue) setter(); }
    }
}

namespace DevExpress.Xpf.Bars
{
    public interface IBarManagerControllerAction { }

    public class BarManagerActionCollection : ObservableCollection<IBarManagerControllerAction> { }

    public class RemoveAction : IBarManagerControllerAction
    {
        public string ElementName { get; set; }
    }

    public class BarItemLinkSeparator : FrameworkContentElement, IBarManagerControllerAction { }

    public static class BarItemLinkActionBase
    {
        public static readonly DependencyProperty ItemLinkIndexProperty = DependencyProperty.RegisterAttached("ItemLinkIndex", typeof(int), typeof(BarItemLinkActionBase), new PropertyMetadata(-1));
        public static void SetItemLinkIndex(DependencyObject d, int value) => d.SetValue(ItemLinkIndexProperty, value);
    }

    public class BarItem : FrameworkContentElement, IBarManagerControllerAction
    {
        public bool IsVisible { get; set; } = true;
        public bool ShowKeyGesture { get; set; }
        public KeyGesture KeyGesture { get; set; }
        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(ICommand), typeof(BarItem));
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.Register("CommandParameter", typeof(object), typeof(BarItem));
        public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }
        public object Content { get; set; }
        /// <summary>
        /// ItemClick is never raised and Command is never executed here. DevExpress raises
        /// ItemClick and executes Command when the item is clicked.
        /// </summary>
        public event EventHandler<ItemClickEventArgs> ItemClick;
    }

    public class BarButtonItem : BarItem { }
    public class BarCheckItem : BarItem
    {
        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(BarCheckItem));
        public bool? IsChecked { get => (bool?)GetValue(IsCheckedProperty); set => SetValue(IsCheckedProperty, value); }
    }
    public class BarSplitButtonItem : BarItem
    {
        public PopupMenu PopupControl { get; set; }
    }
    public class BarItemSeparator : BarItem { }

    public class BarEditItem : BarItem
    {
        public static readonly DependencyProperty EditValueProperty = DependencyProperty.Register("EditValue", typeof(object), typeof(BarEditItem));
        public object EditValue { get => GetValue(EditValueProperty); set => SetValue(EditValueProperty, value); }
        public Editors.Settings.BaseEditSettings EditSettings { get; set; }
        public DataTemplate EditTemplate { get; set; }
    }

    public class BarItemLink : FrameworkContentElement, IBarManagerControllerAction
    {
        public string BarItemName { get; set; }
    }

    public class BarButtonItemLink : BarItemLink { }
    public class BarCheckItemLink : BarItemLink { }

    [ContentProperty("Items")]
    public class PopupMenu : ContextMenu
    {
        /// <summary>
        /// This hides ContextMenu.Items with a separate collection, so anything added here or to
        /// ItemLinks is never shown in the menu. DevExpress PopupMenu displays its Items.
        /// </summary>
        public new Collection<object> Items { get; } = new Collection<object>();
        public Collection<object> ItemLinks { get; } = new Collection<object>();
    }

    public static class BarManager
    {
        public static readonly DependencyProperty DXContextMenuProperty = DependencyProperty.RegisterAttached("DXContextMenu", typeof(PopupMenu), typeof(BarManager));
        public static PopupMenu GetDXContextMenu(DependencyObject d) => (PopupMenu)d.GetValue(DXContextMenuProperty);
        public static void SetDXContextMenu(DependencyObject d, PopupMenu value) => d.SetValue(DXContextMenuProperty, value);
    }

    [ContentProperty("Items")]
    public class ToolBarControl : Control
    {
        public Collection<object> Items { get; } = new Collection<object>();
        public bool AllowCustomizationMenu { get; set; }
        public bool AllowQuickCustomization { get; set; }
        public bool ShowDragWidget { get; set; }
    }

    [ContentProperty("Gallery")]
    public class GalleryControl : Control
    {
        public void ScrollToGroupByIndex(int index) { }
        public Gallery Gallery { get; set; }
    }

    public class Gallery : DependencyObject
    {
        public GalleryItemGroupCollection Groups { get; } = new GalleryItemGroupCollection();
        public event EventHandler<GalleryItemEventArgs> ItemClick;
    }

    public class GalleryItemControl : Control
    {
        public object ActualCaption { get; set; }
    }

    public class GalleryItemCollection : ObservableCollection<GalleryItem>
    {
        public bool IsValidIndex(int index) => index >= 0 && index < Count;
    }

    public class GalleryItemGroup : DependencyObject
    {
        public Gallery Gallery { get; set; }
        public GalleryItemCollection Items { get; } = new GalleryItemCollection();
    }

    public class GalleryItemGroupCollection : ObservableCollection<GalleryItemGroup> { }

    public class GalleryItem : DependencyObject
    {
        public GalleryItemGroup Group { get; set; }
        public object Caption { get; set; }
        public object Description { get; set; }
        public System.Windows.Media.ImageSource Glyph { get; set; }
    }

    public class ItemClickEventArgs : RoutedEventArgs
    {
        public BarItem Item { get; set; }
    }

    public class GalleryItemEventArgs : RoutedEventArgs
    {
        public GalleryItem Item { get; set; }
    }
}

namespace DevExpress.Xpf.Accordion
{
    public class AccordionItem : HeaderedItemsControl { }

    public class AccordionControl : ItemsControl
    {
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperty.Register("SelectedItem", typeof(object), typeof(AccordionControl));
        public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
        public static readonly DependencyProperty ChildrenPathProperty = DependencyProperty.Register("ChildrenPath", typeof(string), typeof(AccordionControl));
        public string ChildrenPath { get => (string)GetValue(ChildrenPathProperty); set => SetValue(ChildrenPathProperty, value); }
        public static readonly DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(AccordionControl), new PropertyMetadata(true));
        public bool IsExpanded { get => (bool)GetValue(IsExpandedProperty); set => SetValue(IsExpandedProperty, value); }
        /// <summary>
        /// BringItemIntoView and ClosePopup do nothing, and CustomItemFilter and ItemExpanded are
        /// never raised. The DevExpress accordion scrolls to the item, closes its popup and raises
        /// these events during filtering and expanding.
        /// </summary>
        public void BringItemIntoView(object item) { }
        public void ClosePopup() { }
        public event EventHandler<AccordionCustomItemFilterEventArgs> CustomItemFilter;
        public event EventHandler<AccordionItemExpandedEventArgs> ItemExpanded;
    }

    public class AccordionCustomItemFilterEventArgs : EventArgs
    {
        public object Item { get; set; }
        public string SearchText { get; set; }
        public bool? Accepted { get; set; }
        public bool Handled { get; set; }
    }

    public class AccordionItemExpandedEventArgs : RoutedEventArgs
    {
        public object Item { get; set; }
    }
}

namespace DevExpress.Xpf.Controls
{
    public interface IChildSelector
    {
        System.Collections.IEnumerable SelectChildren(object item);
    }

    public class Wizard : ItemsControl
    {
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperty.Register("SelectedItem", typeof(object), typeof(Wizard));
        public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
        public event CancelEventHandler Cancel;
        public event CancelEventHandler Finish;
        public event CancelEventHandler Next;
        protected override DependencyObject GetContainerForItemOverride() => new WizardPage();
        protected override bool IsItemItsOwnContainerOverride(object item) => item is WizardPage;
    }

    public class WizardPage : ContentControl
    {
        public static readonly DependencyProperty AllowBackProperty = DependencyProperty.Register("AllowBack", typeof(bool), typeof(WizardPage));
        public bool AllowBack { get => (bool)GetValue(AllowBackProperty); set => SetValue(AllowBackProperty, value); }
        public static readonly DependencyProperty AllowNextProperty = DependencyProperty.Register("AllowNext", typeof(bool), typeof(WizardPage));
        public bool AllowNext { get => (bool)GetValue(AllowNextProperty); set => SetValue(AllowNextProperty, value); }
        public static readonly DependencyProperty AllowFinishProperty = DependencyProperty.Register("AllowFinish", typeof(bool), typeof(WizardPage));
        public bool AllowFinish { get => (bool)GetValue(AllowFinishProperty); set => SetValue(AllowFinishProperty, value); }
    }

    public class BreadcrumbControl : Control
    {
        public event EventHandler<BreadcrumbCustomDisplayTextEventArgs> CustomDisplayText;
        public event EventHandler<BreadcrumbCustomImageEventArgs> CustomImage;
        public event EventHandler<BreadcrumbQueryPathEventArgs> QueryPath;
    }

    public class BreadcrumbCustomDisplayTextEventArgs : EventArgs
    {
        public object Item { get; set; }
        public string DisplayText { get; set; }
    }

    public class BreadcrumbCustomImageEventArgs : EventArgs
    {
        public object Item { get; set; }
        public System.Windows.Media.ImageSource Image { get; set; }
    }

    public class BreadcrumbQueryPathEventArgs : EventArgs
    {
        public string[] Path { get; set; } = new string[0];
        public string PathSeparator { get; set; } = "\\";
        public System.Collections.Generic.IEnumerable<object> Breadcrumbs { get; set; }
    }
}

namespace DevExpress.Xpf.Docking
{
    public class BaseLayoutItem : ContentControl
    {
        public bool AllowClose { get; set; } = true;
        public bool ShowCaption { get; set; } = true;
    }

    public class LayoutPanel : BaseLayoutItem { }

    [ContentProperty("Items")]
    public class LayoutGroup : BaseLayoutItem
    {
        public Collection<BaseLayoutItem> Items { get; } = new Collection<BaseLayoutItem>();
        public Orientation Orientation { get; set; }
    }

    public class DocumentGroup : LayoutGroup
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(object), typeof(DocumentGroup));
        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
    }

    [ContentProperty("LayoutRoot")]
    public class DockLayoutManager : Control
    {
        public LayoutGroup LayoutRoot { get; set; }
        public event EventHandler<Base.ItemCancelEventArgs> DockItemClosing;
    }
}

namespace DevExpress.Xpf.Docking.Base
{
    public class ItemCancelEventArgs : CancelEventArgs
    {
        public BaseLayoutItem Item { get; set; }
    }
}

namespace DevExpress.Xpf.PdfViewer
{
    public class PdfAttachmentsViewerSettings
    {
        public bool HideAttachmentsViewer { get; set; }
    }

    public class PdfViewerControl : Control
    {
        public PdfAttachmentsViewerSettings AttachmentsViewerSettings { get; set; }
        public DocumentViewer.ZoomMode ZoomMode { get; set; }
        public ICommand CloseDocumentCommand { get; } = new Mvvm.DelegateCommand(() => { });
        /// <summary>
        /// This only checks that the file exists; nothing is loaded or shown. CloseDocumentCommand
        /// executes an empty action. The DevExpress viewer opens and displays the PDF.
        /// </summary>
        public void OpenDocument(string path) { if (!System.IO.File.Exists(path)) throw new System.IO.FileNotFoundException(path); }
        public DocumentViewer.PageDisplayMode PageDisplayMode { get; set; }
        public event EventHandler<ExceptionMessageEventArgs> ExceptionMessage;
    }

    public class ExceptionMessageEventArgs : EventArgs
    {
        public string Message { get; set; }
    }
}

namespace DevExpress.Xpf.PivotGrid
{
    public enum FieldArea { RowArea, ColumnArea, FilterArea, DataArea }
    [Flags]
    public enum FieldAllowedAreas { RowArea = 1, ColumnArea = 2, FilterArea = 4, DataArea = 8, All = 15 }
    public enum FieldSummaryType { Count, Sum, Min, Max, Average, StdDev, StdDevp, Var, Varp, Custom }

    public abstract class DataBindingBase : DependencyObject { }

    public class DataSourceColumnBinding : DataBindingBase
    {
        public DataSourceColumnBinding(string columnName) { ColumnName = columnName; }
        public string ColumnName { get; set; }
    }

    public class ExpressionDataBinding : DataBindingBase
    {
        public ExpressionDataBinding(string expression) { Expression = expression; }
        public string Expression { get; set; }
    }

    public class PivotGridField : DependencyObject
    {
        public string Name { get; set; }
        public string Caption { get; set; }
        public DataBindingBase DataBinding { get; set; }
        public FieldArea Area { get; set; }
        public int AreaIndex { get; set; }
        public FieldAllowedAreas AllowedAreas { get; set; } = FieldAllowedAreas.All;
        public bool Visible { get; set; } = true;
        public double Width { get; set; }
        public FieldSummaryType SummaryType { get; set; }
        public bool ShowGrandTotal { get; set; } = true;
        public bool ImmediateUpdateExcelStyleFilter { get; set; } = true;
    }

    public class FieldValueInfo
    {
        public PivotGridField Field { get; set; }
    }

    public class CellInfo
    {
        public System.Collections.IEnumerable DrillDownDataSource { get; set; }
        public PivotGridField DataField { get; set; }
        public FieldValueInfo ColumnValueInfo { get; set; } = new FieldValueInfo();
    }
    public class FormatCondition : DependencyObject { }

    public class PivotFieldEventArgs : RoutedEventArgs
    {
        public PivotGridField Field { get; set; }
    }

    [Flags]
    public enum FieldBestFitArea { None = 0, FieldValue = 1, FieldHeader = 2, Cell = 4, All = 7 }

    public class PivotGridControl : Control
    {
        public static readonly DependencyProperty DataSourceProperty = DependencyProperty.Register("DataSource", typeof(object), typeof(PivotGridControl));
        public object DataSource { get => GetValue(DataSourceProperty); set => SetValue(DataSourceProperty, value); }
        public System.Drawing.Point FocusedCell { get; set; }
        public bool DrawFocusedCellRect { get; set; }
        /// <summary>
        /// ColumnCount is always zero, and the update, expand, best-fit and layout methods do
        /// nothing. SaveLayoutToStream writes nothing, so RestoreLayoutFromStream has nothing to
        /// restore. None of the field events is raised.
        /// </summary>
        public int ColumnCount => 0;
        public void BeginUpdate() { }
        public void EndUpdate() { }
        public void RefreshData() { }
        public void ShowFieldList() { }
        public void HideFieldList() { }
        public void ExpandAllRows() { }
        public void CollapseAllRows() { }
        public void ExpandAllColumns() { }
        public void CollapseAllColumns() { }
        public void BestFit() { }
        public void BestFit(FieldArea area) { }
        public void SaveLayoutToStream(System.IO.Stream stream) { }
        public void RestoreLayoutFromStream(System.IO.Stream stream) { }
        /// <summary>
        /// This always throws NotSupportedException, where the DevExpress pivot grid writes an XLSX
        /// file.
        /// </summary>
        public void ExportToXlsx(string filePath) => throw new NotSupportedException("Export is not available in this build");
        public FieldBestFitArea BestFitArea { get; set; }
        public ObservableCollection<PivotGridField> Fields { get; } = new ObservableCollection<PivotGridField>();
        public CellInfo SelectedCellInfo { get; set; }
        public Collection<FormatCondition> FormatConditions { get; } = new Collection<FormatCondition>();
        public event EventHandler<PivotFieldEventArgs> FieldAreaChanged;
        public event EventHandler<PivotFieldEventArgs> FieldAreaIndexChanged;
        public event EventHandler<PivotFieldEventArgs> FieldFilterChanged;
        public event EventHandler<PivotFieldEventArgs> FieldValueCollapsed;
        public event EventHandler<PivotFieldEventArgs> FieldValueExpanded;
        public event EventHandler<PivotFieldEventArgs> FieldVisibleChanged;
        public event RoutedEventHandler FocusedCellChanged;
        public event RoutedEventHandler GridLayout;
    }
}

namespace DevExpress.Xpf.Printing
{
    public static class PrintHelper
    {
        /// <summary>
        /// This always throws NotSupportedException instead of showing the DevExpress print preview
        /// window.
        /// </summary>
        public static void ShowPrintPreviewDialog(Window owner, object source) => throw new NotSupportedException("Print preview is not available in this build");
    }

    public class DocumentPreviewControl : Control
    {
        public bool RequestDocumentCreation { get; set; }
        public object DocumentSource { get; set; }
    }
}

namespace DevExpress.Xpf.PropertyGrid
{
    public class PropertyDefinition : FrameworkContentElement
    {
        public DataTemplate ContentTemplate { get; set; }
        public event EventHandler<ValidateCellEventArgs> ValidateCell;
    }

    [ContentProperty("PropertyDefinitions")]
    public class PropertyGridControl : Control
    {
        public static readonly DependencyProperty SelectedObjectProperty = DependencyProperty.Register("SelectedObject", typeof(object), typeof(PropertyGridControl));
        public object SelectedObject { get => GetValue(SelectedObjectProperty); set => SetValue(SelectedObjectProperty, value); }
        public Collection<PropertyDefinition> PropertyDefinitions { get; } = new Collection<PropertyDefinition>();
        public string SelectedPropertyPath { get; set; }
        public void ScrollIntoView(string rowPath) { }
        /// <summary>
        /// ScrollIntoView and SetRowValueByRowPath do nothing, so the selected object's property
        /// keeps its value, and CellValueChanged is never raised. The DevExpress property grid
        /// writes the value to the property at that row path.
        /// </summary>
        public void SetRowValueByRowPath(string rowPath, object value) { }
        public event EventHandler<CellValueChangedEventArgs> CellValueChanged;
        public event EventHandler<CustomExpandEventArgs> CustomExpand;
    }

    public class CellValueChangedEventArgs : RoutedEventArgs
    {
        public object NewValue { get; set; }
        public object OldValue { get; set; }
    }

    public class CustomExpandEventArgs : EventArgs
    {
        public bool IsExpanded { get; set; }
        public bool IsInitializing { get; set; }
    }

    public class ValidateCellEventArgs : EventArgs
    {
        public object NewValue { get; set; }
        public bool IsValid { get; set; } = true;
        public object ErrorContent { get; set; }
        public XtraEditors.DXErrorProvider.ErrorType ErrorType { get; set; }
    }
}

namespace DevExpress.Xpf.RichEdit
{
    public class RichEditControl : Control, IDisposable
    {
        public event EventHandler<XtraRichEdit.RichEditInvalidFormatExceptionEventArgs> InvalidFormatException;
        public void CreateNewDocument() { }
        /// <summary>
        /// This always returns true without opening a document or raising closing events.
        /// LoadDocument below only checks that the file exists and loads nothing.
        /// </summary>
        public bool CreateNewDocument(bool raiseDocumentClosing) => true;
        public void LoadDocument(string fileName) { if (!System.IO.File.Exists(fileName)) throw new System.IO.FileNotFoundException(fileName); }
        public void Dispose() { }
        public event EventHandler<PopupMenuShowingEventArgs> PopupMenuShowing;
        public event EventHandler<XtraRichEdit.RichEditUnhandledExceptionEventArgs> UnhandledException;
    }

    public class PopupMenuShowingEventArgs : EventArgs
    {
        public Bars.PopupMenu Menu { get; set; }
    }
}

namespace DevExpress.Xpf.Spreadsheet
{
    public class OptionsBehavior : DependencyObject
    {
        public bool ShowPrintOptionsGroup { get; set; }
        public bool ShowQuickAccessToolBar { get; set; }
        public bool ShowRowAndColumnHeadings { get; set; }
        public bool ShowTabs { get; set; }
    }

    public class SpreadsheetBehaviorOptions
    {
        public XtraSpreadsheet.DocumentCapability Open { get; set; }
        public XtraSpreadsheet.DocumentCapability Save { get; set; }
        public XtraSpreadsheet.DocumentCapability CreateNew { get; set; }
    }

    public class SpreadsheetControlOptions
    {
        public SpreadsheetBehaviorOptions Behavior { get; } = new SpreadsheetBehaviorOptions();
    }

    public class SpreadsheetControl : Control, IDisposable
    {
        public void CreateNewDocument() { }
        public void LoadDocument(string fileName) { if (!System.IO.File.Exists(fileName)) throw new System.IO.FileNotFoundException(fileName); }
        /// <summary>
        /// Saving always throws NotSupportedException, GetCellFromPoint always returns null, and
        /// CreateNewDocument does nothing. The DevExpress spreadsheet writes the file and returns
        /// the cell under the point.
        /// </summary>
        public void SaveDocument(string fileName) => throw new NotSupportedException("Spreadsheet saving is not available in this build");
        public DevExpress.Spreadsheet.Cell GetCellFromPoint(System.Drawing.Point point) => null;
        public void Dispose() { }
        public SpreadsheetControlOptions Options { get; } = new SpreadsheetControlOptions();
        public DevExpress.Spreadsheet.IWorkbook Document { get; } = new DevExpress.Spreadsheet.Workbook();
        public OptionsBehavior OptionsBehavior { get; set; } = new OptionsBehavior();
        public event EventHandler<Menu.PopupMenuShowingEventArgs> PopupMenuShowing;
    }
}

namespace DevExpress.Xpf.Spreadsheet.Menu
{
    public class RemoveSpreadsheetCommandAction : Bars.IBarManagerControllerAction
    {
        public XtraSpreadsheet.Commands.SpreadsheetCommandId Id { get; set; }
    }

    public class PopupMenuShowingEventArgs : EventArgs
    {
        public Bars.PopupMenu Menu { get; set; }
        public Bars.BarManagerActionCollection Customizations { get; } = new Bars.BarManagerActionCollection();
    }
}

namespace DevExpress.Xpf.Reports.UserDesigner
{
    public interface IReportDesignerUI { }
    public interface IReportSerializer { }

    public interface IReportProvider
    {
        XtraReports.UI.XtraReport GetReport();
    }

    public interface IReportStorage
    {
        bool CanCreateNew();
        bool CanOpen();
        XtraReports.UI.XtraReport CreateNew();
        XtraReports.UI.XtraReport CreateNewSubreport();
        string GetErrorMessage(Exception exception);
        XtraReports.UI.XtraReport Load(string reportID, IReportSerializer designerReportSerializer);
        string Open(IReportDesignerUI designer);
        string Save(string reportID, IReportProvider reportProvider, bool saveAs, string reportTitle, IReportDesignerUI designer);
    }

    public class ReportDesignerDocument
    {
        /// <summary>
        /// Close does nothing: the document stays in ReportDesigner.Documents and DocumentClosed is
        /// not raised. In DevExpress, closing a designer document removes it and raises
        /// DocumentClosed.
        /// </summary>
        public void Close(bool force) { }
    }

    public class ReportDesigner : Control
    {
        public ObservableCollection<ReportDesignerDocument> Documents { get; } = new ObservableCollection<ReportDesignerDocument>();
        /// <summary>
        /// The report argument is ignored; an empty document is added to Documents and nothing is
        /// shown.
        /// </summary>
        public void OpenDocument(XtraReports.UI.XtraReport report) => Documents.Add(new ReportDesignerDocument());
        public static void RegisterControl<T>() where T : XtraReports.UI.XRControl { }
        public IReportStorage ReportStorage { get; set; }
        public event EventHandler<ReportDesignerDocumentEventArgs> DocumentClosed;
    }

    public class ReportDesignerDocumentEventArgs : EventArgs { }
}

namespace DevExpress.Xpf.Reports.UserDesigner.Native
{
    public class XRScrollViewer : ScrollViewer { }

    public static class ExceptionHelper
    {
        public static string GetInnerErrorMessage(Exception exception)
        {
            while (exception?.InnerException != null) exception = exception.InnerException;
            return exception?.Message;
        }
    }
}

namespace DevExpress.Xpf.DocumentViewer
{
    public enum ZoomMode { Custom, ActualSize, FitToWidth, FitToVisible, WholePage, PageLevel }
    public enum PageDisplayMode { Single, Columns, Wrap }
}

namespace DevExpress.Xpf.Charts
{
    public class SeriesPoint : DependencyObject
    {
        public SeriesPoint() { }
        public SeriesPoint(string argument, double value) { Argument = argument; Value = value; }
        public string Argument { get; set; }
        public double Value { get; set; }
    }

    public class LineSeries2D : Control { }
}

namespace DevExpress.Xpf.Dialogs
{
    public abstract class DXFileDialog
    {
        public string Title { get; set; }
        public string Filter { get; set; }
        public string FileName { get; set; }
        public string InitialDirectory { get; set; }
        public string DefaultExt { get; set; }
        public bool AddExtension { get; set; } = true;
        public bool ValidateNames { get; set; } = true;
        protected abstract Microsoft.Win32.FileDialog Create();

        /// <summary>
        /// This shows the standard WPF Win32 dialog rather than the DevExpress-themed dialog. Only
        /// the listed properties are copied across, and only FileName is read back, so with
        /// Multiselect on, the caller sees just one of the chosen files.
        /// </summary>
        public bool? ShowDialog()
        {
            var d = Create();
            d.Title = Title; d.Filter = Filter; d.FileName = FileName; d.InitialDirectory = InitialDirectory; d.DefaultExt = DefaultExt; d.AddExtension = AddExtension; d.ValidateNames = ValidateNames;
            var r = d.ShowDialog();
            FileName = d.FileName;
            return r;
        }
    }

    public class DXSaveFileDialog : DXFileDialog
    {
        public bool OverwritePrompt { get; set; } = true;
        protected override Microsoft.Win32.FileDialog Create() => new Microsoft.Win32.SaveFileDialog { OverwritePrompt = OverwritePrompt };
    }

    public class DXOpenFileDialog : DXFileDialog
    {
        public bool CheckFileExists { get; set; } = true;
        public bool Multiselect { get; set; }
        protected override Microsoft.Win32.FileDialog Create() => new Microsoft.Win32.OpenFileDialog { CheckFileExists = CheckFileExists, Multiselect = Multiselect };
    }
}

namespace DevExpress.Xpf.PivotGrid.Internal
{
    public class FieldValueItem
    {
        public bool IsColumn { get; set; }
        public bool IsLastLevelItem { get; set; }
    }
}
