/*
 * Hosts a planning grid (childInfoGrid) for one editor context and keeps its column layout,
 * sorting and row filters in step with saved settings and broadcast messages. The constructor
 * resolves a keyed PlanningPanelViewModel, hands it this view, and subscribes to three messenger
 * channels: a string channel whose destroy message tears the view model down, a show-hidden
 * message that rebuilds the HIDDEN/COMPLETED row filter, and a best-fit message. SetupGridColumns
 * has to run before any custom sort, because it creates the SortComparers registry that
 * OnCustomColumnSort reads. UpdateColumnSettingsFromCurrent and UpdateCurrentSortSettings read the
 * live grid back into settings objects, and SetupGridSorting reapplies saved sorts. Cleanup drops
 * every subscription and the grid reference.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Grid;
using DevExpress.XtraGrid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for PlanningPanelView.xaml
    /// </summary>
    public partial class PlanningPanelView : UserControl, IDetailsPanel
    {
        /// <summary>
        /// Fresh per instance and written into every log line, so creation, settings updates and
        /// cleanup of one panel can be matched up when several panels exist.
        /// </summary>
        public Guid PlanningPanelViewGUID { get; set; }

        /// <summary>
        /// Registry key for the view model. The same string must be used to resolve it in the
        /// constructor and to unregister it in MsgMonitor, or the registration is left behind.
        /// </summary>
        private string vmKey;
        /// <summary>
        /// Kept so SetupGridColumns can build a SetShowHiddenMessage for this panel's own context
        /// when it applies the initial row filter.
        /// </summary>
        private EEditorContext _editorContext;
        private Guid InfoGridViewGuid;

        // Sort Comparers for on demand column grouping
        public SortComparers SortComparers { get; set; }

        /// <summary>
        /// Exposed for external subscribers.
        /// </summary>
        public event EventHandler<EventParamArgs> GridActionRequested;

        /// <summary>
        /// Resolves and wires the view model before subscribing to messages, so a handler that
        /// fires afterwards always finds a DataContext in place.
        /// </summary>
        public PlanningPanelView(EEditorContext editorContext)
        {
            // Assigned before InitializeComponent and before the first log line, so every log
            // entry for this panel carries the same identifier.
            PlanningPanelViewGUID = Guid.NewGuid();
            InitializeComponent();
            // To obtain the PlanningPanelViewMain restore of the colummn widths to work, the 
            // addition of the _editorContext to the ViewModelKeyValue was required.  Since each
            // editor context Calendar, PWORK, Seetawhare, and all Others will search the Column 
            // in the Layout dependent upon the label name in the Columns. With this editorContext
            // the planning board can appropriately update but also recognize the ViewModel for
            // the Planning Board.
            vmKey = "Key" + editorContext.ToString();  
            // For example, the context e_Calendar gives the key "Keye_Calendar", since the enum's
            // ToString returns the member name.
            LogUtil.Log(string.Format("Planning Panel Created,  GUID  {0}    {1} ", PlanningPanelViewGUID.ToString(), vmKey), ELogPriority.Information);
            // The view model is looked up under the context-specific key, so panels for different
            // editor contexts get view models under different registrations.
            DataContext = SimpleIoc.Default.GetInstance<PlanningPanelViewModel>(vmKey);
            ((PlanningPanelViewModel)DataContext).EditorContext = editorContext;
            ((PlanningPanelViewModel)DataContext).View = this;
            // Stored after the view model is set up; only the initial filter message in
            // SetupGridColumns reads it.
            _editorContext = editorContext;
            // The three subscriptions below stay active until they are unregistered. MsgMonitor
            // removes only the string one, and Cleanup removes all three.
            DevExpress.Mvvm.Messenger.Default.Register<string>(this, MsgMonitor);
            DevExpress.Mvvm.Messenger.Default.Register<SetShowHiddenMessage>(this, SetHiddenRows);
            DevExpress.Mvvm.Messenger.Default.Register<BestFitColumnsMessage>(this, ApplyBestFitColumns);
        }

        /// <summary>
        /// Reacts only to the exact string "DOCUMENT BEING DESTROYED" and ignores all other string
        /// broadcasts.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            // The DataContext null check makes a repeated destroy message a no-op once teardown
            // has run.
            if (msg == "DOCUMENT BEING DESTROYED" && DataContext != null)
            {
                // The string subscription is removed first, so no further string messages reach
                // this view while the view model is being cleaned up.
                DevExpress.Mvvm.Messenger.Default.Unregister<string>(this, MsgMonitor);
                ((PlanningPanelViewModel)DataContext).Cleanup();
                // Uses the same vmKey as the constructor's lookup. The DataContext is then cleared
                // so bindings no longer point at the released view model.
                SimpleIoc.Default.Unregister<PlanningPanelViewModel>(vmKey);
                DataContext = null;
            }
        }

        /// <summary>
        /// Runs only when the message targets e_NoClip lists and this panel's own tab type, so
        /// best-fit requests meant for other grids leave this one alone.
        /// </summary>
        private void ApplyBestFitColumns(BestFitColumnsMessage obj)
        {
            if (obj.ListType == EListControlTypes.e_NoClip && obj.ChildListType == MyScreenType)
            {
                ((TableView)childInfoGrid.View).BestFitColumns();
            }
        }

        /// <summary>
        /// Rebuilds the row filter for the HIDDEN and COMPLETED flags. It acts only for messages
        /// whose ChildListType equals this panel's MyScreenType.
        /// </summary>
        private void SetHiddenRows(SetShowHiddenMessage msg)
        {
            if (msg.ChildListType == MyScreenType)
            {
                // Column keys carry the "RowData.Row." prefix. If the grid has no such column, the
                // lookup gives null and that flag adds nothing to the filter.
                GridColumn hiddenColumn = childInfoGrid.Columns["RowData.Row.HIDDEN"];
                GridColumn completedColumn = childInfoGrid.Columns["RowData.Row.COMPLETED"];
                string hidden = string.Empty;
                string completed = string.Empty;

                if (hiddenColumn != null)
                {
                    // Existing filters on both flag columns are cleared up front, so the filter
                    // built below starts from scratch on each message.
                    childInfoGrid.ClearColumnFilter(hiddenColumn);
                }
                if (completedColumn != null)
                {
                    childInfoGrid.ClearColumnFilter(completedColumn);
                }

                // Only the Calendar, Seetawhare, Bin and PWork contexts build flag conditions. All
                // other contexts leave both parts empty, which clears the grid filter.
                switch (msg.EditorContext)
                {
                    case EEditorContext.e_Calendar:
                    case EEditorContext.e_Seetawhare:
                    case EEditorContext.e_Bin:
                    case EEditorContext.e_PWork:
                        {
                            // When a flag is shown its part stays empty, so rows with that flag
                            // set are kept. When it is not shown, the part keeps only rows where
                            // the flag is False.
                            if (msg.ShowHidden && hiddenColumn != null)
                            {
                                childInfoGrid.ClearColumnFilter("RowData.Row.HIDDEN");
                                hidden = string.Empty;  
                            }
                            else if (hiddenColumn != null)
                            {
                                hidden = "([RowData.Row.HIDDEN] = False)";
                            }
                            if (msg.ShowCompleted && completedColumn != null)
                            {
                                childInfoGrid.ClearColumnFilter("RowData.Row.COMPLETED");
                                completed = string.Empty;
                            }
                            else if (completedColumn != null)
                            {
                                completed = "([RowData.Row.COMPLETED] = False)";
                            }       
                        }
                        // For a matching context with both columns present and both Show flags
                        // false, hidden becomes "([RowData.Row.HIDDEN] = False)" and completed
                        // becomes "([RowData.Row.COMPLETED] = False)".
                        break;
                    case EEditorContext.e_Smallworld:
                    case EEditorContext.e_Research:
                    case EEditorContext.e_Linkage:
                    default:
                        break;
                }
                // Joins the non-empty parts. With both parts empty, filtString takes completed,
                // which is empty too, so no filter is set.
                string filtString = string.Empty;
                if (string.IsNullOrEmpty(hidden))
                {
                    filtString = completed;
                }
                else if (string.IsNullOrEmpty(completed))
                {
                    // Example: ShowHidden false and ShowCompleted true gives only
                    // "([RowData.Row.HIDDEN] = False)". With both false, the two parts are joined
                    // with " AND ".
                    filtString = hidden;
                }
                else
                {
                    filtString = hidden + " AND " + completed;
                }
                // Assigning FilterString replaces the grid's whole filter expression with the one
                // built here.
                childInfoGrid.FilterString = filtString;
            }
        }
        /// <summary>
        /// Tab type this panel stands for. Incoming messages are compared against it, so it must be
        /// set before show-hidden or best-fit messages arrive.
        /// </summary>
        public EChildListTabType MyScreenType { get; set; }

        /// <summary>
        /// Copies the grid's current width, visibility and visible position into the matching
        /// setting objects. The setting objects are changed in place and returned in a new
        /// collection.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryWasPrevSet)
        {
            // Settings with no matching grid column are left out of the result. Results follow the
            // order of the grid's columns, not the order of colSettings.
            LogUtil.Log(string.Format("Planning Panel: UpdateColumnsSettingsFromCurrent,  {0}", PlanningPanelViewGUID.ToString()), ELogPriority.Information);
            ObservableCollection<MainGridColumnSettings> colSettingsList = new ObservableCollection<MainGridColumnSettings>();

            try
            {
                // A missing grid, grid columns or input gives an empty collection rather than an
                // exception.
                if (childInfoGrid == null || childInfoGrid.Columns == null || colSettings == null)
                {
                    return colSettingsList;
                }
                // For a given GridControl, create a list of MainGridColumnSettings objects 
                foreach (var col in childInfoGrid.Columns)
                {
                    // For each grid column, only the first setting whose FieldName matches is
                    // updated. The inner break below stops the search.
                    foreach (var msc in colSettings)
                    {
                        if (MatchTests.FieldNameMatch(msc.FieldName, col.FieldName))
                        {
                            // Mapping Name may be 'DOCUMENTID', 'SOURCEID', 'REPOSITORYID', 'SUBJECTID', 'EVENT1', 'STARTTIME1', 'ENDTIME1',
                            // 'EVENT2', 'STARTTIME2', ENDTIME2', ''EVENT3', 'STARTTIME3', 'ENDTIME3', 'TargetTitle', 
                            // 'TargetDATE', 'CREATED', 'UPDATED', RIN, USERID, FSFT, BIRTHDATE, DEATHDATE,  AFN, and other column names
                            switch (msc.FieldName) 
                            {
                                // The identity columns RIN, USERID, AFN and FSFT update IsChecked
                                // only when primaryWasPrevSet is true. Otherwise they keep their
                                // earlier checked state while width, visibility and position are
                                // still refreshed.
                                case "RIN":
                                case "USERID":
                                case "AFN":
                                case "FSFT":
                                    //  we always want to return the column with the RIN, USERID or AFN while other columns may not reside in the repository.
                                    //  These fields do reside in every database that could reside in the recreated layout.
                                    //  We must force them.
                                    msc.Width = col.ActualWidth;
                                    msc.Visible = col.Visible;    // For RIN, UserId, AFN, and SRF Splink, Plink, and Spouse Plink STARE modes
                                    msc.PositionIndex = col.ActualVisibleIndex;
                                    // Example: a RIN column that is now hidden, with
                                    // primaryWasPrevSet false, gets Visible false but keeps
                                    // IsChecked as it was.
                                    if (primaryWasPrevSet)
                                    {
                                        msc.IsChecked = msc.Visible;
                                    }
                                    colSettingsList.Add(msc);
                                    break;
                                default:
                                    msc.Width = col.ActualWidth;
                                    msc.Visible = col.Visible;
                                    // For every other column, the checked state simply follows the
                                    // column's current visibility.
                                    msc.IsChecked = msc.Visible;
                                    msc.PositionIndex = col.ActualVisibleIndex;
                                    colSettingsList.Add(msc);
                                    break;
                            }
                            // Leaves the settings loop as soon as this grid column has been
                            // matched, then moves on to the next column.
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // If an exception occurs, it is logged and the settings collected up to that point
                // are still returned.
                LogUtil.Log("CompositeView: An error occurred while updating the column Settings from Current.", ELogPriority.Information);
                LogUtil.LogException(ex);
            }
            return colSettingsList;
        }

        /// <summary>
        /// Captures the grid's sort list in its current order, keeping each field name and the
        /// direction as an int.
        /// </summary>
        public List<GridSortSettings> UpdateCurrentSortSettings()
        {
            List<GridSortSettings> sortSettingsList = new List<GridSortSettings>();
            if (childInfoGrid != null && childInfoGrid.SortInfo != null)
            {
                // childInfoGrid.SortInfo: The collection of sort options applied to this column.  Data in the grid
                // is sorted using the last option in the collection.
                foreach (GridSortInfo gsi in childInfoGrid.SortInfo)
                {
                    // The direction is stored as the int value of ListSortDirection (0 ascending,
                    // 1 descending). SetupGridSorting casts it back the same way.
                    sortSettingsList.Add(new GridSortSettings() { MappingName = gsi.FieldName, SortDir = (int)gsi.SortOrder });
                }
            }
            return sortSettingsList;
        }
        /// <summary>
        /// True only for a visible column whose FieldName equals the given name, ignoring case.
        /// Hidden or absent columns count as not present.
        /// </summary>
        bool ColumnsContainItem(string mappingName)
        {
            foreach (GridColumn c in childInfoGrid.Columns)
            {
                if (c.Visible && string.Compare(c.FieldName, mappingName, true) == 0)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Replaces the grid's sort with the saved one. Existing sorts are always cleared first, so
        /// a null list leaves the grid unsorted.
        /// </summary>
        public void SetupGridSorting(List<GridSortSettings> sortSettings)
        {
            if (childInfoGrid != null && childInfoGrid.SortInfo != null)
            {
                childInfoGrid.SortInfo.Clear();
                if (sortSettings != null)
                {
                    foreach (var gss in sortSettings)
                    {
                        // Saved sorts on columns that are missing or currently hidden are skipped.
                        // The rest are added in list order, which keeps their sort priority.
                        if (ColumnsContainItem(gss.MappingName))
                        {
                            childInfoGrid.SortInfo.Add(new GridSortInfo() { FieldName = gss.MappingName, SortOrder = (System.ComponentModel.ListSortDirection)gss.SortDir });
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Registers a comparer for the column, keyed by the "RowData.Row." prefixed field name,
        /// and returns the sort mode the column should use.
        /// </summary>
        private ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            ColumnSortMode sortmode = ColumnSortMode.Default;
            // The prefix makes the key match grid column field names, which OnCustomColumnSort
            // uses for lookup. For example, "EVENT1DATE" becomes "RowData.Row.EVENT1DATE".
            FieldName = "RowData.Row." + FieldName;
            // Relies on SortComparers having been created by SetupGridColumns beforehand.
            ESortComparerType SortComp = SortComparerType;

            switch (SortComp)
            {
                case ESortComparerType.NumericTextAltID: // ID
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextAComparer(), PropertyName = FieldName });
                    sortmode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericTextUID: // UID
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextUComparer(), PropertyName = FieldName });
                    sortmode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.Year: // DAT
                    SortComparers.Add(new SortComparer() { Comparer = new DocumentYearComparer(), PropertyName = FieldName });
                    sortmode = ColumnSortMode.Custom;
                    break;
                // The event comparer is chosen from the field's prefix after upper-casing. For
                // example, "ROWDATA.ROW.EVENT2DATE" selects Event2DateComparer. A name matching
                // none of these branches registers nothing and stays Default.
                case ESortComparerType.EventDate: // DATE1
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT1"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event1DateComparer(), PropertyName = FieldName });
                        sortmode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT2"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event2DateComparer(), PropertyName = FieldName });
                        sortmode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.EVENT3"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new Event3DateComparer(), PropertyName = FieldName });
                        sortmode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper() == "ROWDATA.ROW.TARGETDATE")
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new TargetDateComparer(), PropertyName = FieldName });
                        sortmode = ColumnSortMode.Custom;
                    }
                    break;
                case ESortComparerType.SubjectName: // TITLE
                    SortComparers.Add(new SortComparer() { Comparer = new SubjectNameComparer(), PropertyName = FieldName });
                    sortmode = ColumnSortMode.Custom;
                    break;
                // Only names starting with CREATE or UPDATE get a comparer. Other DateTime columns
                // keep the grid's Default ordering.
                case ESortComparerType.DateTime:
                    if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.CREATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new CreatedDateComparer(), PropertyName = FieldName });
                        sortmode = ColumnSortMode.Custom;
                    }
                    else if (FieldName.ToUpper().StartsWith("ROWDATA.ROW.UPDATE"))
                    {
                        SortComparers.Add(new SortComparer() { Comparer = new UpdatedDateComparer(), PropertyName = FieldName });
                        sortmode = ColumnSortMode.Custom;
                    }
                    break;
                // Both identifier cases register a comparer but do not change the returned mode,
                // so it stays Default.
                case ESortComparerType.DocumentIdentifier: // DOCUMENTID or SOURCEID or REPOSITORYID or SUBJECTID
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextIDComparer(), PropertyName = FieldName });
                    break;
                case ESortComparerType.IndividualIdentifier: // RIN, User Identifier or Accession File Record Number
                    SortComparers.Add(new SortComparer() { Comparer = new NumericTextRINComparer(), PropertyName = FieldName });
                    break;
                case ESortComparerType.PackedDate:
                    SortComparers.Add(new SortComparer() { Comparer = new PackedDateComparer(), PropertyName = FieldName });
                    sortmode = ColumnSortMode.Custom;
                    break;
                // Article and AlphaNumeric columns, and any type not listed here, register nothing
                // and return Default.
                case ESortComparerType.Article:    // Articles are not sorted.
                case ESortComparerType.AlphaNumeric: // Alpha-numeric strings are sorted by the DevEx grid logic
                default:
                    break;
            }
            return sortmode;
        }
        /// <summary>
        /// Applies view-level grid options and prepares each column setting: a default width, a
        /// sort comparer and mode, alignment and best-fit behaviour. It then applies the initial
        /// hidden/completed filter.
        /// </summary>
        public void SetupGridColumns(ObservableCollection<MainGridColumnSettings> colSettings, bool includeSelectorColumn = false)
        {
            try
            {
                if (childInfoGrid != null)
                {
                    // A new registry is created on every call, so comparers from an earlier layout
                    // are dropped rather than added to.
                    SortComparers = new SortComparers();
                    ((TableView)childInfoGrid.View).RowMinHeight = 24;
                    ((TableView)childInfoGrid.View).ShowCheckBoxSelectorColumn = includeSelectorColumn;
                    ((TableView)childInfoGrid.View).RetainSelectionOnClickOutsideCheckBoxSelector = false;
                    ((TableView)childInfoGrid.View).CheckBoxSelectorColumnWidth = 50;
                    foreach (var colset in colSettings)
                    {
                        // A visible column narrower than 1 gets 100. A hidden column keeps its
                        // width, even if that is 0.
                        if (colset.Visible && colset.Width < 1)
                        {
                            colset.Width = 100;
                        }
                        // Each setting's SortComparerType is cast to ESortComparerType, and its
                        // comparer is registered as a side effect of choosing the sort mode.
                        colset.SortMode = AddSortComparer((ESortComparerType)colset.SortComparerType, colset.FieldName);

                        // Maps the WPF text alignment onto the editor alignment. Justify and any
                        // other value map to Default.
                        if (colset.TextAlignment == System.Windows.TextAlignment.Left)
                        {
                            colset.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left;
                        }
                        else if (colset.TextAlignment == System.Windows.TextAlignment.Center)
                        {
                            colset.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center;
                        }
                        else if (colset.TextAlignment == System.Windows.TextAlignment.Right)
                        {
                            colset.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Right;
                        }
                        else
                        {
                            colset.DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default;
                        }
                        // Identifier columns are best-fit by row content only. ALTERNATEID also
                        // gets an 80 minimum width, and free-text columns are kept out of best
                        // fit.
                        switch (colset.MappingName)
                        {
                            case "DOCUMENTID":  // RIN or Document ID
                            case "SOURCEID":
                            case "REPOSITORYID":    // AFN Repository ID
                            case "SUBJECTID":   // Variable length title.  Short titles could fit, but longer titles are too long.
                            case "PROJECTID":   // Project ID
                            case "RESEARCHOBJECTIVEID": // Research ID
                            case "TASKID": // Task ID
                                colset.BestFitArea = DevExpress.Xpf.Grid.BestFitArea.Rows;
                                break;
                            case "ALTERNATEID":  // RIN or Alternate ID
                                colset.BestFitArea = DevExpress.Xpf.Grid.BestFitArea.Rows;
                                colset.MinWidth = 80;
                                break;
                            case "COMMENTS":
                            case "DESCRIPTION":
                            case "REMARKS":
                                colset.AllowBestFit = false;
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Column setup failures are logged, and the initial filter below still runs when
                // the grid exists.
                LogUtil.Log("MainGridView: An error occurred while setting up the grid columns", ELogPriority.Information);
                LogUtil.LogException(ex);
            }

            if (childInfoGrid != null)
            {
                // Rows are filtered right after column setup with both flags false, so hidden and
                // completed rows start out hidden until a SetShowHiddenMessage asks to show them.
                // The lookup here uses the same "RowData.Row." prefixed names as
                // SetHiddenRows.
                if((childInfoGrid.Columns["RowData.Row.HIDDEN"] != null) || (childInfoGrid.Columns["RowData.Row.COMPLETED"] != null))
                {
                    var msg = new SetShowHiddenMessage()
                    {
                        ChildListType = MyScreenType,
                        EditorContext = _editorContext,
                        ShowHidden = false,  
                        ShowCompleted = false
                    };
                    SetHiddenRows(msg);
                }
            }
        }
        #region GridEventHandlers
        /// <summary>
        /// Sorts with a registered comparer for the column, if there is one. Otherwise e.Handled
        /// stays false and the grid's own comparison is used.
        /// </summary>
        void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            // Assumes SortComparers is already set. Lookup is by the grid column's FieldName,
            // which must carry the same "RowData.Row." prefix used when registering.
            IComparer<object> comparer = SortComparers.GetComparer(e.Column.FieldName);
            if (comparer != null)
            {
                e.Result = comparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
                
            }
        }

        /// <summary>
        /// Opens the selected item for editing through the view model's command.
        /// </summary>
        private void TCIView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            // With nothing selected, the event is left unhandled and no edit is started.
            if (childInfoGrid.SelectedItem == null)
            {
                return;
            }
            e.Handled = true;
            ((PlanningPanelViewModel)DataContext).EditItemCommand.Execute(null);
        }

        // User enters into here after receiving a responsive right-click context menu
        private void TCIView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            // Column-header menus replace the built-in sort, group, best-fit and chooser entries
            // with the view model's CtrlContextMenuItems. Row-cell menus are rebuilt entirely from
            // RowContextMenuItems.
            if (e.Customizations != null)
            {
                if (e.MenuType == DevExpress.Xpf.Grid.GridMenuType.Column)
                {
                    e.Customizations.Clear();
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemSortAscending" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemSortDescending" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemClearSorting" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupBox" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemColumnChooser" });
                    // Custom entries are placed from link index 4 onward, and each separator or
                    // positioned button uses up one index.
                    int index = 4;
                    // Works on a copy of the view model's list. A null list becomes empty, so the
                    // menu then shows only what is left after the removals.
                    var menuItems = new List<ContextMenuItem>(((IInfoGridViewModel)DataContext).CtrlContextMenuItems ?? new List<ContextMenuItem>());
                    foreach (var item in menuItems)
                    {
                        if (item.IsSeparator)
                        {
                            var separatorLink = new BarItemLinkSeparator();
                            BarItemLinkActionBase.SetItemLinkIndex(separatorLink, index);
                            e.Customizations.Add(separatorLink);
                        }
                        else
                        {
                            var bbi = new BarButtonItem() { Content = item.Caption, Command = item.Command };
                            // Checkable items read a bool property named by CheckProperty on the
                            // view model through reflection, and show AltCaption when that
                            // property is true.
                            if (item.IsCheckable && ((bool)DataContext.GetType().GetProperty(item.CheckProperty).GetValue(DataContext))
                                == true)
                            {
                                bbi.Content = item.AltCaption;
                            }
                            // Skip the Show Group By Menu
                            if (item.CheckProperty == "ShowGroupBy")
                            {
                                // The ShowGroupBy item is skipped before index++ is reached, so it
                                // does not use up a position.
                                continue;
                            }
                            // Both Best FitColumns and Best FitColumns just use the best fit column command.  Only one is required.
                            if (((IInfoGridViewModel)DataContext).BestFitColumnsCommand != item.Command)
                            {
                                // A best-fit command item gets no explicit index, and index--
                                // cancels the index++ below. Example: items [A, best-fit, B] put A
                                // at 4 and B at 5.
                                BarItemLinkActionBase.SetItemLinkIndex(bbi, index);
                            }
                            else
                            {
                                index--;
                            }
                            e.Customizations.Add(bbi);
                        }
                        index++;
                    }
                }
                else if (e.MenuType == DevExpress.Xpf.Grid.GridMenuType.RowCell)
                {
                    e.Customizations.Clear();
                    // Row menus use no explicit positions. Items and separators are appended in
                    // the view model's order after the built-in entries are cleared.
                    var menuItems = ((IInfoGridViewModel)DataContext).RowContextMenuItems ?? new List<ContextMenuItem>();
                    foreach (var item in menuItems)
                    {
                        if (item.IsSeparator)
                        {
                            e.Customizations.Add(new BarItemSeparator());
                        }
                        else
                        {
                            var bbi = new BarButtonItem() { Content = item.Caption, Command = item.Command };
                            if (item.IsCheckable && ((bool)DataContext.GetType().GetProperty(item.CheckProperty).GetValue(DataContext))
                                == true)
                            {
                                bbi.Content = item.AltCaption;
                            }
                            e.Customizations.Add(bbi);
                        }
                    }
                }
            }
        }

        #endregion
        /// <summary>
        /// Releases any mouse capture held by the grid.
        /// </summary>
        public void ReleaseSelections()
        {
            childInfoGrid.ReleaseMouseCapture();
        }
        #region IDisposable Support

        /// <summary>
        /// Removes all three messenger subscriptions and drops the grid reference. After this, the
        /// methods that check childInfoGrid for null return empty results or do nothing.
        /// </summary>
        public void Cleanup()
        {
            DevExpress.Mvvm.Messenger.Default.Unregister<string>(this, MsgMonitor);
            DevExpress.Mvvm.Messenger.Default.Unregister<SetShowHiddenMessage>(this, SetHiddenRows);
            DevExpress.Mvvm.Messenger.Default.Unregister<BestFitColumnsMessage>(this, ApplyBestFitColumns);
            childInfoGrid = null;
            LogUtil.Log(string.Format("Planning Panel Cleanup (unregistration/grid disposal)   {0}", PlanningPanelViewGUID.ToString()), ELogPriority.Information);
        }

        #endregion
    }
}
