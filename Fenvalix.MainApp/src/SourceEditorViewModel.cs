/*
 * Backs the source-record editor screen. It exposes the data service's current source as bindable
 * properties, builds delegate commands for saving, cancelling, reporting, exporting, repository
 * editing and information-record actions, and reacts to messenger broadcasts from other view
 * models. A typical sequence is: the constructor, then OpenSource or NewSourceFromCopy, then
 * FinishDataSetup once the grid view exists, then a closing message, then Cleanup. The shared
 * _CommandInProgress flag keeps the long-running commands from overlapping and feeds their
 * can-execute checks. The grid's column layout travels as a serialized CustomColumns string that
 * is merged with defaults, read back from the live grid and saved per source template.
 */
#region Using Directives
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using System.Windows;
using System.Windows.Threading;
using System.Windows.Data;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

using Fenvalix.DataAccess;
using DevExpress.Xpf.Grid;
#endregion

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Provides view model services for the source editor screen.
    /// </summary>
    public class SourceEditorViewModel : FenvalixPanelViewModel, IURLLaunching, IInfoGridViewModel
    {
        #region Private Fields

        /// <summary>
        /// Injected collaborators. Every read of source data goes through _DataService, whose
        /// current source is the one record this editor works on; nothing here keeps its own copy
        /// of that record.
        /// </summary>
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IMediaService _MediaService;

        /// <summary>
        /// Starts as Internal. Initialize then sets it from the startup option, and the
        /// CurrentMediaViewerUseMode setter also writes it into the user settings so the AsLast
        /// startup mode can restore it.
        /// </summary>
        private EMediaViewerUseModes _CurrentViewerUseMode = EMediaViewerUseModes.Internal;
        /// <summary>
        /// Shadow copies of the two combo-box selections. The getters refresh them from the current
        /// source; the setters compare incoming values against them to spot real changes and
        /// restore them when a change is refused.
        /// </summary>
        private long? _selectedRepositoryID = null;
        private long? _selectedSrcTemplateCode = null;
        private bool _ShowDocumentButtons = true;
        /// <summary>
        /// Set to true after the repository editor dialog replaces RepositoryList. The next null
        /// pushed into SelectedRepositoryID is then reverted once instead of clearing the source's
        /// repository, and the flag is reset.
        /// </summary>
        private bool editActionCompleted = false;
        /// <summary>
        /// True only while DataLoadedMonitor replaces the combo lists. During that window the
        /// selection setters ignore pushed values and re-read the stored ones.
        /// </summary>
        private bool isInitializing = false;
        /// <summary>
        /// Per-instance identifier used only to tell editor instances apart in log lines.
        /// </summary>
        private Guid _SrcEditVMGuid;
        /// <summary>
        /// The ID passed to OpenSource, or -1 when none was given. ExecuteSaveSource reports the
        /// record as new when this is zero or less.
        /// </summary>
        private long _OriginalID;
        /// <summary>
        /// Re-entrancy guard for the long commands. Each Execute method checks it, sets it, and
        /// clears it on the way out; several Can methods return false while it is set.
        /// </summary>
        private bool _CommandInProgress = false;
        /// <summary>
        /// Once RefreshDisplay has merged the default and custom columns, this stays true so later
        /// refreshes reuse CustomColumns as is. OpenSource resets it for a new record.
        /// </summary>
        private bool UpdatedCols = false;
        private bool _maintainScrollbarPosition = false;
        /// <summary>
        /// Becomes true in Initialize and OpenSource and false on "SOURCE CLOSING". It gates the
        /// list reload in MsgMonitor and the command refresh for research updates.
        /// </summary>
        private bool _EditorActive = false;
        /// <summary>
        /// Set when the documents list is reloaded by message. RefreshChildList then raises the
        /// list change each time it is called.
        /// </summary>
        private bool _RefreshChildListNeeded = false;
        private ObservableCollection<MainGridColumnSettings> _ColSettings;
        private ChangeTrackingCollection<SourceInfoRecListModelVM> _InfoRecList;
        private SourceInfoRecListModelVM _SelectedInfoRecord;
        /// <summary>
        /// Mirrors MediaActivityInProgressMessage. While it is true, save, cancel and new-item are
        /// disabled.
        /// </summary>
        private bool _MediaActivityInProgress = false;
        /// <summary>
        /// Read only by FilterRecords; when false, the grid row filter leaves every row untouched.
        /// </summary>
        protected bool _FilterActive = false;
        /// <summary>
        /// The full navigation tree is loaded once by GetNavData and cached. ViewNavigation holds
        /// the visible children of the subgroup selected by NavClass.
        /// </summary>
        protected NavTreeModel _FullNavTree;
        protected ObservableCollection<NavTreeModel> _ViewNavigation;



        /// <summary>
        /// Splitter sizes, restored from the settings strings in the constructor and written back
        /// by SaveHgtSettings.
        /// </summary>
        private GridLength _SrcEditViewHgt;
        private GridLength _SrcTabCtrlWidth;
        #endregion

        #region Public Properties
        /// <summary>
        /// Cast to int by GetNavData to index the navigation tree's subgroups. The constructor sets
        /// it to ViewNavigation.
        /// </summary>
        public ENavigation_Class NavClass {
            get; set;
        }

        public DelegateCommand SaveSourceCommand { get; set; }
        public DelegateCommand<bool> CancelSourceEditCommand { get; set; }
        public DelegateCommand<int> ExportRecordCommand { get; set; }
        public DelegateCommand RunReportCommand { get; set; }

        public DelegateCommand NewRepositoryCommand { get; set; }
        public DelegateCommand EditRepositoryCommand { get; set; }
        public DelegateCommand LaunchReposURLCommand { get; set; }
        public DelegateCommand LaunchQuickURLCommand { get; set; }

        public DelegateCommand ChooseColumnsCommand { get; set; }
        public DelegateCommand BestFitColumnsCommand { get; set; }
        public ICommand<RowFilterArgs> CustomRowFilterCommand
        {
            get { return GetValue<ICommand<RowFilterArgs>>(); }
            set { SetValue(value); }
        }
        public DelegateCommand NewItemCommand { get; set; }
        public DelegateCommand EditItemCommand { get; set; }
        public DelegateCommand DeleteItemCommand { get; set; }
        public DelegateCommand UnlinkInfoRecCommand { get; set; }
        public DelegateCommand LinkInfoRecCommand { get; set; }
        public IEnumerable<IndexedNameListItem> SourceTemplatesList { get; set; }
        public ObservableCollection<IndexedNameListItem> RepositoryList { get; set; }

        public List<string> URLAutoFillList { get; set; }

        /// <summary>
        /// Returns 0 both when there is no current source and when its template code is null.
        /// </summary>
        public long CurrentSourceTemplateCode
        {
            get
            {
                if (SourceData != null)
                    return (SourceData.SOURCETEMPLATECODE.GetValueOrDefault());
                else
                    return 0;
            }
        }

        public string CurrentTemplateTitle 
        {
            // Asks the data service for the current template and yields an empty string when there
            // is none.
            get
            {
               if(_DataService.GetCurrentTemplate() != null)   
                     return _DataService.GetCurrentTemplate().TITLE;
                else
                    return "";
            }
        }


        public string SourceCapture
        {
            // Pass-through to the current source's BULKCAPTURE. With no source it reads as an
            // empty string, and writes are dropped.
            get
            {
                if (SourceData != null)
                    return (SourceData.BULKCAPTURE);
                else
                    return "";
            }
            set
            {
                // The change notification is raised even when no source exists, so bound controls
                // re-read the empty value.
                if (SourceData != null)
                    SourceData.BULKCAPTURE = value;
                RaisePropertyChanged("SourceCapture");
            }
        }

        public string DetailOverride
        {
            // Pass-through to DETAILOVERRIDE, with the same empty-string and dropped-write
            // behaviour when no source is loaded.
            get
            {
                if (SourceData != null)
                    return (SourceData.DETAILOVERRIDE);
                else
                    return "";
            }
            set
            {
                if (SourceData != null)
                    SourceData.DETAILOVERRIDE = value;
                RaisePropertiesChanged("DetailOverride");
            }
        }
        public string SourceURL
        {
            get
            {
                // A null QUICKURL is returned as an empty string, so both the binding and
                // CanLaunchQuickURL see "".
                if (SourceData != null)
                    return SourceData.QUICKURL ?? string.Empty;
                else
                    return string.Empty;
            }
            set
            {
                if (SourceData != null)
                    SourceData.QUICKURL = value;
                RaisePropertyChanged("SourceURL");
                // Re-evaluates command availability on every edit, so the launch-URL button turns
                // on and off as the user types.
                UpdateCommands();
            }
        }

        public string SourceRemarks
        {
            // Pass-through to REMARKS, with the same no-source behaviour as the other text
            // properties.
            get
            {
                if (SourceData != null)
                    return (SourceData.REMARKS);
                else
                    return "";
            }
            set
            {
                if (SourceData != null)
                    SourceData.REMARKS = value;
                RaisePropertyChanged("SourceRemarks");
            }
        }

        public long? CurrentSourceId
        {
            // Null when no source is loaded. ExecuteSourceReport uses this to decide whether there
            // is anything to report on.
            get
            {
                if (SourceData != null)
                    return (SourceData.SOURCEID);
                else
                    return null;
            }
        }

        public EMediaViewerUseModes CurrentMediaViewerUseMode
        {
            get
            {
                return _CurrentViewerUseMode ;
            }
            set
            {
                // Besides the field, the setter stores the mode as an int in the user settings;
                // Initialize reads that int back for the AsLast startup option.
                _CurrentViewerUseMode = value;
                Properties.Settings.Default.ViewerUseMode = (int)value;
            }
        }

        public bool IsCaseSensitiveAutoFill
        {
            get
            {
                // Read from the options on every call rather than cached, so option changes take
                // effect at the next read.
                return (_ConfigService.GetOptions().IsCaseSensitiveAutoFill);
            }
        }

        public SOURCEVM SourceData
        {
            // Not cached: every access calls GetCurrentSource. After OpenSource or
            // ClearCurrentSource the value changes under the bindings, which is why those paths
            // raise property changes by name.
            get
            {
                return (_DataService.GetCurrentSource());
            }
        }
        /// <summary>
        /// Set by the two splitter-size setters and cleared by SaveHgtSettings.
        /// </summary>
        public bool DirtyHgtSettings { get; set; }

        /// <summary>
        /// Set from outside this class. SetupMediaViewer does nothing while it is below 0.5.
        /// </summary>
        public double FullContentHgt { get; set; }

        public GridLength SrcEditViewHgt
        {
            get
            {
                return _SrcEditViewHgt;
            }
            set
            {
                // Any layout change marks the size settings as dirty; the value is persisted later
                // by SaveHgtSettings.
                _SrcEditViewHgt = value;
                DirtyHgtSettings = true;
                this.RaisePropertyChanged("SrcEditViewHgt");
            }
        }

        public GridLength SrcTabCtrlWidth
        {
            get
            {
                return _SrcTabCtrlWidth;
            }
            set
            {
                // Works like SrcEditViewHgt: it stores the value, marks the settings dirty and
                // notifies.
                _SrcTabCtrlWidth = value;
                DirtyHgtSettings = true;
                this.RaisePropertyChanged("SrcTabCtrlWidth");
            }
        }

        public long? SelectedSrcTemplateCode
        {
            get
            {
                // Each read re-syncs the shadow field with the source, so a later setter call
                // compares against the stored template code.
                if (_DataService.GetCurrentSource() != null)
                {
                    _selectedSrcTemplateCode = _DataService.GetCurrentSource().SOURCETEMPLATECODE;
                    return _selectedSrcTemplateCode;
                }
                else
                    return null;
            }
            set
            {
                // Kept so a refused change can be put back, for example from 5 to the original 3.
                long? origValue = _selectedSrcTemplateCode;
                if (value == _selectedSrcTemplateCode)
                    return;

 
                _selectedSrcTemplateCode = value;

                // While lists are loading, the value the combo pushes is ignored. At Input
                // priority, after the current binding update finishes, the field is reset to the
                // source's stored code and re-announced.
                if (isInitializing)
                {
                    System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _selectedSrcTemplateCode = _DataService.GetCurrentSource().SOURCETEMPLATECODE;
                        RaisePropertyChanged("SelectedSrcTemplateCode");
                    }, DispatcherPriority.Input);
                    return;
                }

                // Only an approved change is written into the source before its content is
                // rebuilt. ProcessSourceTypeSelectChange relies on SOURCETEMPLATECODE already
                // holding the new value.
                if (AllowSourceTypeSelectChange())
                {
                    _DataService.GetCurrentSource().SOURCETEMPLATECODE = _selectedSrcTemplateCode;

                    ProcessSourceTypeSelectChange();
                }
                else
                {
                    // On refusal, the old value is restored through the dispatcher at Input
                    // priority. This lets the combo box finish its own update before it is told to
                    // show the original again.
                    System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _selectedSrcTemplateCode = origValue;
                        RaisePropertyChanged("SelectedSrcTemplateCode");
                    }, DispatcherPriority.Input);
                }

                // Raised on every path that gets this far, including a refusal. The combo briefly
                // shows the new value until the deferred revert runs.
                RaisePropertyChanged("SelectedSrcTemplateCode");
            }
        }

        public long? SelectedRepositoryID
        {
            get
            {
                // Refreshes the shadow field from REPOSITORYID on each read, just like the
                // template selector.
                if (_DataService.GetCurrentSource() != null)
                {
                    _selectedRepositoryID = _DataService.GetCurrentSource().REPOSITORYID;
                    return _selectedRepositoryID;
                }
                else
                    return null;
            }

            set
            {

                long? origValue = _selectedRepositoryID;
                if (value == _selectedRepositoryID)
                    return;

                _selectedRepositoryID = value;

                // After the repository editor has replaced RepositoryList, a null arriving here is
                // treated as a side effect of the list swap. The old ID is restored
                // asynchronously, and the flag is consumed so only one null is absorbed.
                if (_selectedRepositoryID == null && editActionCompleted)
                {
                    editActionCompleted = false;
                    System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _selectedRepositoryID = origValue;
                        RaisePropertyChanged("SelectedRepositoryID");
                    }, DispatcherPriority.Input);
                    return;
                }

                // During DataLoadedMonitor the pushed value is ignored, and the stored repository
                // is re-read once the dispatcher reaches Input priority.
                if (isInitializing)
                {
                    System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _selectedRepositoryID = _DataService.GetCurrentSource().REPOSITORYID;
                        RaisePropertyChanged("SelectedRepositoryID");
                    }, DispatcherPriority.Input);
                    return;
                }

                // If approved, the new ID is written and the repository view model is reloaded to
                // match. Otherwise the previous ID is restored asynchronously, as with the
                // template code.
                if (AllowRepositorySelectionChange())
                {
                    _DataService.GetCurrentSource().REPOSITORYID = _selectedRepositoryID;

                    ProcessRepositorySelectionChange();
                }
                else
                {
                    System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        _selectedRepositoryID = origValue;
                        RaisePropertyChanged("SelectedRepositoryID");
                    }, DispatcherPriority.Input);
                }

                RaisePropertyChanged("SelectedRepositoryID");

                // The edit-repository and launch-repository-URL commands depend on REPOSITORYID
                // and Repository, so their state is re-queried after every change.
                UpdateCommands();
            }
        }

        /// <summary>
        /// False when a document is already current or when the bottom tab is not the
        /// information-record tab; see TabControlChanged and DataLoadedMonitor.
        /// </summary>
        public bool ShowDocumentButtons
        {
            get
            {
                return _ShowDocumentButtons;
            }
            set
            {
                _ShowDocumentButtons = value;
                RaisePropertyChanged("ShowDocumentButtons");
            }
        }

        public string SampleSourceTypeText
        {
            get
            {
                return "Select Source Type";
            }
        }

        public string SampleReposText
        {
            get
            {
                return "Select Repository";
            }
        }

        /// <summary>
        /// Created by SetupInfoRecList for the grid view to apply, and set to null on "SOURCE
        /// CLOSING". ExecuteChooseColumns re-applies InfoRecItemsBinding to the grid.
        /// </summary>
        public Binding InfoRecItemsBinding { get; set; }
        public Binding InfoRecSelectBinding { get; set; }
        public Binding InfoRecColumnsBinding { get; set; }

        /// <summary>
        /// Entry 0 is the information-record grid view added by SetupInfoRecList. Several methods
        /// cast SupportedViews[0].View to InfoGridView, so they expect that entry and its view to
        /// exist.
        /// </summary>
        public List<ViewVM> SupportedViews { get; set; }
        public List<ContextMenuItem> CtrlContextMenuItems { get; set; }
        public List<ContextMenuItem> RowContextMenuItems { get; set; }

        public ObservableCollection<NavTreeModel> ViewNavigation
        {
            get
            {
                return this._ViewNavigation;
            }
            set
            {
                // Uses SetValue so the change notification is raised only when the collection
                // reference actually changes.
                SetValue(ref this._ViewNavigation, value, () => ViewNavigation);
            }
        }

        public bool MaintainScrollbarPosition
        {
            get
            {
                return _maintainScrollbarPosition;
            }
            set
            {
                _maintainScrollbarPosition = value;
                RaisePropertyChanged("MaintainScrollbarPosition");
            }
        }

        /// <summary>
        /// The column list bound to the column chooser. It is rebuilt by UpdateColumnSettings and
        /// ExtractColumnDetails.
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> ColumnSettings
        {
            get
            {
                return _ColSettings;
            }
            set
            {
                _ColSettings = value;
                RaisePropertyChanged("ColumnSettings");
            }
        }

        /// <summary>
        /// A serialized MainGridSettings value (columns plus sort descriptions). It is seeded from
        /// the source's CustomDocColumns and rewritten whenever the layout is extracted or merged.
        /// </summary>
        public string CustomColumns { get; set; }

        public string DefaultColumns
        {
            get
            {
                // Default layout string stored on the current source; empty when there is no
                // source. The setter expects a current source to exist.
                if (_DataService.GetCurrentSource() != null)
                    return _DataService.GetCurrentSource().DefaultColumns;
                else
                    return "";
            }
            set
            {
                _DataService.GetCurrentSource().DefaultColumns = value;
            }
        }

        /// <summary>
        /// List of Details linked to a Source ID (information records)
        /// </summary>
        public ChangeTrackingCollection<SourceInfoRecListModelVM> InformationRecordsList
        {
            get
            {
                // Returns the current source's own InfoRecs collection, or null with no source, so
                // the grid binds straight to the source's data.
                if (this.SourceData != null)
                    return SourceData.InfoRecs; 
                else
                    return null;
            }
            set
            {

                // Replaces the source's collection, so a source must be loaded before the setter
                // is called.
                SourceData.InfoRecs = value;
                base.RaisePropertyChanged("InformationRecordsList");
            }
        }

        /// <summary>
        /// Selected Document in list form
        /// </summary>
        public SourceInfoRecListModelVM SelectedInfoRecord
        {
            get
            {
                return _SelectedInfoRecord;
            }
            set
            {
                // Notifies only on a real change, but still re-evaluates commands on every
                // assignment.
                if (_SelectedInfoRecord != value)
                {
                    _SelectedInfoRecord = value;
                    base.RaisePropertyChanged("SelectedInfoRecord");
                }
                UpdateCommands();
            }
        }



        #endregion

        #region Constructor

        public SourceEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService)
        {
            // A fresh identifier per instance, used in the log lines written by this class.
            _SrcEditVMGuid = Guid.NewGuid(); ;

            LogUtil.Log(String.Format("SourceEditorViewModel {0}: Starting Constructor.", _SrcEditVMGuid.ToString()), ELogPriority.Information, null);

            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;

            // The splitter sizes come back from string settings through XTools; SaveHgtSettings
            // writes them in the same format.
            _SrcEditViewHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.SrcEditViewHgt);
            _SrcTabCtrlWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.SrcTabCtrlWidth);

            _ShowDocumentButtons = true;
            // Selects which navigation subgroup GetNavData offers to the template selector.
            NavClass = ENavigation_Class.ViewNavigation;

            // register for message broadcasts from other viewmodels
            Messenger.Default.Register<string>(this, MsgMonitor);
            // Every registration here is undone one-for-one in Cleanup; a handler that stays
            // registered keeps receiving broadcasts meant for the source editor.
            Messenger.Default.Register<ShowMediaItemMessage>(this, ShowMedia);
            Messenger.Default.Register<EditorDataLoadedMessage>(this, DataLoadedMonitor);
            Messenger.Default.Register<AddLinkDocumentMessage>(this, AddLinkToExistingDocument);
            Messenger.Default.Register<TabControlChangeMessage>(this, TabControlChanged);
            Messenger.Default.Register<MediaActivityInProgressMessage>(this, MediaActionUpdate);
 


            // set up command routing for inline command buttons
            Func<bool> canSaveSource = () => CanSaveSource() ;
            // Most can-execute checks read _CommandInProgress and the data service's current
            // source or document. UpdateCommands re-queries eight of these commands; the rest are
            // evaluated when the UI queries them.
            SaveSourceCommand = new DelegateCommand(ExecuteSaveSource, canSaveSource);

            Func<bool, bool> canCancelSource = (p) => CanCancelSource(p);
            CancelSourceEditCommand = new DelegateCommand<bool>(ExecuteCancelSource, canCancelSource);

            Func<int, bool> canExportRecord = (p) => CanExportRecord(p);
            ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecord, canExportRecord);

            // report requests
            Func<bool> canExecuteSourceReport = CanSourceReport;
            RunReportCommand = new DelegateCommand(ExecuteSourceReport, canExecuteSourceReport);

            Func<bool> canExecuteReposURL = CanLaunchReposURL;
            LaunchReposURLCommand = new DelegateCommand(ExecuteLaunchReposURL, canExecuteReposURL);

            Func<bool> canExecuteQuickURL = CanLaunchQuickURL;
            LaunchQuickURLCommand = new DelegateCommand(ExecuteLaunchQuickURL, canExecuteQuickURL);
 

            Func<bool> canExecuteChoose = CanChooseColumns;
            ChooseColumnsCommand = new DelegateCommand(ExecuteChooseColumns, canExecuteChoose);

            Func<bool> canExecuteBestFit = CanBestFitColumns;
            BestFitColumnsCommand = new DelegateCommand(ExecuteBestFitColumns, canExecuteBestFit);
            // Stored through GetValue/SetValue rather than an auto-property, unlike the other
            // commands.
            CustomRowFilterCommand = new DelegateCommand<RowFilterArgs>(FilterRecords, CanFilterRecords);



            Func<bool> canNewItem = CanExecuteNewItem;
            NewItemCommand = new DelegateCommand(ExecuteNewItem, canNewItem);

            Func<bool> canEditItem = CanExecuteEditItem;
            EditItemCommand = new DelegateCommand(ExecuteEditItem, canEditItem);

            Func<bool> canDeleteItem = CanExecuteDeleteItem;
            DeleteItemCommand = new DelegateCommand(ExecuteDeleteItem, canDeleteItem);

            Func<bool> canUnlinkDoc = CanExecuteUnlinkDocSubj;
            UnlinkInfoRecCommand = new DelegateCommand(ExecuteUnlinkDocSubj, canUnlinkDoc);

            Func<bool> canLinkDoc = CanExecuteLinkDocSource;
            LinkInfoRecCommand = new DelegateCommand(ExecuteLinkDocSource, canLinkDoc);



            // The new-repository command depends only on the command guard; editing a repository
            // also needs a source with a REPOSITORYID.
            Func<bool> canExecNewReposCmd = CanExecNewReposCmd;
            NewRepositoryCommand = new DelegateCommand(ExecutesNewReposCommand, canExecNewReposCmd);

            Func<bool> canExecEditReposCmd = CanExecEditReposCmd;
            EditRepositoryCommand = new DelegateCommand(ExecutesEditReposCommand, canExecEditReposCmd);



            // initialize the supported views.  We do it here because we don't want it to change after instantiation
            SupportedViews = new List<ViewVM>();
        }

        /// <summary>
        /// Reacts only to the control named bottomTabControl, comparing names case-insensitively.
        /// The document buttons show only on the information-record tab and only when no document
        /// is current; any other tab hides them.
        /// </summary>
        private void TabControlChanged(TabControlChangeMessage obj)
        {
            if (String.Compare(obj.TabControlName, "bottomTabControl", true) == 0)
            {
                if (String.Compare(obj.ActiveTabName, "infoRecTabItem", true) == 0)
                {
                    if (_DataService.GetCurrentDocument() != null)
                        this.ShowDocumentButtons = false;
                    else
                        this.ShowDocumentButtons = true;
                }
                else
                    this.ShowDocumentButtons = false;
            }
        }


        #endregion

        #region Public Methods
        /// <summary>
        /// Run when the editor is first shown: it sets the viewer mode, marks the editor active and
        /// builds both context menus.
        /// </summary>
        public void Initialize()
        {
            LogUtil.Log(String.Format("SourceEditorViewModel {0}: Initialize.", _SrcEditVMGuid.ToString()), ELogPriority.Information, null);

            // Both Internal and AlwaysCloseOnEscape start in Internal mode. AsLast restores the
            // int saved by the CurrentMediaViewerUseMode setter. Any other option value leaves the
            // current mode unchanged.
            switch (_ConfigService.GetOptions().MediaViewerStartup)
            {
                case EMediaViewerStartup.Internal:
                    CurrentMediaViewerUseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerStartup.AlwaysCloseOnEscape:
                    CurrentMediaViewerUseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerStartup.AsLast:

                    CurrentMediaViewerUseMode = (EMediaViewerUseModes)Properties.Settings.Default.ViewerUseMode;
                    break;
            }

            _EditorActive = true;
            // The menus are built once, here. Whether they include the add and edit entries
            // depends on whether a document was current at this moment.
            CtrlContextMenuItems = GetCtrlContextMenuItems();
            RowContextMenuItems = GetContextMenuItems();
        }

        /// <summary>
        /// Handles only Source-context load notices. isInitializing brackets the list replacement,
        /// so combo boxes that push values while their ItemsSource changes have those values
        /// ignored and restored by the deferred callbacks in the selection setters.
        /// </summary>
        private void DataLoadedMonitor(EditorDataLoadedMessage obj)
        {
            if (obj.EditorContext == EEditorContext.Source)
            {
                isInitializing = true;
                if (obj.EditorContext == EEditorContext.Source)
                {
                    SetupMediaViewer();
                }

                // Lists are replaced, not updated in place, so each is announced by name for the
                // bindings to pick up the new instance.
                RepositoryList = _DataService.GetRepositoriesList();
                RaisePropertyChanged("RepositoryList");
                SourceTemplatesList = _DataService.GetSourceTemplatesList();
                RaisePropertyChanged("SourceTemplatesList");

                URLAutoFillList = _DataService.GetQuickURLList();
                RaisePropertiesChanged("URLAutoFillList");

                RaisePropertyChanged("InformationRecordsList");

                // Mirrors the rule in TabControlChanged: the document buttons are hidden whenever
                // a document is already current.
                if (_DataService.GetCurrentDocument() != null)
                    this.ShowDocumentButtons = false;
                else
                    this.ShowDocumentButtons = true;

                isInitializing = false;
            }
        }

        /// <summary>
        /// Only requests aimed at source-owned media are handled; in that case a ShowViewer action
        /// is broadcast for the source editor.
        /// </summary>
        private void ShowMedia(ShowMediaItemMessage obj)
        {
            if (obj.OwnerType == EMediaOwnerType.SOURCE)
            {
                if (_CurrentViewerUseMode == EMediaViewerUseModes.Internal)
                {
                    ViewerActionMessage msg = new ViewerActionMessage() { EditorType = EMediaOwnerType.SOURCE, ViewerAction = EViewerActions.ShowViewer };
                    Messenger.Default.Send(msg);
                }
                else
                {
                    ViewerActionMessage msg = new ViewerActionMessage() { EditorType = EMediaOwnerType.SOURCE, ViewerAction = EViewerActions.ShowViewer };
                    Messenger.Default.Send(msg);
                }
            }
        }

        /// <summary>
        /// Dispatches on exact message strings. Unknown strings are ignored.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "SOURCE WINDOW LOADED")
            {
                UpdateCommands();
                SetupMediaViewer();
            }
            else if (msg == "SOURCE DATA UPDATE")
            {
                UpdateCommands();
            }
            else if (msg == "REFRESH THE DOCUMENTS LIST")
            {
                // get and set the linked information records for Source ID
                if (_EditorActive && this.SourceData != null)
                {
                    InformationRecordsList = _DataService.GetInfoRecListForSourceID(this.SourceData.SOURCEID);
                    this._RefreshChildListNeeded = true;
                }
            }
            else if (msg == "RESEARCH DATA UPDATE")
            {
                if (_EditorActive)
                    UpdateCommands();
            }
            else if (msg == "CONFIRMING SOURCE CLOSING")
            {
                // CanCloseEditor may prompt the user. If it returns false (the user chose to save
                // but the data is invalid), nothing is sent and the window stays open.
                bool savedChanges;

                if (this.CanCloseEditor(out savedChanges))
                {
                    // The close message tells listeners whether a save just happened; the current
                    // source is cleared only after the close request is sent.
                    if (savedChanges)
                        Messenger.Default.Send("CLOSE SAVED SOURCE WINDOW");
                    else
                        Messenger.Default.Send("CLOSE SOURCE WINDOW");

                    _DataService.ClearCurrentSource();
                }
            }
            else if (msg == "SOURCE CLOSING")
            {
                // Marks the editor inactive so later "REFRESH THE DOCUMENTS LIST" messages do not
                // touch a closing source.
                _EditorActive = false;

                //unbind(clear) the item source so that the object doesn't try using data cached by the current document editor
                InfoRecItemsBinding = null;
                InfoRecSelectBinding = null;
                InfoRecColumnsBinding = null;

                // Emptying SupportedViews removes the grid view entry. Anything that indexes
                // SupportedViews[0] afterwards needs SetupInfoRecList to run again, which
                // OpenSource does.
                if (this.SupportedViews != null && SupportedViews.Count > 0 && SupportedViews[0] != null)
                {
                    SupportedViews[0] = null;
                }
                SupportedViews.Clear();

                // The splitter sizes are saved before the source is released.
                SaveHgtSettings();
                _DataService.ClearCurrentSource();
            }
        }

        /// <summary>
        /// Sends the viewer mode first, then either shows the media item flagged for display on
        /// edit or hides the viewer. For example, DISPLAYONEDIT 42 with links to media 17 and 42
        /// sends one show message for 42. With no matching link, or no flag, a HideViewer action is
        /// sent.
        /// </summary>
        public void SetupMediaViewer()
        {
            if (FullContentHgt < .5)  //This will catch the condition where Layout occurs, and we need to recognize that the layout in progress was cancelled
                return;

            ViewerUseModeMessage msg = new ViewerUseModeMessage() { OwnerType = EMediaOwnerType.SOURCE, ViewerUseMode = this.CurrentMediaViewerUseMode };
            Messenger.Default.Send(msg);

            bool recFound = false;
            SOURCEVM doc = _DataService.GetCurrentSource();
            if (doc != null)
            {
                if (doc.DISPLAYONEDIT != null && doc.DISPLAYONEDIT > 0)
                {
                    //if there is a file display flag, open that file in the media editor

                    foreach (MediaLinkModelVM mediaLinkModel in doc.SourceMediaLinks)
                    {
                        if (mediaLinkModel.Media.MEDIAID == doc.DISPLAYONEDIT)
                        {
                            ShowMediaItemMessage msg2 = new ShowMediaItemMessage() { OwnerType = EMediaOwnerType.SOURCE, MediaItemVM = mediaLinkModel };

                            Messenger.Default.Send(msg2);
                            recFound = true;
                        }
                    }

                    if (recFound)
                        return;
                    else
                    {
                        ViewerActionMessage msg3 = new ViewerActionMessage() { EditorType = EMediaOwnerType.SOURCE, ViewerAction = EViewerActions.HideViewer };
                        Messenger.Default.Send(msg3);
                        return;
                    }
                }

            }

            //if there is no doc, or no record 
            ViewerActionMessage msg4 = new ViewerActionMessage() { EditorType = EMediaOwnerType.SOURCE, ViewerAction = EViewerActions.HideViewer };
            Messenger.Default.Send(msg4);
        }

        /// <summary>
        /// Records whether a critical media action is running and re-queries commands, so save,
        /// cancel and new-item are blocked until it finishes.
        /// </summary>
        private void MediaActionUpdate(MediaActivityInProgressMessage obj)
        {
            _MediaActivityInProgress = obj.CriticalActionInProgress;
            UpdateCommands();
        }

        /// <summary>
        /// Refreshes only the eight source-level commands. The information-record item commands are
        /// not re-queried here.
        /// </summary>
        public void UpdateCommands()
        {
            SaveSourceCommand.RaiseCanExecuteChanged();
            CancelSourceEditCommand.RaiseCanExecuteChanged();
            ExportRecordCommand.RaiseCanExecuteChanged();
            RunReportCommand.RaiseCanExecuteChanged();
            NewRepositoryCommand.RaiseCanExecuteChanged();
            EditRepositoryCommand.RaiseCanExecuteChanged();
            LaunchReposURLCommand.RaiseCanExecuteChanged();
            LaunchQuickURLCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Loads the saved source when sourceID is positive; otherwise it creates a new one from
        /// templateCode. A null sourceID compares as false, so null also creates a new source.
        /// _OriginalID becomes -1 in that case, which later marks the save as new.
        /// </summary>
        public void OpenSource(long? templateCode, long? sourceID = null)
        {
            LogUtil.Log(String.Format("Opening Source... TC: {0}  SrcID: {1}", templateCode.GetValueOrDefault().ToString(), sourceID.GetValueOrDefault().ToString()), ELogPriority.Information, null);
            
            _EditorActive = true;
            _OriginalID = sourceID.GetValueOrDefault(-1);
 
            //Reset these so we don't hit problems re-using them in this new context.
            this.CustomColumns = null;
            // Clearing these forces the next RefreshDisplay to merge the layout again from the new
            // source's saved columns and defaults.
            _ColSettings = null;
            this.UpdatedCols = false;

            if (sourceID > 0)
            {
                _DataService.LoadCurrentSource((long)sourceID);
            }
            else
                _DataService.CreateNewCurrentSource(templateCode);

            //Setup the embedded information records list
            this.SetupInfoRecList();
            
            // These properties read straight through to the source and have no backing fields, so
            // each one is re-announced by name after the source is swapped.
            RaisePropertyChanged("SelectedRepositoryID");
            RaisePropertyChanged("SelectedSrcTemplateCode");
            RaisePropertyChanged("SourceCapture");
            RaisePropertyChanged("DetailOverride");
            RaisePropertyChanged("SourceURL");
            RaisePropertyChanged("SourceRemarks");

            UpdateCommands();

            LogUtil.Log("Opening Source...  Completed", ELogPriority.Information, null);
        }

        /// <summary>
        /// Returns silently when the selected source cannot be found. Otherwise it creates a new
        /// current source with the same template, copies its content, then copies the repository ID
        /// and loads the matching repository view model.
        /// </summary>
        public void NewSourceFromCopy(long selectedSourceID)
        {
            var srcToCopyVM = _DataService.GetSource(selectedSourceID);
 

            if (srcToCopyVM != null)
            {
                _DataService.CreateNewCurrentSource(srcToCopyVM.SOURCETEMPLATECODE);
 
                // Content is transferred into the freshly created source returned by SourceData,
                // not into the record being copied.
                _DataService.TransferSourceContent(srcToCopyVM, SourceData, EEditorContext.Source);
               
                
                SourceData.REPOSITORYID = srcToCopyVM.REPOSITORYID;
                SourceData.Repository = _DataService.GetRepositoryVM(srcToCopyVM.REPOSITORYID);

                var x = _DataService.GetCurrentSource().SOURCETEMPLATECODE;

                System.Console.WriteLine(x.ToString());
                // As in OpenSource, the pass-through properties are re-announced so bound controls
                // show the copied values.
                RaisePropertyChanged("SelectedRepositoryID");
                RaisePropertyChanged("SelectedSrcTemplateCode");
                RaisePropertyChanged("SourceCapture");
                RaisePropertiesChanged("DetailOverride");
                RaisePropertyChanged("SourceURL");
                RaisePropertyChanged("SourceRemarks");

                UpdateCommands();
                LogUtil.Log("Source Editor: Using Current Source", ELogPriority.Information, null);
            }  
        }

 
        #endregion
        #region Event processing

        /// <summary>
        /// Enabled only when a loaded source has a repository with a non-empty home page URL.
        /// </summary>
        private bool CanLaunchReposURL()
        {
            return (this.SourceData != null &&
                    this.SourceData.Repository != null &&
                    !String.IsNullOrEmpty(this.SourceData.Repository.HOMEPAGEURL));
        }

        private void ExecuteLaunchReposURL()
        {
            // Hands the URL to the media service as a generic file type to open.
            this._MediaService.DisplayFile(this.SourceData.Repository.HOMEPAGEURL, EMediaType.Other);
        }

        private bool CanLaunchQuickURL()
        {

            // Uses SourceURL, which maps null to empty, so a missing QUICKURL disables the
            // command.
            return (!String.IsNullOrEmpty(this.SourceURL));
        }

        private void ExecuteLaunchQuickURL()
        {
            this._MediaService.DisplayFile(this.SourceURL, EMediaType.Other);
        }

        #endregion

        /// <summary>
        /// Writes both splitter sizes into the user settings in the string form the constructor
        /// reads back, then clears the dirty flag.
        /// </summary>
        public void SaveHgtSettings()
        {
            Properties.Settings.Default.SrcEditViewHgt = XTools.ConvertGLToSettingsStr(_SrcEditViewHgt); 
            Properties.Settings.Default.SrcTabCtrlWidth = XTools.ConvertGLToSettingsStr(_SrcTabCtrlWidth); 
            this.DirtyHgtSettings = false;
        }

        /// <summary>
        /// Returns true when the editor may close. savedChanges is true only if the user chose to
        /// save and the save ran. The prompt is skipped when no source is loaded or during an
        /// unstable shutdown, and answering No closes without saving.
        /// </summary>
        public bool CanCloseEditor(out bool savedChanges)
        {
            SaveHgtSettings();

            savedChanges = false;
            if (_DataService.GetCurrentSource() != null && Common.ShutdownService.UnstableShutdownInProgress == false)
            {
                // The column layout is saved even when the user goes on to discard the record's
                // changes.
                SaveColumnDetails();
                if (_DataService.CurrentSourceIsChanged())
                {
                    if (_DialogService.ShowYesNoMessage(
                             "Do you want to save your changes to this source record?",
                             "Exiting Source Editor",
                             MessageBoxButtonDefault.Button2))
                    {
                        // A Yes answer on invalid data shows an error and returns false, which
                        // keeps the editor open.
                        if (CanSaveSource())
                        {
                            Messenger.Default.Send("SAVING CURRENT SOURCE");
                            _DataService.SaveCurrentSource();
                            savedChanges = true;
                            UpdateCommands();
                        }
                        else
                        {
                            _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                            return false;
                        }
                    }
                }
            }
            return true;
        }
        private void ExecuteSaveSource()
        {
            // Ignores re-entry while another command runs. The flag is cleared after the try block
            // whether the save succeeded or threw.
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;

            try
            {
                LogUtil.Log(String.Format("SourceEditorViewModel {0}: Saving Document.", _SrcEditVMGuid.ToString()), ELogPriority.Information, null);

                Messenger.Default.Send("SAVING CURRENT SOURCE");

                //check for changes
                bool wasChanged = _DataService.CurrentSourceIsChanged();

                //extract the column details from the list, so they can be saved with the Doc
                SaveColumnDetails();

                _DataService.SaveCurrentSource();

                // Read after SaveCurrentSource so a newly created record reports the ID it was
                // given by the save.
                long srcID = _DataService.GetCurrentSource().SOURCEID;

                // The close message tells listeners whether anything had actually changed.
                if (wasChanged)
                    Messenger.Default.Send("CLOSE SAVED SOURCE WINDOW");
                else
                    Messenger.Default.Send("CLOSE SOURCE WINDOW");

                // notify that record has new ID
                RecordChangeMessage msg = new RecordChangeMessage() { ID = srcID, IsNew = ((this._OriginalID <=0) ? true : false), ScreenType = EClzScreenTypes.Sources };
                Messenger.Default.Send(msg);

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while saving the document. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
        }

        /// <summary>
        /// Saving is blocked during media activity, while another command runs, when no source is
        /// loaded, or when the source reports validation errors.
        /// </summary>
        private bool CanSaveSource()
        {
            if (_MediaActivityInProgress) return false;

            if (_DataService.GetCurrentSource() == null || _DataService.GetCurrentSource().HasErrors ||
                _CommandInProgress)
                return false;
            else
                return true;
        }

        /// <summary>
        /// verify controls whether the user is asked before changes are dropped. With verify false,
        /// or with no changes, the source is cleared and the window closed directly.
        /// </summary>
        private void ExecuteCancelSource(bool verify)
        {
            if (_CommandInProgress)
                return;

            try
            {
                _CommandInProgress = true;

                //extract the column details from the list, so they can be saved with the Doc
                SaveColumnDetails();

                if (_DataService.CurrentSourceIsChanged() && verify)
                {
                    bool result =
                        _DialogService.ShowYesNoMessage(
                            "Are you sure you want to cancel changes to this Source Record?", "Cancel Requested",
                            MessageBoxButtonDefault.Button2, ownerWindow: Application.Current.MainWindow);
                    // A No answer clears the guard, re-queries commands and leaves the editor open
                    // with its changes.
                    if (!result)
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;
                    }
                }

                LogUtil.Log(String.Format("SourceEditorViewModel {0}: Cancel Source.", _SrcEditVMGuid.ToString()), ELogPriority.Information, null);

                Messenger.Default.Send(new UserMessage() { Message = "Source editing cancelled by user." });

                // Clearing the current source before the close message means later reads of
                // SourceData return null.
                _DataService.ClearCurrentSource();

                Messenger.Default.Send("CLOSE SOURCE WINDOW");
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while closing the Information Record Editor. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
        }

        /// <summary>
        /// Enabled only with a loaded source while no command or media action is running.
        /// </summary>
        private bool CanCancelSource(bool verify)
        {
            if (_CommandInProgress || _MediaActivityInProgress)
                return false;

            if (_DataService.GetCurrentSource() == null)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Broadcasts a single-record report request for the current source; the receiver of
        /// RunReportMessage does the actual work.
        /// </summary>
        private void ExecuteSourceReport()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                List<long> sourceSelections = new List<long>();
                // Without a saved or created source there is no ID to report on, so the guard is
                // cleared and the method returns.
                if (this.CurrentSourceId != null)
                    sourceSelections.Add(this.CurrentSourceId.GetValueOrDefault());
                else
                {
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;
                }

                Messenger.Default.Send(new RunReportMessage()
                {
                    ForceAllRecords = false,
                    RecordSelections = sourceSelections.ToArray(), 
                    ReportID = null,
                    EnableSelections = false,
                    ReportType = EReportTypes.Record,
                    ReportTemplateGroup = Constants.SOURCE_REPORTS_GROUP,
                    SpecialTemplateGroup = 0,
                    ApplyFilter = false,
                    UseCachedMode = false
                });
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while running source report. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        private bool CanSourceReport()
        {
            return !_CommandInProgress;
        }

        #region Export Event

        /// <summary>
        /// Handle exporting the current source record to Excel format
        /// </summary>
        /// <param name="param"></param>
        private void ExecuteExportRecord(int param)
        {
            // Sends an Excel export request for the current record. The item name is SOURCELABEL,
            // or SOURCETITLE when the label is empty.
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                Messenger.Default.Send(new PrintRecordMessage()
                {
                    EditorContext = EEditorContext.Source,
                    ItemName = String.IsNullOrEmpty(this._DataService.GetCurrentSource().SOURCELABEL) ? this._DataService.GetCurrentSource().SOURCETITLE : this._DataService.GetCurrentSource().SOURCELABEL,
                    PrintRecord = false,
                    ExportToExcel = true,
                    ExportToPdf = false 
                });
            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while exporting source record. ", "Contact Fenvalix support for assistance.", ex);
            }

            // The guard is cleared and commands re-queried on both the success and the exception
            // paths.
            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Determines whether or not we should allow a request to Export the current record to Excel
        /// </summary>
        /// <param name="param"></param>
        /// <returns></returns>
        private bool CanExportRecord(int param)
        {

            // Export needs a loaded source and no running command.
            if (_DataService.GetCurrentSource() != null && !_CommandInProgress)
                return true;
            else
                return false;
        }

        #endregion

        /// <summary>
        /// Editing a repository needs a loaded source that already has a REPOSITORYID, and no
        /// running command.
        /// </summary>
        private bool CanExecEditReposCmd()
        {
            if (this._DataService.GetCurrentSource() != null && !_CommandInProgress)
            {
                if (this._DataService.GetCurrentSource().REPOSITORYID == null)
                    return false;
                else
                    return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Opens the repository editor modally for the source's repository and then reloads
        /// RepositoryList.
        /// </summary>
        private void ExecutesEditReposCommand()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();


            try
            {
                // REPOSITORYID is non-null whenever the command is enabled; -1 is passed only if
                // it was cleared after the check.
                RepositoryEditor reposEditor = new RepositoryEditor(this._DataService.GetCurrentSource().REPOSITORYID.GetValueOrDefault(-1));

                reposEditor.Owner = System.Windows.Application.Current.MainWindow;
                reposEditor.ShowDialog();
                reposEditor.Close();

                // Set before the list swap so that the null the combo may push while
                // RepositoryList is replaced is reverted by the SelectedRepositoryID setter.
                editActionCompleted = true;
                
                //Refresh the list
                RepositoryList = _DataService.GetRepositoriesList();
                RaisePropertyChanged("RepositoryList");
                UpdateCommands();

            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while editing repository data. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Creating a repository only requires that no other command is running.
        /// </summary>
        private bool CanExecNewReposCmd()
        {
            if (!_CommandInProgress)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Opens the repository editor for a new record, then adds a list entry built from the
        /// current source's REPOSITORYID and repository name. Selecting the last entry runs the
        /// normal SelectedRepositoryID checks.
        /// </summary>
        private void ExecutesNewReposCommand()
        {
            if (_CommandInProgress)
                return;

            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                RepositoryEditor reposEditor = new RepositoryEditor(-1);
                reposEditor.Owner = System.Windows.Application.Current.MainWindow;
                reposEditor.ShowDialog();
                reposEditor.Close();

            //Refresh the list
                RepositoryList.Add(new IndexedNameListItem() { ID = this._DataService.GetCurrentSource().REPOSITORYID.GetValueOrDefault(), Name = this._DataService.GetCurrentSource().Repository.REPOSITORYNAME });
                RaisePropertyChanged("RepositoryList");

                // Assigning through the property, not the field, routes the choice through
                // AllowRepositorySelectionChange and ProcessRepositorySelectionChange.
                SelectedRepositoryID = RepositoryList[RepositoryList.Count - 1].ID;
                UpdateCommands();

            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while creating new repository. ", "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        #region Info Rec List Handling

        /// <summary>
        /// Prepares bindings to support the Documents List
        /// </summary>
        public void SetupInfoRecList()
        {
            // Requires a loaded source. The saved per-record layout becomes the starting
            // CustomColumns for the grid.
            this.CustomColumns = this.SourceData.CustomDocColumns;

            // Every call appends an entry; "SOURCE CLOSING" clears the list so the next OpenSource
            // starts again at index 0.
            SupportedViews.Add(new ViewVM()
            {
                ViewDisplay = "SourceInfoListView",
                ViewType = typeof(InfoGridView),
                ViewModelType = typeof(SourceEditorViewModel)
            });
 

            // The paths resolve against the grid view's data context. Items and columns flow one
            // way, from this view model to the grid; the selection is two-way so clicks reach
            // SelectedInfoRecord.
            InfoRecItemsBinding = new Binding("InformationRecordsList");
            InfoRecItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            InfoRecSelectBinding = new Binding("SelectedInfoRecord");
            InfoRecSelectBinding.Mode = BindingMode.TwoWay;
            InfoRecSelectBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

            InfoRecColumnsBinding = new Binding("ColumnSettings");
            InfoRecColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
        }

        /// <summary>
        /// Re-announces the list only after a message-driven reload has set the flag.
        /// </summary>
        public void RefreshChildList()
        {
            if(_RefreshChildListNeeded)
                RaisePropertyChanged("InformationRecordsList");
        }

        /// <summary>
        /// Support the refreshing of the grid, including grid settings
        /// </summary>
        /// <param name="reSerializeViews"></param>
        public void RefreshDisplay(bool reSerializeViews)
        {
            // Shows a wait cursor for the whole refresh; the finally block restores it even on the
            // early return or an exception.
            try
            {
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;


                // With reSerializeViews, CustomColumns is rebuilt from _ColSettings, extracting
                // them from the grid first when they are null. Only the column list is serialized
                // on this path, so the new string carries no sort descriptions.
                if (reSerializeViews)
                {
                    if (this._ColSettings == null)
                        ExtractColumnDetails();
                    // save the current column layout into the string, so we can pass it onto the custom grid
                    //Build a structure containing the column details.

                    MainGridSettings gridSettings = new MainGridSettings();
                    gridSettings.Columns = _ColSettings.ToList();

                    CustomColumns = Serializer.Serialize(gridSettings);
                }

                // With neither a custom nor a default layout there is nothing to build columns
                // from, so an error is shown and the grid is left as it is.
                if (String.IsNullOrEmpty(CustomColumns) && string.IsNullOrEmpty(DefaultColumns))
                {
                    LogUtil.Log("There are no column settings available for the Info Record list", ELogPriority.Warning,null);
                    _DialogService.ShowErrorMessage("There are no column settings available for the Information Records list",
                                                "Display Error");
                    return;  //nothing to do, so we'll just skip this.

                }

               
                // Merges with the defaults on the first refresh after OpenSource, or whenever no
                // custom layout exists; later refreshes apply CustomColumns unchanged.
                if (String.IsNullOrEmpty(CustomColumns) || !UpdatedCols)
                {
                    UpdateColumnSettings();
                }
                UpdatedCols = true;
                // interpret the column settings, and setup the view
                SetupGridColumns();
                // The list, source, selection and commands are re-announced so the grid re-reads
                // everything after its columns change.
                RaisePropertyChanged("InformationRecordsList");
                RaisePropertyChanged("SourceData");
                RaisePropertyChanged("SourceData.InfoRecs");
                RaisePropertyChanged("SelectedInfoRecord");
                UpdateCommands();
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error refreshing task editor display.", "Contact Fenvalix Support", ex);
            }
            finally
            {
                System.Windows.Input.Mouse.OverrideCursor = null;
            }
            
        }
 
        /// <summary>
        /// Loads the navigation tree once and reuses it. The nested subgroup picked by NavClass is
        /// read only when the tree has more than one subgroup, and only entries marked Show are
        /// kept.
        /// </summary>
        public void GetNavData()
        {
            if (this._FullNavTree == null)
            {
                _FullNavTree = _DataService.GetNavTreeModel(false);
            }

            if (_FullNavTree != null && _FullNavTree.SubGroups.Count > 1)
            {
                _ViewNavigation = new ObservableCollection<NavTreeModel>();

                foreach (NavTreeModel nav in _FullNavTree.SubGroups[(int)this.NavClass].SubGroups)
                {
                    if (nav.Show)
                        _ViewNavigation.Add(nav);
                }
            }
            // Raised even when the list was not rebuilt, since the field is written directly
            // rather than through the setter.
            RaisePropertyChanged("ViewNavigation");
        }

 
        private void SetupGridColumns()
        {
            // Returns quietly when the grid view has not been created yet.
            if (SupportedViews != null && SupportedViews.Count > 0 && SupportedViews[0].View == null)
                return;

            if (String.IsNullOrEmpty(CustomColumns))
            {
                LogUtil.Log("Blank custom columns string for Information Records List", ELogPriority.Information);
                // there are no columns, so there is nothing to do here.
                return;
            }



            // Applies both the column list and the sort descriptions stored in CustomColumns to
            // the live grid.
            MainGridSettings gridSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
            if (gridSettings != null)
            {
                ((InfoGridView)SupportedViews[0].View).SetupGridColumns(
                    new ObservableCollection<MainGridColumnSettings>(gridSettings.Columns));

                ((InfoGridView)SupportedViews[0].View).SetupGridSorting(gridSettings.SortDescriptions);
            }
        }

        /// <summary>
        /// Merges the default layout into the custom one and stores the result in both
        /// CustomColumns and _ColSettings. For example, defaults A (width 100), B (width 0) and C
        /// (width 80) with custom A and B give A and C: B is dropped because its default width is
        /// zero, and C is added because it is missing.
        /// </summary>
        public void UpdateColumnSettings()
        {
            //Gather the default and custom settings
            var defaultGridSettings = Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings;  //get the default column layout

            MainGridSettings customGridSettings;

            // With no custom layout, the defaults are parsed a second time, so the merge starts
            // from an independent copy of them.
            if (string.IsNullOrEmpty(CustomColumns))
                customGridSettings =
                    Serializer.Deserialize<MainGridSettings>(DefaultColumns) as MainGridSettings; //get the saved custom column layout
            else
                customGridSettings =
                    Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;  //get the saved custom column layout

            //Restore any columns which are not currently in our customized settings ( from defaults )
            if (defaultGridSettings != null)
            foreach (MainGridColumnSettings  col in defaultGridSettings.Columns)
            {
                // A positive default width means the column must be available: it is added from
                // the defaults when no custom column has the same FieldName.
                if (col.Width > 0)
                {
                    bool isPresent = false;
                    foreach (var column in customGridSettings.Columns)
                    {
                        if (column.FieldName == col.FieldName)
                        {
                            isPresent = true;
                            break;
                        }
                    }

                    if (!isPresent)
                    {
                        // restore it from the defaults
                        customGridSettings.AddColumn(col);
                    }
                } 
                else
                {
                    // A default width of zero or less removes the matching custom column; the loop
                    // stops at the first match.
                    foreach (var column in customGridSettings.Columns)
                    {
                        if (column.FieldName == col.FieldName)
                        {
                            customGridSettings.Columns.Remove(column);
                            break;
                        }
                    }
                }
            }

           
            // Positions are renumbered before the merged layout is saved and published.
            customGridSettings.Columns = CheckPositions(customGridSettings.Columns);
            // resave the custom column settings
            CustomColumns = Serializer.Serialize(customGridSettings);

            // extract the column details from the custom columns setting
            _ColSettings = new ObservableCollection<MainGridColumnSettings>(customGridSettings.Columns);  

            // tell listeners that the column setting collection has changed
            this.RaisePropertiesChanged("ColumnSettings");

        }

        /// <summary>
        /// Sorts by PositionIndex and gives visible columns whose index is not -1 consecutive
        /// positions from 0, then returns the list ordered by ColumnID. For example, visible
        /// columns at 5, 2 and 9 plus a hidden one at 3 become 1, 0 and 2, and the hidden column
        /// keeps 3.
        /// </summary>
        private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings>  columns)
        {
            //sort list by position index, check for valid index numbers (prior to a bug fix) and 
            //fix so that the columnId is the same as the index in the list.
            List<MainGridColumnSettings> retlist;
            retlist = columns.OrderBy(x => x.PositionIndex).ToList();

            int i = 0;
            foreach (MainGridColumnSettings col in retlist)
            {
                if (col.Visible && col.PositionIndex > -1)
                {
                    col.PositionIndex = i;
                    i++;
                }
            }
            
            return retlist.OrderBy(x => x.ColumnID).ToList();
        }
        /// <summary>
        /// Converts the external JSON config string into an Observable collection format for binding to the 
        /// column chooser control.
        /// </summary>
        private void ExtractColumnDetails()
        {
            // Starts from the stored layout, or an empty collection when CustomColumns does not
            // parse.
            MainGridSettings gridSettings = Serializer.Deserialize<MainGridSettings>(CustomColumns) as MainGridSettings;
            List<GridSortSettings> sortSettings = new List<GridSortSettings>();

            if (gridSettings == null)
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>();
            }
            else
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>(gridSettings.Columns);
            }

            // When the grid view exists, its live column widths, order and visibility replace the
            // stored values, and its current sorting is captured. The second argument tells the
            // grid whether a primary external ID exists.
            if (SupportedViews != null && SupportedViews.Count > 0 && (InfoGridView)SupportedViews[0].View != null)
            {
                if (SupportedViews != null && SupportedViews.Count > 0 && (InfoGridView)SupportedViews[0].View != null)
                {
                    _ColSettings = ((InfoGridView)SupportedViews[0].View).UpdateColumnSettingsFromCurrent(_ColSettings, _DataService.GetPrimaryExternalID() != null);
                }

                sortSettings = ((InfoGridView) SupportedViews[0].View).UpdateCurrentSortSettings();

            }

            // CustomColumns is rewritten only when there is at least one column. Without a grid
            // view the sort list stays empty, so the rewritten string carries no sorting.
            if (_ColSettings != null && _ColSettings.Count > 0)
            {
                gridSettings = new MainGridSettings();
                gridSettings.Columns = _ColSettings.ToList();
                gridSettings.SortDescriptions = sortSettings;
                CustomColumns = Serializer.Serialize(gridSettings);


            }

        }

        public void SaveColumnDetails()
        {
            // Nothing is saved without a loaded source.
            if (SourceData == null)
                return;

            // Captures the live grid layout, stores it on the source record, then also saves it as
            // the shared layout for this source's template.
            ExtractColumnDetails();
            this.SourceData.CustomDocColumns = CustomColumns;

            long columnSettingRecordCode = 0;
            // Each known template constant maps to its own list-settings code, so each source type
            // keeps a separate saved layout; any other code, including null, falls to
            // SOURCE_INFORECS_LIST.
            switch (SourceData.SOURCETEMPLATECODE)
            {
                case Constants.SOURCE_TEMPLATE_BOOK:     // Case File
                    columnSettingRecordCode = Constants.SOURCE_BOOK_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_CERTIFICATE:     // Document Library Item
                    columnSettingRecordCode = Constants.SOURCE_CERT_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_JOURNAL:     // News Article
                    columnSettingRecordCode = Constants.SOURCE_JOURNAL_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_NEWSPAPER:     // OTS Template
                    columnSettingRecordCode = Constants.SOURCE_NEWS_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_REGISTER:     // Quote Source
                    columnSettingRecordCode = Constants.SOURCE_REG_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_DOCUMENT:     // Survey Source
                    columnSettingRecordCode = Constants.SOURCE_DOC_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_IMAGE:     // Unspecified Source
                    columnSettingRecordCode = Constants.SOURCE_IMAGE_INFORECS_LIST;  
                    break;
                case Constants.SOURCE_TEMPLATE_COMMUNICATIONS:     // Framework Section
                    columnSettingRecordCode = Constants.SOURCE_COMMS_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_WEBSITE:     // Media Item
                    columnSettingRecordCode = Constants.SOURCE_WEBSITE_INFORECS_LIST;
                    break;
                default:
                    columnSettingRecordCode = Constants.SOURCE_INFORECS_LIST;  // Hidden_Sources
                    break;
            }

            this._DataService.SaveCustomColumnSettings(CustomColumns, columnSettingRecordCode);  //save the custom column settings
        }

        /// <summary>
        /// Builds a list of common context menu items for the document list
        /// </summary>
        /// <returns></returns>
        public List<ContextMenuItem> GetContextMenuItems()
        {
            // The add and edit entries appear only when the data service has a current document.
            // The link, unlink and column entries are always present.
            List<ContextMenuItem> items = new List<ContextMenuItem>();

            if (_DataService.GetCurrentDocument() != null)
            {
                items.Add(new ContextMenuItem() { Caption = "Add New Information Record", Command = NewItemCommand });
                items.Add(new ContextMenuItem() { Caption = "Edit Information Record", Command = EditItemCommand});
                items.Add(new ContextMenuItem() { IsSeparator = true });
            }
            items.Add(new ContextMenuItem() { Caption = "Cite from existing Information Record", Command = LinkInfoRecCommand });
            items.Add(new ContextMenuItem() { Caption = "Unlink record from this source", Command = UnlinkInfoRecCommand});
            items.Add(new ContextMenuItem() {IsSeparator = true});
            items.Add(new ContextMenuItem() { Caption = "Choose columns to display", Command = ChooseColumnsCommand});
            items.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand});

            return items;
        }

        /// <summary>
        /// Builds a ,list of common context menu items for the document list header pane
        /// </summary>
        /// <returns></returns>
        public List<ContextMenuItem> GetCtrlContextMenuItems()
        {
            // The header menu follows the same rule for the add entry but has no edit or unlink
            // items, since no row is involved.
            List<ContextMenuItem> items = new List<ContextMenuItem>();
            if (_DataService.GetCurrentDocument() != null)
            {
                items.Add(new ContextMenuItem() { Caption = "Add New Information Record", Command = NewItemCommand });
            }
            items.Add(new ContextMenuItem() { Caption = "Cite from existing Information Record", Command = LinkInfoRecCommand });
            items.Add(new ContextMenuItem() { IsSeparator = true });
            items.Add(new ContextMenuItem() { Caption = "Choose columns to display", Command = ChooseColumnsCommand });
            items.Add(new ContextMenuItem() { Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand });
            return items;
        }

 
        public void ProcessQuickURLUpdate()
        {
            // Acts only when the URL transfer option is on and the source has a non-empty
            // QUICKURL. It broadcasts the new URL with an approval text whose {0} placeholder is
            // left for the receiver to fill.
            if (SourceData != null && _ConfigService.GetOptions().URLTransferMode == true)
            {
                string reposURLMsg = "The current URL for the publisher in this record is {0}. Replace it with the URL just entered?";

                if (!String.IsNullOrEmpty(SourceData.QUICKURL))
                {
                    FormUpdateNeededMessage msg = new FormUpdateNeededMessage()
                    {
                        InfoTypeCode = Constants.SOURCE_SRCURL_INFOTYPECODE,
                        NewValue = SourceData.QUICKURL,
                        ApprovalMessageFormat = reposURLMsg,
                        EditContext = EEditorContext.Source
                    };
                    Messenger.Default.Send(msg);
                }

            }
        }

        /// <summary>
        /// Links the documents picked in the selector to the current source. Messages for other
        /// editor contexts are ignored, and an empty selection shows an alert.
        /// </summary>
        private void AddLinkToExistingDocument(AddLinkDocumentMessage obj)
        {
            if (obj.EditorContext != EEditorContext.Source)
                return;


            if (obj.SelectedGridItems != null && obj.SelectedGridItems.Count > 0)
            {
                // There may be more than one document selected
                foreach (DocListItemModel rec in obj.SelectedGridItems)
                {
                    // A current source ID or document ID of zero or less stops the whole loop, not
                    // just the current item.
                    long? linkedSourceID = _DataService.GetCurrentSource().SOURCEID;

                    if (linkedSourceID <= 0)
                        return;

                    long? docID = rec.DOCUMENTID;
                    if (docID <= 0)
                        return;


                    DOCUMENT docRec = _DataService.GetDataAccess().GetRecord<DOCUMENT>((long)docID);
                    if (docRec != null)
                    {
                        bool linkApproved = true;
                        // A document that already cites an existing source is relinked only if the
                        // user agrees. If the cited source record no longer exists, the link goes
                        // ahead without asking.
                        if (docRec.SOURCEID > 0)
                        {
                            linkApproved = false;

                            SOURCE linkedSourceVM = _DataService.GetDataAccess().GetRecord<SOURCE>((long)docRec.SOURCEID);
                            if (linkedSourceVM != null)
                            {
                                string quest = $"Document {docRec.DOCUMENTID} ({rec.COLUMN2} - {rec.COLUMN3})" + Environment.NewLine +
                                                $"already cites source {linkedSourceVM.SOURCEID} - {linkedSourceVM.SOURCELABEL}." + Environment.NewLine + 
                                                "Do you want to replace this source?";
                                if (_DialogService.ShowYesNoMessage(quest,"Document Already Cites Source",MessageBoxButtonDefault.Button2))
                                {
                                    linkApproved = true;
                                }
                            }
                            else
                                linkApproved = true;  // it is a missing link record
                        }

                        // The document row is updated directly through data access, and the list
                        // is reloaded from storage so the grid shows the new link.
                        if (linkApproved)
                        { 
                            docRec.SOURCEID = linkedSourceID;
                            _DataService.GetDataAccess().UpdateRecord<DOCUMENT>(docRec);
                            InformationRecordsList = _DataService.GetInfoRecListForSourceID((long)linkedSourceID);
                            
                        }

                    }
                    else
                    {
                        // A missing document row reports an alert and the loop moves on to the
                        // next selection.
                        _DialogService.ShowAlertMessage($"Information Record {docID} not found.", "Link Failed");
                    }

                }
            }
            else
            {
                _DialogService.ShowAlertMessage("No Information Record selections were found.", "Link Failed");
            }
        }

        /// <summary>
        /// New information records are offered only when no document is current and no media action
        /// is running.
        /// </summary>
        private bool CanExecuteNewItem()
        {
            if (_MediaActivityInProgress) return false;
            if (_DataService.GetCurrentDocument() == null)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Lets the user pick a document template, makes sure the source has a usable ID, then asks
        /// for a new-document editor tied to this source and its repository.
        /// </summary>
        private void ExecuteNewItem()
        {
            try
            {
                long? templateCode = null;
                TemplateSelectorView selector = new TemplateSelectorView();

                selector.Owner = Application.Current.MainWindow;

                ((TemplateSelectorViewModel)selector.DataContext).SetupTemplateSelection(ViewNavigation,_DataService.GetLastInfoRecID());


                // templateCode stays null unless the selector closes with a true result.
                if (selector.ShowDialog().GetValueOrDefault())
                {
                    templateCode = ((TemplateSelectorViewModel)selector.DataContext).SelectedTargetTemplate.ItemID;
                }

                selector.Owner = null;
                selector.Close();

                // This source handling runs even when the selector was cancelled. A new source
                // with ID -1 and no label or title gets ID 0 instead of being saved; any other
                // unsaved source is saved through SaveSourceModel.
                if (_DataService.GetCurrentSource() != null && _DataService.GetCurrentSource().SOURCEID <= 0 )
                {
 
                    if (_DataService.GetCurrentSource().SOURCEID == -1 && String.IsNullOrEmpty(_DataService.GetCurrentSource().SOURCELABEL) && String.IsNullOrEmpty(_DataService.GetCurrentSource().SOURCETITLE))
                    {
                       
                        _DataService.GetCurrentSource().SOURCEID = 0;
                        _DataService.GetCurrentSource().REPOSITORYID =  _DataService.GetCurrentSource().REPOSITORYID;
                        
                    }
                    else
                    {
                        _DataService.SaveSourceModel(_DataService.GetCurrentSource(), EEditorContext.Source);
                        _DataService.GetCurrentSource().SOURCEID = _DataService.GetCurrentSource().SOURCEID;
                        _DataService.GetCurrentSource().REPOSITORYID = _DataService.GetCurrentSource().REPOSITORYID;
                        
                    }

                }

                // The edit request is sent only for a real template choice; RecordID -1 asks for a
                // new document.
                if (templateCode != null && templateCode > 0)
                {
                    EOverlayScreenType screenType = EOverlayScreenType.Document;

                    Messenger.Default.Send(new EditRecordRequestMessage()
                                        {
                                            RecordClass = screenType,
                                            RecordID = -1,
                                            RecordType = (long)templateCode,
                                            SourceID = _DataService.GetCurrentSource().SOURCEID,
                                            RepositoryID = _DataService.GetCurrentSource().REPOSITORYID,
                                            ResearchObjectiveID = -200,  //ready to edit
                                            ParentTask = null,
                                            IsNewItem = true

                                        });
                }
                // Re-queries the source-level commands after the new-document request, whether or
                // not one was sent.
                UpdateCommands();
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while linking the information record to the task. ", "Contact Fenvalix support for assistance.", ex);
            }
        }

        /// <summary>
        /// Editing needs a selected row and no current document.
        /// </summary>
        private bool CanExecuteEditItem()
        {
            if (_SelectedInfoRecord == null || _DataService.GetCurrentDocument() != null)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Run processes for invoking the editor for an existing document
        /// </summary>
        private void ExecuteEditItem()
        {
            // Captures the grid layout before leaving the list for the document editor.
            ExtractColumnDetails();
            if (_SelectedInfoRecord != null)
            {
                // Unsaved sources are handled exactly as in ExecuteNewItem, so the document editor
                // receives the source ID that results.
                if (_DataService.GetCurrentSource() != null && _DataService.GetCurrentSource().SOURCEID <= 0)
                {

                    if (_DataService.GetCurrentSource().SOURCEID == -1 && String.IsNullOrEmpty(_DataService.GetCurrentSource().SOURCELABEL) && String.IsNullOrEmpty(_DataService.GetCurrentSource().SOURCETITLE))
                    {

                        _DataService.GetCurrentSource().SOURCEID = 0;
                        _DataService.GetCurrentSource().REPOSITORYID = _DataService.GetCurrentSource().REPOSITORYID;

                    }
                    else
                    {
                        _DataService.SaveSourceModel(_DataService.GetCurrentSource(), EEditorContext.Source);
                        _DataService.GetCurrentSource().SOURCEID = _DataService.GetCurrentSource().SOURCEID;
                        _DataService.GetCurrentSource().REPOSITORYID = _DataService.GetCurrentSource().REPOSITORYID;

                    }

                }

                // Opens the selected document by its ID and template code, passing this source and
                // its repository.
                Messenger.Default.Send(new EditRecordRequestMessage()
                                    {
                                        RecordClass = EOverlayScreenType.Document,
                                        RecordID = _SelectedInfoRecord.DOCUMENTID,
                                        RecordType = _SelectedInfoRecord.TEMPLATECODE,
                                        SourceID = _DataService.GetCurrentSource().SOURCEID,
                                        RepositoryID = _DataService.GetCurrentSource().REPOSITORYID,
                                        ResearchObjectiveID = -200,  //ready to edit
                                        ParentTask = null,
                                        IsNewItem = false
                                    });
            }
        }

        private bool CanExecuteDeleteItem()
        {
            return false;
        }

        private void ExecuteDeleteItem()
        {
        }

        /// <summary>
        /// Unlinking needs a selected row.
        /// </summary>
        private bool CanExecuteUnlinkDocSubj()
        {
            if (this.SelectedInfoRecord == null)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Clears the document's SOURCEID in storage, drops the selection, and broadcasts the
        /// list-refresh message, which MsgMonitor also handles to reload the list while the editor
        /// is active.
        /// </summary>
        private void ExecuteUnlinkDocSubj()
        {
            Messenger.Default.Send(new UserMessage() { Message = "Unlinking current information record from task." });
            DOCUMENT rec = _DataService.GetDataAccess().GetRecord<DOCUMENT>(SelectedInfoRecord.DOCUMENTID);
            rec.SOURCEID = null;
            _DataService.GetDataAccess().UpdateRecord<DOCUMENT>(rec);

            SelectedInfoRecord = null;
            Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
            RaisePropertyChanged("InformationRecordsList");
            UpdateCommands();
        }

        private bool CanExecuteLinkDocSource()
        {
            return true;
        }

        /// <summary>
        /// Saves an unsaved source first, unless it is a blank new source (ID -1, no label or
        /// title), which is left as it is. Then it shows the document selector modally.
        /// </summary>
        private void ExecuteLinkDocSource()
        {
            try
            {

                if (_DataService.GetCurrentSource() != null && _DataService.GetCurrentSource().SOURCEID <= 0)
                {

                    if (!(_DataService.GetCurrentSource().SOURCEID == -1 && String.IsNullOrEmpty(_DataService.GetCurrentSource().SOURCELABEL) && String.IsNullOrEmpty(_DataService.GetCurrentSource().SOURCETITLE)))
                    {
                        _DataService.SaveSourceModel(_DataService.GetCurrentSource(), EEditorContext.Source);
                        _DataService.GetCurrentSource().SOURCEID = _DataService.GetCurrentSource().SOURCEID;
                        _DataService.GetCurrentSource().REPOSITORYID = _DataService.GetCurrentSource().REPOSITORYID;
                    }
                }

                // open the document selector to choose from existing docs
                DocumentSelectorView docSelect = new DocumentSelectorView(EEditorContext.Source); 
                docSelect.Owner = Application.Current.MainWindow;
                docSelect.SubjTabType = EChildListTabType.ConReconDocs;
                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(docSelect);
                docSelect.ShowDialog().GetValueOrDefault();
                docSelect.Close();
                UpdateCommands();

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while linking the source to the information record. ", "Contact Fenvalix support for assistance.", ex);
            }
        }

        private bool CanFilterRecords(RowFilterArgs arg)
        {
            return true;
        }

        /// <summary>
        /// While _FilterActive is false, rows keep the grid's own visibility; otherwise each row's
        /// IsFilterMatch decides.
        /// </summary>
        private void FilterRecords(RowFilterArgs args)
        {
            if (_FilterActive)
            {
                args.Visible = ((BaseListItemModel)args.Item).IsFilterMatch;
            }
        }

        /// <summary>
        /// Best fit is offered only when the list has at least one record.
        /// </summary>
        private bool CanBestFitColumns()
        {
            if (this.InformationRecordsList != null && this.InformationRecordsList.Count > 0)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Broadcasts the request; the grid listening for this list type does the resizing.
        /// </summary>
        private void ExecuteBestFitColumns()
        {
            Messenger.Default.Send(new BestFitColumnsMessage()
            {
                ListType = EListControlTypes.Grid,
                ChildListType = EChildListTabType.ConReconDocs,
                BestFitAllColumns = true
            });
        }

        /// <summary>
        /// Process a request to choose Columns for the InformationRecord Grid
        /// </summary>
        private bool CanChooseColumns()
        {
            return true;
        }

        /// <summary>
        /// Shows the column chooser bound to this view model. On OK it copies each IsChecked into
        /// Visible and rebuilds the layout string through RefreshDisplay(true).
        /// </summary>
        private void ExecuteChooseColumns()
        {
            ColumnChooserView columnChooser = new ColumnChooserView(); ;

            columnChooser.Owner = System.Windows.Application.Current.MainWindow;
            columnChooser.DataContext = this;
                  
            // Take the current grid columns + the custom and defaults settings to update the colSettings array, before passing it onto the chooser
            ExtractColumnDetails();
            if (columnChooser.ShowDialog().GetValueOrDefault())
            {
                //Update the Actual columns as directed by the chooser

                foreach (MainGridColumnSettings col in this.ColumnSettings)
                {
                    col.Visible = col.IsChecked;
                }

                RaisePropertyChanged("ColumnSettings");
                RefreshDisplay(true);
            }

            if (columnChooser != null)
                columnChooser.Close();

            // Afterwards the selection is cleared and the grid's ItemsSource binding is removed
            // and re-applied. This needs SupportedViews[0] to hold the InfoGridView.
            SelectedInfoRecord = null;
            BindingOperations.ClearBinding(((InfoGridView)SupportedViews[0].View).childInfoGrid, DataControlBase.ItemsSourceProperty);
            ((InfoGridView)SupportedViews[0].View).childInfoGrid.SetBinding(DataControlBase.ItemsSourceProperty, InfoRecItemsBinding);
        }


        /// <summary>
        /// The view can notify that a user requested an edit function from the grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnActionRequest(object sender, EventParamArgs e)
        {
            // Routes a grid action request, such as a row activation, to the normal edit path.
            ExecuteEditItem();
        }

        #endregion

        /// <summary>
        /// Call after the grid view exists: it subscribes to grid actions, loads the navigation
        /// data the template selector uses, then applies the column layout and re-queries commands.
        /// </summary>
        public void FinishDataSetup()
        {
            //hook up our grid event notifications
            ((InfoGridView)SupportedViews[0].View).GridActionRequested += OnActionRequest;
            RaisePropertyChanged("InformationRecordsList");
            GetNavData();
            RefreshDisplay(false);
            UpdateCommands();
        }

        /// <summary>
        /// Pairs with FinishDataSetup. It must run while SupportedViews[0] still holds the view,
        /// before "SOURCE CLOSING" clears the list.
        /// </summary>
        public void UnregisterEvents()
        {
            ((InfoGridView)SupportedViews[0].View).GridActionRequested -= OnActionRequest;
        }

        /// <summary>
        /// Decides whether the template change may be applied. With no source it returns false; an
        /// unsaved source, or one cited by at most one document, returns true. For a saved source
        /// cited by, say, three documents, the user chooses between applying to all, detaching this
        /// record, or cancelling.
        /// </summary>
        private bool AllowSourceTypeSelectChange()
        {
            SOURCEVM src = _DataService.GetCurrentSource();

            if (src != null)
            {
                if (src.SOURCEID <= 0)
                    return true;  //skip this when we have a new source which hasn't been saved yet.

                List<DocListItemModel> linkedDocs = _DataService.GetDocumentsBySourceID(src.SOURCEID);

                if (linkedDocs.Count > 1)
                {
                    EApplySourceChange resp = _DialogService.ShowSourceChangeDialog(linkedDocs, EEditorContext.Source);

                    switch (resp)
                    {
                        // Cancel breaks out of the switch and reaches the final return false,
                        // which makes the setter revert.
                        case EApplySourceChange.Cancel:
                            // don't do anything
                            break;
                        case EApplySourceChange.All:
                            return true;
                        // Detaching turns the record back into a new source (ID -1), sets its
                        // source-ID field to "New", and broadcasts that value so other views show
                        // the new label.
                        case EApplySourceChange.Current_Doc:
                            //reset the label for a new source record.
                            src.SOURCEID = -1;
                            foreach (var item in src.SourceContentRecs)
                            {
                                if (item.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE)
                                    item.FIELDVALUE = "New";
                            }

                            ChangeInfoTypeValueMessage msg = new ChangeInfoTypeValueMessage()
                            { FieldInfoType = Constants.SOURCE_ID_INFOTYPECODE, NewFieldValue = "New" };
                            Messenger.Default.Send(msg);
                            //warn the addin tasklist that we've requested a new label

                            return true;  //detach all linked docs, and create a new source record to be used
                    }
                }
                else  //if there is only 1 doc, only the current Doc is affected, allow the change without warnings.
                {
                    return true;
                }
                
            }
            return false;
        }

        /// <summary>
        /// Rebuilds the source's content for its new template code, which the setter has already
        /// written, and tells the source editor view to refresh. A null or non-positive selection
        /// does nothing.
        /// </summary>
        private void ProcessSourceTypeSelectChange()
        {
            SOURCEVM src = _DataService.GetCurrentSource();
            if (src != null && _selectedSrcTemplateCode != null && _selectedSrcTemplateCode > 0)
            {

                if (src != null)
                {
                    src = _DataService.ChangeSourceType(src.SOURCETEMPLATECODE, src, EEditorContext.Source);  // re-set the type code, delete the content and create new content.

                    EditorRefreshMessage msg = new EditorRefreshMessage() { EditorContext = EEditorContext.Source };
                    Messenger.Default.Send(msg);
                }
                
            }
        }

        /// <summary>
        /// Follows the same rules as AllowSourceTypeSelectChange, with one more: a source that has
        /// no repository yet may take one without asking. It expects a loaded source, because
        /// SOURCEID is read first.
        /// </summary>
        public bool AllowRepositorySelectionChange()
        {
            SOURCEVM src = _DataService.GetCurrentSource();

            if (src.SOURCEID <= 0)  //Allow the change w/o warnings
                return true;

            if (src != null)
            {
                if (src.REPOSITORYID == null)
                    return true;


            }

            List<DocListItemModel> linkedDocs = _DataService.GetDocumentsBySourceID(src.SOURCEID);

            if (linkedDocs.Count > 1)
            {
                EApplySourceChange resp = _DialogService.ShowSourceChangeDialog(linkedDocs, EEditorContext.Source);

                switch (resp)
                {
                    case EApplySourceChange.Cancel:
                        // don't do anything
                        break;
                    case EApplySourceChange.All:
                        return true;
                    case EApplySourceChange.Current_Doc:
                        //reset the label for a new source record.
                        src.SOURCEID = -1;
                        foreach (var item in src.SourceContentRecs)
                        {
                            if (item.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE)
                                item.FIELDVALUE = "New";
                        }

                        ChangeInfoTypeValueMessage msg = new ChangeInfoTypeValueMessage() { FieldInfoType = Constants.SOURCE_ID_INFOTYPECODE, NewFieldValue = "New" };
                        Messenger.Default.Send(msg);
                        //warn the addin tasklist that we've requested a new label

                        return true;  //detach all linked docs, and create a new source record to be used
                }
            }
            else  //if there is only 1 doc, only the current Doc is affected, allow the change without warnings.
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reloads the repository view model when it is missing or belongs to a different ID; for
        /// example, REPOSITORYID 7 with a loaded repository 4 triggers a reload.
        /// </summary>
        public void ProcessRepositorySelectionChange()
        {
            SOURCEVM src = _DataService.GetCurrentSource();

            if (src != null)
            {
                if (src.Repository == null || src.Repository.REPOSITORYID != src.REPOSITORYID)
                    src.Repository = _DataService.GetRepositoryVM(src.REPOSITORYID);
            }
 
        }

        #region Cleanup
        /// <summary>
        /// Undoes the constructor's six message registrations and releases most commands.
        /// UpdateCommands must not run afterwards, since it dereferences several of the released
        /// commands.
        /// </summary>
        public void Cleanup()
        {
            // Unregister from receiving messages, but continue to broadcast them
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<ShowMediaItemMessage>(this, ShowMedia);
            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, DataLoadedMonitor);
            Messenger.Default.Unregister<AddLinkDocumentMessage>(this, AddLinkToExistingDocument);
            Messenger.Default.Unregister<TabControlChangeMessage>(this, TabControlChanged);
            Messenger.Default.Unregister<MediaActivityInProgressMessage>(this, MediaActionUpdate);

            // Release any dependencies
            this.SaveSourceCommand = null;
            this.CancelSourceEditCommand = null;
            this.ExportRecordCommand = null;
            this.RunReportCommand = null;

            this.EditItemCommand = null;
            this.EditRepositoryCommand = null;
            this.LaunchQuickURLCommand = null;
            this.LaunchReposURLCommand = null;
            this.ChooseColumnsCommand = null;
            this.BestFitColumnsCommand = null;
            this.NewItemCommand = null;
            this.DeleteItemCommand = null;
            this.UnlinkInfoRecCommand = null; ;
            this.LinkInfoRecCommand = null;
        }

        #endregion

    }
}
