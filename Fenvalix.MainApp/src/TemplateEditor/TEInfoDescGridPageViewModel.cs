/*
 * Drives a template editor page shown as a spreadsheet-style banded grid. It pulls one page's
 * field models and header band tree from IDataService, copies each field's settings onto the grid
 * column bound to it, and exposes commands that add, delete, split, join, resize and relabel bands
 * and columns. Almost every edit follows one order: send TemplateUpdatingMessage with InUpdateMode
 * true, ask the data service to change the template, call LoadHeaderBands to rebuild from the
 * service, clear selections, then send InUpdateMode false and a ShowItemSettingsMessage naming the
 * field whose settings should appear. It also handles column-move and field-set-modification
 * messages from the Messenger, but only those for CurrentPage. CurrentPage, the three selection
 * properties and the lazily filled ColumnsCollection are shared state that most methods read.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Mvvm.UI.Interactivity;
using DevExpress.Xpf.RichEdit;
using System;
using System.Windows.Threading;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using SelectionMode = System.Windows.Controls.SelectionMode;
using System.Windows.Input;
using DevExpress.Xpf.Grid;
using System.Windows.Controls;
namespace Fenvalix.MainApp.TemplateEditor {
    /// <summary>
    /// Change notification (RaisePropertyChanged, RaisePropertiesChanged) and SetValue come from
    /// the FenvalixPanelViewModel base; the grid view binds to the collections and commands below.
    /// </summary>
    public class TEInfoDescGridPageViewModel : FenvalixPanelViewModel {
        /// <summary>
        /// Holds the template, its details layout and all lookup data; this view model keeps only
        /// display copies and asks the service to make every real change.
        /// </summary>
        private readonly IDataService _DataService;

        /// <summary>
        /// Saves the whole current template; its CanExecute always returns true.
        /// </summary>
        public DelegateCommand SaveHdrEdit { get; set; }
        /// <summary>
        /// The band commands depend on SelectedBandHeader and SelectedBands, and InvalidateCommands
        /// re-queries them whenever a header selection changes.
        /// </summary>
        public DelegateCommand AddChildHdrRowCommand { get; set; }
        public DelegateCommand SplitBandHeaderCommand { get; set; }
        public DelegateCommand JoinBandHeadersCommand { get; set; }
        public DelegateCommand DeleteHdrRowCommand { get; set; }

        public DelegateCommand SplitHeaderForColumnCommand { get; set; }
        /// <summary>
        /// The int parameter picks the selection to act on: 0 means SelectedColumnHeader or
        /// SelectedBandHeader, and any other value means SelectedFieldModel from the field tree.
        /// </summary>
        public DelegateCommand<int> DeleteColumnCommand { get; set; }
        public DelegateCommand<int> AddNewColumnCommand { get; set; }

        /// <summary>
        /// Both height commands are enabled only while ColumnsCollection has at least one field.
        /// </summary>
        public DelegateCommand ExtendAllColHeightsCommand { get; set; }
        public DelegateCommand RetrackAllColHeightsCommand { get; set; }

        public bool RebuildingAllowed { get; set; }
        /// <summary>
        /// True only while Cleanup runs.
        /// </summary>
        bool _cleanupInProgress;


        private readonly IFenvalixDialogService _DialogService;
        private ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> _bands;
        /// <summary>
        /// Width of the grid's row header. UpdateFixedColumns adds it to the frozen columns' width
        /// before comparing the total with the space available.
        /// </summary>
        private double _rowHeaderWidth = 180;
        /// <summary>
        /// Running total filled by GetFixedContentWidth, which resets it to 0 and then adds the
        /// width of each frozen column.
        /// </summary>
        private double _fixedContentWidth;
        /// <summary>
        /// Bound to the visibility of the band and column header buttons. The selection setters set
        /// these flags from whether a header is selected.
        /// </summary>
        private bool _showBandHeaderBtns;
        private bool _showColumnHeaderBtns;

        public bool ShowBandHeaderBtns
        {
            get => _showBandHeaderBtns;
            set
            {
                _showBandHeaderBtns = value;
                RaisePropertyChanged(nameof(ShowBandHeaderBtns));
            }
        }


        public bool ShowColumnHeaderBtns
        {
            get => _showColumnHeaderBtns;
            set
            {
                _showColumnHeaderBtns = value;
                RaisePropertyChanged(nameof(ShowColumnHeaderBtns));
            }
        }


        private ChangeTrackingCollection<FieldModelVM> _columnsCollection;
        /// <summary>
        /// Flat field list for a page. GetGridColumnCount, GetDefaultSortSettings and
        /// BuildColumnFieldModels load it from the details layout only when it is null or empty, so
        /// once filled it stays bound to the page it was loaded for until Cleanup clears it.
        /// </summary>
        public ChangeTrackingCollection<FieldModelVM> ColumnsCollection
        {
            get
            {
                return _columnsCollection;
            }
            set
            {
                _columnsCollection = value;
                RaisePropertyChanged(nameof(ColumnsCollection));
            }
        }

        private ChangeTrackingCollection<FieldModelVM> _bandedColumnsCollection;
        /// <summary>
        /// Rebuilt from the data service by LoadHeaderBands and BuildBandedColumnsCollection, both
        /// passing true as the second argument.
        /// </summary>
        public ChangeTrackingCollection<FieldModelVM> BandedColumnsCollection
        {
            get
            {
                return _bandedColumnsCollection;
            }
            set
            {
                _bandedColumnsCollection = value;
                RaisePropertyChanged(nameof(BandedColumnsCollection));
            }
        }

        /// <summary>
        /// Gets one default-valued property per built column from BuildColumnFieldModels and
        /// supplies the preview rows that ContentDataSet exposes.
        /// </summary>
        DynDataSet _DynDataSet;
        private DynChangeTrackingCollection<object> _contentData;
        /// <summary>
        /// Assigned by FillTestContentData only when the dynamic data set has no records, and set
        /// back to null by Cleanup.
        /// </summary>
        public DynChangeTrackingCollection<object> ContentDataSet
        {
            get
            {
                return _contentData;
            }
            set
            {
                _contentData = value;
                RaisePropertyChanged(nameof(ContentDataSet));
            }
        }


        /// <summary>
        /// The lookup lists from here to LanguageList are filled by GetLists, which writes the
        /// backing fields directly, so their setters' notifications do not fire during loading.
        /// </summary>
        private ObservableCollection<IndexedNameListItem> _infoTypeList;
        public ObservableCollection<IndexedNameListItem> InfoTypeList
        {
            get
            {
                return _infoTypeList;
            }
            set
            {
                _infoTypeList = value;
                RaisePropertyChanged(nameof(InfoTypeList));
            }
        }

        private ObservableCollection<IndexedNameListItem> _roleList;
        public ObservableCollection<IndexedNameListItem> RoleList
        {
            get
            {
                return _roleList;
            }
            set
            {
                _roleList = value;
                RaisePropertyChanged(nameof(RoleList));
            }
        }

        private ObservableCollection<IndexedNameListItem> _v3FieldList;
        public ObservableCollection<IndexedNameListItem> V3FieldList
        {
            get
            {
                return _v3FieldList;
            }
            set
            {
                _v3FieldList = value;
                RaisePropertyChanged(nameof(V3FieldList));
            }
        }

        private List<EnumLabelBinder> _subjTypeList;
        public List<EnumLabelBinder> SubjTypeList
        {
            get
            {
                return _subjTypeList;
            }
            set
            {
                _subjTypeList = value;
                RaisePropertyChanged(nameof(SubjTypeList));
            }
        }



        private ObservableCollection<IndexedNameListItem> _v3LookupTablesList;
        public ObservableCollection<IndexedNameListItem> V3LookupTableList
        {
            get
            {
                return _v3LookupTablesList;
            }
            set
            {
                _v3LookupTablesList = value;
                RaisePropertyChanged(nameof(V3LookupTableList));
            }
        }

        private List<EnumLabelBinder> _LanguageList;
        public List<EnumLabelBinder> LanguageList
        {
            get
            {
                return _LanguageList;
            }
            set
            {
                _LanguageList = value;
                RaisePropertyChanged(nameof(LanguageList));
            }
        }

        public double RowHeaderWidth { get => _rowHeaderWidth; set { _rowHeaderWidth = value; RaisePropertyChanged(nameof(RowHeaderWidth)); } }

        /// <summary>
        /// Zero-based index of the page being edited. Nearly every data-service call receives it.
        /// Setting it raises no notification and reloads nothing.
        /// </summary>
        public int CurrentPage { get; set; }

        private FieldModelVM _selectedFieldModel;

        /// <summary>
        /// A null assignment is ignored, so the previous selection stays. A non-null value is
        /// stored through SetValue, and a "Field Model Selected" UserMessage is broadcast on every
        /// such assignment, even when the value is unchanged.
        /// </summary>
        public FieldModelVM SelectedFieldModel
        {
            get => _selectedFieldModel;
            set
            {
                if (value != null)
                {
                    SetValue(ref _selectedFieldModel, value);
                    Messenger.Default.Send(new UserMessage() { Message = "Field Model Selected" });
                }
            }
        }


        /// <summary>
        /// Top-level header bands of the current page, each holding child bands and columns.
        /// LoadHeaderBands sets it to null and then to a freshly fetched collection, so bindings
        /// receive the new tree.
        /// </summary>
        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> Bands
        {
            get { return _bands; }
            set
            {
                _bands = value;
                RaisePropertyChanged(nameof(Bands));
            }
        }

        private string _pageLabel;
        /// <summary>
        /// The setter always keeps the label locally but writes it to the template only when
        /// CurrentPage is a valid index into BandedPages. For example, with two banded pages and
        /// CurrentPage 2, the template is left unchanged.
        /// </summary>
        public string PageLabel
        {
            get
            {
                return _pageLabel;
            }

            set
            {
                _pageLabel = value;
                if (CurrentPage < _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages.Count)
                    _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages[CurrentPage].PageLabel = value;
                RaisePropertyChanged(nameof(PageLabel));
            }
        }

        FenvalixTemplateHeaderBandVM selectedBand;
        /// <summary>
        /// Each assignment also shows or hides the band buttons and re-evaluates every command,
        /// because add, delete, split and join all read this value.
        /// </summary>
        public FenvalixTemplateHeaderBandVM SelectedBandHeader
        {
            get => selectedBand;
            set
            {
                selectedBand = value;

                ShowBandHeaderBtns = (selectedBand != null);
                InvalidateCommands();
                RaisePropertyChanged(nameof(SelectedBandHeader));
            }
        }

        /// <summary>
        /// Multi-selection of bands, filled from outside this class. Split requires exactly one
        /// entry and join more than one; ExecuteJoinBandHeaders empties the list after joining.
        /// </summary>
        public List<FenvalixTemplateHeaderBandVM> SelectedBands { get; set; } = new List<FenvalixTemplateHeaderBandVM>();


        FenvalixTemplateColumnVM selectedColumn;
        /// <summary>
        /// Shows or hides the column buttons, refreshes all commands and syncs VerticalText.
        /// Assigning VerticalText from a nonzero angle passes through its setter, so an angle such
        /// as 45 is rewritten to -90.
        /// </summary>
        public FenvalixTemplateColumnVM SelectedColumnHeader
        {
            get => selectedColumn;
            set
            {
                selectedColumn = value;

                ShowColumnHeaderBtns = (selectedColumn != null);
                if (selectedColumn != null)
                {
                    VerticalText = selectedColumn.HeaderAngle != 0;
                }
                InvalidateCommands();
                RaisePropertyChanged(nameof(SelectedColumnHeader));
            }
        }

        /// <summary>
        /// Only two states exist: -90 means vertical and 0 means horizontal. With no selected
        /// column, get returns false and set only raises the notification.
        /// </summary>
        public bool VerticalText
        {
            get
            {
                return (SelectedColumnHeader != null && SelectedColumnHeader.HeaderAngle != 0);
            }
            set
            {
                if (SelectedColumnHeader != null)
                {
                    if (value)
                        SelectedColumnHeader.HeaderAngle = -90;
                    else
                        SelectedColumnHeader.HeaderAngle = 0;
                }
                RaisePropertyChanged(nameof(VerticalText));

            }
        }

        /// <summary>
        /// The commands are created before anything can set a selection property, because the
        /// selection setters call InvalidateCommands, which dereferences every command. The
        /// Messenger registrations make this instance receive column-move and
        /// field-set-modification messages.
        /// </summary>
        public TEInfoDescGridPageViewModel(IDataService dataService, IFenvalixDialogService dialogService)
        {
            _DataService = dataService;
            _DialogService = dialogService;

            Messenger.Default.Register<MoveColumnMessage>(this, AdjustFieldPositions);
            Messenger.Default.Register<GridFieldSetModMessage>(this, FieldSetModRequests);

            RebuildingAllowed = true;
            SaveHdrEdit = new DelegateCommand(ExecuteSaveHdrEdits, CanExecuteSaveHdrEdits);
            AddChildHdrRowCommand = new DelegateCommand(ExecuteAddChildHdrRow, CanExecuteAddChildHdrRow);
            SplitBandHeaderCommand = new DelegateCommand(ExecuteSplitBandHeader, CanExecuteSplitBandHeader);
            JoinBandHeadersCommand = new DelegateCommand(ExecuteJoinBandHeaders, CanExecuteJoinBandHeaders);
            DeleteHdrRowCommand = new DelegateCommand(ExecuteDeleteHdrRow, CanExecuteDeleteHdrRow);
            SplitHeaderForColumnCommand = new DelegateCommand(ExecuteSplitHeaderForColumn, CanExecuteSplitHdrForColumn);
            ExtendAllColHeightsCommand = new DelegateCommand(ExecuteExtendAllColHgt, CanExecuteExtendAllColHgt);
            RetrackAllColHeightsCommand = new DelegateCommand(ExecuteRetrackAllColHgt, CanExecuteRetrackAllColHgt);
            DeleteColumnCommand = new DelegateCommand<int>(ExecuteDeleteField, CanExecuteDeleteField);
            AddNewColumnCommand = new DelegateCommand<int>(ExecuteAddNewField, CanExecuteAddNewField);
            // Created before any band is built, because BuildColumnFieldModels adds default
            // properties to it.
            _DynDataSet = new DynDataSet();
            GetLists();
        }

        /// <summary>
        /// Loads the info-type, role, C3 field, C3 table, language and subject-type lists in one
        /// pass. It raises no change notifications, so it is meant to run before the view binds, as
        /// it does in the constructor.
        /// </summary>
        public void GetLists()
        {
            _infoTypeList = _DataService.InfoTypeList(EInfoTypeFlag.itNone);
            _roleList = _DataService.StandardRoleList();

            _v3FieldList = _DataService.C3FieldList();
            _v3LookupTablesList = _DataService.C3TablenameList();
            _LanguageList = _DataService.GetLanguageTypes();
            _subjTypeList = _DataService.GetSubjectTypes(false);
        }

        /// <summary>
        /// Loads the page's fields only when the cache is empty; otherwise it returns the cached
        /// count even if pageNo differs. Any exception, for example a pageNo past the end of Pages,
        /// is logged and shown in a dialog, and the method then returns 0.
        /// </summary>
        public int GetGridColumnCount(int pageNo)
        {
            try
            {
                if (_columnsCollection == null || ColumnsCollection.Count == 0)
                {
                    ColumnsCollection = _DataService.GetCurrentDetailsLayout().Pages[pageNo].Fields;
                }

                return _columnsCollection.Count;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while getting the grid column count.", "Report this to Fenvalix support.", e.Message);
            }
            return 0;
        }

        /// <summary>
        /// COLSORTORDER stores both direction and priority: the sign gives the direction and the
        /// magnitude gives the 1-based sort position. For example, 2 becomes key 1 ascending, -1
        /// becomes key 0 descending, and 0 is skipped. The method returns null when no field sorts
        /// or when no fields are available.
        /// </summary>
        public Dictionary<int, GridSortSettings> GetDefaultSortSettings(int pageNo)
        {
            if (_columnsCollection == null || ColumnsCollection.Count == 0)
            {
                ColumnsCollection = _DataService.GetCurrentDetailsLayout().Pages[pageNo].Fields;
            }
            if (_columnsCollection == null)
            {
                return null;
            }

            Dictionary<int, GridSortSettings> settings = new Dictionary<int, GridSortSettings>();

            foreach (FieldModelVM item in _columnsCollection)
            {
                // Calculated before the sign is checked. For a value of 0 the result is -1, but it
                // is never stored because neither branch below adds it.
                int index = Math.Abs(item.COLSORTORDER) - 1;
                GridSortSettings s = new GridSortSettings { MappingName = item.INFODESCCODE.ToString() };
                if (item.COLSORTORDER > 0)
                {
                    s.SortDir = (int)System.ComponentModel.ListSortDirection.Ascending;
                    // Dictionary.Add throws if two fields share the same sort magnitude, and this
                    // method does not catch it.
                    settings.Add(index, s);
                }
                else if (item.COLSORTORDER < 0)
                {
                    s.SortDir = (int)System.ComponentModel.ListSortDirection.Descending;
                    settings.Add(index, s);
                }
            }

            if (settings.Count == 0)
            {
                return null;
            }
            return settings;
        }

        /// <summary>
        /// Returns the page's field set model. On failure it logs the error, shows a dialog and
        /// returns null.
        /// </summary>
        public FieldSetModel GetFieldSet(int pageNo)
        {
            try
            {
                return _DataService.GetCurrentDetailsLayout().Pages[pageNo].Model;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while getting field set model.", "Report this to Fenvalix support.", e.Message);
            }
            return null;


        }


        /// <summary>
        /// Creates a details-level field for the current template with the given info type. It sits
        /// on row 0, after the page's existing fields: with 5 fields on the page, XPOSITION becomes
        /// 6. It returns null after reporting any failure.
        /// </summary>
        public FieldModelVM GetNewColumnRecord(long infoTypeCode)
        {
            try
            {
                FieldModelVM fmAdd = _DataService.GetNewField(ETemplateLevelType.Details, _DataService.CurrentTemplateCode(), infoTypeCode);
                fmAdd.PAGE = CurrentPage;
                fmAdd.YPOSITION = 0;
                fmAdd.XPOSITION = _DataService.GetCurrentDetailsLayout().Pages[CurrentPage].Fields.Count + 1;
                fmAdd.IsHeaderBand = false;
                return fmAdd;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while providing new column record.", "Report this to Fenvalix support.", e.Message);
            }
            return null;
        }

        /// <summary>
        /// Like GetNewColumnRecord, but it uses info type 0 with the given C3 field ID. The field
        /// starts hidden and unsorted.
        /// </summary>
        public FieldModelVM GetNewColumnRecordWithC3Fie3ld(long C3Field)
        {
            try
            {
                FieldModelVM fmAdd = _DataService.GetNewField(ETemplateLevelType.Details, _DataService.CurrentTemplateCode(), 0);
                fmAdd.C3FIELDID = C3Field;
                fmAdd.ISVISIBLE = false;
                fmAdd.PAGE = CurrentPage;
                fmAdd.COLSORTORDER = 0;
                fmAdd.YPOSITION = 0;
                fmAdd.XPOSITION = _DataService.GetCurrentDetailsLayout().Pages[CurrentPage].Fields.Count + 1;
                fmAdd.IsHeaderBand = false;
                return fmAdd;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while adding new record (C3).", "Report this to Fenvalix support.", e.Message);
            }
            return null;
        }



        /// <summary>
        /// Handles only Spreadsheet-format messages for CurrentPage. When an info type and a C3
        /// field are both supplied, the info type wins. With AddasNew the method creates and adds a
        /// column; otherwise it changes SelectedFieldModel in place, which must be set or the
        /// resulting exception goes to the catch below.
        /// </summary>
        private void FieldSetModRequests(GridFieldSetModMessage msg)
        {
            if (msg.FormatType != ETemplateFormatType.Spreadsheet)
                return;

            FieldModelVM newCol = null;

            try
            {
                if (msg.PageNo == CurrentPage)
                {
                    if (msg.AddasNew)
                    {
                        if (msg.InfoTypeInfo != null)
                        {
                            long newInfoType = msg.InfoTypeInfo.NavTreeItem.ItemID;
                            newCol = GetNewColumnRecord(newInfoType);
                        }
                        else if (msg.C3FieldInfo != null)
                        {
                            long c3Field = msg.C3FieldInfo.ID;
                            newCol = GetNewColumnRecordWithC3Fie3ld(c3Field);
                        }

                        // newCol stays null when the message carries neither kind of info or when
                        // record creation failed and was already reported.
                        if (newCol != null)
                        {
                            AddNewColumn(newCol);
                        }
                    }
                    else
                    {
                        if (msg.InfoTypeInfo != null)
                        {
                            long infoType = msg.InfoTypeInfo.NavTreeItem.ItemID;
                            SelectedFieldModel.INFOTYPECODE = infoType;
                        }
                        else if (msg.C3FieldInfo != null)
                        {
                            long c3Field = msg.C3FieldInfo.ID;
                            SelectedFieldModel.C3FIELDID = c3Field;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while setting mod requests.", "Report this to Fenvalix support.", e.Message);
            }
        }





        /// <summary>
        /// Passes the info type straight to the data service for the given field.
        /// </summary>
        public void SetInfoType(long infoTypeCode, FieldModelVM fieldModelVM)
        {
            _DataService.AddInfoTypeToField(fieldModelVM, infoTypeCode);
        }




        /// <summary>
        /// Acts only on messages for CurrentPage. After reordering, every field's XPOSITION is
        /// renumbered 1..n in collection order. For example, moving index 0 to 2 in [A,B,C] gives
        /// [B,C,A] with positions 1, 2, 3.
        /// </summary>
        public void AdjustFieldPositions(MoveColumnMessage msg)
        {
            try
            {
                if (msg.PageNo == CurrentPage &&
                    msg.FromIndex <= _columnsCollection.Count &&
                    msg.FromIndex >= 0 &&
                    msg.ToIndex <= _columnsCollection.Count &&
                    msg.ToIndex >= 0)
                {
                    _columnsCollection.Move(msg.FromIndex, msg.ToIndex);
                    var position = 1;
                    foreach (FieldModelVM field in _columnsCollection)
                    {
                        field.XPOSITION = position++;
                    }
                }
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while adjusting field positions.", "Report this to Fenvalix support.", e.Message);
            }
        }

        /// <summary>
        /// Matches the exact runtime type, so subclasses of FieldModelVM, null and other objects
        /// all give "". A hidden field also gives "", and a visible one gives its INFODESCCODE
        /// text, the same name used in sort settings.
        /// </summary>
        public string GetMappingName(object record)
        {
            string mn = "";
            if (record != null && record.GetType() == typeof(FieldModelVM))
            {
                FieldModelVM fm = (FieldModelVM)record;

                if (fm.ISVISIBLE)
                    mn = fm.INFODESCCODE.ToString();
            }

            return mn;

        }

        /// <summary>
        /// On the first page (0) this always returns false, so repeated fields can be edited there.
        /// On later pages a field with ALLPAGES set returns true and the user is told why.
        /// </summary>
        public bool GetRepeatStatus(object record)
        {
            if (CurrentPage > 0 && record != null && record.GetType() == typeof(FieldModelVM))
            {
                FieldModelVM fm = (FieldModelVM)record;

                bool repeated = fm.ALLPAGES;
                if (repeated)
                {
                    _DialogService.ShowInfoMessage("Repeated fields can only be edited on the first page.", "Invalid Operation");
                }
                return repeated;

            }

            return false;

        }


        /// <summary>
        /// Re-applies the info type already stored on the field and then shows its settings. record
        /// must not be null, because GetType is called on it.
        /// </summary>
        public void UpdateFieldInfoType(object record)
        {
            if (record.GetType() == typeof(FieldModelVM))
            {
                FieldModelVM fm = (FieldModelVM)record;
                _DataService.AddInfoTypeToField(fm, fm.INFOTYPECODE);
                Messenger.Default.Send(new ShowItemSettingsMessage() { PageNo = CurrentPage, FieldModel = fm });
            }
        }

        /// <summary>
        /// colname must match one of the three flag names exactly. Each matched flag is written
        /// through the data service and the bands are reloaded so the grid shows the change. Any
        /// other name changes nothing, but the settings message is still sent.
        /// </summary>
        public void UpdateColumnBoolSettings(FieldModelVM fm, string colname)
        {
            switch (colname)
            {

                case "FREEZECOL":
                    _DataService.UpdateFixedSettings(CurrentPage, fm);
                    LoadHeaderBands(CurrentPage);
                    break;

                case "ALLPAGES":
                    _DataService.UpdateRepeats(CurrentPage, fm);
                    LoadHeaderBands(CurrentPage);
                    break;

                case "ISVISIBLE":
                    _DataService.UpdateVisbility(CurrentPage, fm);
                    LoadHeaderBands(CurrentPage);
                    break;
            }

            Messenger.Default.Send(new ShowItemSettingsMessage() { PageNo = CurrentPage, FieldModel = fm });
        }


        /// <summary>
        /// Finds the field model whose INFODESCCODE text equals column.FieldName and copies its
        /// settings onto the grid column: labels, width, flags, lookup source and editor type. It
        /// also registers a typed default value in _DynDataSet for the preview rows.
        /// </summary>
        private void BuildColumnFieldModels(int pageNo, FenvalixTemplateColumnVM column)
        {
            if (_columnsCollection == null || ColumnsCollection.Count == 0)
            {
                ColumnsCollection = _DataService.GetCurrentDetailsLayout().Pages[pageNo].Fields;
            }
            FieldModelVM fmRef = null;
            foreach (FieldModelVM model in _columnsCollection)
            {
                // The comparison is case-sensitive, and the loop does not stop early, so the last
                // matching field wins.
                if (string.Compare(model.INFODESCCODE.ToString(), column.FieldName, false) == 0)
                {
                    fmRef = model;
                }
            }

            if (column != null && fmRef != null)
            {
                column.HeaderText = fmRef.HEADERLABEL;
                // HEADERLABEL takes precedence; LABEL is used only when it is null or empty.
                if (string.IsNullOrEmpty(column.HeaderText))
                    column.HeaderText = fmRef.LABEL;
                column.ColumnWidth = fmRef.CONTROLWIDTH;

                column.ValueType = fmRef.VALUETYPE;
                column.AllowSorting = fmRef.SORTABLE;
                column.AllowEditing = true;  // maybe need read only
                column.IsVisible = fmRef.ISVISIBLE;
                // The repeat marker is shown only on pages after the first, matching
                // GetRepeatStatus.
                column.IsRepeat = pageNo != 0 && fmRef.IsRepeatingField;
                column.Frozen = fmRef.FREEZECOL;
                column.CtrlType = fmRef.CONTROLTYPE;
                column.AutoFill = fmRef.AUTOFILL;
                column.Constrained = fmRef.CONSTRAINEDIT;
                column.TextAlignment = fmRef.TEXTALIGN;
                column.History = fmRef.HISTORY;
                column.AutoCaps = fmRef.AUTOCAPS;
                column.SortType = fmRef.SORTTYPE;
                column.HeaderToolTip = fmRef.HINT;
                column.Source = null;
                column.Validation = fmRef.VALIDATION;
                column.SampleInput = fmRef.SAMPLEINPUT;
                column.LookupTableType = EValueLookupTable.None;

                // create AutoCompleteEdit source if needed
                if (column.CtrlType == EInfoControlType.Combobox || column.Constrained || column.AutoFill || column.History)
                {
                    column.Source = _DataService.GetAutoCompletionSource(fmRef.INFOTYPECODE, (EValueLookupTable)fmRef.TABLENAMEID, fmRef.ISDETAIL, fmRef.ISSOURCEFIELD);
                    column.LookupTableType = (EValueLookupTable)fmRef.TABLENAMEID;
                    column.AutoFillList = new List<string>();
                    if (column.Source != null)
                        foreach (var item in column.Source)
                            column.AutoFillList.Add(item.Name);
                }

                // An edit box that auto-fills or keeps history is displayed as a combobox. This
                // runs after the source is built, so the source step above saw the original
                // control type.
                if (column.CtrlType == EInfoControlType.Editbox)
                {
                    if (column.AutoFill || column.History)
                    {
                        column.CtrlType = EInfoControlType.Combobox;
                    }
                }

                column.CellTemplateSelector = new EditorTemplateSelector();

                // also add a default value type to the base dynamic dataset
                switch (fmRef.VALUETYPE)
                {
                    case EInfoValueType.AlphaNumeric:
                        string data1 = "";
                        _DynDataSet.AddDefaultProperty(column.FieldName, data1);
                        break;
                    case EInfoValueType.Integer:
                        string data2 = "";
                        _DynDataSet.AddDefaultProperty(column.FieldName, data2);
                        break;
                    case EInfoValueType.DateTime:
                        string data3 = "";
                        _DynDataSet.AddDefaultProperty(column.FieldName, data3);
                        break;
                    case EInfoValueType.Boolean:
                        bool data4 = false;
                        _DynDataSet.AddDefaultProperty(column.FieldName, data4);
                        break;
                    case EInfoValueType.Description:
                        string data5 = "";
                        _DynDataSet.AddDefaultProperty(column.FieldName, data5);
                        break;
                    case EInfoValueType.Code:
                        object data6 = null;
                        _DynDataSet.AddDefaultProperty(column.FieldName, data6);
                        break;
                }

                switch (column.SortType)
                {
                    case (ESortType.NoSort):
                        break;
                    case (ESortType.Ascending):
                        break;
                    case (ESortType.Descending):
                        break;
                    case (ESortType.ByPosition):
                        break;
                }

            }
            else
            {
                // With no matching field, the column keeps whatever settings it had before.
                LogUtil.Log($"Missing data for field while building grid columns");
            }
            // Reached in both cases, so a column left with an Undefined control type is also
            // logged with its header text.
            if (column.CtrlType == EInfoControlType.Undefined)
            {
                LogUtil.Log($"Missing data for field while building grid columns:  {column.HeaderText}");
            }
        }

        /// <summary>
        /// Walks a band depth-first: child bands first, then this band's own columns. Bands marked
        /// AllowChildOverlay or without text get a three-space header with overlay turned off.
        /// ActualFixed is reset to Frozen here and may later be cleared by UpdateFixedColumns.
        /// </summary>
        private void BuildFields(FenvalixTemplateHeaderBandVM headerBand, int pageNo)
        {
            if (headerBand.AllowChildOverlay || string.IsNullOrEmpty(headerBand.HeaderText))
            {
                headerBand.HeaderText = "   ";
                headerBand.AllowChildOverlay = false;
            }
            // recursive call for child sub bands
            if (headerBand.ChildBands != null)
                foreach (var childband in headerBand.ChildBands)
                    BuildFields(childband, pageNo);

            headerBand.ActualFixed = headerBand.Frozen;

            // now handle columns for this band (we only expect one set per band)
            if (headerBand.ChildColumns != null)
            {
                foreach (FenvalixTemplateColumnVM column in headerBand.ChildColumns)
                {

                    // An extended column header gets a negative top margin equal to the extra
                    // height. For example, BaseHeight 20 and ExtendedHeight 50 give a top margin
                    // of -30.
                    if (column.ExtendedHeight > column.BaseHeight)
                    {
                        column.HeaderMargin = new Thickness(0, column.BaseHeight - column.ExtendedHeight, 0, 0);
                        column.IsExtendedHeader = true;
                    }
                    else
                    {
                        // Otherwise the extended height is raised to the base height, so 10
                        // against a base of 20 becomes 20, and the margin is zero.
                        column.ExtendedHeight = column.BaseHeight;
                        column.HeaderMargin = new Thickness(0, 0, 0, 0);
                        column.IsExtendedHeader = true;
                    }

                    BuildColumnFieldModels(pageNo, column);
                    column.ActualFixed = column.Frozen;
                }
            }
        }

        public void BuildBandedColumnsCollection(int pageNo)
        {
            BandedColumnsCollection = _DataService.GetBandedColumnsCollection(pageNo, true);
        }



        /// <summary>
        /// Rebuilds the page's grid view state from the data service. It returns without rebuilding
        /// when the template has no band headers or fewer than pageNo+1 banded pages. Otherwise it
        /// sets the page label, falling back to the zero-based "Page 0", "Page 1" and so on,
        /// rebuilds every band, refreshes the banded columns, refetches Bands and makes sure
        /// preview rows exist.
        /// </summary>
        public void LoadHeaderBands(int pageNo)
        {
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

            if (Bands == null)
            {
                Bands = _DataService.GetBandsCollection(pageNo);
            }

            var bandHeaders = _DataService.GetCurrentTemplate().BANDHEADERS;

            if (bandHeaders != null)
            {
                var bandedPages = bandHeaders.BandedPages;
                if (bandedPages != null && bandedPages.Count > pageNo)
                {
                    string label = bandedPages[pageNo].PageLabel;
                    if (string.IsNullOrEmpty(label))
                        label = "Page " + pageNo.ToString();
                    PageLabel = label;
                }
                else
                {
                    return;
                }
            }
            else
            {
                return;
            }

            // Builds the bands that GetBandsCollection returns for CurrentPage, while labels and
            // banded columns use pageNo, so callers pass CurrentPage as pageNo.
            foreach (FenvalixTemplateHeaderBandVM HeaderBand in _DataService.GetBandsCollection(CurrentPage))
            {
                BuildFields(HeaderBand, pageNo);
            }

            BandedColumnsCollection = _DataService.GetBandedColumnsCollection(pageNo, true);
            // Bindings first receive null and then the freshly fetched collection.
            Bands = null;
            Bands = _DataService.GetBandsCollection(CurrentPage);
            RaisePropertiesChanged(nameof(BandedColumnsCollection));
            FillTestContentData();
            System.Windows.Forms.Cursor.Current = null;
        }

        /// <summary>
        /// Decides whether frozen columns can stay frozen in the available width. A fixedWidth of 0
        /// means the frozen width is calculated here. With availWidth 1000 and RowHeaderWidth 180,
        /// 400 frozen becomes 580, which is within the 700 limit, so Frozen is kept; 600 frozen
        /// becomes 780, so everything is unfrozen.
        /// </summary>
        public bool UpdateFixedColumns(double availWidth, double fixedWidth)
        {
            if (fixedWidth == 0)
            {
                GetFixedContentWidth();
                fixedWidth = _fixedContentWidth;
            }

            fixedWidth += RowHeaderWidth;
            bool useFixed = true;

            if (fixedWidth > availWidth * 0.7)
            {
                useFixed = false;
            }

            // Tracks changes only on top-level bands and their own columns. Deeper changes made
            // through UpdateFixedBand do not set it, so the result and the notification reflect
            // the top level only.
            bool anyChange = false;

            // Bands and every ChildBands and ChildColumns collection must be non-null, because
            // they are enumerated directly.
            foreach (FenvalixTemplateHeaderBandVM HeaderBand in Bands)
            {

                if (useFixed)
                {
                    if (HeaderBand.ActualFixed != HeaderBand.Frozen)
                    {
                        anyChange = true;
                        HeaderBand.ActualFixed = HeaderBand.Frozen;
                    }
                }
                else if (HeaderBand.ActualFixed)
                {
                    anyChange = true;
                    HeaderBand.ActualFixed = false;
                }

                foreach (FenvalixTemplateHeaderBandVM band in HeaderBand.ChildBands)
                {
                    UpdateFixedBand(band, useFixed);
                }

                foreach (FenvalixTemplateColumnVM column in HeaderBand.ChildColumns)
                {

                    if (useFixed)
                    {
                        if (column.ActualFixed != column.Frozen)
                        {
                            anyChange = true;
                            column.ActualFixed = column.Frozen;
                        }
                    }
                    else if (column.ActualFixed)
                    {
                        anyChange = true;
                        column.ActualFixed = false;
                    }
                }
            }
            if (anyChange)
            {
                RaisePropertiesChanged(nameof(Bands));
            }

            return anyChange;

        }

        /// <summary>
        /// Sums the ColumnWidth of every frozen column anywhere in the band tree into
        /// _fixedContentWidth. Frozen bands add nothing themselves.
        /// </summary>
        private void GetFixedContentWidth()
        {
            _fixedContentWidth = 0;

            foreach (FenvalixTemplateHeaderBandVM topHeaderBand in Bands)
            {
                foreach (FenvalixTemplateHeaderBandVM childBand in topHeaderBand.ChildBands)
                {
                    GetFixedChildWidth(childBand);
                }

                foreach (FenvalixTemplateColumnVM column in topHeaderBand.ChildColumns)
                {
                    GetFixedColumnWidth(column);
                }
            }
        }

        /// <summary>
        /// Recurses into grandchild bands before adding this band's own frozen columns.
        /// </summary>
        private void GetFixedChildWidth(FenvalixTemplateHeaderBandVM band)
        {
            foreach (FenvalixTemplateHeaderBandVM grandchildBand in band.ChildBands)
            {
                GetFixedChildWidth(grandchildBand);
            }

            foreach (FenvalixTemplateColumnVM column in band.ChildColumns)
            {
                GetFixedColumnWidth(column);
            }
        }

        private void GetFixedColumnWidth(FenvalixTemplateColumnVM col)
        {

            if (col.Frozen)
                _fixedContentWidth += col.ColumnWidth;
        }

        /// <summary>
        /// Applies the same rule as UpdateFixedColumns to a band subtree: when fixing is allowed,
        /// ActualFixed copies Frozen; when it is not, everything is unfixed.
        /// </summary>
        public void UpdateFixedBand(FenvalixTemplateHeaderBandVM band, bool useFixed)
        {
            if (useFixed)
            {
                band.ActualFixed = band.Frozen;
            }
            else
            {
                band.ActualFixed = false;
            }

            foreach (FenvalixTemplateHeaderBandVM grandchildBand in band.ChildBands)
            {
                UpdateFixedBand(grandchildBand, useFixed);
            }

            foreach (FenvalixTemplateColumnVM column in band.ChildColumns)
            {
                if (useFixed)
                {
                    column.ActualFixed = column.Frozen;
                }
                else
                {
                    column.ActualFixed = false;
                }
            }
        }


        /// <summary>
        /// Adds a child band under the selected band and reloads. It then looks up the field model
        /// of the first child band so its settings can be shown, and alerts the user if no band is
        /// selected or no child band exists.
        /// </summary>
        public void ExecuteAddChildHdrRow()
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.AddChildHeaderBand(CurrentPage, SelectedBandHeader);
            LoadHeaderBands(CurrentPage);
            if (SelectedBandHeader == null)
            {
                _DialogService.ShowAlertMessage("No header was selected", "Invalid call to Add Child Header Row");
                return;
            }

            if (SelectedBandHeader.ChildBands.Count == 0)
            {
                _DialogService.ShowAlertMessage("No child bands found for selected header", "Invalid call to Add Child Header Row");
                return;
            }

            // Looked up before the selection is cleared below, because it needs
            // SelectedBandHeader.
            FieldModelVM fmLastColumn = _DataService.GetBandedColumnFieldModelByBandID(CurrentPage, SelectedBandHeader.ChildBands[0].BandID);
            SelectedBandHeader = null;
            SelectedColumnHeader = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });

            RaisePropertyChanged(nameof(BandedColumnsCollection));

            SelectedFieldModel = null;
            SelectedFieldModel = null;

            Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = fmLastColumn, PageNo = CurrentPage });
        }

        public bool CanExecuteAddChildHdrRow()
        {
            return SelectedBandHeader != null;
        }

        /// <summary>
        /// Update mode is switched off both after success and in the catch, so a failed delete does
        /// not leave listeners in update mode.
        /// </summary>
        public void ExecuteDeleteHdrRow()
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });

            try
            {
                _DataService.DeleteHeaderBand(CurrentPage, SelectedBandHeader);
                LoadHeaderBands(CurrentPage);
                Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
                Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = null, PageNo = CurrentPage });
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while deleting a header band.", "Report this to Fenvalix support.", e.Message);
                Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
            }
        }

        public bool CanExecuteDeleteHdrRow()
        {
            return SelectedBandHeader != null;
        }



        /// <summary>
        /// Splits the parent band of the selected column header. Update mode is switched off after
        /// the try/catch, so it happens whether or not the split failed.
        /// </summary>
        void ExecuteSplitHeaderForColumn()
        {

            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            try
            {
                _DataService.SplitParentofColumnHeader(CurrentPage, SelectedColumnHeader);
                LoadHeaderBands(CurrentPage);

                // Uses SelectedColumnHeader after the reload, which is still set because nothing
                // here clears it.
                FieldModelVM fm = _DataService.FindFieldModel(CurrentPage, SelectedColumnHeader);
                Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = fm, PageNo = CurrentPage });
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while adding a new header group.", "Report this to Fenvalix support.", e.Message);
            }

            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });


        }
        bool CanExecuteSplitHdrForColumn()
        {
            return SelectedColumnHeader != null;
        }

        /// <summary>
        /// Adds the field to the current page under parentBand, which may be null. It reloads the
        /// bands so the new column appears and then shows its settings. It does not send the
        /// update-mode messages itself.
        /// </summary>
        public void AddNewColumn(FieldModelVM newField, FieldModelVM parentBand = null)
        {
            // add the DetailFields record
            _DataService.AddNewField(CurrentPage, newField, parentBand);

            // reload accordion groups, including the new record just added
            LoadHeaderBands(CurrentPage);

            Messenger.Default.Send(new ShowItemSettingsMessage() { PageNo = CurrentPage, FieldModel = newField });

        }


        /// <summary>
        /// Chooses the parent for the new column. With src 0 it is the field behind the selected
        /// band. Otherwise the walk goes down from SelectedFieldModel, moving to the first child
        /// while that child is a header band. It stops at a node whose first child is a column,
        /// which becomes the parent, or at a column, whose Parent is used. A childless band gives
        /// no parent.
        /// </summary>
        public void ExecuteAddNewField(int src)
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            FieldModelVM fmNew = GetNewColumnRecord(50922524713751600);

            FieldModelVM prevField = null;

            if (src == 0)
            {
                if (SelectedBandHeader != null)
                    prevField = _DataService.GetFieldForBand(CurrentPage, SelectedBandHeader);
            }
            else
            {
                if (SelectedFieldModel != null)
                {

                    bool done = false;
                    while (!done)
                    {
                        if (SelectedFieldModel.ChildItems.Count > 0)
                        {
                            if (SelectedFieldModel.ChildItems[0].IsHeaderBand)
                            {
                                // The walk moves the real selection down the tree, and each step
                                // broadcasts the selection message. For example, selecting band A
                                // above band B above column C leaves B selected, and the new
                                // column goes under B.
                                SelectedFieldModel = SelectedFieldModel.ChildItems[0];
                            }
                            else
                            {
                                prevField = SelectedFieldModel;
                                done = true;
                            }
                        }
                        else if (!SelectedFieldModel.IsHeaderBand)
                        {
                            prevField = SelectedFieldModel.Parent;
                            done = true;
                        }
                        else
                        {
                            done = true;
                        }
                    }
                }
            }

            AddNewColumn(fmNew, prevField);
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
            Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = fmNew, PageNo = CurrentPage });
        }

        public bool CanExecuteAddNewField(int src)
        {
            return true;
        }

        /// <summary>
        /// With src 0 the selected column header is deleted; otherwise the selected tree field is
        /// deleted. Any failure is logged and shown in a dialog.
        /// </summary>
        public void ExecuteDeleteField(int src)
        {
            try
            {
                Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });

                if (src == 0)
                {
                    _DataService.DeleteField(CurrentPage, SelectedColumnHeader);
                    SelectedColumnHeader = null;
                }
                else
                {
                    _DataService.DeleteField(CurrentPage, SelectedFieldModel);
                    // For the tree path this null assignment is ignored by the SelectedFieldModel
                    // setter, so the deleted field stays selected.
                    SelectedFieldModel = null;
                }
                LoadHeaderBands(CurrentPage);

                Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
                Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = null, PageNo = CurrentPage });
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("An error occurred while deleting a field.", "Report this to Fenvalix support.", e.Message);
            }
        }


        public bool CanExecuteDeleteField(int src)
        {
            if (src == 0)
            {
                return SelectedColumnHeader != null;
            }
            else
            {
                // A tree item without a Parent cannot be deleted through this command.
                return (SelectedFieldModel != null && SelectedFieldModel.Parent != null);
            }

        }





        void ExecuteSplitBandHeader()
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.SplitHeader(CurrentPage, SelectedBandHeader);
            LoadHeaderBands(CurrentPage);
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });

            // Uses SelectedBandHeader after the reload, which is still set because nothing here
            // clears it.
            FieldModelVM fm = _DataService.FindFieldModel(CurrentPage, SelectedBandHeader);
            Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = fm, PageNo = CurrentPage });
        }
        /// <summary>
        /// A split needs exactly one band in the multi-selection as well as a current band header.
        /// </summary>
        bool CanExecuteSplitBandHeader()
        {
            return (SelectedBandHeader != null && SelectedBands.Count == 1 );
        }

        void ExecuteJoinBandHeaders()
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.JoinHeaders(CurrentPage, SelectedBands);
            LoadHeaderBands(CurrentPage);
            // Read before SelectedBands is cleared, after the join and reload, so the first joined
            // band picks which settings to show.
            FieldModelVM fm = _DataService.FindFieldModel(CurrentPage, SelectedBands[0]);
            SelectedBands.Clear();
            SelectedBandHeader = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
            Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = fm, PageNo = CurrentPage });
        }

        bool CanExecuteJoinBandHeaders()
        {
            return (SelectedBandHeader != null && SelectedBands.Count > 1);
        }

        /// <summary>
        /// Extends every column header height on the page through the data service, reloads, clears
        /// the header selections and shows no field's settings.
        /// </summary>
        void ExecuteExtendAllColHgt()
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.ExtendAllFields(CurrentPage);
            LoadHeaderBands(CurrentPage);
            SelectedBandHeader = null;
            SelectedColumnHeader = null;
            SelectedFieldModel = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
            Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = null, PageNo = CurrentPage });
        }
        bool CanExecuteExtendAllColHgt()
        {
            return (ColumnsCollection != null && ColumnsCollection.Count > 0);
        }

        /// <summary>
        /// The reverse of ExecuteExtendAllColHgt, with the same reload and selection-clearing
        /// order.
        /// </summary>
        void ExecuteRetrackAllColHgt()
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.RetrackAllFields(CurrentPage);
            LoadHeaderBands(CurrentPage);
            SelectedBandHeader = null;
            SelectedColumnHeader = null;
            SelectedFieldModel = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });
            Messenger.Default.Send(new ShowItemSettingsMessage() { FieldModel = null, PageNo = CurrentPage });
        }
        bool CanExecuteRetrackAllColHgt()
        {
            return (ColumnsCollection != null && ColumnsCollection.Count > 0);
        }


        /// <summary>
        /// Failures are shown with the full exception object. Unlike the other handlers, this one
        /// does not call LogUtil itself.
        /// </summary>
        void ExecuteSaveHdrEdits()
        {
            try
            {
                _DataService.SaveCurrentTemplate();
            }
            catch (Exception e)
            {
                _DialogService.ShowExceptionMessage("An error occurred while saving the template.", "Contact Fenvalix Support", e, true);
            }
        }
        bool CanExecuteSaveHdrEdits()
        {
            return true;
        }


        /// <summary>
        /// Lets the data service adjust the page's columns, reloads the bands, notifies
        /// ColumnsCollection and Bands, and shows no field's settings.
        /// </summary>
        public void MakeColumnAdjustments()
        {

            _DataService.MakeColumnAdjustments(CurrentPage);
            LoadHeaderBands(CurrentPage);
            RaisePropertyChanged(nameof(ColumnsCollection));
            RaisePropertiesChanged(nameof(Bands));

            Messenger.Default.Send(new ShowItemSettingsMessage() { PageNo = CurrentPage, FieldModel = null });
        }


        /// <summary>
        /// Unlike the other update methods, update mode ends before the reload. The reload and
        /// notifications follow so the grid picks up the new header text.
        /// </summary>
        public void UpdateHeaderLabel(FieldModelVM fmHdr, string bandLabel)
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.UpdateHeaderText(CurrentPage, fmHdr, bandLabel);
            SelectedBandHeader = null;
            SelectedColumnHeader = null;
            SelectedFieldModel = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });

            LoadHeaderBands(CurrentPage);
            RaisePropertiesChanged(nameof(Bands));           
            RaisePropertiesChanged(nameof(BandedColumnsCollection));

            Messenger.Default.Send(new ShowItemSettingsMessage() { PageNo = CurrentPage, FieldModel = fmHdr });
        }

        /// <summary>
        /// Stores the new column width, reloads, clears selections and notifies both band
        /// collections. It then shows the settings of the resized field.
        /// </summary>
        public void UpdateHeaderWidth(FieldModelVM fmColHdr, double width)
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.UpdateColumnWidth(CurrentPage, fmColHdr, width);
            LoadHeaderBands(CurrentPage);
            //to force bands and accordion columns to refresh, we reload all data
            SelectedBandHeader = null;
            SelectedColumnHeader = null;
            SelectedFieldModel = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });

            RaisePropertiesChanged(nameof(Bands));            
            RaisePropertiesChanged(nameof(BandedColumnsCollection));

            Messenger.Default.Send(new ShowItemSettingsMessage() { PageNo = CurrentPage, FieldModel = fmColHdr });
        }

        /// <summary>
        /// Same order as UpdateHeaderWidth, but for row height, and no settings message is sent at
        /// the end.
        /// </summary>
        public void UpdateHeaderHeight(FieldModelVM header, double height)
        {
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = true });
            _DataService.UpdateRowHeight(CurrentPage, header, height);
            LoadHeaderBands(CurrentPage);
            // to force bands and accordion columns to refresh, we need to set selected item to null and reload data
            SelectedBandHeader = null;
            SelectedColumnHeader = null;
            SelectedFieldModel = null;
            Messenger.Default.Send(new TemplateUpdatingMessage() { PageNo = CurrentPage, InUpdateMode = false });

            RaisePropertiesChanged(nameof(Bands));            
            RaisePropertiesChanged(nameof(BandedColumnsCollection));
        }

        /// <summary>
        /// Re-queries CanExecute for all ten commands. Every command property must already be set,
        /// which the constructor ensures before any selection can change.
        /// </summary>
        private void InvalidateCommands()
        {
            SaveHdrEdit.RaiseCanExecuteChanged();
            AddChildHdrRowCommand.RaiseCanExecuteChanged();
            DeleteHdrRowCommand.RaiseCanExecuteChanged();
            SplitHeaderForColumnCommand.RaiseCanExecuteChanged();
            SplitBandHeaderCommand.RaiseCanExecuteChanged();
            JoinBandHeadersCommand.RaiseCanExecuteChanged();
            AddNewColumnCommand.RaiseCanExecuteChanged();
            DeleteColumnCommand.RaiseCanExecuteChanged();
            ExtendAllColHeightsCommand.RaiseCanExecuteChanged();
            RetrackAllColHeightsCommand.RaiseCanExecuteChanged();
        }


        /// <summary>
        /// Adds two blank preview records the first time, when the dynamic data set is empty. Later
        /// calls leave ContentDataSet unchanged.
        /// </summary>
        public void FillTestContentData()
        {
            if (_DynDataSet.Records.Count == 0)
            {
                _DynDataSet.AddNewRecord();
                _DynDataSet.AddNewRecord();
                ContentDataSet = _DynDataSet.Records;
            }
        }

        public void DeletePage()
        {

        }

        /// <summary>
        /// Logs the exception, shows msg with the support note and always returns false.
        /// </summary>
        public bool HandleException(Exception e, string msg)
        {
            LogUtil.LogException(e);
            _DialogService.ShowExceptionMessage(msg, "Report this to Fenvalix support.", e.Message);
            return false;
        }

        /// <summary>
        /// Empties each collection before dropping the reference, so anything else holding the same
        /// instances sees them empty. Because the fields end up null, the next load fetches Bands
        /// and ColumnsCollection again from the data service.
        /// </summary>
        public void Cleanup()
        {
            _cleanupInProgress = true;
            if (Bands != null)
            {
                Bands.Clear();
            }

            Bands = null;

            if (ColumnsCollection != null)
            {
                ColumnsCollection.Clear();
            }

            ColumnsCollection = null;

            if (ContentDataSet != null)
                ContentDataSet.Clear();
             ContentDataSet = null;
            _cleanupInProgress = false;
        }

    }

}
