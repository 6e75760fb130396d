/*
 * Drives a themed window that compares records of an external or second Fenvalix file in leftGrid
 * with Fenvalix records in rightGrid, plus two inclusion trees. The constructor scales and sizes
 * the window, works out the other file type from the file name when none is given, and copies its
 * arguments into the DataTransferMgrViewModel that is already the DataContext. It then subscribes
 * to three Messenger message types and runs SetupExternalDataService, which calls the view model's
 * InitExternalDataService and then Initialize inside rightGrid.BeginInit/EndInit. Later
 * SetDTMGridMessage messages rebuild both grids' columns for the current root record type; for
 * Subject they first save the right grid's column and sort state and then restore it.
 * GridSortComparers, rebuilt with the right grid's columns, is what DTMGrid_CustomColumnSort
 * consults. Cleanup unsubscribes, hides the window, releases the view model and renews its
 * SimpleIoc registration.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.Xpf.Grid;
using DevExpress.XtraGrid;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;


namespace Fenvalix.MainApp
{
    /// <summary>
    /// The Data Transfer Manager View
    /// </summary>
    public partial class DataTransferMgrView : ThemedWindow
    {
        /// <summary>
        /// Other file type passed as ConverterParameter to every icon column. The constructor
        /// stores it as a boxed long made from the enum's int value. SetupExternalDataService may
        /// later replace it with the view model's OtherFileType as a boxed enum, so the converters
        /// can receive either form.
        /// </summary>
        private object _OtherTypeObject;
        /// <summary>
        /// Copy of the constructor's export-only flag. It decides whether the SYNCID1 column is
        /// editable in the Subject, Source and Repository right-grid layouts. The other layouts
        /// never allow editing there.
        /// </summary>
        private readonly bool _ExportOnlyMode;
        /// <summary>
        /// View model behind the wait indicator. Its Status holds the last header shown, and
        /// UpdateBusyIndicatorStatus compares new headers against it to decide whether to log.
        /// </summary>
        private ClzBusyIndicatorViewModel busyIndicatorVM;

        /// <summary>
        /// Wait indicator built in the constructor around busyIndicatorVM and shown or closed by
        /// UpdateBusyIndicatorStatus. Cleanup sets it to null only after it has unsubscribed that
        /// handler.
        /// </summary>
        public SplashScreenManager ClzBusyIndicatorMgr { get; set; }

        /// <summary>
        /// Result of SetupExternalDataService. When it is false, the constructor has already called
        /// Cleanup, so the window is hidden and its DataContext is null.
        /// </summary>
        public bool SuccessfulInit { get; set; }

        /// <summary>
        /// Maps a column FieldName to a custom comparer for DTMGrid_CustomColumnSort. A new
        /// instance replaces it each time SetFenvalixGridColumns runs, so it only ever describes
        /// the right grid's latest layout.
        /// </summary>
        public SortComparers GridSortComparers { get; set; }

        #region Constructor / Destructor
        /// <summary>
        /// otherType None asks the constructor to infer the type from otherFN. ExportOnlyMode goes
        /// to the view model and also to _ExportOnlyMode, where it locks the external ID columns.
        /// </summary>
        public DataTransferMgrView(string otherFN, EFileInterfaceType otherType, string fenvalixFN, bool ExportOnlyMode = false)
        {
            // Must come first: it creates the grids, trees and menu items used below. The
            // DataContext casts that follow need a DataTransferMgrViewModel to be in place once it
            // returns.
            InitializeComponent();

            // The application zoom is applied as a LayoutTransform, so the content is measured and
            // arranged at the scaled size. Only Height is multiplied here; for example 600 at
            // scale 1.25 becomes 750. Width is left to the screen clamp below.
            double scale = ((App)Application.Current).ZoomScale;
            var s = base.Content as FrameworkElement;
            s.LayoutTransform = new ScaleTransform(scale, scale);
            this.Height *= scale;

            // The type is inferred only when the caller passes None, by lower-cased file name.
            // "Tree.RMTREE" and "x.rmgc" give RecordsManager, "a.fdb" gives FamilyTree. ".aq" is
            // matched anywhere in the name, not only at the end. Any other name keeps None, and
            // SetupExternalDataService may then take the type from the view model.
            if (otherType == EFileInterfaceType.None)
            {
                if (otherFN.ToLower().EndsWith(".rmtree") || otherFN.ToLower().EndsWith(".rmgc"))
                {
                    otherType = EFileInterfaceType.RecordsManager;
                }
                else if (otherFN.ToLower().EndsWith(".fdb"))
                {
                    otherType = EFileInterfaceType.FamilyTree;
                }
                else if (otherFN.ToLower().Contains(".aq"))
                {
                    otherType = EFileInterfaceType.Ancestry;
                }
            }

            // The window may be at most the primary screen width less 100. On a 1920-pixel screen
            // a 2000-wide window is cut to 1820 and centred. A narrower window keeps its size and
            // its startup location.
            double width = SystemParameters.PrimaryScreenWidth - 100;
            if (this.Width > width)
            {
                this.Width = width;
                this.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            }

            // These properties must be set before SetupExternalDataService, because
            // InitExternalDataService and Initialize run on the same view model. OwnerWindow gives
            // the view model this window to act on.
            var v = (DataTransferMgrViewModel)DataContext;
            v.ExportOnlyMode = ExportOnlyMode;
            v.OtherFilename = otherFN;
            v.OtherFileType = otherType;
            v.FenvalixFilename = fenvalixFN;
            v.OwnerWindow = this;

            // The enum goes to int and is then boxed as a long, so TextUtils.ObjectToLong can read
            // it back in SetupExternalDataService. There a stored value of 0 is treated as "type
            // still unknown".
            _OtherTypeObject = (long)(int)otherType;

            _ExportOnlyMode = ExportOnlyMode;

            // The subscriptions come before the busy indicator and SetupExternalDataService. The
            // BusyIndicatorStatusMessage that SetupExternalDataService sends can reach
            // UpdateBusyIndicatorStatus only once it is registered. That handler also dereferences
            // busyIndicatorVM and ClzBusyIndicatorMgr, so both are created before the first
            // message is sent.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<SetDTMGridMessage>(this, SetupDTMGrid);
            Messenger.Default.Register<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);

            //Setup Busy Indicator
            busyIndicatorVM = new ClzBusyIndicatorViewModel();
            // The wait indicator is created but not shown. It appears only when a busy message
            // with IsBusy true arrives while its state is Closed.
            ClzBusyIndicatorMgr = SplashScreenManager.CreateWaitIndicator(busyIndicatorVM);

            // If initialisation fails, the code below turns the indicator off and calls Cleanup
            // while the handlers are still subscribed, so the not-busy message is still handled
            // before Cleanup removes the subscriptions.
            SuccessfulInit = SetupExternalDataService();
            if (!SuccessfulInit)
            {
                Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = false });

                Cleanup();
            }
        }

        /// <summary>
        /// Returns true only when both InitExternalDataService and Initialize succeed. Each failure
        /// is logged, and Initialize is skipped when the first call fails. On every return path the
        /// wait cursor is cleared and a not-busy message closes the "Loading Data..." indicator.
        /// </summary>
        private bool SetupExternalDataService()
        {
            bool retVal = false;

            Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = true, Header = "Loading Data...", ForMainWindow = false });
            // The wait cursor is set application-wide through Mouse.OverrideCursor. It stays in
            // force until it is reset to null at the end of this method, or in
            // DataTransferWindow_Loaded.
            Mouse.OverrideCursor = Cursors.Wait;

            if (((DataTransferMgrViewModel)DataContext).InitExternalDataService())
            {
                // BeginInit and EndInit bracket Initialize, so rightGrid holds back its updates
                // while the view model fills it. EndInit runs whether Initialize succeeds or
                // fails, which keeps each BeginInit matched.
                rightGrid.BeginInit();

                if (((DataTransferMgrViewModel)DataContext).Initialize())
                {
                    // A stored 0 means the constructor could not set a type. The view model's
                    // OtherFileType, as it stands after Initialize, then becomes the converter
                    // parameter. From here on the field holds the enum itself rather than a long.
                    if ((int)TextUtils.ObjectToLong(_OtherTypeObject) == 0)
                    {
                        _OtherTypeObject = ((DataTransferMgrViewModel)DataContext).OtherFileType;
                    }

                    retVal = true;
                }
                else
                {
                    LogUtil.Log("DataTransferMgrView - Unsuccesful initialization of DTM VM.", ELogPriority.Information);
                }

                rightGrid.EndInit();
            }
            else
            {
                LogUtil.Log("DataTransferMgrView - Unsuccesful InitExternalDataService.", ELogPriority.Information);
            }


            // Runs on success and failure alike. It closes the indicator and restores the normal
            // cursor before the caller inspects the result.
            Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = false });
            Mouse.OverrideCursor = null;

            return retVal;
        }

        /// <summary>
        /// Handles the plain string commands sent through Messenger. Any string other than the two
        /// listed is ignored.
        /// </summary>
        private void MsgMonitor(string obj)
        {
            switch (obj)
            {
                case ("EXPAND DTM INCLUSION ITEMS"):
                    // Only the tree for the current transfer direction is expanded: incTree for
                    // transfers on the Fenvalix side, incTree2 for the other side. A tree that is not
                    // yet loaded is skipped here and picked up by the deferred pass below.
                    var onFenvalix = ((DataTransferMgrViewModel)DataContext).IsFenvalixTransfer;
                    if (onFenvalix && incTree != null && incTree.IsLoaded == true)
                    {
                        incTree.ExpandAllNodes();
                    }
                    else if (!onFenvalix && incTree2 != null && incTree2.IsLoaded == true)
                    {
                        incTree2.ExpandAllNodes();
                    }

                    // Input priority sits below the layout, loading and render priorities in WPF's
                    // dispatcher. The deferred pass therefore runs after pending layout and
                    // loading are done, and it expands again even if the direct expand above
                    // already ran.
                    Dispatcher.InvokeAsync(new Action(() =>
                    {
                        InvalidateTreeview();
                    }), System.Windows.Threading.DispatcherPriority.Input);
                    break;
                // Cleanup hides the window and releases the view model; this path does not call
                // Close.
                case ("CLOSE DTM SCREEN"):
                    Cleanup();
                    break;
            }
        }

        /// <summary>
        /// Re-runs the expansion for the tree that matches the transfer direction. DataContext is
        /// checked first because Cleanup may have set it to null before this queued call runs.
        /// InvalidateVisual and UpdateLayout force a synchronous layout pass, so ExpandAllNodes
        /// works on a tree that has been measured.
        /// </summary>
        private void InvalidateTreeview()
        {
            if (DataContext != null)
            {
                var onFenvalix = ((DataTransferMgrViewModel)DataContext).IsFenvalixTransfer;
                if (onFenvalix && incTree != null && incTree.IsLoaded == true)
                {
                    incTree.InvalidateVisual();
                    incTree.UpdateLayout();
                    incTree.ExpandAllNodes();
                }
                else if (!onFenvalix && incTree2 != null && incTree2.IsLoaded == true)
                {
                    incTree2.InvalidateVisual();
                    incTree2.UpdateLayout();
                    incTree2.ExpandAllNodes();
                }
            }
        }

        // Event handler for the Grid to setup the grid columns and the sort settings
        // and to save the current grid column settings into the ColumnSettings property
        private void SetupDTMGrid(SetDTMGridMessage obj)
        {
            // Saving must come before rebuilding, because SetFenvalixGridColumns clears the right
            // grid's columns. A message with both SaveColumns and ResetGrids first captures the
            // current headers, widths, visibility and sort order and then rebuilds from them. Only
            // the Subject layout is saved.
            if (obj.SaveColumns && obj.RootRecordType == ESyncType.Subject)
            {
                ((DataTransferMgrViewModel)DataContext).ColumnSettings = UpdateColumnSettingsFromCurrent(((DataTransferMgrViewModel)DataContext).ColumnSettings);
                ((DataTransferMgrViewModel)DataContext).SortSettings = UpdateCurrentSortSettings();
            }
            if (obj.ResetGrids)
            {
                // For Subject, the right grid is rebuilt from the saved ColumnSettings, and the
                // saved sort is applied only after the columns exist, because each sort entry
                // names a column by FieldName. The other record types get their fixed layouts with
                // no saved columns or sort.
                if (obj.RootRecordType == ESyncType.Subject)
                {
                    SetFenvalixGridColumns(obj.RootRecordType, obj.FileType, ((DataTransferMgrViewModel)DataContext).ColumnSettings);
                    SetupGridSorting(((DataTransferMgrViewModel)DataContext).SortSettings);
                }
                else
                {
                    SetFenvalixGridColumns(obj.RootRecordType, obj.FileType);
                }
                // The left grid is rebuilt on every reset, whatever the record type. It takes no
                // saved settings.
                SetOtherGridColumns(obj.RootRecordType, obj.FileType);
            }
        }

        /// <summary>
        /// Replaces the right grid's sort with sortSettings in list order, so the first entry is
        /// the primary sort key. SortDir is cast directly to ListSortDirection, where 0 is
        /// Ascending and 1 is Descending. UpdateCurrentSortSettings writes the same shape, so the
        /// two round-trip.
        /// </summary>
        public void SetupGridSorting(List<GridSortSettings> sortSettings)
        {
            if (rightGrid.SortInfo != null)
            {
                rightGrid.SortInfo.Clear();
                foreach (GridSortSettings v in sortSettings)
                {
                    rightGrid.SortInfo.Add(new GridSortInfo { FieldName = v.MappingName, SortOrder = (ListSortDirection)v.SortDir });
                }
            }
        }

        /// <summary>
        /// Rebuilds rightGrid.Columns for rootRecType and registers custom comparers for the
        /// columns that sort with them. Record types without a layout end with an empty grid and no
        /// comparers. rtGridIDSettings is used only by the Subject layout.
        /// </summary>
        private void SetFenvalixGridColumns(ESyncType rootRecType, EFileInterfaceType fileType, ObservableCollection<MainGridColumnSettings> rtGridIDSettings = null)
        {
            // A new comparer set is created before the Columns null check, so comparers from the
            // previous layout are dropped even when no columns are built.
            GridSortComparers = new SortComparers();

            if (rightGrid.Columns == null) return;

            var cols = rightGrid.Columns;
            // Clearing first means every call rebuilds the whole column set. Earlier user changes
            // survive only through the settings that SetupDTMGrid saves for Subject.
            cols.Clear();

            switch (rootRecType)
            {
                // These record types have no right-grid layout. The grid is left with no columns
                // and GridSortComparers stays empty.
                case (ESyncType.None):
                case (ESyncType.RecordType):
                case (ESyncType.LookupTable):
                case (ESyncType.EventType):
                case (ESyncType.Place):
                case (ESyncType.Event):
                case (ESyncType.EntityType):
                    break;

                case (ESyncType.Subject):
                    {
                        // Unbound icon column with no FieldName. Its image comes from SYNCFILEID
                        // through FileTypeToImageConverter, with _OtherTypeObject as the
                        // parameter. Sorting is turned off because the column has no field to sort
                        // on.
                        var c1 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }
                        };

                        c1.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c1);

                        // External ID column bound to SYNCID1. Its header reads "RIN" for
                        // FamilyTree files and "ID" for others. Custom sort mode sends its sorting
                        // through DTMGrid_CustomColumnSort, which uses the NumericTextRINComparer
                        // registered next. Edits, when allowed, end in
                        // rightGrid_CurrentCellEndEdit.
                        var c2 = new GridColumn
                        {
                            Header = (fileType == EFileInterfaceType.FamilyTree) ? "RIN" : "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            HeaderTemplate = (DataTemplate)FindResource("wrapHeader"),
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = (_ExportOnlyMode == false) ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis,
                                ShowTooltipForTrimmedText = true,
                                AcceptsReturn = false
                            }

                        };
                        cols.Add(c2);
                        // The comparer is keyed by the column's FieldName, so the name here must
                        // match the column's FieldName exactly or the grid falls back to its
                        // default sort.
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        // The saved columns are added after the two fixed columns, icon and
                        // SYNCID1. That is why UpdateColumnSettingsFromCurrent expects two more
                        // grid columns than settings. With no settings, the Subject grid has only
                        // those two columns.
                        if (rtGridIDSettings != null)
                        {
                            foreach (MainGridColumnSettings i in rtGridIDSettings)
                            {
                                // A column sorts with a custom comparer only when its saved
                                // comparer type is NumericTextAltID, NumericTextUID or
                                // SubjectName. Default, DateTime, Lookup and any unlisted value
                                // keep the grid's default sort and register nothing.
                                var sm = ColumnSortMode.Default;
                                switch ((ESortComparerType)i.SortComparerType)
                                {
                                    case ESortComparerType.NumericTextAltID:
                                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextAComparer(), PropertyName = i.FieldName });
                                        sm = ColumnSortMode.Custom;
                                        break;

                                    case ESortComparerType.NumericTextUID:
                                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextUComparer(), PropertyName = i.FieldName });
                                        sm = ColumnSortMode.Custom;
                                        break;

                                    case ESortComparerType.SubjectName:
                                        GridSortComparers.Add(new SortComparer { Comparer = new SubjectNameComparer(), PropertyName = i.FieldName });
                                        sm = ColumnSortMode.Custom;
                                        break;

                                    case ESortComparerType.Default:
                                    case ESortComparerType.DateTime:
                                    case ESortComparerType.Lookup:
                                        break;
                                }

                                // An empty or null tooltip becomes null, so the column header
                                // shows no tooltip at all.
                                string title = i.GetHeaderToolTip();
                                // A centred saved alignment keeps the column centred. Every other
                                // saved alignment is shown left-aligned.
                                var s = new TextEditSettings
                                {
                                    HorizontalContentAlignment = (i.TextAlignment == TextAlignment.Center) ? EditSettingsHorizontalAlignment.Center : EditSettingsHorizontalAlignment.Left,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                };

                                var fixedWidth = false;
                                // Only the Fenvalix ID column keeps a fixed width. All other saved
                                // columns can be resized, and their widths are saved back on the
                                // next reset.
                                if (i.FieldName == "ID")
                                {
                                    fixedWidth = true;
                                }
                                // The saved width is used for every column except the name
                                // columns. NameCol1 and NameCol2 always take 3 and 5 star shares,
                                // whatever pixel width was saved. For example, 800 pixels left
                                // after fixed columns split into 300 and 500.
                                var wid = (GridColumnWidth)i.Width;
                                switch (i.FieldName)
                                {
                                    case ("NameCol1"):
                                        wid = new GridColumnWidth(3, GridColumnUnitType.Star);
                                        break;
                                    case ("NameCol2"):
                                        wid = new GridColumnWidth(5, GridColumnUnitType.Star);
                                        break;
                                }
                                // The saved column's header text, field, visibility and computed
                                // width and sort mode all come from the setting. FindResource
                                // throws when the "wrapHeader" template is not found in the
                                // window's resource lookup.
                                var c = new GridColumn
                                {
                                    Header = i.GetHeaderText(),
                                    FieldName = i.FieldName,
                                    Width = wid,
                                    FixedWidth = fixedWidth,
                                    EditSettings = s,
                                    Visible = i.Visible,
                                    SortMode = sm,
                                    HorizontalHeaderContentAlignment = HorizontalAlignment.Center,
                                    HeaderToolTip = string.IsNullOrEmpty(title) ? null : title,
                                    HeaderTemplate = (DataTemplate)FindResource("wrapHeader")
                                };

                                cols.Add(c);
                            }
                        }
                    }
                    break;
                // Source layout: icon, external ID, Fenvalix ID and source name. The SYNCID1
                // comparer is registered before the columns exist, which works because lookup
                // happens later by name.
                case (ESyncType.Source):
                    {
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        // Same unbound file-type icon as the Subject layout, bound to SYNCFILEID
                        // and converted with _OtherTypeObject.
                        var c2 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }

                        };

                        c2.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c2);

                        // The external ID always reads "ID" here, even for FamilyTree files. It is
                        // editable unless the window is in export-only mode, and it sorts through
                        // the registered SYNCID1 comparer.
                        var c3 = new GridColumn
                        {
                            Header = "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = (_ExportOnlyMode == false) ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c3);

                        // The Fenvalix ID column has no comparer and no custom sort mode, so the
                        // grid sorts it with its default rules.
                        var c4 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in Fenvalix.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c4);

                        // The only star-sized column, so the source name takes all width left
                        // after the fixed 20, 50 and 55 pixel columns.
                        var c5 = new GridColumn
                        {
                            Header = "Source Name",
                            HeaderToolTip = "The source label.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c5);
                    }
                    break;
                // InfoRecord layout. Unlike Subject, Source and Repository, its external ID is
                // never editable, even outside export-only mode.
                case (ESyncType.InfoRecord):
                    {
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        var c2 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }

                        };

                        c2.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c2);

                        // Read-only SYNCID1 column. It is still custom-sorted through the comparer
                        // registered for this layout.
                        var c3 = new GridColumn
                        {
                            Header = "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c3);

                        var c4 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in Fenvalix.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c4);

                        // NameCol1 and NameCol2 share the remaining width 1:3; for example, 400
                        // spare pixels give 100 to the record type and 300 to the year, event type
                        // and place.
                        var c5 = new GridColumn
                        {
                            Header = "Record Type",
                            HeaderToolTip = "The template type used for this Information Record.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }
                        };
                        cols.Add(c5);

                        var c6 = new GridColumn
                        {
                            Header = "Year / Event Type / Place",
                            HeaderToolTip = "The year, type of event, and location of this Information Record.",
                            FieldName = "NameCol2",
                            Width = new GridColumnWidth(3, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c6);

                    }
                    break;
                // Project layout: icon, read-only external ID, Fenvalix ID and one star-sized
                // project title column.
                case (ESyncType.ATCDoc):
                    {
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        var c2 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }

                        };

                        c2.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c2);

                        var c3 = new GridColumn
                        {
                            Header = "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c3);

                        var c4 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in Fenvalix.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c4);

                        var c5 = new GridColumn
                        {
                            Header = "Project",
                            HeaderToolTip = "Title of the project",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c5);
                    }
                    break;
                // Research objective layout. It matches the project layout except for the title
                // column's header and left alignment.
                case (ESyncType.Objective):
                    {
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        var c2 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }

                        };

                        c2.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c2);

                        var c3 = new GridColumn
                        {
                            Header = "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c3);

                        var c4 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in Fenvalix.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c4);

                        var c5 = new GridColumn
                        {
                            Header = "Research Objective",
                            HeaderToolTip = "Title of the Research Objective",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c5);
                    }
                    break;
                // Research task layout. Like the objective layout, it has a read-only external ID
                // and a left-aligned title column.
                case (ESyncType.Task):
                    {
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        var c2 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }

                        };

                        c2.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c2);

                        var c3 = new GridColumn
                        {
                            Header = "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c3);

                        var c4 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in Fenvalix.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c4);

                        var c5 = new GridColumn
                        {
                            Header = "Research Task",
                            HeaderToolTip = "Title of the research task.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c5);
                    }
                    break;
                // Repository layout. Like Subject and Source, and unlike InfoRecord, project,
                // objective and task, its external ID can be edited unless the window is in
                // export-only mode.
                case (ESyncType.Repository):
                    {
                        GridSortComparers.Add(new SortComparer { Comparer = new NumericTextRINComparer(), PropertyName = "SYNCID1" });

                        var c2 = new GridColumn
                        {
                            Header = "",
                            HeaderToolTip = "Icon representing the external file type for synchronized records",
                            Width = new GridColumnWidth(20),
                            FixedWidth = true,
                            AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }

                        };

                        c2.Binding = new Binding
                        {
                            Path = new PropertyPath("SYNCFILEID"),
                            Converter = new FileTypeToImageConverter(),
                            ConverterParameter = _OtherTypeObject
                        };
                        cols.Add(c2);

                        var c3 = new GridColumn
                        {
                            Header = "ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "SYNCID1",
                            Width = new GridColumnWidth(50),
                            FixedWidth = true,
                            SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                            AllowEditing = (_ExportOnlyMode == false) ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c3);

                        var c4 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in Fenvalix.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c4);

                        var c5 = new GridColumn
                        {
                            Header = "Repository",
                            HeaderToolTip = "Name of the repository.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        cols.Add(c5);
                    }
                    break;

            }
        }

        /// <summary>
        /// Rebuilds leftGrid.Columns, which list records of the other file. Which columns appear
        /// depends on the record type and on whether that file is Fenvalix or external. This method
        /// registers no comparers of its own. Record types it does not handle, and some external
        /// cases, leave the left grid with no columns.
        /// </summary>
        private void SetOtherGridColumns(ESyncType rootRecType, EFileInterfaceType fileType)
        {
            if (leftGrid.Columns == null) return;
            var ocols = leftGrid.Columns;
            ocols.Clear();
            switch (rootRecType)
            {
                case (ESyncType.None):
                case (ESyncType.RecordType):
                case (ESyncType.LookupTable):
                case (ESyncType.EventType):
                case (ESyncType.Place):
                case (ESyncType.Event):
                case (ESyncType.EntityType):
                    break;

                case (ESyncType.Subject):
                    {
                        // The linked icon is only meaningful for an external file, so a
                        // Fenvalix-to-Fenvalix transfer omits it. It binds IsLinked, the same flag
                        // tLView_CanSelectRow uses to block selection.
                        if (fileType != EFileInterfaceType.Fenvalix)
                        {
                            var oc1 = new GridColumn
                            {
                                Header = "",
                                HeaderToolTip = "Records currently linked to Fenvalix are indicated by an icon.",
                                Width = new GridColumnWidth(20),
                                FixedWidth = true,
                                AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                                EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }
                            };

                            oc1.Binding = new Binding
                            {
                                Path = new PropertyPath("IsLinked"),
                                Converter = new LinkedToImageConverter(),
                                ConverterParameter = _OtherTypeObject
                            };
                            ocols.Add(oc1);
                        }

                        // Both branches bind the other file's own record ID through FieldName
                        // "ID". A Fenvalix file gets a wider column with default sorting. An
                        // external file gets a "RIN" or "ID" header with custom sort mode, which
                        // DTMGrid_CustomColumnSort handles only if GridSortComparers holds a
                        // comparer for "ID".
                        if (fileType == EFileInterfaceType.Fenvalix)
                        {
                            var oc2 = new GridColumn
                            {
                                Header = "Fenvalix ID",
                                HeaderToolTip = "Identification number of record in the external file.",
                                FieldName = "ID",
                                Width = new GridColumnWidth(55),
                                FixedWidth = true,
                                EditSettings = new TextEditSettings
                                {
                                    HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                }

                            };
                            ocols.Add(oc2);
                        }
                        else
                        {
                            var oc2 = new GridColumn
                            {
                                Header = (fileType == EFileInterfaceType.FamilyTree) ? "RIN" : "ID",
                                HeaderToolTip = "Identification number of record in the external file.",
                                FieldName = "ID",
                                Width = new GridColumnWidth(50),
                                FixedWidth = true,
                                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                                EditSettings = new TextEditSettings
                                {
                                    HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                }

                            };
                            ocols.Add(oc2);
                        }

                        // Surname and given names split the spare width 3:5, the same star shares
                        // that SetFenvalixGridColumns forces on NameCol1 and NameCol2 in the right
                        // grid.
                        var oc3 = new GridColumn
                        {
                            Header = "Surname",
                            HeaderToolTip = "Subject's Surname",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(3, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis,
                                ShowTooltipForTrimmedText = true
                            }

                        };
                        ocols.Add(oc3);

                        var oc4 = new GridColumn
                        {
                            Header = "Given Name(s)",
                            HeaderToolTip = "Subject's given names",
                            FieldName = "NameCol2",
                            Width = new GridColumnWidth(5, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis,
                                ShowTooltipForTrimmedText = true
                            }

                        };
                        ocols.Add(oc4);
                    }
                    break;

                // Source mirrors the Subject branch: a linked icon for external files, an ID
                // column chosen by file type, then a single star-sized name column in place of the
                // two name columns.
                case (ESyncType.Source):
                    {
                        if (fileType != EFileInterfaceType.Fenvalix)
                        {
                            var oc1 = new GridColumn
                            {
                                Header = "",
                                HeaderToolTip = "Records currently linked to Fenvalix are indicated by an icon.",
                                Width = new GridColumnWidth(20),
                                FixedWidth = true,
                                AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                                EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }
                            };

                            oc1.Binding = new Binding
                            {
                                Path = new PropertyPath("IsLinked"),
                                Converter = new LinkedToImageConverter(),
                                ConverterParameter = _OtherTypeObject
                            };
                            ocols.Add(oc1);
                        }

                        if (fileType == EFileInterfaceType.Fenvalix)
                        {
                            var oc2 = new GridColumn
                            {
                                Header = "Fenvalix ID",
                                HeaderToolTip = "Identification number of record in the external file.",
                                FieldName = "ID",
                                Width = new GridColumnWidth(55),
                                FixedWidth = true,
                                EditSettings = new TextEditSettings
                                {
                                    HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                }

                            };
                            ocols.Add(oc2);
                        }
                        else
                        {
                            var oc2 = new GridColumn
                            {
                                Header = (fileType == EFileInterfaceType.FamilyTree) ? "RIN" : "ID",
                                HeaderToolTip = "Identification number of record in the external file.",
                                FieldName = "ID",
                                Width = new GridColumnWidth(50),
                                FixedWidth = true,
                                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                                EditSettings = new TextEditSettings
                                {
                                    HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                }

                            };
                            ocols.Add(oc2);
                        }

                        var oc3 = new GridColumn
                        {
                            Header = "Source Name",
                            HeaderToolTip = "The source label.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc3);
                    }
                    break;

                // Info records, projects, objectives and tasks get left columns only when the
                // other file is a Fenvalix database. For other file types the left grid stays empty.
                case (ESyncType.InfoRecord):
                    if (fileType == EFileInterfaceType.Fenvalix)
                    {
                        var oc2 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc2);

                        // Record type and year/event/place share the left grid's spare width 1:3,
                        // the same as the right grid's InfoRecord layout.
                        var oc5 = new GridColumn
                        {
                            Header = "Record Type",
                            HeaderToolTip = "The template type used for this Information Record.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }
                        };
                        ocols.Add(oc5);

                        var oc6 = new GridColumn
                        {
                            Header = "Year / Event Type / Place",
                            HeaderToolTip = "The year, type of event, and location of this Information Record.",
                            FieldName = "NameCol2",
                            Width = new GridColumnWidth(3, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc6);
                    }
                    break;

                case (ESyncType.ATCDoc):
                    if (fileType == EFileInterfaceType.Fenvalix)
                    {
                        // Fenvalix-to-Fenvalix project layout: the fixed Fenvalix ID column and a
                        // centred, star-sized project title.
                        var oc2 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc2);

                        var oc5 = new GridColumn
                        {
                            Header = "Project",
                            HeaderToolTip = "The project title",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc5);
                    }
                    break;
                case (ESyncType.Objective):
                    if (fileType == EFileInterfaceType.Fenvalix)
                    {
                        // Fenvalix-to-Fenvalix objective layout, with the title column
                        // left-aligned.
                        var oc2 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc2);

                        var oc5 = new GridColumn
                        {
                            Header = "Research Objective",
                            HeaderToolTip = "Title of the Research Objective",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc5);
                    }
                    break;
                case (ESyncType.Task):
                    if (fileType == EFileInterfaceType.Fenvalix)
                    {
                        // Fenvalix-to-Fenvalix task layout, built the same way as the objective
                        // layout.
                        var oc2 = new GridColumn
                        {
                            Header = "Fenvalix ID",
                            HeaderToolTip = "Identification number of record in the external file.",
                            FieldName = "ID",
                            Width = new GridColumnWidth(55),
                            FixedWidth = true,
                            EditSettings = new TextEditSettings
                            {
                                ShowTooltipForTrimmedText = true,
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc2);

                        var oc5 = new GridColumn
                        {
                            Header = "Research Task",
                            HeaderToolTip = "Title of the research task.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc5);
                    }
                    break;
                // Repository follows the Subject and Source pattern: a linked icon and
                // custom-sorted ID for external files, and a plain Fenvalix ID otherwise. Here the
                // external ID header is always "ID", even for FamilyTree files.
                case (ESyncType.Repository):
                    {
                        if (fileType != EFileInterfaceType.Fenvalix)
                        {
                            var oc1 = new GridColumn
                            {
                                Header = "",
                                HeaderToolTip = "Records currently linked to Fenvalix are indicated by an icon.",
                                Width = new GridColumnWidth(20),
                                FixedWidth = true,
                                AllowSorting = DevExpress.Utils.DefaultBoolean.False,
                                EditSettings = new ImageEditSettings { AllowNullInput = true, ShowMenu = false, ShowMenuMode = ShowMenuMode.Always, HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center, MaxWidth = 16 }
                            };

                            oc1.Binding = new Binding
                            {
                                Path = new PropertyPath("IsLinked"),
                                Converter = new LinkedToImageConverter(),
                                ConverterParameter = _OtherTypeObject
                            };
                            ocols.Add(oc1);
                        }

                        if (fileType == EFileInterfaceType.Fenvalix)
                        {
                            var oc2 = new GridColumn
                            {
                                Header = "Fenvalix ID",
                                HeaderToolTip = "Identification number of record in the external file.",
                                FieldName = "ID",
                                Width = new GridColumnWidth(55),
                                FixedWidth = true,
                                EditSettings = new TextEditSettings
                                {
                                    HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                }

                            };
                            ocols.Add(oc2);
                        }
                        else
                        {
                            var oc2 = new GridColumn
                            {
                                Header = "ID",
                                HeaderToolTip = "Identification number of record in the external file.",
                                FieldName = "ID",
                                Width = new GridColumnWidth(50),
                                FixedWidth = true,
                                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                                EditSettings = new TextEditSettings
                                {
                                    HorizontalContentAlignment = EditSettingsHorizontalAlignment.Center,
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    ShowTooltipForTrimmedText = true,
                                    AcceptsReturn = false
                                }

                            };
                            ocols.Add(oc2);
                        }

                        var oc3 = new GridColumn
                        {
                            Header = "Repository",
                            HeaderToolTip = "Name of the repository.",
                            FieldName = "NameCol1",
                            Width = new GridColumnWidth(1, GridColumnUnitType.Star),
                            EditSettings = new TextEditSettings
                            {
                                HorizontalContentAlignment = EditSettingsHorizontalAlignment.Left,
                                ShowTooltipForTrimmedText = true,
                                TextTrimming = TextTrimming.CharacterEllipsis
                            }

                        };
                        ocols.Add(oc3);
                    }
                    break;
            }
        }

        /// <summary>
        /// Only logs: the transfer's DTM_Guid once content is rendered, and a line for each grid
        /// whose View is still null. It does not stop or repair anything.
        /// </summary>
        private void DataTransferWindow_ContentRendered(object sender, EventArgs e)
        {
            LogUtil.Log(String.Format("Data Transfer Manager: Content Rendered and Initialized  {0}",
                ((DataTransferMgrViewModel)DataContext).DTM_Guid.ToString()), ELogPriority.Information);

            if (leftGrid.View == null) LogUtil.Log("DTM Left Grid Null");
            if (rightGrid.View == null) LogUtil.Log("DTM Right Grid Null");
        }

        /// <summary>
        /// Clears the wait cursor and sends a not-busy message with no header, so
        /// UpdateBusyIndicatorStatus closes any indicator still open from construction.
        /// </summary>
        private void DataTransferWindow_Loaded(object sender, RoutedEventArgs e)
        {
            Mouse.OverrideCursor = null;
            Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, ForMainWindow = false });
        }
        #endregion Constructor / Destructor

        #region Event Handling

        #region Other Grid Event Handling

        /// <summary>
        /// Selects every left-grid row that the grid allows. tLView_CanSelectRow rejects linked
        /// rows and any row while the right mouse button is down.
        /// </summary>
        private void otherAllBtn_Click(object sender, RoutedEventArgs e)
        {
            if (leftGrid != null)
                leftGrid.SelectAll();
        }

        /// <summary>
        /// Clears the left grid's selection in place.
        /// </summary>
        private void otherNoneBtn_Click(object sender, RoutedEventArgs e)
        {
            if (leftGrid != null)
                leftGrid.SelectedItems.Clear();
        }
        #endregion Other Grid Event Handling

        #region Current Grid Event Handling

        /// <summary>
        /// Selects all right-grid rows, subject only to the right-button rule in
        /// tRView_CanSelectRow.
        /// </summary>
        private void currAllBtn_Click(object sender, RoutedEventArgs e)
        {
            if (rightGrid != null)
                rightGrid.SelectAll();
        }

        /// <summary>
        /// Clears the right grid's selection in place.
        /// </summary>
        private void currNoneBtn_Click(object sender, RoutedEventArgs e)
        {
            if (rightGrid != null)
                rightGrid.SelectedItems.Clear();
        }

        /// <summary>
        /// Adjusts the right grid's menus before they open. For a row-cell menu on an external
        /// file, the advanced item and its separator are shown, and auto-match is shown only for
        /// Subject. For a Fenvalix file, the advanced and auto-match items are hidden. The delete
        /// item's label is then set from the root record type.
        /// </summary>
        private void rightGrid_ContextMenuOpening(object sender, GridMenuEventArgs e)
        {
            if (sender != null)
            {
                if (e.MenuType == GridMenuType.RowCell)
                {
                    if (((DataTransferMgrViewModel)DataContext).OtherFileType != EFileInterfaceType.Fenvalix)
                    {
                        rightSeparator.IsVisible = true;
                        rightAdvancedMenuItem.IsVisible = true;
                        if (((DataTransferMgrViewModel)DataContext).RootRecordType == ESyncType.Subject)
                        {
                            rightAutoMatchMenuItem.IsVisible = true;
                        }
                        else
                        {
                            rightAutoMatchMenuItem.IsVisible = false;
                        }
                    }
                    else
                    {
                        rightAdvancedMenuItem.IsVisible = false;
                        rightAutoMatchMenuItem.IsVisible = false;
                    }
                    // None and record types not listed here leave the delete item's label as it
                    // was last set.
                    switch (((DataTransferMgrViewModel)DataContext).RootRecordType)
                    {
                        case (ESyncType.None):
                            break;

                        case (ESyncType.Subject):
                            rightDeleteMenuItem.Content = "Delete Subject";
                            break;
                        case (ESyncType.Source):
                            rightDeleteMenuItem.Content = "Delete Source";
                            break;
                        case (ESyncType.InfoRecord):
                            rightDeleteMenuItem.Content = "Delete Info Record";
                            break;
                        case (ESyncType.Repository):
                            rightDeleteMenuItem.Content = "Delete Repository";
                            break;
                        case (ESyncType.ATCDoc):
                            rightDeleteMenuItem.Content = "Delete Project";
                            break;
                        case (ESyncType.Objective):
                            rightDeleteMenuItem.Content = "Delete Objective";
                            break;
                        case (ESyncType.Task):
                            rightDeleteMenuItem.Content = "Delete Task";
                            break;
                    }
                }
                else if (e.MenuType == GridMenuType.Column)
                {
                    // The column-header menu loses its grouping, best-fit and column-chooser
                    // items. The column set therefore changes only through the code that rebuilds
                    // it.
                    e.Customizations.Clear();

                    e.Customizations.Add(new RemoveAction { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFitColumns" });

                    e.Customizations.Add(new RemoveAction { ElementName = "ItemColumnChooser" });
                }
            }
        }

        /// <summary>
        /// Mirrors the right grid's menu handling but has no Delete item. All extra items are
        /// hidden when the other file is a Fenvalix database.
        /// </summary>
        private void leftGrid_ContextMenuOpening(Object sender, GridMenuEventArgs e)
        {
            if (sender != null)
            {
                if (e.MenuType == GridMenuType.RowCell)
                {
                    // The rules match the right grid's except that the separator is hidden again
                    // for Fenvalix files, and there is no delete label to set.
                    if (((DataTransferMgrViewModel)DataContext).OtherFileType != EFileInterfaceType.Fenvalix)
                    {
                        leftSeparator.IsVisible = true;
                        if (((DataTransferMgrViewModel)DataContext).RootRecordType == ESyncType.Subject)
                        {
                            leftAutoMatchMenuItem.IsVisible = true;
                        }
                        else
                        {
                            leftAutoMatchMenuItem.IsVisible = false;
                        }
                        leftAdvancedMenuItem.IsVisible = true;
                    }
                    else
                    {
                        leftSeparator.IsVisible = false;
                        leftAutoMatchMenuItem.IsVisible = false;
                        leftAdvancedMenuItem.IsVisible = false;
                    }
                }
                else if (e.MenuType == GridMenuType.Column)
                {
                    e.Customizations.Clear();

                    e.Customizations.Add(new RemoveAction { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new RemoveAction { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction { ElementName = "BestFitColumns" });

                    e.Customizations.Add(new RemoveAction { ElementName = "ItemColumnChooser" });
                }
            }
        }

        /// <summary>
        /// After a right-grid row edit, which in practice is an editable SYNCID1 value, the view
        /// model's EditSYNCIDCommand runs with a null parameter, but only when CanExecute allows
        /// it.
        /// </summary>
        private void rightGrid_CurrentCellEndEdit(object sender, RowEditFinishedEventArgs e)
        {
            if (((DataTransferMgrViewModel)DataContext).EditSYNCIDCommand.CanExecute(null))
            {
                ((DataTransferMgrViewModel)DataContext).EditSYNCIDCommand.Execute(null);
            }
        }
        #endregion Current Grid Event Handling

        /// <summary>
        /// Handles busy messages meant for this window; those with ForMainWindow set are ignored.
        /// The header becomes the indicator's status text before the indicator is shown, so it
        /// appears with the new text. Show is called only from the Closed state, and Close only
        /// when the indicator is neither closing nor closed, so repeated messages do not show or
        /// close it twice.
        /// </summary>
        private void UpdateBusyIndicatorStatus(BusyIndicatorStatusMessage obj)
        {
            if (!obj.ForMainWindow)
            {
                // The case-insensitive comparison runs before Status is overwritten, so only a
                // change of header is logged. For example, "Loading Data..." followed by "" logs
                // an Off line, while a repeated header logs nothing. String.Compare also accepts a
                // null header, which the Loaded handler sends.
                bool reportStatus = String.Compare(busyIndicatorVM.Status, obj.Header, true) != 0;

                busyIndicatorVM.Status = obj.Header;
                if (obj.IsBusy && ClzBusyIndicatorMgr.State == DevExpress.Mvvm.SplashScreenState.Closed)
                {
                    // The indicator is owned by this window, centred on it, and blocks input to
                    // the window while it is shown.
                    ClzBusyIndicatorMgr.Show(this, WindowStartupLocation.CenterOwner, true, InputBlockMode.Window);
                }
                else if (!obj.IsBusy && ClzBusyIndicatorMgr.State != DevExpress.Mvvm.SplashScreenState.Closing && ClzBusyIndicatorMgr.State != DevExpress.Mvvm.SplashScreenState.Closed)
                {
                    ClzBusyIndicatorMgr.Close();
                }
                if (reportStatus)
                {
                    LogUtil.Log(String.Format("DTM Busy Indicator: {0}   {1}", obj.IsBusy ? "On" : "Off", obj.Header), ELogPriority.Information);
                }
            }
        }
        #endregion Event Handling

        #region Clean up
        /// <summary>
        /// Tears the window down without closing it. It is used when initialisation fails and for
        /// the "CLOSE DTM SCREEN" command. The subscriptions are removed first, so no message
        /// reaches a handler partway through teardown. After the view model's own Cleanup,
        /// DataContext is set to null, so the Closing handler and InvalidateTreeview skip their
        /// view-model work afterwards.
        /// </summary>
        public void Cleanup()
        {
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<SetDTMGridMessage>(this, SetupDTMGrid);
            Messenger.Default.Unregister<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);

            ClzBusyIndicatorMgr = null;

            // Hide keeps the window object alive but invisible. It does not raise Closing, so the
            // Closing handler's checks do not run on this path.
            Hide();

            if (DataContext != null)
            {
                ((DataTransferMgrViewModel)DataContext).Cleanup();
            }
            if (incTree != null)
            {
                incTree = null;
            }

            // From here on every DataContext check in the handlers fails, and a second Cleanup
            // skips the view model's cleanup.
            DataContext = null;

            // Unregistering and registering DataTransferMgrViewModel again resets its entry in
            // SimpleIoc.Default, so the container does not keep this window's released instance as
            // its registration.
            SimpleIoc.Default.Unregister<DataTransferMgrViewModel>();
            SimpleIoc.Default.Register<DataTransferMgrViewModel>();
        }
        #endregion Clean up

        #region Utility Routines

        /// <summary>
        /// Serves every column with custom sort mode that raises this event. The comparer is looked
        /// up by the column's FieldName and compares the two row objects. When none is registered,
        /// Handled stays false and the grid sorts the column by its default rules. For example,
        /// SYNCID1 sorts through NumericTextRINComparer.
        /// </summary>
        private void DTMGrid_CustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            IComparer<object> sortComparer = GridSortComparers.GetComparer(e.Column.FieldName);

            if (sortComparer != null)
            {
                e.Result = sortComparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Rows in the left grid must be DTMGridModelVM items. A row already linked to Fenvalix can
        /// never be selected. While the right button is down, no row can be selected, so a
        /// right-click opens the menu without changing the selection.
        /// </summary>
        private void tLView_CanSelectRow(object sender, CanSelectRowEventArgs e)
        {

            if (((DTMGridModelVM)e.Row).IsLinked)
            {
                e.CanSelectRow = false;
            }
            else
            {
                e.CanSelectRow = true;
            }

            if (Mouse.RightButton == MouseButtonState.Pressed)
            {
                e.CanSelectRow = false;
            }

        }

        /// <summary>
        /// The right grid applies only the right-button rule; linked state does not matter here.
        /// </summary>
        private void tRView_CanSelectRow(object sender, CanSelectRowEventArgs e)
        {
            if (Mouse.RightButton == MouseButtonState.Pressed)
            {
                e.CanSelectRow = false;
            }

        }

        /// <summary>
        /// This routine updates the name of the columns from what is shown in the UI Grid. 
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings)
        {
            // Builds the list that SetupDTMGrid stores as the new Subject ColumnSettings. The
            // matched setting objects are changed in place and returned in the grid's current
            // column order, so user reordering is kept. Settings with no matching column, and
            // matches outside the six listed fields, are left out. A null grid or a null input
            // gives an empty list.
            var retColumns = new ObservableCollection<MainGridColumnSettings>();

            if (rightGrid == null || colSettings == null) return retColumns;

            GridColumnCollection gcs = rightGrid.Columns;

            // The right grid adds two fixed columns, icon and SYNCID1, ahead of the saved ones.
            // Five settings should therefore meet seven columns. A mismatch is only logged, and
            // matching still runs.
            if (gcs.Count != (colSettings.Count + 2))
            {
                LogUtil.Log(string.Format("A Mismatch of DTM right grid columns ({0}) and column settings ({1}) occurred.",
                    gcs.Count.ToString(), colSettings.Count.ToString()), ELogPriority.Warning);
            }

            foreach (GridColumn gc in gcs)
            {
                // For each grid column, only the first setting with the same FieldName is used;
                // the inner break skips any later duplicates.
                foreach (MainGridColumnSettings mgcs in colSettings)
                {
                    if (mgcs.FieldName == gc.FieldName)
                    {
                        switch (mgcs.FieldName)
                        {
                            // Only these field names are copied back. A saved column with any
                            // other field name drops out of the result and so out of the next
                            // layout.
                            case ("ID"):
                            case ("ALTERNATEID"):
                            case ("ALTFIELD1"):
                            case ("ALTFIELD2"):
                            case ("NameCol1"):
                            case ("NameCol2"):
                                // toss out any string format that may have been included incidentally with the header, to avoid errors
                                mgcs.HeaderText = gc.HeaderCaption.ToString();
                                // A null tooltip is saved as an empty string, which
                                // SetFenvalixGridColumns turns back into no tooltip.
                                mgcs.HeaderToolTip = gc.HeaderToolTip == null ? string.Empty : gc.HeaderToolTip.ToString();
                                // ActualWidth is stored, so a star-width name column is saved as
                                // the pixel width it had when saved. SetFenvalixGridColumns turns
                                // NameCol1 and NameCol2 back into stars when rebuilding.
                                mgcs.Width = gc.ActualWidth;
                                mgcs.Visible = gc.Visible;
                                // IsChecked mirrors the column's current visibility, so the
                                // checked state always agrees with the grid.
                                mgcs.IsChecked = mgcs.Visible;
                                retColumns.Add(mgcs);
                                break;
                        }
                        break;
                    }
                }
            }

            return retColumns;
        }

        /// <summary>
        /// Copies the right grid's sort entries in priority order, saving the direction as the
        /// enum's int value. SetupGridSorting casts that value back, so the pair round-trips. A
        /// grid without SortInfo gives an empty list.
        /// </summary>
        public List<GridSortSettings> UpdateCurrentSortSettings()
        {
            var retSortInfo = new List<GridSortSettings>();

            if (rightGrid.SortInfo != null)
            {
                foreach (GridSortInfo g in rightGrid.SortInfo)
                {
                    retSortInfo.Add(new GridSortSettings { MappingName = g.FieldName, SortDir = (int)g.SortOrder });
                }
            }

            return retSortInfo;
        }

        #endregion Utility Routines

        #region Others

        /// <summary>
        /// When CloseCommand can run, it runs and the close goes ahead. Otherwise the close is
        /// cancelled unless the view model's CanAbortTransfer allows it. After Cleanup has set
        /// DataContext to null, neither check runs and the window closes.
        /// </summary>
        private void DataTransferWindow_Closing(object sender, CancelEventArgs e)
        {
            if (DataContext != null && ((DataTransferMgrViewModel)DataContext).CloseCommand.CanExecute(null))
            {
                ((DataTransferMgrViewModel)DataContext).CloseCommand.Execute(null);
            }
            else if (DataContext != null)
            {
                e.Cancel = !((DataTransferMgrViewModel)DataContext).CanAbortTransfer();
            }
        }
        #endregion Others
    }
}
