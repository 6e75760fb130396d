/*
 * Code-behind for one template page editor: a detail grid with bands and columns that previews the
 * page layout, and a settings tree list (colSettingView) that edits each field's settings. The
 * constructor that takes a page number must run first, because Initialize is what gets the page's
 * keyed view model, registers the messenger handlers and loads the header bands, and nearly every
 * handler below casts DataContext to that view model. Clicks on band or column headers are tracked
 * through Tag flags and mirrored into the view model; drops from the navigator add columns or
 * change a row's info type. Grid layout events and size changes are turned into flags
 * (_gridLayoutDirty, bNewGridSize) and are only acted on once _gridLoaded is set, so the view
 * model's band, column, width and position data follow what the user did in the grid. Cleanup
 * undoes the registrations and releases the grid and view model.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Utils;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Grid.TreeList;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for TEInfoDescGridPageView.xaml
    /// </summary>
    public partial class TEInfoDescGridPageView : UserControl
    {
        /// <summary>
        /// Set to "Key" plus the page number, so page 3 gives "Key3"; it is the lookup key for this
        /// page's view model and is also written to the creation log.
        /// </summary>
        private string vmKey;
        //  Used to detect changes in rendered size of grid due to window size change
        //  With a horizontal scroll bar, there is a change when clicking buttons etc.
        //  This event handles full window size changes only
        private double gridWidth;
        /// <summary>
        /// Left-fixed content width of DetailTableView at the last recorded size; only
        /// RecordSizeChangeValues writes it, and it is only printed to the console.
        /// </summary>
        private double fixedWidth;
        /// <summary>
        /// Width of the non-fixed content area at the last recorded size; like fixedWidth, it is
        /// only written in RecordSizeChangeValues and only printed.
        /// </summary>
        private double nonFixedWidth;
        //  Used to identify whether there is a change from        
        private bool bNewGridSize;
        //  Used to signal that we are closing the window
        private bool _inCleanup = false;
        //  Used to prevent column options from refreshing while the grid is still loading.
        //  While loading, the column visuals have not been updated in terms of order Index. 
        //      To avoid placing the same columns and data repeatedly, we wait until full load.
        private bool _gridLoaded = false;
        //  Used to identify which Template PAGE this editor represents
        private int _PageNumber;
        /// <summary>
        /// Set when a layout trigger reports a column width or visible-index change; cleared by
        /// BandColumnUpdate, or at once when the grid has not finished loading.
        /// </summary>
        private bool _gridLayoutDirty;
        private Point _lastDragPosition;
        /// <summary>
        /// The band whose Tag was last set to true by a click in the band panel; its Tag is reset
        /// when the selection moves to another header.
        /// </summary>
        private BandBase _selectedBand;
        /// <summary>
        /// The column whose Tag was last set to true by a click on a column header; set to null
        /// whenever a band is clicked instead.
        /// </summary>
        private GridColumn _selectedColumn;
        /// <summary>
        /// The setter also pushes the value into the view model's CurrentPage when a DataContext
        /// exists; Initialize assigns CurrentPage again after it gets the view model, so the page
        /// number reaches it either way.
        /// </summary>
        public int PageNumber
        {
            get
            {
                return _PageNumber;
            }

            set
            {
                _PageNumber = value;
                if (DataContext != null)
                    ((TEInfoDescGridPageViewModel)DataContext).CurrentPage = value;
            }
        }
        /// <summary>
        /// The getter returns an empty string with no DataContext, the view model's label only when
        /// DataContext is exactly TEInfoDescGridPageViewModel (a derived type fails this check),
        /// and otherwise the fixed text "Sample Header". The setter casts without a type check.
        /// </summary>
        public string PageLabel
        {
            get
            {
                if (DataContext == null)
                    return string.Empty;
                if (DataContext.GetType() == typeof(TEInfoDescGridPageViewModel))
                    return ((TEInfoDescGridPageViewModel)DataContext).PageLabel;
                return "Sample Header";
            }

            set
            {
                if (DataContext != null)
                    ((TEInfoDescGridPageViewModel)DataContext).PageLabel = value;
            }
        }
        public int PageVisPosition { get; set; }
        /// <summary>
        /// Bands currently selected in the band panel, kept in step with the view model's
        /// SelectedBands list; AddBandToSelections keeps every entry under the same ParentBand.
        /// </summary>
        private List<BandBase> _selectedBands = new List<BandBase>();
        // --------------------------------------------------------------------------
        // --------------------------------------------------------------------------
        // ----------------------  INITIALIZATION--------------------------------------
        // --------------------------------------------------------------------------
        // --------------------------------------------------------------------------
        public TEInfoDescGridPageView()
        {
            // This constructor only builds the XAML: it does not call Initialize, so no view model
            // is fetched and no messages are registered, and DataContext is whatever the caller or
            // parent supplies.
            InitializeComponent();
        }
        /// <summary>
        /// 
        /// </summary>
        /// <param name="pageNo">Integer DB Page number  (IE: 1,2,3,.....)</param>
        public TEInfoDescGridPageView(int pageNo)
        {
            // The order matters: PageNumber has to be set before Initialize, because the view
            // model key and LoadHeaderBands are both built from it.
            InitializeComponent();
            PageNumber = pageNo;
            Initialize();
            LogUtil.Log(String.Format("TEInfoDescGridPageView for page {0} was created. Uses {1} as the Instance", pageNo, vmKey), ELogPriority.Information);
        }

        /// <summary>
        /// Builds the key from PageNumber, resets local selection state, gets the view model for
        /// that key and clears its band selection, then sets its page, registers the three message
        /// handlers and finally loads the page's header bands.
        /// </summary>
        private void Initialize()
        {
            // Create a new ViewModel instance and specify a key.
            vmKey = "Key" + PageNumber.ToString();
            _selectedBand = null;
            _selectedColumn = null;
            _selectedBands.Clear();
            // The view model is looked up by vmKey, so each page number has its own key; its
            // SelectedBands list is cleared right after, so earlier selection state on it does not
            // carry into this view.
            DataContext = SimpleIoc.Default.GetInstance<TEInfoDescGridPageViewModel>(vmKey);
            ((TEInfoDescGridPageViewModel)DataContext).SelectedBands.Clear();
            ((TEInfoDescGridPageViewModel)DataContext).CurrentPage= PageNumber;

            // These three registrations are paired with the Unregister calls in Cleanup; until
            // Cleanup runs, the handlers keep receiving broadcasts.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<ShowItemSettingsMessage>(this, ShowItemInSettingsGrid);
            Messenger.Default.Register<TemplateUpdatingMessage>(this, TemplateUpdatingMonitor);
            ((TEInfoDescGridPageViewModel)DataContext).LoadHeaderBands(PageNumber);
        }
        /// <summary>
        /// Reacts only to messages for this page. InUpdateMode true suspends grid updates with
        /// BeginInit; false ends the suspension, refreshes the data and invalidates the grid and
        /// its view so it redraws and re-measures. BeginInit and EndInit stay balanced only if the
        /// sender follows each true message with a false one.
        /// </summary>
        private void TemplateUpdatingMonitor(TemplateUpdatingMessage message)
        {
            if (this.PageNumber != message.PageNo) return;
            if (message.InUpdateMode)
            {
                                DetailGrid.BeginInit();                
            }
            else
            {
                DetailGrid.EndInit();
                DetailGrid.RefreshData();
                DetailGrid.InvalidateVisual();
                ((TableView)DetailGrid.View).InvalidateVisual();
                ((TableView)DetailGrid.View).InvalidateMeasure();
            }
        }
        /// <summary>
        /// Any string broadcast reaches here; only this exact text runs AdjustFixedColumns, and
        /// every registered page view receives it, so all of them check their own grid.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "CHECK FOR SIZE CHANGE OF GRID")
                AdjustFixedColumns();
        }
        /// <summary>
        /// Handles the message only when its page matches. Nodes are expanded first so that a
        /// nested node can be found and given a row handle; the node whose content is the message's
        /// FieldModel is then scrolled into view and its cell in the second settings column is
        /// selected. With a null FieldModel the tree is only expanded.
        /// </summary>
        private void ShowItemInSettingsGrid(ShowItemSettingsMessage message)
        {
            if (message.PageNo != PageNumber) return;
            colSettingView.ExpandAllNodes();

            if (message.FieldModel != null)
            {
                var foundidx = colSettingView.GetNodeByContent(message.FieldModel);

                if (foundidx != null)
                {
                    colSettingView.ScrollIntoView(foundidx.RowHandle);
                    colSettingView.SelectCell(foundidx.RowHandle, ColumnSettingsGrid.Columns[1]);
                }
            }
        }
        // --------------------------------------------------------------------------
        // --------------------------------------------------------------------------
        // ---------------------- CLEANUP -------------------------------------------
        // --------------------------------------------------------------------------
        // --------------------------------------------------------------------------
        public void Cleanup()
        {
            // Runs in this order: flags and selections reset, messenger handlers removed so none
            // fire against the grid, bindings cleared, grid reference dropped, view model cleaned
            // up while DataContext still holds it, then DataContext cleared. Handlers that cast
            // DataContext or use DetailGrid are not meant to run afterwards.
            _inCleanup = true;
            _selectedBand = null;
            _selectedColumn = null;
            _gridLoaded = false;
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<ShowItemSettingsMessage>(this, ShowItemInSettingsGrid);
            Messenger.Default.Unregister<TemplateUpdatingMessage>(this, TemplateUpdatingMonitor);

            // Clearing the ItemsSource and SelectedItem bindings detaches the grid from the view
            // model's data before the grid reference is dropped.
            BindingOperations.ClearBinding(DetailGrid, GridControl.ItemsSourceProperty);
            BindingOperations.ClearBinding(DetailGrid, GridControl.SelectedItemProperty);

            // Clear column controls
            DetailGrid = null;
            ((TEInfoDescGridPageViewModel)this.DataContext).Cleanup();
            this.DataContext = null;
            GC.Collect();

        }

        // --------------------------------------  MANAGE GRID LOAD CHANGES ------------------------------------------------------------------------
        // --------------------------------------  MANAGE GRID LOAD CHANGES ------------------------------------------------------------------------
        // --------------------------------------  MANAGE GRID LOAD CHANGES ------------------------------------------------------------------------
        /// <summary>
        ///     Identify when the grid has been resized and force
        //      in case grid's checks for fixed columns are ineffective.
        ///     
        ///     This is performed after all initial loading conditions have occured.
        ///     After this, no more changes should occur.
        /// </summary>
        private void AdjustFixedColumns()
        {
            // Acts only when a new size has been recorded and neither mouse button is held, so
            // nothing happens while the user is still dragging; the flag then stays set and a
            // later call processes it. The view model gets the view's ActualWidth and
            // FixedLeftContentWidth inside BeginInit/EndInit so the grid rebuilds once, and
            // clearing the flag makes repeat calls do nothing until the next recorded size.
            if ((bNewGridSize) && !Mouse.LeftButton.Equals(MouseButtonState.Pressed) && !Mouse.RightButton.Equals(MouseButtonState.Pressed))
            {
                Console.WriteLine(String.Format("Process Changed Grid Width: {0},  Fixed: {1},   Rest: {2}",
                    gridWidth.ToString(), fixedWidth.ToString(), nonFixedWidth.ToString()));
                DetailGrid.BeginInit();
                ((TEInfoDescGridPageViewModel)DataContext).UpdateFixedColumns(DetailTableView.ActualWidth, DetailTableView.FixedLeftContentWidth);
                DetailGrid.EndInit();
                DetailGrid.RefreshData();
                bNewGridSize = false;
            }
        }

        /// <summary>
        /// Does nothing when the grid or its view is null (DetailGrid is null after Cleanup) or
        /// when both the fixed and non-fixed content widths are 0, which happens before the layout
        /// has been measured. For example, fixed 120 and non-fixed 0 is still recorded and sets
        /// bNewGridSize.
        /// </summary>
        private void RecordSizeChangeValues()
        {
            if ((DetailGrid != null) && (DetailTableView != null))
            {
                if ((DetailTableView.FixedLeftContentWidth > 0) || (DetailTableView.FixedNoneContentWidth > 0))
                {
                    gridWidth = DetailGrid.ActualWidth;
                    fixedWidth = DetailTableView.FixedLeftContentWidth;
                    nonFixedWidth = DetailTableView.FixedNoneContentWidth;

                    this.bNewGridSize = true;
                    Console.WriteLine(String.Format("Grid Width: {0},  Fixed: {1},   Rest: {2}",
                       gridWidth.ToString(), fixedWidth.ToString(), nonFixedWidth.ToString()));
                }
            }
        }

        /// <summary>
        /// Only records the new widths; the fixed-column adjustment waits for the size-check
        /// message or for the load path.
        /// </summary>
        private void DetailGrid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            RecordSizeChangeValues();
        }


        /// <summary>
        /// GridPageFullyLoaded is queued at Input priority, which is below Render and Loaded, so
        /// pending layout work runs first and the content widths it reads are already measured.
        /// </summary>
        private void DetailTableView_Loaded(object sender, RoutedEventArgs e)
        {
            Dispatcher.InvokeAsync(() =>
            {
                GridPageFullyLoaded();
            }, System.Windows.Threading.DispatcherPriority.Input);                         
        }

        /// <summary>
        /// Records sizes, adjusts fixed columns, and only then sets _gridLoaded; layout triggers
        /// that arrive before this point are dropped by GridLayoutHelper_Trigger.
        /// </summary>
        internal void GridPageFullyLoaded()
        {
            RecordSizeChangeValues();
            AdjustFixedColumns();
            _gridLoaded = true;
        }
        // --------------------------------  MANAGE COLUMNVM Selection & Person ATTRIBUTES  --------------------------------
        // --------------------------------  MANAGE COLUMNVM Selection & Person ATTRIBUTES  --------------------------------
        // --------------------------------  MANAGE COLUMNVM Selection & Person ATTRIBUTES  --------------------------------
        private void ColumnSettingsGrid_SelectedItemChanged(object sender, SelectedItemChangedEventArgs e)
        {
            // Only a selection whose type is exactly FieldModelVM is broadcast, tagged with the
            // Spreadsheet format; a null selection or another node type sends nothing.
            if ((e.NewItem != null) && (e.NewItem != null) && (e.NewItem.GetType() == typeof(FieldModelVM)))
            {
                var fieldModel = e.NewItem as FieldModelVM;
                Messenger.Default.Send(new FieldSelectionMessage() { FieldModel = fieldModel, FormatType = ETemplateFormatType.Spreadsheet });
            }
        }


        // --------------------------------  COLUMN SETTINGS GRID MANAGEMENT  -------------------
        // --------------------------------  COLUMN SETTINGS GRID MANAGEMENT  -------------------
        // --------------------------------  COLUMN SETTINGS GRID MANAGEMENT  -------------------
        private void colSettingView_ValidateCell(object sender, DevExpress.Xpf.Grid.TreeList.TreeListCellValidationEventArgs e)
        {
            // Reacts to the validated cell's field name; other columns are ignored.
            switch (e.Column.FieldName)
            {
                // An info type edit is passed to the view model with the whole row.
                case "INFOTYPECODE":
                    ((TEInfoDescGridPageViewModel)DataContext).UpdateFieldInfoType(e.Row);
                    break;
                // A width edit is copied straight onto the matching detail-grid column, found by
                // the row's mapping name; with no mapping name, or no column by that name, nothing
                // is resized. The cell value must be a double for the cast.
                case "CONTROLWIDTH":
                    string mappingname = ((TEInfoDescGridPageViewModel)DataContext).GetMappingName(e.Row);
                    if (string.IsNullOrEmpty(mappingname))
                        return;
                    if (DetailGrid.Columns[mappingname] != null)
                        DetailGrid.Columns[mappingname].Width = (double)e.Value;
                    break;
            }
        }

        private void colSettingView_ShowingEditor(object sender, TreeListShowingEditorEventArgs e)
        {
            // Any column's editor is cancelled for a row whose content the view model reports as
            // repeating, so such rows cannot be edited from the settings tree.
            if ((e.Column != null) && ((TEInfoDescGridPageViewModel)DataContext).GetRepeatStatus(e.Node.Content))
                e.Cancel = true;
        }
        /// <summary>
        /// Page 0 is the header page; for every later page the ALLPAGES column is made read-only,
        /// while page 0 keeps whatever editing setting it already has.
        /// </summary>
        private void colSettingView_Loaded(object sender, RoutedEventArgs e)
        {
            // If we are in a page AFTER Header, we should prohibit ALLPAGES Assignment.
            if (PageNumber > 0)
            {
                foreach (GridColumn gc in ColumnSettingsGrid.Columns)
                {
                    if (gc.FieldName == "ALLPAGES")
                        gc.AllowEditing = DefaultBoolean.False;
                }
            }
        }

        /// <summary>
        /// Built-in menu items are cleared and the listed ones removed. Column menus also lose the
        /// sorting items; band menus also lose FixedStyle. Menus of any other type are left
        /// unchanged.
        /// </summary>
        private void DetailTableView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (e.Customizations != null)
            {
                if (e.MenuType == GridMenuType.Column)
                {
                    e.Customizations.Clear();
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemSortAscending" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemSortDescending" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemColumnChooser" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ClearFilter" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemClearSorting" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "FilterEditor" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemColumnChooser" });
                }
                else if (e.MenuType == GridMenuType.Band)
                {
                    e.Customizations.Clear();
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "FixedStyle" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemColumnChooser" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "FilterEditor" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ClearFilter" });
                }
            }
        }

        private void DetailTableView_ColumnHeaderClick(object sender, ColumnHeaderClickEventArgs e)
        {
        }

        //-------------------------------------------------------------------------------------------------------------
        //-------------------------------------------------------------------------------------------------------------
        //-------------------  MANAGE SETTINGS GRID and NAVIGATOR DRAGDROP ONTO COLUMN SETTINGS GRID---------------------
        //-------------------------------------------------------------------------------------------------------------
        //-------------------------------------------------------------------------------------------------------------

        private void colSettingView_DragOver(object sender, DragEventArgs e)
        {
            // Every drag over the settings tree is shown as a copy, whatever data it carries.
            e.Effects = DragDropEffects.Copy;
        }

        /// <summary>
        /// Without RecordDragDropData the drop is marked handled and ignored. Otherwise each
        /// dragged record normally becomes a new column. The one exception is a single record
        /// dropped on an INFOTYPECODE cell whose row is not the sample title: that row's info type
        /// is reassigned, the header bands are reloaded and nothing is added. For example, three
        /// dragged records always give three new columns, with no hit test.
        /// </summary>
        private void colSettingView_Drop(object sender, DragEventArgs e)
        {
            object[] formats = e.Data.GetFormats();
            RecordDragDropData dragInfo = (RecordDragDropData)e.Data.GetData(typeof(RecordDragDropData));
            FieldModelVM targetNode = null;
            if (dragInfo != null)
            {
                // Records is treated as an object array, and each element is cast to
                // NavTreeViewModel by the foreach, so every element must be of that type.
                foreach (NavTreeViewModel info in (object[])dragInfo.Records)
                {
                    if (((object[])dragInfo.Records).Count() == 1)  // Only one item in selected?
                    {
                        // The drop point is taken relative to colSettingView so the hit test can
                        // report the column and row handle under the cursor.
                        var hitPoint = e.GetPosition(colSettingView);
                        var hitElement = colSettingView.CalcHitInfo(hitPoint);
                        var column = hitElement.Column;
                        var rowHandle = hitElement.RowHandle;

                        //  Looking for IL1/2/3/4 change to GENERAL INFO TITLE
                        if (column != null && column.FieldName == "INFOTYPECODE" && hitElement.InRowCell)
                        {
                            var gridInfoTo = colSettingView.GetNodeByRowHandle(rowHandle).Content as FieldModelVM;
                            if (gridInfoTo.INFOTYPECODE != ((int)EInfoTypeCode.SampleTitle))
                            {
                                ((TEInfoDescGridPageViewModel )DataContext).SetInfoType(info.NavTreeItem.ItemID, gridInfoTo);
                                ((TEInfoDescGridPageViewModel)this.DataContext).LoadHeaderBands(PageNumber);
                                e.Handled = true;
                                return;
                            }
                        }
                    }
                    // A new column record is built from the navigator item's ID and handed to the
                    // view model to add.
                    var newNode=((TEInfoDescGridPageViewModel)DataContext).GetNewColumnRecord(info.NavTreeItem.ItemID);
                    ((TEInfoDescGridPageViewModel)DataContext).AddNewColumn(newNode);
                }
            }

            else
            {
                e.Handled = true;
                return;
            }

        }
        //-------------------------------------------------------------------------------------------------------------
        //-------------------------------------------------------------------------------------------------------------
        //-------------------  MANAGE GRID DETAIL DRAGDROP ONTO GRID BANDS --------------------------------------------
        //-------------------------------------------------------------------------------------------------------------
        //-------------------------------------------------------------------------------------------------------------

        private void ClearBandSelections()
        {
            // Tag true is the marker this class puts on a selected band header; resetting it and
            // clearing both lists ends the band selection in the view and in the view model.
            foreach (var band in _selectedBands)
            {
                band.Tag = null;
            }
            _selectedBands.Clear();
            ((TEInfoDescGridPageViewModel)this.DataContext).SelectedBands.Clear();
        }
        /// <summary>
        /// Keeps selected bands as siblings: a band joins only when it has the same ParentBand as
        /// the first selected band; otherwise the selection restarts with this band alone. For
        /// example, with A1 and A2 under A, clicking A1 and Ctrl-clicking A2 selects both; a
        /// Ctrl-click on B then leaves only B.
        /// </summary>
        private void AddBandToSelections(BandBase band)
        {
            if (_selectedBands.Count == 0)
            {
                _selectedBands.Add(band);
                ((TEInfoDescGridPageViewModel)this.DataContext).SelectedBands.Add(band.DataContext as FenvalixTemplateHeaderBandVM);
            }
            else
            {
                if (_selectedBands[0].ParentBand == band.ParentBand)
                {
                    _selectedBands.Add(band);
                    ((TEInfoDescGridPageViewModel)this.DataContext).SelectedBands.Add(band.DataContext as FenvalixTemplateHeaderBandVM);
                }
                else
                {
                    ClearBandSelections();
                    _selectedBands.Add(band);
                    ((TEInfoDescGridPageViewModel)this.DataContext).SelectedBands.Add(band.DataContext as FenvalixTemplateHeaderBandVM);
                }
            }
        }

        /// <summary>
        /// Hit-tests every mouse press on the grid before the grid handles it, and does not mark
        /// the event handled. In the band panel the previous column marker is cleared; without Ctrl
        /// the band selection restarts, with Ctrl it grows (but only when a band was already
        /// selected). The clicked band becomes the selected band header in the view model. A
        /// column-header click clears all band selection and selects that one column. A press
        /// anywhere else clears band selection but leaves the column marker as it is.
        /// </summary>
        private void DetailGrid_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            var position = e.GetPosition(DetailTableView);
            // Ctrl counts as down whenever the Control flag is set, even with other modifiers held
            // too.
            var isCtrlDown = (Keyboard.Modifiers & ModifierKeys.Control) > 0;
            var hitInfo = DetailTableView.CalcHitInfo(position);

            if (hitInfo != null)
            {
                if (hitInfo.InBandPanel)
                {
                    if (_selectedColumn != null)
                        _selectedColumn.Tag = null;

                    if (_selectedBand != null)
                    {
                        if (!isCtrlDown)
                        {
                            ClearBandSelections();
                            _selectedBand.Tag = null;
                        }

                    }
                    else
                    {
                        ClearBandSelections();
                    }
                    
                    if (hitInfo.Band != null)
                    {
                        hitInfo.Band.Tag = true;
                        AddBandToSelections(hitInfo.Band);
                        _selectedBand = hitInfo.Band;
                        _selectedColumn = null;
                        ((TEInfoDescGridPageViewModel)DataContext).SelectedBandHeader = hitInfo.Band.DataContext as FenvalixTemplateHeaderBandVM;
                        ((TEInfoDescGridPageViewModel)DataContext).SelectedColumnHeader = null;
                    }
                }
                else if (hitInfo.InColumnHeader)
                {
                    ClearBandSelections();

                    if (_selectedColumn != null)
                        _selectedColumn.Tag = null;
                    if (_selectedBand != null)
                        _selectedBand.Tag = null;

                    if (hitInfo.Column != null)
                    {
                        hitInfo.Column.Tag = true;
                        _selectedBand = null;
                        _selectedColumn = hitInfo.Column;
                        ((TEInfoDescGridPageViewModel)this.DataContext).SelectedBandHeader = null;
                        ((TEInfoDescGridPageViewModel)this.DataContext).SelectedColumnHeader = hitInfo.Column.DataContext as FenvalixTemplateColumnVM;
                    }
                }
                else
                {
                    ClearBandSelections();
                }
            }
        }

        // -------------------  Define Column Management Event Listeners --------------------------
        // -----------------  When handling grid layout events being triggered by GridLayoutEventProvider, we find we have
        // --------------------  have several events triggering for several changes.  To avoid this, this trigger observes these
        // -------------------- events, logs them and sets a single dirtyflag. After completing the other changes to the layout, we 
        //---------------------  can specifically only pick up the layout changes that happen subsequently.
        private void GridLayoutHelper_Trigger(object sender, MyEventArgs e)
        {
            // ColumnDirty is always true, so the |= lines simply set the flag. Only visible-index
            // and width changes mark the layout dirty, and they choose which column data is copied
            // back; every other change type is only logged.
            bool ColumnDirty = true;

            var CheckWidths = false;
            var CheckIndexes = false;
            foreach (var changedType in e.LayoutChangedTypes)
            {
                switch (changedType)
                {
                    case LayoutChangedType.ColumnVisibleIndex:
                        CheckIndexes = true;
                        _gridLayoutDirty |= ColumnDirty;
                        break;
                    case LayoutChangedType.ColumnWidth:
                        CheckWidths = true;
                        _gridLayoutDirty |= ColumnDirty;
                        break;
                    case LayoutChangedType.FilerChanged:
                    case LayoutChangedType.SortingChanged:
                    case LayoutChangedType.ColumnGroupIndex:
                    case LayoutChangedType.ColumnsCollection:
                    case LayoutChangedType.ColumnVisible:
                    case LayoutChangedType.None:
                    default:
                        break;
                }
                Console.WriteLine( "Grid Trigger Identification   " + _gridLayoutDirty.ToString() + "    Change: " + changedType.ToString());
            }

            // Changes are applied only after GridPageFullyLoaded; before that the flag is reset,
            // so changes made while the grid is loading are dropped instead of queued.
            if (_gridLayoutDirty && _gridLoaded)
            {
                DBUtils.DoEvents();
                BandColumnUpdate(CheckWidths, CheckIndexes);
            }
            else
                _gridLayoutDirty = false;
        }

        /// <summary>
        /// Because || short-circuits, when UpdateBandsFromGrid reports a change
        /// UpdateColumnsFromGrid is not called in that pass; MakeColumnAdjustments runs when either
        /// one reports a change, and the dirty flag is cleared in every case.
        /// </summary>
        private void BandColumnUpdate(bool CheckWidths, bool CheckIndexes)
        {
            if (UpdateBandsFromGrid(DetailGrid.Bands) || UpdateColumnsFromGrid(CheckWidths,CheckIndexes))
                ((TEInfoDescGridPageViewModel)DataContext).MakeColumnAdjustments();
            _gridLayoutDirty = false;
        }

        //  Sadly, grid.bands.DataContext property returns only the MODEL and not the wrapper before this point.
        //--------------------------  Solution = To Check dataContexts only when called in grid load.
        private bool UpdateBandsFromGrid(IList<GridControlBand> gridBands)
        {
            // Walks the grid bands in two passes. The first copies each band's VisibleIndex into
            // BandPosition, adds child bands and columns that the view model lists do not yet
            // hold, recurses into child bands, and copies each column's VisibleIndex into
            // ColPosition. The second removes view model children that the grid band no longer
            // holds. For example, grid columns c1 and c2 against view model columns c1 and c3 end
            // as c1 and c2, and true is returned.
            bool UpdateMade = false;

            foreach (var grdBand in gridBands)
            {
                var theBand=(FenvalixTemplateHeaderBandVM)grdBand.DataContext;
                if (theBand!=null)
                {
                    // BandPosition takes the band's visible index within its own level, since each
                    // nested level is handled by its own recursive call.
                    theBand.BandPosition = grdBand.VisibleIndex;
                    foreach (var childBand in grdBand.Bands)
                    {
                        if (!theBand.ChildBands.Contains(childBand.DataContext))
                            theBand.ChildBands.Add((FenvalixTemplateHeaderBandVM)childBand.DataContext);
                    }
                }
                else
                    System.Windows.MessageBox.Show("NULL TE BAND");
                // A change found in a nested level is merged into the result of this level.
                if (grdBand.Bands.Count > 0)
                    UpdateMade |=UpdateBandsFromGrid(grdBand.Bands);
                foreach (var gridCol in grdBand.Columns)
                {
                    ((FenvalixTemplateColumnVM)gridCol.DataContext).ColPosition = gridCol.VisibleIndex;
                    if (!theBand.ChildColumns.Contains(gridCol.DataContext))
                        theBand.ChildColumns.Add((FenvalixTemplateColumnVM)gridCol.DataContext);
                }                
            }

            // The second pass runs after every addition in the first, so a child moved from one
            // band to another is first added to its new parent and is then removed from its old
            // one.
            foreach (var grdBand in gridBands)
            {
                var theBand = (FenvalixTemplateHeaderBandVM)grdBand.DataContext;
                if (theBand!=null)
                {
                    //  This deals with more complicated option where we have moved children
                    var newChildren = false;
                    var removeList = new List<FenvalixTemplateHeaderBandVM>();
                    foreach (var childVM in theBand.ChildBands)
                    {
                        newChildren = false;
                        foreach (var childBand in grdBand.Bands)
                        {
                            if (childBand.DataContext == childVM)
                            {
                                newChildren = true;
                                break;
                            }
                        }
                        if (!newChildren)
                        {
                            removeList.Add(childVM);
                            UpdateMade = true;
                        }
                    }
                    // Removals are collected first and done after the loop, because removing from
                    // ChildBands while enumerating it would invalidate the enumerator.
                    foreach (var removeChild in removeList)
                        theBand.ChildBands.Remove(removeChild);

                    //==============  NOW FOR THE COLUMNS  =======================
                    var removeColList = new List<FenvalixTemplateColumnVM>();
                    foreach (var childVM in theBand.ChildColumns)
                    {
                        newChildren = false;
                        foreach (var childColumn in grdBand.Columns)
                        {
                            if (childColumn.DataContext == childVM)
                            {
                                newChildren = true;
                                break;
                            }
                        }
                        if (!newChildren)
                        {
                            removeColList.Add(childVM);
                            UpdateMade = true;
                        }
                    }
                    foreach (var removeChild in removeColList)
                        theBand.ChildColumns.Remove(removeChild);

                    // IsChanged on the child collections also lets additions made in the first
                    // pass count as an update, as the loops only set UpdateMade on removals.
                    UpdateMade |= theBand.ChildColumns.IsChanged;
                    UpdateMade |= theBand.ChildBands.IsChanged;
                }
                else
                    System.Windows.MessageBox.Show("NULL TE BAND");
            }

            return UpdateMade;
        }

        //-----------------------------------------------------------------------------------------------------
        //-----------------------------------------------------------------------------------------------------
        //  ------------ UPDATE COLUMN VM PROPERTIES: VISIBLE INDEX on COLUMN MOVE ANYWHERE ONTO GRID  ---------
        //-----------------------------------------------------------------------------------------------------
        //-----------------------------------------------------------------------------------------------------

        //  This routine is called when the grids layout has changed and we need to
        //  resequence the Column viewmodel order to match.
        private bool UpdateColumnsFromGrid(bool CheckWidths,bool CheckIndexes)
        {
            // Matches each visible grid column to view models by stripping the "RowData.Row."
            // prefix from its field name and comparing the rest with INFODESCCODE as text; for
            // example "RowData.Row.1024" matches code 1024. Widths are copied when CheckWidths is
            // set but do not change the result; only a changed XPOSITION returns true.
            var visibleCols = ((GridViewBase)DetailTableView).VisibleColumns.ToArray();
            bool ColUpdated = false;

            foreach (var col in visibleCols)
            {
                // There is no break, so every view model with a matching code is updated, not just
                // the first.
                foreach (FieldModelVM colVM in ((TEInfoDescGridPageViewModel)DataContext).ColumnsCollection)
                {
                    string fieldName = col.FieldName.Replace("RowData.Row.", "");
                    if (colVM.INFODESCCODE.ToString() == fieldName)
                    {

                        if (CheckWidths)
                            if (col.ActualHeaderWidth != colVM.CONTROLWIDTH)
                                colVM.CONTROLWIDTH = col.ActualHeaderWidth;

                        if (CheckIndexes)
                            if (col.VisibleIndex != colVM.XPOSITION)
                            {
                                colVM.XPOSITION = col.VisibleIndex;
                                ColUpdated = true;
                            }
                    }
                }
            }
            return ColUpdated;
        }

        //-----------------------------------------------------------------------------------
        // -------  UPDATE GRID HEIGHT/WIDTH and ENSURE SYNCHRONIZED WITH DATA SERVICE 
        //-----------------------------------------------------------------------------------

        private void colSettingView_CellValueChanged(object sender, DevExpress.Xpf.Grid.TreeList.TreeListCellValueChangedEventArgs e)
        {
            // HEADERLABEL and Height changes go straight to the view model and return; a null
            // label is sent as an empty string and Height must be a double for the cast.
            var colName = e.Column.FieldName;
            switch (colName)
            {
                case "HEADERLABEL":
                    var t = (e.Value == null) ? string.Empty : e.Value.ToString();
                    ((TEInfoDescGridPageViewModel)DataContext).UpdateHeaderLabel((FieldModelVM)e.Row, t);
                    return;

                case "Height":
                    ((TEInfoDescGridPageViewModel)DataContext).UpdateHeaderHeight((FieldModelVM)e.Row, (double)e.Value);
                    return;

                // Width changes are forwarded only for rows whose INFOTYPECODE is above
                // ManagedRecordTypes; rows at or below it are not passed on here.
                case "CONTROLWIDTH":
                    if (((FieldModelVM)e.Row).INFOTYPECODE > (long)EInfoTypeCode.ManagedRecordTypes)
                        ((TEInfoDescGridPageViewModel)DataContext).UpdateHeaderWidth((FieldModelVM)e.Row, (double)e.Value);
                    break;
            }
        }

        private void colSettingView_CellValueChanging(object sender, DevExpress.Xpf.Grid.TreeList.TreeListCellValueChangedEventArgs e)
        {
            // For the three check box columns, PostEditor commits the editor's value into the row
            // at once, so UpdateColumnBoolSettings reads the new value instead of waiting for the
            // editor to close; the field name tells that method which setting changed.
            DevExpress.Xpf.Grid.ColumnBase column = e.Column;
            var colName = e.Column.FieldName;
            switch (colName)
            {

                case "FREEZECOL":
                    colSettingView.PostEditor();
                    ((TEInfoDescGridPageViewModel)DataContext).UpdateColumnBoolSettings((FieldModelVM)e.Row, column.FieldName);
                    break;

                case "ALLPAGES":
                    colSettingView.PostEditor();
                    ((TEInfoDescGridPageViewModel)DataContext).UpdateColumnBoolSettings((FieldModelVM)e.Row, column.FieldName);
                    break;

                case "ISVISIBLE":
                    colSettingView.PostEditor();
                    ((TEInfoDescGridPageViewModel)DataContext).UpdateColumnBoolSettings((FieldModelVM)e.Row, column.FieldName);
                    break;
            }
        }

    }
}
