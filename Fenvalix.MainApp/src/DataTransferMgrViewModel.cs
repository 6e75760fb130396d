/*
 * Holds the bindable state of the data transfer manager view model: the injected services, layout
 * values, the command properties, and the properties that the two grids, the conflict panel, the
 * detail panes and the research-import wizard bind to. Most properties store a private backing
 * field and raise a change notification under their own name. The wizard properties instead read
 * and write _ResearchImportParams, so that one object carries the project, objective, task and
 * source choices and must exist before any binding reads them. A few setters do more than store:
 * RootRecordType saves pending external links under the old type before reloading both grids,
 * GEDCOMAccumulateMode persists the append choice and relabels the export button, and
 * CreateNewProject and SelectedProject keep the draft project fields and the chosen project ID in
 * step. The constructor in the other part of the class assigns the services and creates each
 * command property declared here.
 */
using DevExpress.Mvvm;
using DevExpress.Utils;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Dialogs;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Fenvalix.Models;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Windows.Media.Effects;
using DevExpress.Xpf.RichEdit;


namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {

        #region Services
        /// <summary>
        /// The five services are assigned once in the constructor, and readonly keeps the view
        /// model tied to those same instances for its whole lifetime.
        /// </summary>
        private readonly IDataService _DataService;
        /// <summary>
        /// Used for error dialogs; InitExternalDataService hands it OwnerWindow so the exception
        /// message is shown for this panel's window.
        /// </summary>
        private readonly IFenvalixDialogService _DialogService;
        private readonly IMediaService _MediaService;
        /// <summary>
        /// Read on demand rather than cached: the constructor takes the backup default from its
        /// options, and the two UserField header getters query its options again on every read.
        /// </summary>
        private readonly IConfigService _ConfigService;
        /// <summary>
        /// Stored for backup work; the constructor also registers BackupOperationCompleted for
        /// BackupSvcResultMessage, so backup results arrive through the messenger rather than
        /// through a return value.
        /// </summary>
        private readonly IBackupService _BackupService;
        #endregion

        #region Layout Properties

        /// <summary>
        /// These layout values are plain auto-properties with no change notification, so assigning
        /// them after a binding has read them does not update that binding.
        /// </summary>
        public Typeface Typeface { get; set; }
        public double TypeFontSize { get; set; }
        public double DpiScale { get; set; }
        /// <summary>
        /// Stays null until assigned; InitExternalDataService passes whatever it holds at that
        /// moment to the dialog service when reporting an exception.
        /// </summary>
        public Window OwnerWindow { get; set; }

        #endregion Layout Properties

        #region commands

        /// <summary>
        /// Each command property pairs an Execute handler with a Can predicate, and the predicate's
        /// result decides whether the bound control is enabled; the constructor creates every one
        /// of them.
        /// </summary>
        public DelegateCommand OtherRefreshCommand { get; set; }
        public DelegateCommand FenvalixFilterCommand { get; set; }

        public DelegateCommand MergeAllToFenvalixCommand { get; set; }
        public DelegateCommand SelectedMergeToFenvalixCommand { get; set; }

        public DelegateCommand ImportCommand { get; set; }
        public DelegateCommand ExportCommand { get; set; }
        public DelegateCommand CloseCommand { get; set; }


        /// <summary>
        /// The generic commands receive the command parameter as object, so each handler gets the
        /// bound item untyped and has to cast it before use.
        /// </summary>
        public DelegateCommand<object> ShowRightDetailsCommand { get; set; }
        public DelegateCommand<object> ShowDetailsComparisonCommand { get; set; }
        public DelegateCommand<object> DeleteRightItemCommand { get; set; }
        public DelegateCommand<object> ShowLeftDetailsCommand { get; set; }

        public DelegateCommand LinkButtonCommand { get; set; }

        public DelegateCommand AdvancedOptionsCommand { get; set; }

        /// <summary>
        /// the advanced options commands
        /// </summary>
        public DelegateCommand AutoUIDMatchCommand { get; set; }
        public DelegateCommand UpdateMatchedIDsCommand { get; set; }

        public DelegateCommand UpdateVitalsCommand { get; set; }

        public DelegateCommand OverwriteExistingCommand { get; set; }

        public DelegateCommand KeepExistingCommand { get; set; }
        public DelegateCommand EditSYNCIDCommand { get; set; }
        /// <summary>
        /// The property is spelled SaveExternalLinksComand, so view bindings must use exactly that
        /// spelling to reach it.
        /// </summary>
        public DelegateCommand SaveExternalLinksComand { get; set; }
        public DelegateCommand ChooseColumnsCommand { get; set; }

        #endregion commands


        /// <summary>
        /// InitExternalDataService writes _otherType directly and bypasses this setter, so type
        /// changes made there raise neither OtherFileType nor IsFenvalixTransfer; only assignments
        /// through this property notify both.
        /// </summary>
        public EFileInterfaceType OtherFileType
        {
            get { return _otherType; }
            set
            {
                _otherType = value;
                RaisePropertyChanged("OtherFileType");
                // IsFenvalixTransfer is derived from the file type and has no setter, so its
                // notification must be raised here.
                RaisePropertyChanged("IsFenvalixTransfer");
            }
        }

        /// <summary>
        /// Holds the path of the non-Fenvalix side of the transfer; RootRecordType's setter passes
        /// only its file name part to AddActivity when pending links are saved.
        /// </summary>
        public string OtherFilename
        {
            get
            {
                return _otherFilename;
            }
            set
            {
                _otherFilename = value;
                RaisePropertyChanged("OtherFilename");
            }
        }
        /// <summary>
        /// No notification. The value is passed into ExtDataService.Initialize, then replaced by
        /// the service's export-only answer when Initialize succeeds, and left as it was when
        /// Initialize fails.
        /// </summary>
        public bool ExportOnlyMode { get; set; }

        public string FenvalixFilename
        {
            get
            {
                return _fenvalixFilename;
            }
            set
            {
                _fenvalixFilename = value;
                RaisePropertyChanged("FenvalixFilename");
            }
        }

        public string ActionText
        {
            get { return _actionText; }
            set
            {
                _actionText = value;
                RaisePropertyChanged("ActionText");
            }
        }

        public bool ActionIsVisible
        {
            get { return _actionIsVisible; }
            set
            {
                _actionIsVisible = value;
                RaisePropertyChanged("ActionIsVisible");
            }
        }


        public bool ProgBarIsVisible
        {
            get { return _progBarIsVisible; }
            set
            {
                _progBarIsVisible = value;
                RaisePropertyChanged("ProgBarIsVisible");
            }
        }

        public double ProgBarValue
        {
            get { return _progBarValue; }
            set
            {
                _progBarValue = value;
                RaisePropertyChanged("ProgBarValue");
            }
        }

        public bool FilterBtnIsVisible
        {
            get
            {
                // The getter always returns false, so the filter button stays hidden whatever
                // value is assigned. The setter only stores the field and raises the notification.
                return false;
            }
            set
            {
                _filterBtnIsVisible = value;
                RaisePropertyChanged("FilterBtnIsVisible");
            }
        }

        public string UserField1Header
        {
            // Read from the config options on every access, and never raised as changed, so a
            // header edited elsewhere shows only after the binding re-reads it.
            get { return _ConfigService.GetOptions().UserField1Header; }
        }

        /// <summary>
        /// Same live read from the config options as UserField1Header, with no change notification
        /// of its own.
        /// </summary>
        public string UserField2Header
        {
            get { return _ConfigService.GetOptions().UserField2Header; }
        }

        public bool GEDCOMAccumulateMode
        {
            get { return _GEDCOMAccumulateMode; }
            set
            {
                // The field is updated regardless of the append box state, so the getter reflects
                // the last assignment even on the path where nothing is persisted.
                _GEDCOMAccumulateMode = value;
                // The persisted append setting and the overwrite label apply only while the append
                // box is visible; otherwise the button always reads "Export" and nothing is
                // stored.
                if (_appendboxIsVisible)
                {
                    if (_GEDCOMAccumulateMode)
                    {
                        // The stored system value is compared case-insensitively, so a stored
                        // "True" already counts as set and no write happens. When nothing is
                        // stored, string.Compare with null still returns non-zero, so the value is
                        // written.
                        if (string.Compare(_DataService.GetDataAccess().GetSystemValue("LastExportAppendMode"),
                            "true", true) != 0)
                        {
                            _DataService.GetDataAccess().SetSystemValue("LastExportAppendMode",
                            "true");
                        }
                        ExportBtnText = "Export";
                    }
                    else
                    {
                        if (string.Compare(_DataService.GetDataAccess().GetSystemValue("LastExportAppendMode"),
                            "false", true) != 0)
                        {
                            _DataService.GetDataAccess().SetSystemValue("LastExportAppendMode",
                            "false");
                        }
                        // With append off, an export replaces the existing file, so the button
                        // text warns the user of that.
                        ExportBtnText = "Export (Overwrite)";
                    }
                }
                else
                {
                    ExportBtnText = "Export";
                }
                // Raised last, after ExportBtnText has already sent its own notification for the
                // new button label.
                RaisePropertyChanged("GEDCOMAccumulateMode");
            }
        }



        /// <summary>
        /// Changing visibility does not rerun the GEDCOMAccumulateMode logic, so ExportBtnText
        /// keeps whatever that setter last chose until the mode is assigned again.
        /// </summary>
        public bool AppendBoxIsVisible {
            get { return _appendboxIsVisible; }
            set { _appendboxIsVisible = value; RaisePropertyChanged("AppendBoxIsVisible"); }
        }

        /// <summary>
        /// Starts as "Export" from its field initializer; GEDCOMAccumulateMode's setter switches it
        /// between that and the overwrite wording.
        /// </summary>
        public string ExportBtnText {
            get { return _exportBtnText; }
            set { _exportBtnText = value; RaisePropertyChanged("ExportBtnText"); }
        }
        public bool AdvancedImportIsVisible
        {

            get
            {
                return _advancedImportIsVisible
;
            }
            set { _advancedImportIsVisible = value; RaisePropertyChanged("AdvancedImportIsVisible"); }
        }

        public string AdvancedImportText
        {
            get { return _advancedImportText; }
            set { _advancedImportText = value; RaisePropertyChanged("AdvancedImportText"); }
        }

        public bool AdvancedExportIsVisible
        {

            get
            {
                return _advancedExportIsVisible
;
            }
            set { _advancedExportIsVisible = value; RaisePropertyChanged("AdvancedExportIsVisible"); }
        }

        public string AdvancedExportText
        {
            get { return _advancedExportText; }
            set { _advancedExportText = value; RaisePropertyChanged("AdvancedExportText"); }
        }


        public string AdvancedUIDOverrideText
        {
            get { return _advancedUIDOverrideText; }
            // This uses RaisePropertiesChanged with one name, which has the same effect as
            // RaisePropertyChanged for that name.
            set { _advancedUIDOverrideText = value; RaisePropertiesChanged("AdvancedUIDOverrideText"); }
        }

        public bool AdvancedUIDOverrideIsVisible
        {

            get
            {
                return _advancedUIDOverrideIsVisible
;
            }
            set { _advancedUIDOverrideIsVisible = value; RaisePropertiesChanged("AdvancedUIDOverrideIsVisible"); }
        }

        public bool OtherGridVisible
        {
            get { return _otherGridVisible; }
            set
            {
                _otherGridVisible = value;
                RaisePropertyChanged("OtherGridVisible");
            }
        }
        public ChangeTrackingCollection<DTMGridModelVM> OtherGridItemsSet
        {
            get { return _otherGridItemsSet; }
            set
            {
                _otherGridItemsSet = value;
                RaisePropertyChanged("OtherGridItemsSet");

                // Replacing a grid collection changes which commands can run, so the command
                // states are re-evaluated along with the property notification.
                InvalidateCommands();
            }
        }
        /// <summary>
        /// The single selection, the multi-selection list and the focused row each have their own
        /// field, so they can differ; none of these setters updates the others.
        /// </summary>
        public DTMGridModelVM SelectedOtherGridItem
        {
            get { return _selectedOtherGridItem; }
            set
            {
                _selectedOtherGridItem = value;
                RaisePropertyChanged("SelectedOtherGridItem");
            }
        }

        public ObservableCollection<object> SelectedOtherGridItems
        {
            get
            {
                // Created lazily, so the grid's multi-selection binding always receives a
                // collection, never null.
                if (_selectedOtherGridItems == null)
                {
                    _selectedOtherGridItems = new ObservableCollection<object>();
                }
                return _selectedOtherGridItems;
            }
            // Null may be assigned; the next get then replaces it with a new empty collection
            // without raising a notification for that replacement.
            set
            {
                _selectedOtherGridItems = value;
                RaisePropertyChanged("SelectedOtherGridItems");
            }
        }

        public DTMGridModelVM CurrentOtherGridItem
        {
            get { return _currentOtherGridItem; }
            set
            {
                _currentOtherGridItem = value;
                RaisePropertyChanged("CurrentOtherGridItem");
            }
        }


        /// <summary>
        /// The Fenvalix-side grid members mirror the other-side ones field for field, with the same
        /// lazily created selection list and the same command refresh when the collection is
        /// replaced.
        /// </summary>
        public bool FenvalixGridVisible
        {
            get { return _fenvalixGridVisible; }
            set
            {
                _fenvalixGridVisible = value;
                RaisePropertyChanged("FenvalixGridVisible");
            }
        }
        public ChangeTrackingCollection<DTMGridModelVM> FenvalixGridItemsSet
        {
            get { return _fenvalixGridItemsSet; }
            set
            {
                _fenvalixGridItemsSet = value;
                RaisePropertyChanged("FenvalixGridItemsSet");

                InvalidateCommands();
            }
        }
        public DTMGridModelVM SelectedFenvalixGridItem
        {
            get { return _selectedFenvalixGridItem; }
            set
            {
                _selectedFenvalixGridItem = value;
                RaisePropertyChanged("SelectedFenvalixGridItem");
            }
        }

        public ObservableCollection<object> SelectedFenvalixGridItems
        {
            get
            {
                if (_selectedFenvalixGridItems == null)
                {
                    _selectedFenvalixGridItems = new ObservableCollection<object>();
                }
                return _selectedFenvalixGridItems;
            }
            set
            {
                _selectedFenvalixGridItems = value;
                RaisePropertyChanged("SelectedFenvalixGridItems");
            }
        }

        public DTMGridModelVM CurrentFenvalixGridItem
        {
            get { return _currentFenvalixGridItem; }
            set
            {
                _currentFenvalixGridItem = value;
                RaisePropertyChanged("CurrentFenvalixGridItem");
            }
        }
        /// <summary>
        /// Stored on its own; RootRecordType's setter neither reads nor changes it, so it is not
        /// derived from the record type here.
        /// </summary>
        public bool IsPeopleRecType
        {
            get { return _isPeopleRecType; }
            set
            {
                _isPeopleRecType = value;
                RaisePropertyChanged("IsPeopleRecType");
            }
        }

        /// <summary>
        /// Each column flag raises only its own notification, so toggling one column's visibility
        /// does not refresh the other two.
        /// </summary>
        public bool ShowAltIDCol
        {
            get { return _ShowAltIDCol; }
            set { _ShowAltIDCol = value; RaisePropertyChanged("ShowAltIDCol"); }
        }

        public bool ShowUser1Col
        {
            get { return _ShowUser1Col; }
            set { _ShowUser1Col = value; RaisePropertyChanged("ShowUser1Col"); }
        }

        public bool ShowUser2Col
        {
            get { return _ShowUser2Col; }
            set { _ShowUser2Col = value; RaisePropertyChanged("ShowUser2Col"); }
        }


        /// <summary>
        /// ColumnSettings and SortSettings are backed by fields named _RtGridColSettings and
        /// _RtGridSortSettings, so the property names and field names differ.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> ColumnSettings
        {
            get { return _RtGridColSettings; }
            set { _RtGridColSettings = value; RaisePropertyChanged("ColumnSettings"); }
        }

        /// <summary>
        /// A plain List raises nothing when entries are added or removed; only assigning a whole
        /// new list notifies the view.
        /// </summary>
        public List<GridSortSettings> SortSettings
        {
            get { return _RtGridSortSettings; }
            set { _RtGridSortSettings = value; RaisePropertyChanged("SortSettings"); }
        }

        /// <summary>
        /// Set in the constructor to a new Guid and written into log lines, including each
        /// CreateNewProject set, to tell manager instances apart.
        /// </summary>
        public Guid DTM_Guid { get; set; }

        public bool ShowLinkBtn {
            // ShowLinkBtn is stored inverted in _bCompareLinked: the link button is shown only
            // while the compared pair is not linked.
            get { return !_bCompareLinked; }
            // Example: setting ShowLinkBtn to false stores true in _bCompareLinked, and the getter
            // then returns false.
            set { _bCompareLinked = !value; RaisePropertyChanged("ShowLinkBtn"); }
        }

        public ObservableCollection<RecordRule> RuleItems
        {
            get
            {
                // RuleList is indexed by the numeric value of the ESyncType enum, so its order
                // must follow the enum's declaration order. If the list is missing or too short
                // for the type, an empty, unattached collection comes back, and edits to it are
                // not kept.
                int recordTypeIndex = (int)_rootRecordType;
                // Example: with _rootRecordType cast to 2, RuleList needs at least three entries;
                // with only two, each read returns a different new empty collection.
                if (RuleList != null && RuleList.Count > recordTypeIndex)
                {
                    return RuleList[recordTypeIndex];
                }
                return new ObservableCollection<RecordRule>();
            }
        }


        /// <summary>
        /// Initialized by the constructor from the BackupPriorToImports option; changing it here
        /// only stores and notifies and does not write back to the saved options.
        /// </summary>
        public bool DoBackup
        {
            get { return _doBackup; }
            set { _doBackup = value; RaisePropertyChanged("DoBackup"); }
        }

        // separate View Model properties

        public bool IsFenvalixTransfer
        {
            // True when the other side of the transfer is itself a Fenvalix database rather than an
            // external file format.
            get { return _otherType == EFileInterfaceType.Fenvalix; }
        }

        public ESyncType RootRecordType
        {
            get { return _rootRecordType; }
            set
            {
                // Pending external-link changes for the current record type are saved before the
                // type changes, because ResetGridData below reloads both grids and would otherwise
                // drop them.
                if (CanSaveExtLinksCommand())
                {
                    // The activity is recorded before the save runs, using only the file name of
                    // OtherFilename, so a path ending in family.ged is logged as family.ged.
                    _DataService.AddActivity(EActivityAction.Modified, Path.GetFileName(OtherFilename), OtherFileType);
                    ExecuteSaveExtLinksCommand();
                }
                // The backing field is assigned only after the save, so the save still runs
                // against the previous record type.
                _rootRecordType = value;
                LogUtil.Log(string.Format(
                    "DataTransferMgr: RootRecordType = {0}", _rootRecordType.ToString()),
                    ELogPriority.Information);
                // Command state is refreshed once the field holds the new type, so Can predicates
                // evaluate against it, while the grids themselves are reloaded only later by
                // ResetGridData.
                InvalidateCommands();
                RaisePropertyChanged("RootRecordType");
                // RuleItems is indexed by the record type, so it must be re-raised whenever the
                // type changes.
                RaisePropertyChanged("RuleItems");
                // IsInclReposVisible and IsInclSrcVisible are re-raised so bindings read them
                // again for the new record type.
                RaisePropertyChanged("IsInclReposVisible");
                RaisePropertyChanged("IsInclSrcVisible");
                // The view listens for this exact message text to expand the inclusion items, so
                // the string must match the receiver.
                Messenger.Default.Send<string>("EXPAND DTM INCLUSION ITEMS");
                // The wait cursor covers the synchronous grid reload. Because it is cleared
                // without try/finally, an exception in ResetGridData leaves the wait cursor in
                // place.
                System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait;
                ResetGridData();
                System.Windows.Input.Mouse.OverrideCursor = null;
            }
        }

        public ObservableCollection<Conflict> Conflicts
        {
            get { return _conflicts; }
            set
            {
                _conflicts = value;
                RaisePropertyChanged("Conflicts");
            }
        }


        /// <summary>
        /// The conflict panel texts below only store and notify; no text is derived or combined
        /// inside these setters.
        /// </summary>
        public string TopLabelText
        {
            get { return _topLabelText; }
            set
            {
                _topLabelText = value;
                RaisePropertyChanged("TopLabelText");
            }
        }

        public string SrcHeaderText
        {
            get { return _srcHeaderText; }
            set
            {
                _srcHeaderText = value;
                RaisePropertyChanged("SrcHeaderText");
            }
        }

        public string TargetHeaderText
        {
            get { return _targetHeaderText; }
            set
            {
                _targetHeaderText = value;
                RaisePropertyChanged("TargetHeaderText");
            }
        }

        public string ActionLineText
        {
            get { return _actionLineText; }
            set
            {
                _actionLineText = value;
                RaisePropertyChanged("ActionLineText");
            }
        }

        public string Button1Text
        {
            get { return _button1Text; }
            set
            {
                _button1Text = value;
                RaisePropertyChanged("Button1Text");
            }
        }

        public string Button2Text
        {
            get { return _button2Text; }
            set
            {
                _button2Text = value;
                RaisePropertyChanged("Button2Text");
            }
        }

        public string Button1ToolTip
        {
            get { return _button1ToolTip; }
            set
            {
                _button1ToolTip = value;
                RaisePropertyChanged("Button1ToolTip");
            }
        }

        public string Button2ToolTip
        {
            get { return _button2ToolTip; }
            set
            {
                _button2ToolTip = value;
                RaisePropertyChanged("Button2ToolTip");
            }
        }

        /// <summary>
        /// Stored flag only; this setter does not change ConflictAction when the date-based option
        /// is turned off.
        /// </summary>
        public bool AllowDateBasedOption
        {
            get { return _allowDateBasedOption; }
            set
            {
                _allowDateBasedOption = value;
                RaisePropertyChanged("AllowDateBasedOption");
            }
        }

        public string Action1Text
        {
            get { return _action1Text; }
            set
            {
                _action1Text = value;
                RaisePropertyChanged("Action1Text");
            }
        }

        public string Action2Text
        {
            get { return _action2Text; }
            set
            {
                _action2Text = value;
                RaisePropertyChanged("Action2Text");
            }
        }

        /// <summary>
        /// Holds the chosen conflict resolution; the setter does not check it against
        /// AllowDateBasedOption.
        /// </summary>
        public EConflictAction ConflictAction
        {
            get { return _conflictAction; }
            set
            {
                _conflictAction = value;
                RaisePropertyChanged("ConflictAction");
            }
        }


        /// <summary>
        /// The detail panes come in three sets of the same shape, unprefixed, L and R, each with a
        /// records list, a links list, a show-links flag, a header text and a links label.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> DetailRecordsList
        {
            get { return _DetailRecordsList; }
            set
            {
                _DetailRecordsList = value;
                RaisePropertyChanged("DetailRecordsList");
            }
        }
        /// <summary>
        /// The backing field is spelled _DetailLInksList, and the L and R variants use the same
        /// spelling.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> DetailLinksList
        {
            get { return _DetailLInksList; }
            set
            {
                _DetailLInksList = value;
                RaisePropertyChanged("DetailLinksList");
            }
        }

        public bool ShowDetailLinks
        {
            get { return _ShowDetailLinks; }
            set
            {
                _ShowDetailLinks = value;
                RaisePropertyChanged("ShowDetailLinks");
            }
        }

        public string RecordHeaderText
        {
            get { return _RecordHeaderText; }
            set
            {
                _RecordHeaderText = value;
                RaisePropertyChanged("RecordHeaderText");
            }
        }


        public string LinksLabelText {

            get { return _LinksLabelText; }
            set
            {
                _LinksLabelText = value;
                RaisePropertiesChanged("LinksLabelText");
            }
        }

        /// <summary>
        /// The L-prefixed set parallels the R-prefixed set, each with its own records, links, flag,
        /// header and label fields, so the two panes can be filled independently.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> LDetailRecordsList
        {
            get { return _LDetailRecordsList; }
            set
            {
                _LDetailRecordsList = value;
                RaisePropertyChanged("LDetailRecordsList");
            }
        }
        public ObservableCollection<DetailSummaryModel> LDetailLinksList
        {
            get { return _LDetailLInksList; }
            set
            {
                _LDetailLInksList = value;
                RaisePropertyChanged("LDetailLinksList");
            }
        }

        public bool LShowDetailLinks
        {
            get { return _LShowDetailLinks; }
            set
            {
                _LShowDetailLinks = value;
                RaisePropertyChanged("LShowDetailLinks");
            }
        }

        public string LRecordHeaderText
        {
            get { return _LRecordHeaderText; }
            set
            {
                _LRecordHeaderText = value;
                RaisePropertyChanged("LRecordHeaderText");
            }
        }

        public string LLinksLabelText
        {

            get { return _LLinksLabelText; }
            set
            {
                _LLinksLabelText = value;
                RaisePropertiesChanged("LLinksLabelText");
            }
        }
        public ObservableCollection<DetailSummaryModel> RDetailRecordsList
        {
            get { return _RDetailRecordsList; }
            set
            {
                _RDetailRecordsList = value;
                RaisePropertyChanged("RDetailRecordsList");
            }
        }
        public ObservableCollection<DetailSummaryModel> RDetailLinksList
        {
            get { return _RDetailLInksList; }
            set
            {
                _RDetailLInksList = value;
                RaisePropertyChanged("RDetailLinksList");
            }
        }

        public bool RShowDetailLinks
        {
            get { return _RShowDetailLinks; }
            set
            {
                _RShowDetailLinks = value;
                RaisePropertyChanged("RShowDetailLinks");
            }
        }

        public string RRecordHeaderText
        {
            get { return _RRecordHeaderText; }
            set
            {
                _RRecordHeaderText = value;
                RaisePropertyChanged("RRecordHeaderText");
            }
        }

        public string RLinksLabelText
        {

            get { return _RLinksLabelText; }
            set
            {
                _RLinksLabelText = value;
                RaisePropertiesChanged("RLinksLabelText");
            }
        }


        // research bench properties

        public List<IndexedNameListItem> ProjectList
        {
            // These wizard properties store nothing themselves. They read and write
            // _ResearchImportParams directly, so that object must exist before any binding reads
            // them.
            get { return _ResearchImportParams.ProjectList; }
            // Replacing the list does not clear or check SelectedProject, so a project from the
            // previous list can stay selected.
            set
            {
                _ResearchImportParams.ProjectList = value;
                RaisePropertyChanged("ProjectList");
            }
        }
        public IndexedNameListItem SelectedProject
        {
            get
            {
                return _SelectedProject;
            }
            set
            {
                // Project fields are reloaded from the database only when an existing project is
                // chosen. With CreateNewProject on, the user's typed new-project fields are left
                // alone.
                if (value != null && _SelectedProject != value && !CreateNewProject)
                {
                    // ResetProjectFields runs before _SelectedProject is assigned, so during that
                    // call SelectedProject still returns the previous project.
                    ResetProjectFields(value.ID);
                }
                _SelectedProject = value;

                if (_SelectedProject != null)
                {
                    // A null selection leaves the previous ProjectID in the parameters.
                    // CreateNewProject resets it to -1 before clearing the selection.
                    _ResearchImportParams.ProjectID = _SelectedProject.ID;
                }
                // EnableNext and EnableFinish are computed getters that test SelectedProject, so
                // they are raised here so the buttons re-evaluate.
                RaisePropertyChanged("EnableNext");
                RaisePropertyChanged("EnableFinish");

                RaisePropertyChanged("SelectedProject");
            }
        }

        public bool CreateNewProject
        {
            get
            {
                return _ResearchImportParams.CreateNewProject;
            }
            set
            {
                // The log line is written on every set, including sets that leave the value
                // unchanged.
                LogUtil.Log(string.Format(
                    "DTM.CreateNewProject   val = {0},   DTM: {1}",
                    value.ToString(),
                    DTM_Guid.ToString()),
                    ELogPriority.Information);
                // Toggling keeps two sets of field values. On leaving new-project mode, the typed
                // fields are stashed in the _saved* fields. On returning, they are restored, so
                // switching to an existing project and back does not lose the draft.
                if (_ResearchImportParams.CreateNewProject != value)
                {
                    // The stash must happen before the flag flips. Once the flag is false, the
                    // fields are overwritten by ResetProjectFields.
                    if (_ResearchImportParams.CreateNewProject)
                    {
                        _savedProjectTitle = ProjectTitle;
                        _savedProjectPurpose = ProjectPurpose;
                        _savedProjectDesc = ProjectDescription;
                        _savedProjectComment = ProjectComment;
                    }
                    _ResearchImportParams.CreateNewProject = value;
                    if (value)
                    {
                        // On the first entry into new-project mode the _saved* fields have never
                        // been filled, so the four project fields are restored as null.
                        ProjectTitle = _savedProjectTitle;
                        ProjectPurpose = _savedProjectPurpose;
                        ProjectDescription = _savedProjectDesc;
                        ProjectComment = _savedProjectComment;
                        // -1 marks "no existing project" for the import parameters while a new
                        // project is being created.
                        _ResearchImportParams.ProjectID = -1;

                        // Clearing the selection runs while CreateNewProject is already true, so
                        // the SelectedProject setter skips ResetProjectFields and the restored
                        // draft fields survive.
                        SelectedProject = null;
                        // These raises repeat ones the SelectedProject setter already sent during
                        // the null assignment just above.
                        RaisePropertyChanged("EnableNext");
                        RaisePropertyChanged("EnableFinish");
                        RaisePropertyChanged("SelectedProject");
                    }
                    else
                    {
                        // When switching back to existing-project mode with nothing selected, the
                        // first project in the list is chosen. With an empty or null list, nothing
                        // is selected and the fields keep the stashed values.
                        if (SelectedProject == null && ProjectList != null && ProjectList.Count > 0)
                        {
                            SelectedProject = ProjectList[0];
                        }
                        if (SelectedProject != null)
                        {
                            // This call is needed even after the assignment above. The setter
                            // skips ResetProjectFields when the same project is already selected,
                            // yet the fields still hold the new-project draft.
                            ResetProjectFields(SelectedProject.ID);
                        }
                    }
                }

                // Raised even when the value did not change, because this line sits outside the
                // change check.
                RaisePropertyChanged("CreateNewProject");
            }
        }

        public ObservableCollection<IndexedNameListItem> SourceList
        {
            get { return _ResearchImportParams.SourceList; }
            set
            {
                _ResearchImportParams.SourceList = value;
                RaisePropertyChanged("SourceList");
            }
        }

        public List<object> SelectedSources
        {
            get
            {
                // An empty selection is reported as null, just like no selection, so bindings see
                // a single "nothing selected" state. The setter turns null back into an empty
                // list, so the stored list is never null after a set.
                if (_ResearchImportParams.SelectedSources != null &&
                   _ResearchImportParams.SelectedSources.Count == 0)
                {
                    return null;
                }
                if (_ResearchImportParams.SelectedSources != null)
                    return _ResearchImportParams.SelectedSources;
                return null;
            }
            set
            {
                if (value == null)
                {
                    _ResearchImportParams.SelectedSources = new List<object>();
                }
                else
                {
                    _ResearchImportParams.SelectedSources = value;
                }
                RaisePropertyChanged("SelectedSources");
            }
        }

        public ResearchImportPageModel SelectedWizardPage
        {
            get { return _selectedWizardPage; }
            set
            {
                _selectedWizardPage = value;
                // Page number 4 is the final wizard page. Its summary counts are recomputed each
                // time it is entered, so they reflect changes made on earlier pages.
                if (_selectedWizardPage != null && _selectedWizardPage.PageNo == 4)
                {
                    // Runs after the field is stored, so the count recalculation sees page 4 as
                    // the current page.
                    ResetFinalCountText();
                }
                // EnableBack and EnableNext depend on the current page, so they are re-raised on
                // every page change.
                RaisePropertiesChanged("EnableBack");
                RaisePropertyChanged("EnableNext");
                RaisePropertyChanged("SelectedWizardPage");
            }

        }

        public int SelectedPage
        {
            get { return _selectedPage; }
            // The setter raises no change notification, so bound controls are not told when this
            // value changes.
            set { _selectedPage = value; }
        }

        /// <summary>
        /// CreateNewProject stashes and restores these four project fields through the _saved*
        /// fields when switching between new and existing projects.
        /// </summary>
        public string ProjectTitle
        {

            get { return _ResearchImportParams.ProjectTitle; }
            set
            {
                _ResearchImportParams.ProjectTitle = value;
                RaisePropertyChanged("ProjectTitle");
            }
        }
        public string ProjectPurpose
        {
            get { return _ResearchImportParams.ProjectPurpose; }
            set
            {
                _ResearchImportParams.ProjectPurpose = value;
                RaisePropertyChanged("ProjectPurpose");
            }
        }
        public string ProjectDescription
        {
            get { return _ResearchImportParams.ProjectDescription; }
            set
            {
                _ResearchImportParams.ProjectDescription = value;
                RaisePropertyChanged("ProjectDescription");
            }
        }
        public string ProjectComment
        {
            get { return _ResearchImportParams.ProjectComment; }
            set
            {
                _ResearchImportParams.ProjectComment = value;
                RaisePropertyChanged("ProjectComment");
            }
        }
        /// <summary>
        /// The objective fields are not part of that stash, so their values carry over unchanged
        /// when switching between a new and an existing project.
        /// </summary>
        public string ObjectiveTitle
        {
            get { return _ResearchImportParams.ObjectiveTitle; }
            set
            {
                _ResearchImportParams.ObjectiveTitle = value;
                RaisePropertyChanged("ObjectiveTitle");
            }
        }
        public string ObjectiveObjective
        {
            get { return _ResearchImportParams.ObjectiveObjective; }
            set
            {
                _ResearchImportParams.ObjectiveObjective = value;
                RaisePropertyChanged("ObjectiveObjective");
            }
        }
        public string ObjectiveComment
        {
            get { return _ResearchImportParams.ObjectiveComment; }
            set
            {
                _ResearchImportParams.ObjectiveComment = value;
                RaisePropertyChanged("ObjectiveComment");
            }
        }

        public bool OnlyCreateObjectivesUndocumentedSource
        {
            get
            {
                return _ResearchImportParams.OnlyCreateObjectivesUndocumentedSource;
            }
            set
            {
                // Records whether the undocumented-source rule actually changed, so that later
                // code can tell whether the source list needs rebuilding. Setting the same value
                // clears the flag.
                _SourceListRuleChanged = _ResearchImportParams.OnlyCreateObjectivesUndocumentedSource != value;
                // The flag is computed before the store; example: going from false to true sets
                // _SourceListRuleChanged to true, and a second set to true makes it false again.
                _ResearchImportParams.OnlyCreateObjectivesUndocumentedSource = value;
                RaisePropertyChanged("OnlyCreateObjectivesUndocumentedSource");
            }
        }

        public bool UseExistingObjectives
        {
            get
            {
                return _ResearchImportParams.UseExistingObjectives;
            }
            set
            {
                _ResearchImportParams.UseExistingObjectives = value;
                RaisePropertyChanged("UseExistingObjectives");
            }
        }
        /// <summary>
        /// Like TaskDescription and TaskComment in the other part, the task title lives in
        /// _ResearchImportParams rather than in a field of this class.
        /// </summary>
        public string TaskTitle
        {
            get { return _ResearchImportParams.TaskTitle; }
            set
            {
                _ResearchImportParams.TaskTitle = value;
                RaisePropertyChanged("TaskTitle");
            }
        }

        #region private members

        /// <summary>
        /// Null until InitExternalDataService first runs; each call to that method replaces it with
        /// a new instance.
        /// </summary>
        private IExtDataService _ExtDataService;

        //record rules
        private List<ObservableCollection<RecordRule>> RuleList;

        //private vars for proptery backing vars
        private EFileInterfaceType _otherType;
        private string _otherFilename;
        private string _fenvalixFilename;
        private string _actionText;
        private bool _actionIsVisible;
        private bool _progBarIsVisible;
        private double _progBarValue;
        private bool _filterBtnIsVisible;
        private bool _advancedImportIsVisible;
        private string _advancedImportText;
        private bool _advancedExportIsVisible;
        private string _advancedExportText;
        /// <summary>
        /// The _saved* fields hold the new-project draft while an existing project is shown, and
        /// they start out null.
        /// </summary>
        private string _savedProjectTitle;
        private string _savedProjectPurpose;
        private string _savedProjectDesc;
        private string _savedProjectComment;
        private string _advancedUIDOverrideText;
        private bool _advancedUIDOverrideIsVisible;
        private bool _otherGridVisible;
        private ChangeTrackingCollection<DTMGridModelVM> _otherGridItemsSet;
        private DTMGridModelVM _selectedOtherGridItem;
        private ObservableCollection<object> _selectedOtherGridItems;
        private DTMGridModelVM _currentOtherGridItem;
        string _CustomIDColumns;
        string _DefaultIDColumns;
        private bool _overwriteConflicts;

        private bool _fenvalixGridVisible;
        private ChangeTrackingCollection<DTMGridModelVM> _fenvalixGridItemsSet;
        private DTMGridModelVM _selectedFenvalixGridItem;
        private ObservableCollection<object> _selectedFenvalixGridItems;
        private DTMGridModelVM _currentFenvalixGridItem;

        private DTMGridModelVM _fenvalixCompareSelection;
        private DTMGridModelVM _otherCompareSelection;

        private bool _isPeopleRecType;

        private TransferRules _rules;
        private string _FilePath;
        private string _BUFolderPath;
        private string _TempBUFilePath;
        private bool _abortTransfer;
        private bool _SourceListRuleChanged;
        private bool TransferInProgress;
        private bool bSyncLinksChecked;
        /// <summary>
        /// Backing for ShowLinkBtn with inverted meaning: true here means the pair is linked and
        /// the link button is hidden.
        /// </summary>
        private bool _bCompareLinked;
        private bool _GEDCOMAccumulateMode;
        private ObservableCollection<ResearchImportPageModel> _Pages;
        private ResearchImportPageModel rspm1;
        private ResearchImportPageModel rspm2;
        private ResearchImportPageModel rspm3;
        private ResearchImportPageModel rspm4;
        private bool _DirtyExtData;
        /// <summary>
        /// A nullable bool, so besides true and false it can hold null as a third state.
        /// </summary>
        private bool? _SelectAllItemsFlag;
        /// <summary>
        /// Read by GEDCOMAccumulateMode's setter to decide whether the append choice is persisted
        /// and which export label is used.
        /// </summary>
        private bool _appendboxIsVisible;
        // shown columns selected by user
        private bool _ShowAltIDCol;
        private bool _ShowUser1Col;
        private bool _ShowUser2Col;
        private ObservableCollection<MainGridColumnSettings> _RtGridColSettings;
        private List<GridSortSettings> _RtGridSortSettings;
        private bool _doBackup;
        /// <summary>
        /// Holds the ESyncType value 0 until RootRecordType is set, which makes RuleItems read
        /// RuleList entry 0.
        /// </summary>
        private ESyncType _rootRecordType;
        private ObservableCollection<Conflict> _conflicts;
        private string _topLabelText;
        private string _srcHeaderText;
        private string _targetHeaderText;
        private string _actionLineText;
        private string _button1Text;
        private string _button2Text;
        private string _button1ToolTip;
        private string _button2ToolTip;
        private bool _allowDateBasedOption;
        private string _action1Text;
        private string _action2Text;
        private EConflictAction _conflictAction;
        private ObservableCollection<DetailSummaryModel> _DetailRecordsList;
        private ObservableCollection<DetailSummaryModel> _DetailLInksList;
        private bool _ShowDetailLinks;
        private string _RecordHeaderText;
        private ObservableCollection<DetailSummaryModel> _LDetailRecordsList;
        private ObservableCollection<DetailSummaryModel> _LDetailLInksList;
        private bool _LShowDetailLinks;
        private string _LRecordHeaderText;
        private ObservableCollection<DetailSummaryModel> _RDetailRecordsList;
        private ObservableCollection<DetailSummaryModel> _RDetailLInksList;
        private bool _RShowDetailLinks;
        private string _RRecordHeaderText;
        // research bench properties

        private ResearchImportParameters _ResearchImportParams;
        /// <summary>
        /// Kept apart from _ResearchImportParams.ProjectID, which keeps the last non-null project's
        /// ID, or -1 once new-project mode is entered.
        /// </summary>
        private IndexedNameListItem _SelectedProject;
        private ResearchImportPageModel _selectedWizardPage;
        private int _selectedPage;

        private string _SelectedCountText;
        private string _LinkedCountText;
        private string _ProjectText;
        private string _ObjectiveCountText;
        private string _SubjectText;
        private string _WarningText1;
        private string _WarningText6;
        /// <summary>
        /// IsBusy and BusyIndicatorHeader only store and notify; their setters do not disable any
        /// command themselves.
        /// </summary>
        private bool _IsBusy;
        private string _busyIndicatorHeader;
        #endregion private members
    }
}
