/*
 * Backs an information panel that summarizes the open database: record counts, file name, size and
 * creation date, per-topic chart series, a tree map, and an activity list with delete and clear
 * commands. The constructor registers messenger handlers and restores saved panel sizes.
 * SetupSupportedViews has to run before LoadData or the FocusDataType setter, because both index
 * SupportedViews by the focus value. LoadData picks the default focus, and UpdateSummaryInfo then
 * refreshes the counts, fills the detail series for the focused topic only, and ends with
 * SetTreeMapItems. Refresh, database-change and shutdown messages later re-run or reset parts of
 * this state, and shutdown writes the panel sizes back to settings.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Charts;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Windows;

namespace Fenvalix.MainApp
{
    public class InfoViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Every count, the activity list and the database path are read through this service. No
        /// method here checks it for null.
        /// </summary>
        IDataService _DataService;
        IFenvalixDialogService _DialogService;
        IConfigService _ConfigService;
        /// <summary>
        /// Both commands are built in the constructor. They operate on the activity list held in
        /// _activityItems.
        /// </summary>
        public DelegateCommand ClearHistoryCommand { get; set; }
        public DelegateCommand DeleteActivityItemCommand { get; set; }

        /// <summary>
        /// Replaced as a whole by SetTreeMapItems on each map refresh. DbPathChange sets it to null
        /// so the previous database's map is not shown.
        /// </summary>
        List<TreeMapInfoModel> _TreeMapItems;
        string _TreeMapToolTipPattern;
        EFocusDataType _focusDataType;
        /// <summary>
        /// The five top-level counts in this block are refreshed on every UpdateSummaryInfo call,
        /// whatever the focus.
        /// </summary>
        long _subjectCount;
        long _sourceCount;
        long _infoRecCount;
        long _repositoryCount;
        long _projectCount;
        string _filename;
        string _fileSize;
        string _fileDateCreated;
        /// <summary>
        /// Holds the selected activity entries as plain objects. The delete command passes this
        /// collection unchanged to DeleteActivityTrackerItem.
        /// </summary>
        ObservableCollection<object> _SelectedActivityItems;
        ObservableCollection<ActivityItemModel> _activityItems;
        GridLength _RightColWidth;
        GridLength _TopRowHeight;
        /// <summary>
        /// From here on, most counts and series are filled only by the UpdateSummaryInfo branch for
        /// the matching focus type. A value therefore keeps its last result until that topic is
        /// focused again.
        /// </summary>
        long _surnameCount;
        ObservableCollection<SeriesPoint> _subjectTypeCollection;
        long _peopleCount;
        long _businessCount;
        long _buildingsCount;
        long _shipsCount;
        long _artifactsCount;
        ObservableCollection<InfoSeries> _docInfoSeries;
        ObservableCollection<InfoSeries> _sourceInfoSeries;
        ObservableCollection<InfoSeries> _reposInfoSeries;
        ObservableCollection<InfoSeries> _projectInfoSeries;
        long _mediaCount;
        long _mediaInPhotos;
        long _photosCount;
        long _mediaDocLinks;
        long _docsWithMediaLinks;
        long _mediaSrcLinks;
        long _SrcWithMediaLinks;
        long _mediaReposLinks;
        long _reposWithMediaLinks;
        /// <summary>
        /// The percentage fields are whole numbers, rounded from float arithmetic. The chart series
        /// get the unrounded double values instead.
        /// </summary>
        int _srcCitedPercent;
        long _srcUsedCount;
        int _srcUsedPercent;
        long _citingDocs;
        long _eventsCount;
        long _familyCount;
        long _researchTaskCount;
        long _researchTasksCompleted;
        int _tasksCompletedPercent;
        long _researchTasksHidden;
        long _researchObjCount;
        long _researchObjMetCount;
        int _researchObjMetPercent;
        long _researchObjHiddenCount;
        string _treeMapDesc;

        public ObservableCollection<ViewVM> SupportedViews { get; set; }
        public ObservableCollection<ActivityItemModel> ActivityItems
        {
            get
            {
                // Lazy load. Any code that sets the field to null makes the next read fetch a
                // fresh list from the data service.
                if (this._activityItems == null)
                {
                    _activityItems = _DataService.GetActivityTrackerList();
                }

                return _activityItems;
            }
            set
            {
                // Assigning null raises the change as well. A binding that re-reads the property
                // then goes through the lazy load above.
                _activityItems = value;
                RaisePropertyChanged("ActivityItems");
            }
        }
        public ObservableCollection<object> SelectedActivityItems
        {
            get
            {
                // Never returns null: the first read creates an empty collection, which the view
                // can then fill with the current selection.
                if (this._SelectedActivityItems == null)
                {
                    this._SelectedActivityItems = new ObservableCollection<object>();
                }
                return _SelectedActivityItems;
            }
            set
            {
                this._SelectedActivityItems = value;
                RaisePropertyChanged("SelectedActivityItems");
            }
        }
        public List<TreeMapInfoModel> TreeMapItems
        {
            get { return _TreeMapItems; }
            set
            {
                _TreeMapItems = value;
                RaisePropertyChanged("TreeMapItems");
            }
        }
        public string TreeMapToolTipPattern
        {
            get { return _TreeMapToolTipPattern; }
            set
            {
                _TreeMapToolTipPattern = value;
                RaisePropertyChanged("TreeMapToolTipPattern");
            }
        }
        public EFocusDataType FocusDataType
        {
            get { return _focusDataType; }
            set
            {
                // The field has to be assigned first, because UpdateSummaryInfo switches on
                // _focusDataType rather than on the incoming value. There is no equality check, so
                // setting the current value again still re-runs every query.
                this._focusDataType = value;
                this.UpdateSummaryInfo(true);
                // Uses the enum's numeric value as an index into SupportedViews. The list must
                // already exist, and its order from SetupSupportedViews has to line up with those
                // values, or the wrong view opens or the index throws.
                SupportedViews[(int)_focusDataType].NavigateExecute();
                RaisePropertyChanged("FocusDataType");
            }
        }
        public string Filename
        {
            get { return _filename; }
            set
            {
                _filename = value;
                RaisePropertyChanged("Filename");
            }
        }
        /// <summary>
        /// Formatted as "dd MMM yyyy" from the file's creation time in UpdateSummaryInfo.
        /// </summary>
        public string FileDateCreated
        {
            get { return _fileDateCreated; }
            set
            {
                _fileDateCreated = value;
                RaisePropertyChanged("FileDateCreated");
            }
        }
        /// <summary>
        /// Holds the size in whole kilobytes as display text, not a number, so it cannot be used
        /// for arithmetic.
        /// </summary>
        public string FileSize
        {
            get { return _fileSize; }
            set
            {
                _fileSize = value;
                RaisePropertyChanged("FileSize");
            }
        }
        public long SubjectCount
        {
            get { return _subjectCount; }
            set
            {
                _subjectCount = value;
                RaisePropertyChanged("SubjectCount");
            }
        }
        public long InfoRecCount
        {
            get { return _infoRecCount; }
            set
            {
                _infoRecCount = value;
                RaisePropertyChanged("InfoRecCount");
            }
        }
        /// <summary>
        /// Counts only SOURCE rows whose SOURCEID is above 0. SetTreeMapItems reads it to choose
        /// the empty-state text.
        /// </summary>
        public long SourceCount
        {
            get { return _sourceCount; }
            set
            {
                _sourceCount = value;
                RaisePropertyChanged("SourceCount");
            }
        }
        /// <summary>
        /// Counts only REPOSITORY rows whose REPOSITORYID is above 0. SetTreeMapItems compares it
        /// against the 200 cutoff.
        /// </summary>
        public long RepositoryCount
        {
            get { return _repositoryCount; }
            set
            {
                _repositoryCount = value;
                RaisePropertyChanged("RepositoryCount");
            }
        }
        public long ProjectCount
        {
            get { return _projectCount; }
            set
            {
                _projectCount = value;
                RaisePropertyChanged("ProjectCount");
            }
        }
        /// <summary>
        /// Starts from the saved setting or a size derived from the window in the constructor. It
        /// is written back to settings on the shutdown message.
        /// </summary>
        public GridLength RightColWidth
        {
            get { return _RightColWidth; }
            set
            {
                _RightColWidth = value;
                RaisePropertyChanged("RightColWidth");
            }
        }
        public GridLength TopRowHeight
        {
            get { return _TopRowHeight; }
            set
            {
                _TopRowHeight = value;
                RaisePropertyChanged("TopRowHeight");
            }
        }
        /// <summary>
        /// Counts NAME1LOOKUP rows with the person subject type. SetTreeMapItems uses it to choose
        /// between the empty text, the full-count text and the top-200 text.
        /// </summary>
        public long SurnameCount
        {
            get { return _surnameCount; }
            set
            {
                _surnameCount = value;
                RaisePropertyChanged("SurnameCount");
            }
        }
        /// <summary>
        /// UpdateSummaryInfo replaces the backing field directly and then raises the change by
        /// name. The setter's notification is therefore not used on that path.
        /// </summary>
        public ObservableCollection<SeriesPoint> SubjectTypeCollection
        {
            get { return _subjectTypeCollection; }
            set
            {
                _subjectTypeCollection = value;
                RaisePropertyChanged("SubjectTypeCollection");
            }
        }
        public long PeopleCount
        {
            get { return _peopleCount; }
            set
            {
                _peopleCount = value;
                RaisePropertyChanged("PeopleCount");
            }
        }
        public long BusinessCount
        {
            get { return _businessCount; }
            set
            {
                _businessCount = value;
                RaisePropertyChanged("BusinessCount");
            }
        }
        public long BuildingsCount
        {
            get { return _buildingsCount; }
            set
            {
                _buildingsCount = value;
                RaisePropertyChanged("BuildingsCount");
            }
        }
        public long ShipsCount
        {
            get { return _shipsCount; }
            set
            {
                _shipsCount = value;
                RaisePropertyChanged("ShipsCount");
            }
        }
        public long ArtifactsCount
        {
            get { return _artifactsCount; }
            set
            {
                _artifactsCount = value;
                RaisePropertyChanged("ArtifactsCount");
            }
        }
        /// <summary>
        /// Holds one InfoSeries whose two points are percentages of information records. It is
        /// rebuilt only while the focus is InfoRecord.
        /// </summary>
        public ObservableCollection<InfoSeries> DocInfoSeries
        {
            get { return _docInfoSeries; }
            set
            {
                _docInfoSeries = value;
                RaisePropertyChanged("DocInfoSeries");
            }
        }
        public ObservableCollection<InfoSeries> SourceInfoSeries
        {
            get { return _sourceInfoSeries; }
            set
            {
                _sourceInfoSeries = value;
                RaisePropertyChanged("SourceInfoSeries");
            }
        }
        public ObservableCollection<InfoSeries> ReposInfoSeries
        {
            get { return _reposInfoSeries; }
            set
            {
                _reposInfoSeries = value;
                RaisePropertyChanged("ReposInfoSeries");
            }
        }
        public ObservableCollection<InfoSeries> ProjectInfoSeries
        {
            get { return _projectInfoSeries; }
            set
            {
                _projectInfoSeries = value;
                RaisePropertyChanged("ProjectInfoSeries");
            }
        }
        public long MediaCount
        {
            get { return _mediaCount; }
            set
            {
                _mediaCount = value;
                RaisePropertyChanged("MediaCount");
            }
        }
        /// <summary>
        /// Filled from the TotalMedia field of GetMediaPhotoCount. A null value there becomes 0.
        /// </summary>
        public long MediaInPhotos
        {
            get { return _mediaInPhotos; }
            set
            {
                _mediaInPhotos = value;
                RaisePropertyChanged("MediaInPhotos");
            }
        }
        public long PhotosCount
        {
            get { return _photosCount; }
            set
            {
                _photosCount = value;
                RaisePropertyChanged("PhotosCount");
            }
        }
        public long MediaDocLinks
        {
            get { return _mediaDocLinks; }
            set
            {
                _mediaDocLinks = value;
                RaisePropertyChanged("MediaDocLinks");
            }
        }
        public long DocsWithMediaLinks
        {
            get { return _docsWithMediaLinks; }
            set
            {
                _docsWithMediaLinks = value;
                RaisePropertyChanged("DocsWithMediaLinks");
            }
        }
        public long MediaSrcLinks
        {
            get { return _mediaSrcLinks; }
            set
            {
                _mediaSrcLinks = value;
                RaisePropertyChanged("MediaSrcLinks");
            }
        }
        public long SrcWithMediaLinks
        {
            get { return _SrcWithMediaLinks; }
            set
            {
                _SrcWithMediaLinks = value;
                RaisePropertyChanged("SrcWithMediaLinks");
            }
        }
        public long MediaReposLinks
        {
            get { return _mediaReposLinks; }
            set
            {
                _mediaReposLinks = value;
                RaisePropertyChanged("MediaReposLinks");
            }
        }
        public long ReposWithMediaLinks
        {
            get { return _reposWithMediaLinks; }
            set
            {
                _reposWithMediaLinks = value;
                RaisePropertyChanged("ReposWithMediaLinks");
            }
        }
        /// <summary>
        /// Rounded share of information records with SOURCEID above 0. For example, 30 of 120 gives
        /// 25.
        /// </summary>
        public int SrcCitedPercent
        {
            get { return _srcCitedPercent; }
            set
            {
                _srcCitedPercent = value;
                RaisePropertyChanged("SrcCitedPercent");
            }
        }
        public long SrcUsedCount
        {
            get { return _srcUsedCount; }
            set
            {
                _srcUsedCount = value;
                RaisePropertyChanged("SrcUsedCount");
            }
        }
        /// <summary>
        /// Rounded share of sources cited by at least one information record. For example, 45 of 60
        /// gives 75.
        /// </summary>
        public int SrcUsedPercent
        {
            get { return _srcUsedPercent; }
            set
            {
                _srcUsedPercent = value;
                RaisePropertyChanged("SrcUsedPercent");
            }
        }
        public long CitingDocs
        {
            get { return _citingDocs; }
            set
            {
                _citingDocs = value;
                RaisePropertyChanged("CitingDocs");
            }
        }
        public long EventsCount
        {
            get { return _eventsCount; }
            set
            {
                _eventsCount = value;
                RaisePropertyChanged("EventsCount");
            }
        }
        public long FamilyCount
        {
            get { return _familyCount; }
            set
            {
                _familyCount = value;
                RaisePropertyChanged("FamilyCount");
            }
        }
        public long ResearchTaskCount
        {
            get { return _researchTaskCount; }
            set
            {
                _researchTaskCount = value;
                RaisePropertyChanged("ResearchTaskCount");
            }
        }
        public long ResearchTasksCompleted
        {
            get { return _researchTasksCompleted; }
            set
            {
                _researchTasksCompleted = value;
                RaisePropertyChanged("ResearchTasksCompleted");
            }
        }
        public int TasksCompletedPercent
        {
            get { return _tasksCompletedPercent; }
            set
            {
                _tasksCompletedPercent = value;
                RaisePropertyChanged("TasksCompletedPercent");
            }
        }
        public long ResearchTasksHidden
        {
            get { return _researchTasksHidden; }
            set
            {
                _researchTasksHidden = value;
                RaisePropertyChanged("ResearchTasksHidden");
            }
        }
        /// <summary>
        /// Also decides, in SetTreeMapItems, whether the project tree-map text says "top 200". That
        /// only works if the Project branch of UpdateSummaryInfo has run first.
        /// </summary>
        public long ResearchObjCount
        {
            get { return _researchObjCount; }
            set
            {
                _researchObjCount = value;
                RaisePropertyChanged("ResearchObjCount");
            }
        }
        public long ResearchObjMetCount
        {
            get { return _researchObjMetCount; }
            set
            {
                _researchObjMetCount = value;
                RaisePropertyChanged("ResearchObjMetCount");
            }
        }
        public int ResearchObjMetPercent
        {
            get { return _researchObjMetPercent; }
            set
            {
                _researchObjMetPercent = value;
                RaisePropertyChanged("ResearchObjMetPercent");
            }
        }
        public long ResearchObjHiddenCount
        {
            get { return _researchObjHiddenCount; }
            set
            {
                _researchObjHiddenCount = value;
                RaisePropertyChanged("ResearchObjHiddenCount");
            }
        }
        /// <summary>
        /// Text shown above the tree map. It is set only for the five known focus types.
        /// </summary>
        public string TreeMapDesc
        {
            get { return _treeMapDesc; }
            set
            {
                _treeMapDesc = value;
                RaisePropertyChanged("TreeMapDesc");
            }
        }

        /// <summary>
        /// The view models and data service are supplied by the caller.
        /// Application.Current.MainWindow must already exist when this runs, because the fallback
        /// panel sizes are derived from its dimensions.
        /// </summary>
        public InfoViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            ClearHistoryCommand = new DelegateCommand(ExecuteClearHistoryCommand, CanExecuteClearHistoryCommand);
            DeleteActivityItemCommand = new DelegateCommand(ExecuteDeleteActivityItemCommand, CanExecuteDeleteActivityItemsCommand);

            // Every string message reaches MsgMonitor, which ignores everything except the five
            // refresh strings.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<DbPathChangeMessage>(this, DbPathChange);
            // Only Action<bool> messages sent with the "CONFIRMING SHUTDOWN" token reach the
            // shutdown handler, which saves settings and unregisters this instance.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);

            // An empty setting or "0" means no size was saved. The width then falls back to half
            // the main window width less 175; for example, a 1375-wide window gives (1375 - 175) /
            // 2 = 600.
            if (string.IsNullOrEmpty(Properties.Settings.Default.InfoPanelWidth) || Properties.Settings.Default.InfoPanelWidth == "0")
            {
                // Writes the backing field so no change is raised while the view model is still
                // being built.
                _RightColWidth = XTools.GetGridLength((Application.Current.MainWindow.Width - 175) / 2, false);
            }
            else
            {
                _RightColWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.InfoPanelWidth);
            }
            // The height follows the same rule as the width. A 900-high window gives (900 - 100) /
            // 2 = 400.
            if (string.IsNullOrEmpty(Properties.Settings.Default.InfoTopRowHeight) || Properties.Settings.Default.InfoTopRowHeight == "0")
            {
                _TopRowHeight = XTools.GetGridLength((Application.Current.MainWindow.Height - 100) / 2, false);
            }
            else
            {
                _TopRowHeight = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.InfoTopRowHeight);
            }
        }
        public void SetupSupportedViews()
        {
            // Order matters: Subject, document, source, repository, project. The FocusDataType
            // setter and LoadData index this list by the numeric focus value. All five entries
            // share this view model type.
            var supportedViews = new ObservableCollection<ViewVM>()
            {
                new ViewVM ()
                {
                    ViewDisplay = "InfoSubjectView",
                    ViewType = typeof(InfoSubjectView),
                    ViewModelType = typeof(InfoViewModel),
                    UseHomeMsgType = true
                },
                new ViewVM ()
                {
                    ViewDisplay = "InfoDocumentView",
                    ViewType = typeof(InfoDocumentView),
                    ViewModelType = typeof(InfoViewModel),
                    UseHomeMsgType = true
                },
                new ViewVM ()
                {
                    ViewDisplay = "InfoSourceView",
                    ViewType = typeof(InfoSourceView),
                    ViewModelType = typeof(InfoViewModel),
                    UseHomeMsgType = true
                },
                new ViewVM ()
                {
                    ViewDisplay = "InfoReposView",
                    ViewType = typeof(InfoReposView),
                    ViewModelType = typeof(InfoViewModel),
                    UseHomeMsgType = true
                },
                new ViewVM ()
                {
                    ViewDisplay = "InfoProjectView",
                    ViewType = typeof(InfoProjectView),
                    ViewModelType = typeof(InfoViewModel),
                    UseHomeMsgType = true
                },
            };
            // Assigned without a property change, so the list should be set up before any view
            // reads it.
            this.SupportedViews = supportedViews;
        }
        /// <summary>
        /// Clears the tree map, the top-level counts and the cached activity list so numbers from
        /// the previous database are not left on screen. It re-queries only when the data service
        /// reports the database as ready. The detail counts and series keep their old values until
        /// the next refresh of their topic.
        /// </summary>
        private void DbPathChange(DbPathChangeMessage obj)
        {
            this.TreeMapItems = null;
            this.SourceCount = 0;
            this.SubjectCount = 0;
            this.InfoRecCount = 0;
            this.RepositoryCount = 0;
            this.ProjectCount = 0;
            // Clears the field directly without raising a change. The new database's list is
            // fetched on the next read of ActivityItems.
            this._activityItems = null;

            if(_DataService.FenvalixDBReady())
            {
                // The default argument is true, so the focused topic's details and the tree map
                // are rebuilt as well.
                this.UpdateSummaryInfo();
            }

        }
        /// <summary>
        /// Maps the five refresh messages onto summary updates. A message for the focused topic
        /// rebuilds that topic's details and the tree map. For example, "REFRESH THE SOURCES LIST"
        /// while the focus is Subject only refreshes the top-level counts and file info. Any other
        /// string is ignored.
        /// </summary>
        protected void MsgMonitor(string action)
        {
            if ( (action == "REFRESH THE SUBJECTS LIST" && _focusDataType == EFocusDataType.Subject)
                || (action == "REFRESH THE DOCUMENTS LIST" && _focusDataType == EFocusDataType.InfoRecord)
                || (action == "REFRESH THE SOURCES LIST" && _focusDataType == EFocusDataType.Source)
                || (action == "REFRESH THE REPOSITORIES LIST" && _focusDataType == EFocusDataType.Repository)
                || (action == "REFRESH THE PROJECTS LIST" && _focusDataType == EFocusDataType.Project) )
            {
                this.UpdateSummaryInfo(true);
            }
            else if(action == "REFRESH THE SUBJECTS LIST"
                || action == "REFRESH THE DOCUMENTS LIST"
                || action == "REFRESH THE SOURCES LIST"
                || action == "REFRESH THE REPOSITORIES LIST"
                || action == "REFRESH THE PROJECTS LIST" )
            {
                this.UpdateSummaryInfo(false);

            }

        }
        /// <summary>
        /// Must run after SetupSupportedViews. Raising ActivityItems makes the view read the list,
        /// which loads it lazily.
        /// </summary>
        public void LoadData()
        {
            this.RaisePropertiesChanged(nameof(ActivityItems));
            // Setting the configured default focus already calls UpdateSummaryInfo(true) and
            // navigates through the setter.
            this.FocusDataType = _ConfigService.GetOptions().OverviewTypeDefault;
            // The next two calls repeat a summary refresh without the map and a navigation to the
            // same view.
            this.UpdateSummaryInfo(false);
            this.SupportedViews[(int)_focusDataType].NavigateExecute();
        }
        /// <summary>
        /// Reads counts that UpdateSummaryInfo set earlier in the same pass, so it has to run after
        /// them. The {L} and {V} placeholders in the tooltip patterns are filled by the tree-map
        /// control with each item's label and value.
        /// </summary>
        void SetTreeMapItems(EFocusDataType focusType)
        {
            switch (focusType)
            {
                case EFocusDataType.Subject:
                    this.TreeMapItems = _DataService.GetSubjectMapCounts();
                    // A SurnameCount of 150 gives "shows the 150 surnames". A count of 350 gives
                    // "top 200 (of 350)". The text only describes the cutoff; the list itself
                    // comes as returned by GetSubjectMapCounts.
                    if (SurnameCount == 0)
                    {
                        TreeMapDesc = "(No surnames were used by subjects.)";
                    }
                    else if (SurnameCount <= 200)
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the {SurnameCount} surnames used most frequently by subjects.)");
                    }
                    else
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the top 200 (of {SurnameCount}) surnames used most frequently by subjects.)");
                    }
                    this.TreeMapToolTipPattern = "{L}: Used by {V} subjects";
                    break;
                case EFocusDataType.InfoRecord:
                    // The description is fixed here and does not depend on any count.
                    this.TreeMapItems = _DataService.GetInfoRecMapCounts(0);
                    this.TreeMapDesc = string.Format($"(The graphic below shows the most frequently used Information Record types.)");
                    this.TreeMapToolTipPattern = "{L}: {V} Information Records";
                    break;
                case EFocusDataType.Source:
                    this.TreeMapItems = _DataService.GetSourceMapCounts();
                    // Unlike the other branches, this empty-state text has no parentheses.
                    if (SourceCount == 0)
                    {
                        TreeMapDesc = "No sources have been created.";
                    }
                    else
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the most frequently used source types.)");
                    }
                    this.TreeMapToolTipPattern = "{L}: Type of source in {V} Source Records";
                    break;
                case EFocusDataType.Repository:
                    this.TreeMapItems = _DataService.GetReposSourceMapCounts();
                    // RepositoryCount excludes ids of 0 or below, so a database holding only such
                    // rows shows the empty text.
                    if (RepositoryCount == 0)
                    {
                        TreeMapDesc = "(No source tagged a repository.)";
                    }
                    else if(RepositoryCount <= 200)
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the repositories tagged most frequently by the sources.)");

                    }
                    else
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the top 200 (of {RepositoryCount}) repositories tagged most frequently by the sources.)");
                    }
                    this.TreeMapToolTipPattern = "{L}: Repository in {V} Source Records";
                    break;
                case EFocusDataType.Project:
                    this.TreeMapItems = _DataService.GetProjectMapCounts();
                    // The empty text depends on ProjectCount. The 200 cutoff compares
                    // ResearchObjCount, and the text then quotes ProjectCount.
                    if (ProjectCount == 0)
                    {
                        TreeMapDesc = "(No research objectives were entered for projects).";
                    }
                    else if(ResearchObjCount <= 200)
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the projects having the most research objectives.)");
                    }
                    else
                    {
                        TreeMapDesc = string.Format($"(The graphic below shows the top 200 (of {ProjectCount}) projects having the most research objectives.)");

                    }
                    this.TreeMapToolTipPattern = "{L}: Has {V} research objectives.";
                    break;
                default:
                    // An unknown focus leaves TreeMapDesc and the tooltip pattern unchanged.
                    this.TreeMapItems = null;
                    break;
            }
        }
        /// <summary>
        /// Always refreshes the five top-level counts and the file info. When updateMap is true it
        /// also rebuilds the focused topic's counts and series, then the tree map. Each percentage
        /// guards against a zero denominator by returning 0.
        /// </summary>
        void UpdateSummaryInfo(bool updateMap = true)
        {
            this.SubjectCount = _DataService.GetDataAccess().GetCount<SUBJECT>();
            // Passes a raw WHERE clause, so rows with a SOURCEID of 0 or below are not counted.
            // The repository count below does the same.
            this.SourceCount = _DataService.GetDataAccess().GetCount<SOURCE>("Where SOURCEID > 0");
            this.RepositoryCount = _DataService.GetDataAccess().GetCount<REPOSITORY>("Where REPOSITORYID > 0");
            this.InfoRecCount = _DataService.GetDataAccess().GetCount<DOCUMENT>();
            this.ProjectCount = _DataService.GetDataAccess().GetCount<PROJECT>();


            // Get the database file info
            var docPath = _DataService.GetDbPath();
            this.Filename = Path.GetFileName(docPath);
            // FileInfo.Length throws FileNotFoundException if nothing exists at the returned path,
            // which would abort the refresh at this point.
            var dbFileInfo = new FileInfo(docPath);
            // Integer division truncates to whole kilobytes; for example, 1,536,000 bytes gives
            // 1500. The result is then grouped by the current UI culture, such as "1,500".
            this.FileSize = (dbFileInfo.Length / 1024).ToString("N0", CultureInfo.CurrentUICulture);
            this.FileDateCreated = dbFileInfo.CreationTime.ToString("dd MMM yyyy");


            if (updateMap)
            {
                switch (this._focusDataType)
                {
                    case EFocusDataType.Subject:
                        // The GetCount overload taking a value and a column name counts rows whose
                        // SUBJECTTYPE matches the given subject type.
                        this.SurnameCount = _DataService.GetDataAccess().GetCount<NAME1LOOKUP>((int)ESubjectType.Person, "SUBJECTTYPE");
                        this.PeopleCount = _DataService.GetDataAccess().GetCount<SUBJECT>((int)ESubjectType.Person, "SUBJECTTYPE");
                        this.BusinessCount = _DataService.GetDataAccess().GetCount<SUBJECT>((int)ESubjectType.Organization, "SUBJECTTYPE");
                        this.BuildingsCount = _DataService.GetDataAccess().GetCount<SUBJECT>((int)ESubjectType.Building, "SUBJECTTYPE");
                        this.ShipsCount = _DataService.GetDataAccess().GetCount<SUBJECT>((int)ESubjectType.Ship, "SUBJECTTYPE");
                        this.ArtifactsCount = _DataService.GetDataAccess().GetCount<SUBJECT>((int)ESubjectType.Artifact, "SUBJECTTYPE");

                        // Built into the backing field and announced once afterwards, so the chart
                        // receives a complete five-point collection. The Building point takes its
                        // text from GetLabel, while the other four use MemberName.
                        this._subjectTypeCollection = new ObservableCollection<SeriesPoint>();
                        this._subjectTypeCollection.Add(new SeriesPoint(ESubjectType.Person.MemberName(), (double)PeopleCount));
                        this._subjectTypeCollection.Add(new SeriesPoint(ESubjectType.Organization.MemberName(), (double)BusinessCount));
                        this._subjectTypeCollection.Add(new SeriesPoint(ESubjectType.Building.GetLabel(), (double)BuildingsCount));
                        this._subjectTypeCollection.Add(new SeriesPoint(ESubjectType.Ship.MemberName(), (double)ShipsCount));
                        this._subjectTypeCollection.Add(new SeriesPoint(ESubjectType.Artifact.MemberName(), (double)ArtifactsCount));

                        this.RaisePropertiesChanged(nameof (SubjectTypeCollection));
                        break;
                    case EFocusDataType.InfoRecord:
                        this.MediaCount = _DataService.GetDataAccess().GetCount<MEDIA>();
                        var typePhotoUsage = _DataService.GetDataAccess().GetMediaPhotoCount();
                        var typeDocUsage = _DataService.GetDataAccess().GetMediaUseageByType((int)EMediaOwnerType.DOCUMENT);

                        // The usage results carry nullable totals, and a null total is stored as
                        // 0.
                        this.MediaInPhotos = (long)(typePhotoUsage.TotalMedia ?? 0);
                        this.PhotosCount = (long)(typePhotoUsage.TotalDocs ?? 0);
                        this.MediaDocLinks = (long)(typeDocUsage.TotalMediaLinks ?? 0);
                        this.DocsWithMediaLinks = (long)(typeDocUsage.TotalDocs ?? 0);
                        // Counts documents whose SOURCEID is above 0. It is the numerator for the
                        // cited-source percentage.
                        long srcInDoc = _DataService.GetDataAccess().GetCount<DOCUMENT>("Where SOURCEID > 0");
                        // Uses _infoRecCount, which was set at the top of this same call. An empty
                        // table gives 0 instead of dividing by zero.
                        this.SrcCitedPercent = _infoRecCount > 0 ? (int)(Math.Round(((float)srcInDoc / (float)_infoRecCount * 100.0))) : 0;
                        this._docInfoSeries = new ObservableCollection<InfoSeries>();
                        InfoSeries ds1 = new InfoSeries();
                        ds1.Category = "% of Information Records";
                        ds1.Values = new ObservableCollection<HintedSeriesPoint>();
                        // Chart values are unrounded doubles. With 30 of 120 records citing a
                        // source, the point is 25.0, and the third argument is its hint text.
                        ds1.Values.Add(new HintedSeriesPoint("Cite Source", _infoRecCount > 0 ? (((double)srcInDoc / (double)_infoRecCount) * 100) : 0, "% of Information Records cite a source."));
                        ds1.Values.Add(new HintedSeriesPoint("Media Attached", _infoRecCount > 0 ? (((double)this.DocsWithMediaLinks / (double)_infoRecCount) * 100) : 0, "% of Information Records have media attached."));
                        this._docInfoSeries.Add(ds1);

                        this.RaisePropertiesChanged(nameof (DocInfoSeries));
                        break;
                    case EFocusDataType.Source:
                        var typeSrcCiteCount = _DataService.GetDataAccess().GetSourcesCitedByDocs();
                        // SourcesCited and CitingDocs come from one query result. A null in either
                        // becomes 0.
                        this.SrcUsedCount = (long)(typeSrcCiteCount.SourcesCited ?? 0);
                        this.CitingDocs = (long)(typeSrcCiteCount.CitingDocs ?? 0);
                        // For example, 45 cited sources out of 60 gives 45 / 60 * 100 = 75. A
                        // SourceCount of 0 gives 0.
                        this.SrcUsedPercent = _sourceCount > 0 ? (int)(Math.Round(((float)this.SrcUsedCount / (float)_sourceCount * 100.0))) : 0;

                        var typeSrcUsage = _DataService.GetDataAccess().GetMediaUseageByType((int)EMediaOwnerType.SOURCE);
                        this.MediaSrcLinks = (long)(typeSrcUsage.TotalMediaLinks ?? 0);
                        this.SrcWithMediaLinks = (long)(typeSrcUsage.TotalDocs ?? 0);

                        this._sourceInfoSeries = new ObservableCollection<InfoSeries>();
                        InfoSeries src1 = new InfoSeries();
                        src1.Category = "% of Sources";
                        src1.Values = new ObservableCollection<HintedSeriesPoint>();
                        src1.Values.Add(new HintedSeriesPoint("Cited by Info Record", _sourceCount > 0 ? (((double)this.SrcUsedCount / (double)_sourceCount) * 100) : 0, "% of Sources were cited by an Information Record."));
                        src1.Values.Add(new HintedSeriesPoint("Media Attached", _sourceCount > 0 ? (((double)this.SrcWithMediaLinks / (double)_sourceCount) * 100) : 0, "% of Sources have media attached."));
                        this._sourceInfoSeries.Add(src1);

                        this.RaisePropertiesChanged(nameof (SourceInfoSeries));
                        break;
                    case EFocusDataType.Repository:
                        // Only one point is shown for repositories: the share that has media
                        // attached.
                        this._reposInfoSeries = new ObservableCollection<InfoSeries>();

                        var typeReposUsage = _DataService.GetDataAccess().GetMediaUseageByType((int)EMediaOwnerType.REPOSITORY);
                        this.MediaReposLinks = (long)(typeReposUsage.TotalMediaLinks ?? 0);
                        this.ReposWithMediaLinks = (long)(typeReposUsage.TotalDocs ?? 0);
                        InfoSeries ds3 = new InfoSeries();
                        ds3.Category = "% of Repositories";
                        ds3.Values = new ObservableCollection<HintedSeriesPoint>();
                        // ReposWithMediaLinks is divided by the count of repositories with an id
                        // above 0. Any rows outside that filter are not part of the denominator.
                        ds3.Values.Add(new HintedSeriesPoint("Media Attached", _repositoryCount > 0 ? (((double)this.ReposWithMediaLinks / (double)_repositoryCount) * 100) : 0, "% of Repositories have media attached."));
                        this._reposInfoSeries.Add(ds3);

                        this.RaisePropertiesChanged(nameof(ReposInfoSeries));
                        break;
                    case EFocusDataType.Project:
                        this.ResearchTaskCount = _DataService.GetDataAccess().GetCount<RESEARCHTASK>();
                        // Uses the same value-and-column overload as the subject counts above,
                        // here matching 1 in the COMPLETED column. The HIDDEN counts below work
                        // the same way.
                        this.ResearchTasksCompleted = _DataService.GetDataAccess().GetCount<RESEARCHTASK>(1, "COMPLETED");
                        // For example, 8 completed out of 12 tasks gives 66.67, which rounds to
                        // 67.
                        this.TasksCompletedPercent = _researchTaskCount > 0 ? (int)(Math.Round(((float)this._researchTasksCompleted / (float)_researchTaskCount * 100.0))) : 0;
                        this.ResearchTasksHidden = _DataService.GetDataAccess().GetCount<RESEARCHTASK>(1, "HIDDEN");

                        this.ResearchObjCount = _DataService.GetDataAccess().GetCount<RESEARCHOBJECTIVE>();
                        this.ResearchObjMetCount = _DataService.GetDataAccess().GetCount<RESEARCHOBJECTIVE>(1, "COMPLETED");
                        this.ResearchObjHiddenCount = _DataService.GetDataAccess().GetCount<RESEARCHOBJECTIVE>(1, "HIDDEN");
                        this.ResearchObjMetPercent = _researchObjCount > 0 ? (int)(Math.Round(((float)this._researchObjMetCount / (float)_researchObjCount * 100.0))) : 0;

                        this._projectInfoSeries = new ObservableCollection<InfoSeries>();
                        // The label carries the total on a second line, such as "Objectives" then
                        // "(Total: 12)". The same label is reused in both series so their points
                        // line up.
                        string objLbl = $"Objectives{Environment.NewLine}(Total: {ResearchObjCount.ToString()})";
                        string taskLbl = $"Tasks{Environment.NewLine}(Total: {ResearchTaskCount.ToString()})";

                        // Two series with the same two labels: one holds completed percentages,
                        // the other hidden percentages, each for objectives and for tasks.
                        InfoSeries pis1 = new InfoSeries();
                        pis1.Category = "Completed";
                        pis1.Values = new ObservableCollection<HintedSeriesPoint>();
                        pis1.Values.Add(new HintedSeriesPoint(objLbl, ResearchObjCount > 0 ? (((double)this.ResearchObjMetCount / (double)ResearchObjCount) * 100) : 0,  "% of Research Objectives have been completed."));
                        pis1.Values.Add(new HintedSeriesPoint(taskLbl, ResearchTaskCount > 0 ? (((double)this.ResearchTasksCompleted / (double)ResearchTaskCount) * 100) : 0, "% of Research Tasks have been completed."));
                        this._projectInfoSeries.Add(pis1);

                        InfoSeries pis2 = new InfoSeries();
                        pis2.Category = "Hidden/Archived";
                        pis2.Values = new ObservableCollection<HintedSeriesPoint>();
                        pis2.Values.Add(new HintedSeriesPoint(objLbl, ResearchObjCount > 0 ? (((double)this.ResearchObjHiddenCount / (double)ResearchObjCount) * 100) : 0, "% of Research Objectives are hidden (archived)."));
                        pis2.Values.Add(new HintedSeriesPoint(taskLbl, ResearchTaskCount > 0 ? (((double)this.ResearchTasksHidden / (double)ResearchTaskCount) * 100) : 0, "% of Research Tasks are hidden (archived)."));
                        this._projectInfoSeries.Add(pis2);

                        this.RaisePropertiesChanged(nameof (ProjectInfoSeries));
                        break;
                }
                // Runs after the switch so the description thresholds see the counts that were
                // just refreshed.
                this.SetTreeMapItems(this._focusDataType);
            }
        }
        #region GeneralTabLogic
        /// <summary>
        /// SelectedActivityItems never returns null, so the button is enabled only while at least
        /// one entry is selected.
        /// </summary>
        private bool CanExecuteDeleteActivityItemsCommand()
        {
            return this.SelectedActivityItems != null && this.SelectedActivityItems.Count > 0;
        }
        private void ExecuteDeleteActivityItemCommand()
        {
            // The selection is passed as it stands. The list is then fetched again so deleted
            // entries disappear from view.
            _DataService.DeleteActivityTrackerItem(this.SelectedActivityItems);
            // Setting null first raises a change. A binding that reads the property at that moment
            // takes the lazy load in the getter.
            this.ActivityItems = null;
            this.ActivityItems = _DataService.GetActivityTrackerList();
        }
        /// <summary>
        /// Clearing is always allowed, even when the activity list is already empty.
        /// </summary>
        private bool CanExecuteClearHistoryCommand()
        {

            return true;
        }
        private void ExecuteClearHistoryCommand()
        {
            // Clears the tracker through the data service and then reloads, so the view shows
            // whatever list remains.
            _DataService.ClearActivityTrackerList();
            this.ActivityItems = null;
            this.ActivityItems = _DataService.GetActivityTrackerList();

        }
        /// <summary>
        /// Runs when the shutdown message with the "CONFIRMING SHUTDOWN" token arrives. It drops
        /// the cached activity list and stops all messenger delivery to this instance, so later
        /// refresh or database-change messages are not handled.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> obj)
        {
            this._activityItems = null;
            Messenger.Default.Unregister(this);

            //Save the panel sizes to User.config so we can restore them when the window is reloaded at startup

            Properties.Settings.Default.InfoPanelWidth = XTools.ConvertGLToSettingsStr(this._RightColWidth);
            // Both sizes are converted back to the same settings string form that the constructor
            // reads at startup.
            Properties.Settings.Default.InfoTopRowHeight = XTools.ConvertGLToSettingsStr(this._TopRowHeight);
            // Settings.Save persists the user-scoped values. Without this call the two assignments
            // above would be lost when the application exits.
            Properties.Settings.Default.Save();

        }
        #endregion
    }
}
