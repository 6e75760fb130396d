/*
 * Drives a three-page wizard that merges two records of the same kind: subjects, sources,
 * repositories or information records. The data service loads the two items into merge libraries
 * numbered 1 and 2. SetupMerge loads both items and runs the prerequisite checks, then builds
 * either a lone prerequisites page or the selection and conflicts pages. SelectionProcessing
 * compares the two items field by field, filling the shared ContentValues and ContentOptions
 * dictionaries and the FieldConflicts list shown to the user. PerformMerge checks that it gets the
 * same ids and kind that SetupMerge prepared, writes the chosen values onto the target item and
 * asks the data service to save it. The calls must come in that order, because each step reads
 * fields the previous one filled, and Cleanup drops that state.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;

using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataService;
using Fenvalix.Models;
using System.Windows;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Each bindable property below raises RaisePropertyChanged, inherited from
    /// FenvalixPanelViewModel, with its own name so the wizard pages refresh when a value is
    /// replaced.
    /// </summary>
    public class MergeWizardViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// The data service owns both merge libraries and does all the loading, conflict lookup,
        /// comparison text conversion and saving. The config service supplies the option that
        /// decides whether the merged record is shown afterwards. The dialog service is stored
        /// alongside them.
        /// </summary>
        readonly IDataService _DataService;
        readonly IFenvalixDialogService _DialogService;
        readonly IConfigService _ConfigService;

        /// <summary>
        /// Backing list for Pages. It is null after construction and after Cleanup, and SetupMerge
        /// creates it on demand.
        /// </summary>
        private ObservableCollection<MergeWizardPageModel> _Pages;

        /// <summary>
        /// Page models for the prerequisites page (1), the target selection page (2) and the field
        /// conflicts page (3). SetupMerge fills Pages with either page 1 alone or pages 2 and 3
        /// together, never all three at once.
        /// </summary>
        private MergeWizardPageModel mwpm1;
        private MergeWizardPageModel mwpm2;
        private MergeWizardPageModel mwpm3;

        /// <summary>
        /// Ids and record kind from the last SetupMerge that reached the selection page.
        /// PerformMerge refuses to run unless its arguments match them. A blocked setup stores an
        /// empty list and ncHome, so a merge cannot be started from the prerequisites page.
        /// </summary>
        private List<long> lastIDset;
        private ENavigation_Class lastDataType;

        /// <summary>
        /// Field layout taken from library 1's merge source layout by the source and information
        /// record preparation methods.
        /// </summary>
        private ChangeTrackingCollection<FieldModelVM> FieldsCollection;
        /// <summary>
        /// Maps a field group name to the value the merged record will receive. The group name is
        /// either a column name such as Name1 or an INFODESCCODE written as text for templated
        /// records.
        /// </summary>
        private Dictionary<string, string> ContentValues;
        /// <summary>
        /// Same keys as ContentValues. Each entry holds the FieldConflictModel the user resolves,
        /// or null when the two items agree or one of them is blank. CompareFields always adds to
        /// both dictionaries together, which keeps their key sets identical.
        /// </summary>
        private Dictionary<string, FieldConflictModel> ContentOptions;
        /// <summary>
        /// Id of the record that survives the merge. The Process methods set it just before saving,
        /// PerformMerge returns it through RecordID, and it stays 0 when a merge stops before that
        /// point.
        /// </summary>
        private long MergeRecordID;

        private List<string> _ConflictList;
        /// <summary>
        /// Library number of the merge target, 1 or 2. SelectionProcessing fixes it and passes it
        /// as the default choice for every conflict.
        /// </summary>
        private int _SelectedItemLibNum;
        /// <summary>
        /// INFODESCCODE of the information record's description field, captured by
        /// CompareDocumentFields and used by ProcessDocumentFields. It is null when the layout has
        /// no description field or the record kind is not a document.
        /// </summary>
        private long? _DescriptionKey;

        /// <summary>
        /// Set to Add by every SetupMerge call.
        /// </summary>
        public EEditMode CurrentOp { get; set; }

        private MergeWizardPageModel _selectedWizardPage;
        public MergeWizardPageModel SelectedWizardPage
        {
            get
            {
                return _selectedWizardPage;
            }
            set
            {
                // EnableNext is raised along with the page because it is computed from the page
                // number.
                _selectedWizardPage = value;
                RaisePropertyChanged("EnableNext");
                RaisePropertyChanged("SelectedWizardPage");
            }
        }
        /// <summary>
        /// True only on pages numbered above 1. It is false when no page is selected, so the first
        /// page shown never offers Back.
        /// </summary>
        public bool EnableBack
        {
            get
            {
                return ((SelectedWizardPage != null) && (SelectedWizardPage.PageNo > 1));
            }
        }
        /// <summary>
        /// True when no page is selected and on pages 1 and 2. It is false on page 3, the conflicts
        /// page, which is the last one.
        /// </summary>
        public bool EnableNext
        {
            get
            {
                return ((SelectedWizardPage == null) || (SelectedWizardPage.PageNo < 3));
            }
        }
        /// <summary>
        /// Detail lines from the prerequisite checks of the last SetupMerge. A non-empty list means
        /// the wizard shows only the prerequisites page.
        /// </summary>
        public List<string> ConflictList
        {
            get
            {
                return _ConflictList;
            }
            set
            {
                _ConflictList = value;
                RaisePropertyChanged("ConflictList");
            }
        }

        private string _ErrorMsg1;
        /// <summary>
        /// Summary messages for the prerequisites page. SetupMerge clears all three at the start of
        /// each run, then sets only the messages whose checks found problems.
        /// </summary>
        public string ErrorMsg1
        {
            get
            {
                return _ErrorMsg1;
            }
            set
            {
                _ErrorMsg1 = value;
                RaisePropertyChanged("ErrorMsg1");
            }
        }
        private string _ErrorMsg2;
        public string ErrorMsg2
        {
            get
            {
                return _ErrorMsg2;
            }
            set
            {
                _ErrorMsg2 = value;
                RaisePropertyChanged("ErrorMsg2");
            }
        }
        private string _ErrorMsg3;
        public string ErrorMsg3
        {
            get
            {
                return _ErrorMsg3;
            }
            set
            {
                _ErrorMsg3 = value;
                RaisePropertyChanged("ErrorMsg3");
            }
        }

        private ObservableCollection<FieldConflictModel> _FieldConflicts;
        /// <summary>
        /// Fields whose values differ between the two items, rebuilt by SelectionProcessing for the
        /// conflicts page. The list holds the same FieldConflictModel objects stored in
        /// ContentOptions, so the choices the user makes here are what the Process methods read.
        /// </summary>
        public ObservableCollection<FieldConflictModel> FieldConflicts
        {
            get
            {
                return _FieldConflicts;
            }
            set
            {
                _FieldConflicts = value;
                RaisePropertyChanged("FieldConflicts");
            }
        }

        private bool _ShowConflictsList;
        /// <summary>
        /// SelectionProcessing always sets this together with ShowNoConflictsMsg, as its exact
        /// negation, so the conflicts page shows either the list or a no-conflicts message.
        /// </summary>
        public bool ShowConflictsList
        {
            get
            {
                return _ShowConflictsList;
            }
            set
            {
                _ShowConflictsList = value;
                RaisePropertyChanged("ShowConflictsList");
            }
        }

        private bool _ShowNoConflictsMsg;
        public bool ShowNoConflictsMsg
        {
            get
            {
                return _ShowNoConflictsMsg;
            }
            set
            {
                _ShowNoConflictsMsg = value;
                RaisePropertyChanged("ShowNoConflictsMsg");
            }
        }

        private bool _DisplayInEditor;
        /// <summary>
        /// Copied from the DisplayMergedRecord option at setup and handed back by PerformMerge as
        /// DisplayRec.
        /// </summary>
        public bool DisplayInEditor
        {
            get
            {
                return _DisplayInEditor;
            }
            set
            {
                _DisplayInEditor = value;
                RaisePropertyChanged("DisplayInEditor");
            }
        }

        private string _Page2Text;
        /// <summary>
        /// Instruction text for the selection page, chosen by SetupMerge according to the record
        /// kind.
        /// </summary>
        public string Page2Text
        {
            get
            {
                return _Page2Text;
            }
            set
            {
                _Page2Text = value;
                RaisePropertyChanged("Page2Text");
            }
        }

        private ObservableCollection<WizardSelectionModel> _Selections;
        /// <summary>
        /// The two candidates for the surviving id. Index 0 always comes from library 1 and index 1
        /// from library 2, and SelectionProcessing relies on that order.
        /// </summary>
        public ObservableCollection<WizardSelectionModel> Selections
        {
            get
            {
                return _Selections;
            }
            set
            {
                _Selections = value;
                RaisePropertyChanged("Selections");
            }
        }
        private WizardSelectionModel _SelectedItem;
        /// <summary>
        /// Bound selected candidate. Each Process method matches its FenvalixID against both
        /// libraries' ids to find the target, so it must be set before PerformMerge.
        /// </summary>
        public WizardSelectionModel SelectedItem
        {
            get
            {
                return _SelectedItem;
            }
            set
            {
                _SelectedItem = value;
                RaisePropertyChanged("SelectedItem");
            }
        }

        public ObservableCollection<MergeWizardPageModel> Pages
        {
            get
            {
                return _Pages;
            }
            set
            {
                _Pages = value;
                RaisePropertyChanged("Pages");
            }
        }

        /// <summary>
        /// Only stores the services and creates the empty id list. Pages, selections and
        /// dictionaries are built later by SetupMerge and SelectionProcessing.
        /// </summary>
        public MergeWizardViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            lastIDset = new List<long>();
            _Pages = null;
        }

        /// <summary>
        /// Loads both subjects into merge libraries 1 and 2, then builds the two selection entries
        /// with library 1 preselected. Unlike the source and document variants, this method loads
        /// the libraries itself, and SetupMerge's subject branch depends on that.
        /// </summary>
        private void PrepareWizardSubjectData(List<long> idset)
        {
            _DataService.SetupMergeLibs(idset, ENavigation_Class.ncSubject);
            SubjectDataModelVM sd1 = _DataService.GetMergeSubject(1);
            SubjectDataModelVM sd2 = _DataService.GetMergeSubject(2);

            WizardSelectionModel wsm1 = new WizardSelectionModel();
            wsm1.FenvalixID = sd1.SUBJECT.SUBJECTID;
            wsm1.IsSelected = true;
            // The label is the id in brackets, then " - ", then the full name BuildFullName makes
            // from the four name parts for this subject type. For id 42 it starts "[42] - ".
            wsm1.Text = string.Format("[{0}] - {1}", sd1.SUBJECT.SUBJECTID, _DataService.BuildFullName(sd1.SUBJECT.Name1, sd1.SUBJECT.Name2, sd1.SUBJECT.Name3, sd1.SUBJECT.Name4, (ESubjectType)sd1.SUBJECT.SUBJECTTYPE));
            ObservableCollection<WizardSelectionModel> wsl = new ObservableCollection<WizardSelectionModel>();
            wsl.Add(wsm1);
            WizardSelectionModel wsm2 = new WizardSelectionModel();
            wsm2.FenvalixID = sd2.SUBJECT.SUBJECTID;
            wsm2.IsSelected = false;
            wsm2.Text = string.Format("[{0}] - {1}", sd2.SUBJECT.SUBJECTID, _DataService.BuildFullName(sd2.SUBJECT.Name1, sd2.SUBJECT.Name2, sd2.SUBJECT.Name3, sd2.SUBJECT.Name4, (ESubjectType)sd2.SUBJECT.SUBJECTTYPE));
            wsl.Add(wsm2);
            Selections = wsl;
        }
        /// <summary>
        /// Works on the two sources SetupMerge's source branch has already loaded and checked. Each
        /// entry is labelled "[id] - label", and library 1's entry is listed first and preselected.
        /// </summary>
        private void PrepareWizardSourceData(SOURCEVM source1, SOURCEVM source2)
        {
            FieldsCollection = _DataService.GetMergeSourceLayout(1).Fields;

            WizardSelectionModel wsm1 = new WizardSelectionModel();
            wsm1.FenvalixID = source1.SOURCEID;
            wsm1.IsSelected = true;
            wsm1.Text = string.Format("[{0}] - {1}", source1.SOURCEID, source1.SOURCELABEL);
            ObservableCollection<WizardSelectionModel> wsl = new ObservableCollection<WizardSelectionModel>();
            wsl.Add(wsm1);
            WizardSelectionModel wsm2 = new WizardSelectionModel();
            wsm2.FenvalixID = source2.SOURCEID;
            wsm2.IsSelected = false;
            wsm2.Text = string.Format("[{0}] - {1}", source2.SOURCEID, source2.SOURCELABEL);
            wsl.Add(wsm2);
            Selections = wsl;
        }
        /// <summary>
        /// Same pattern for information records, labelled by each record's title from
        /// GetDocumentTitle with the flag set to true.
        /// </summary>
        private void PrepareWizardDocumentData(DocumentDataModelVM doc1, DocumentDataModelVM doc2)
        {
            FieldsCollection = _DataService.GetMergeSourceLayout(1).Fields;

            WizardSelectionModel wsm1 = new WizardSelectionModel();
            wsm1.FenvalixID = doc1.DocumentID;
            wsm1.IsSelected = true;
            wsm1.Text = doc1.GetDocumentTitle(_DataService, true);
            ObservableCollection<WizardSelectionModel> wsl = new ObservableCollection<WizardSelectionModel>();
            wsl.Add(wsm1);
            WizardSelectionModel wsm2 = new WizardSelectionModel();
            wsm2.FenvalixID = doc2.DocumentID;
            wsm2.IsSelected = false;
            wsm2.Text = doc2.GetDocumentTitle(_DataService, true);
            wsl.Add(wsm2);
            Selections = wsl;
        }
        /// <summary>
        /// Loads both repositories into the merge libraries itself, because SetupMerge runs no
        /// prerequisite check for repositories before this call.
        /// </summary>
        private void PrepareWizardRepositoryData(List<long> idset)
        {
            _DataService.SetupMergeLibs(idset, ENavigation_Class.ncRepository);
            REPOSITORYVM sd1 = _DataService.GetMergeRepository(1);
            REPOSITORYVM sd2 = _DataService.GetMergeRepository(2);

            WizardSelectionModel wsm1 = new WizardSelectionModel();
            wsm1.FenvalixID = sd1.REPOSITORYID;
            wsm1.IsSelected = true;
            wsm1.Text = string.Format("[{0}] - {1}", sd1.REPOSITORYID, sd1.REPOSITORYNAME);
            ObservableCollection<WizardSelectionModel> wsl = new ObservableCollection<WizardSelectionModel>();
            wsl.Add(wsm1);
            WizardSelectionModel wsm2 = new WizardSelectionModel();
            wsm2.FenvalixID = sd2.REPOSITORYID;
            wsm2.IsSelected = false;
            wsm2.Text = string.Format("[{0}] - {1}", sd2.REPOSITORYID, sd2.REPOSITORYNAME);
            wsl.Add(wsm2);
            Selections = wsl;
        }

        /// <summary>
        /// Prepares the wizard for merging the items in idset. The subject, source and information
        /// record branches read its first two entries, and SetupMergeLibs receives the whole list.
        /// The method returns false only for a record kind it does not handle. When a prerequisite
        /// fails it still returns true but leaves only the prerequisites page, so callers must
        /// check ConflictList or Pages to know whether the merge can go on.
        /// </summary>
        public bool SetupMerge(List<long> idset, ENavigation_Class dataType)
        {
            CurrentOp = EEditMode.Add;
            DisplayInEditor = _ConfigService.GetOptions().DisplayMergedRecord;

            // Clearing first keeps messages from an earlier run off the prerequisites page when
            // this run's checks pass.
            ErrorMsg1 = "";
            ErrorMsg2 = "";
            ErrorMsg3 = "";
            ESyncType syncType = ESyncType.Manual;

            // Pages is created only when missing, after construction or Cleanup. Otherwise the
            // same collection is cleared and refilled below.
            if (_Pages == null) {
                _Pages = new ObservableCollection<MergeWizardPageModel>();
            }
            switch (dataType)
            {
                case ENavigation_Class.ncSubject:
                    syncType = ESyncType.Subject;
                    // The first subject check finds information records linked to both subjects.
                    // The second compares external sync ids for the pair. Each check sets its own
                    // summary message, and their detail lines are joined into a single
                    // ConflictList.
                    var dpTypeConflicts = _DataService.GetSubjDocConflicts(idset[0], idset[1]);
                    if (dpTypeConflicts.Count > 0)
                    {
                        ErrorMsg1 = "Subjects being merged cannot each be linked to the same Information Record.  Determine which has the set of details you want to keep, and unlink the other.";
                    }
                    var extIdConflicts = _DataService.GetSyncConflicts(syncType, idset[0], idset[1]);
                    if (extIdConflicts.Count > 0)
                    {
                        ErrorMsg2 = "When items being merged are linked to the same external file, each must have the same external IDs (RINs, User ID, AFN, FSFT).";
                    }
                    dpTypeConflicts.AddRange(extIdConflicts);
                    ConflictList = dpTypeConflicts;

                    // Any prerequisite conflict stops the wizard at page 1. Clearing lastIDset and
                    // storing ncHome makes a later PerformMerge for these ids return false, and
                    // SelectionProcessing does nothing.
                    if (ConflictList.Count > 0) {
                        _Pages.Clear();
                        mwpm1 = new MergeWizardPageModel();         // prerequisites check
                        mwpm1.Title = "Page 1";
                        mwpm1.PanelControl = new WizPage1();
                        mwpm1.PageNo = 1;
                        _Pages.Add(mwpm1);
                        RaisePropertyChanged("Pages");

                        lastIDset.Clear();
                        lastDataType = ENavigation_Class.ncHome;
                        return true;
                    }

                    PrepareWizardSubjectData(idset);
                    Page2Text = "Select which Subject ID should be used for the new (merged) subject:";
                    break;

                case ENavigation_Class.Source:
                    syncType = ESyncType.Source;
                    // Sources are loaded here rather than in PrepareWizardSourceData, because the
                    // template and repository checks need both items before any page is built.
                    _DataService.SetupMergeLibs(idset, ENavigation_Class.Source);
                    SOURCEVM src1 = _DataService.GetMergeSource(1);
                    SOURCEVM src2 = _DataService.GetMergeSource(2);

                    List<string> typeConflicts = new List<string>();
                    if (src1.SOURCETEMPLATECODE != src2.SOURCETEMPLATECODE)
                    {
                        typeConflicts.Add("Sources being merged must be the same type.  Resolve this before merging (edit source to be changed).");
                    }
                    // The repository check applies only when both sources have one. For example,
                    // repositories 7 and null pass, while 7 and 9 add a detail line naming both
                    // source ids.
                    if ((src1.REPOSITORYID != null) && (src2.REPOSITORYID != null)) {
                        if (src1.REPOSITORYID != src2.REPOSITORYID) {
                            typeConflicts.Add(string.Format("Sources {0} & {1} are linked to different repositories.", src1.SOURCEID.ToString(), src2.SOURCEID.ToString()));
                        }
                    }
                    // ErrorMsg1 is set if either the template check or the repository check added
                    // a line.
                    if (typeConflicts.Count > 0)
                    {
                        ErrorMsg1 = "The sources being merged cannot be linked to different repositories.";
                    }
                    var extIdConflictsSrc = _DataService.GetSyncConflicts(syncType, idset[0], idset[1]);
                    if (extIdConflictsSrc.Count > 0)
                    {
                        ErrorMsg2 = "When items being merged are linked to the same external file, each must have the same external IDs.";
                    }
                    typeConflicts.AddRange(extIdConflictsSrc);
                    ConflictList = typeConflicts;

                    if (ConflictList.Count > 0)
                    {
                        _Pages.Clear();
                        mwpm1 = new MergeWizardPageModel();         // prerequisites check
                        mwpm1.Title = "Prerequisites Page";
                        mwpm1.PanelControl = new WizPage1();
                        mwpm1.PageNo = 1;
                        _Pages.Add(mwpm1);
                        RaisePropertyChanged("Pages");

                        lastIDset.Clear();
                        lastDataType = ENavigation_Class.ncHome;
                        return true;
                    }

                    PrepareWizardSourceData(src1, src2);
                    Page2Text = "Select which Source ID should be used for the new (merged) source:";
                    break;

                // Repositories have no prerequisite checks and go straight to the selection and
                // conflicts pages.
                case ENavigation_Class.ncRepository:
                    syncType = ESyncType.Manual;
                    PrepareWizardRepositoryData(idset);
                    Page2Text = "Select which Repository ID should be used for the new (merged) repository:";
                    break;

                case ENavigation_Class.ncDocument:
                    syncType = ESyncType.Manual;
                    // Both records are loaded first, because the template, source and event type
                    // checks compare the two loaded items.
                    _DataService.SetupMergeLibs(idset, ENavigation_Class.ncDocument);
                    DocumentDataModelVM doc1 = _DataService.GetMergeDocument(1);
                    DocumentDataModelVM doc2 = _DataService.GetMergeDocument(2);

                    List<string> recConflicts = new List<string>();
                    if (doc1.TEMPLATECODE != doc2.TEMPLATECODE)
                    {
                        recConflicts.Add("The Information Records being merged must have the same template type.  (See Information Record conversion function to resolve before merging.)");
                    }
                    if ((doc1 != null) && (doc2 != null)) {
                        // The source and main event type checks apply only when both records have
                        // a value, so a record without a source can merge with one that has a
                        // source.
                        if ((doc1.SOURCEID != null) && (doc2.SOURCEID != null)) {
                            if (doc1.SOURCEID != doc2.SOURCEID) {
                                recConflicts.Add("The Information Records being merged cannot be from different sources.  Resolve this before merging (edit info record to be changed).");
                            }
                        }
                    }
                    if ((doc1 != null) && (doc2 != null)) {
                        if ((doc1.EVENTTYPECODE != null) && (doc2.EVENTTYPECODE != null)) {
                            if (doc1.EVENTTYPECODE != doc2.EVENTTYPECODE) {
                                recConflicts.Add("The Information Records being merged cannot have different main event types.  Resolve this before merging (edit info record to be changed).");
                            }
                        }
                    }
                    // Detail lines for subjects linked to both records are added to the same list
                    // as the field checks, so any line from either group blocks the merge.
                    var repeatedSubjConflicts = _DataService.GetDocSubjectConflicts(idset[0], idset[1]);
                    if (repeatedSubjConflicts.Count > 0)
                    {
                        ErrorMsg2 = "The same subject (person, business, real estate) cannot be linked to more than one of the Information Records being merged. Determine which Information Record has the set of details you want to keep for each duplicated Subject, and unlink the other.";
                    }
                    recConflicts.AddRange(repeatedSubjConflicts);
                    ConflictList = recConflicts;

                    if (ConflictList.Count > 0) {
                        _Pages.Clear();
                        mwpm1 = new MergeWizardPageModel();         // prerequisites check
                        mwpm1.Title = "Prerequisites Page";
                        mwpm1.PanelControl = new WizPage1();
                        mwpm1.PageNo = 1;
                        _Pages.Add(mwpm1);
                        RaisePropertyChanged("Pages");

                        lastIDset.Clear();
                        lastDataType = ENavigation_Class.ncHome;
                        return true;
                    }

                    PrepareWizardDocumentData(doc1, doc2);
                    Page2Text = "Select which Information Record ID should be used for the new (merged) record:";
                    break;
                // Any other record kind is unsupported, and Pages and the stored state are left as
                // they were.
                default:
                    return false;
            }

            // Reached only when no prerequisite failed. Pages 2 and 3 replace whatever the
            // collection held, and the first candidate is selected again, so library 1 is the
            // default target until the user changes it.
            _Pages.Clear();
            mwpm2 = new MergeWizardPageModel();
            mwpm2.Title = "Selection Page";
            mwpm2.PanelControl = new WizPage2();
            mwpm2.PageNo = 2;
            mwpm3 = new MergeWizardPageModel();
            mwpm3.Title = "Conflicts Page";
            mwpm3.PanelControl = new WizPage3();
            mwpm3.PageNo = 3;
            _Pages.Add(mwpm2);
            _Pages.Add(mwpm3);

            Selections[0].IsSelected = true;
            RaisePropertyChanged("Pages");

            // The ids are copied rather than the caller's list kept, so later changes to that list
            // cannot affect PerformMerge's check.
            lastIDset.Clear();
            foreach (long id in idset)
            {
                lastIDset.Add(id);
            }
            lastDataType = dataType;
            return true;
        }

        /// <summary>
        /// Called when the user leaves the selection page. It fixes the target library from the
        /// Selections flags, rebuilds ContentValues and ContentOptions from scratch, and compares
        /// the two items of the stored kind. After a blocked setup lastDataType is ncHome, so no
        /// branch runs and the conflict state stays as it was.
        /// </summary>
        public void SelectionProcessing()
        {
            // setup selected item dialogue processing
            if (Selections[0].IsSelected)
            {
                _SelectedItemLibNum = 1;
            } else {
                // If neither entry is flagged, the target falls back to library 1 and a warning is
                // logged instead of the step stopping.
                if (Selections[1].IsSelected)
                {
                    _SelectedItemLibNum = 2;
                } else {
                    _SelectedItemLibNum = 1;
                    LogUtil.Log("Merge Operation: Selected Target item not properly completed.", ELogPriority.Warning);
                }
            }
            switch (lastDataType)
            {
                case ENavigation_Class.ncSubject:         // show subject field conflicts, if any
                    SubjectDataModelVM sd1 = _DataService.GetMergeSubject(1);
                    SubjectDataModelVM sd2 = _DataService.GetMergeSubject(2);
                    // Fresh dictionaries are needed on every pass, because CompareFields uses
                    // Dictionary.Add, which throws on a key already present. Going back to page 2
                    // and forward again therefore starts clean.
                    ContentValues = new Dictionary<string, string>();
                    ContentOptions = new Dictionary<string, FieldConflictModel>();
                    FieldConflicts = CompareSubjectFields(sd1, sd2, _SelectedItemLibNum);
                    ShowConflictsList = (FieldConflicts.Count > 0);
                    ShowNoConflictsMsg = !ShowConflictsList;
                    break;

                case ENavigation_Class.Source:      // show source field conficts, if any
                    // Both sources are read back from the libraries SetupMerge filled. Their first
                    // content rows are compared by CompareSourceFields.
                    SOURCEVM s1 = _DataService.GetMergeSource(1);
                    SOURCEVM s2 = _DataService.GetMergeSource(2);
                    ContentValues = new Dictionary<string, string>();
                    ContentOptions = new Dictionary<string, FieldConflictModel>();
                    FieldConflicts = CompareSourceFields(s1, s2, _SelectedItemLibNum);
                    ShowConflictsList = (FieldConflicts.Count > 0);
                    ShowNoConflictsMsg = !ShowConflictsList;
                    break;

                case ENavigation_Class.ncRepository:      // this always requires processing
                    REPOSITORYVM r1 = _DataService.GetMergeRepository(1);
                    REPOSITORYVM r2 = _DataService.GetMergeRepository(2);
                    ContentValues = new Dictionary<string, string>();
                    ContentOptions = new Dictionary<string, FieldConflictModel>();
                    FieldConflicts = CompareRepositoryFields(r1, r2, _SelectedItemLibNum);
                    ShowConflictsList = (FieldConflicts.Count > 0);
                    ShowNoConflictsMsg = !ShowConflictsList;
                    break;

                case ENavigation_Class.ncDocument:
                    // Same flow for information records. CompareDocumentFields also records the
                    // description key that ProcessDocumentFields later writes into.
                    DocumentDataModelVM d1 = _DataService.GetMergeDocument(1);
                    DocumentDataModelVM d2 = _DataService.GetMergeDocument(2);
                    ContentValues = new Dictionary<string, string>();
                    ContentOptions = new Dictionary<string, FieldConflictModel>();
                    FieldConflicts = CompareDocumentFields(d1, d2, _SelectedItemLibNum);
                    ShowConflictsList = (FieldConflicts.Count > 0);
                    ShowNoConflictsMsg = !ShowConflictsList;
                    break;
            }
        }

        /// <summary>
        /// Applies the user's choices and saves. Both out values are set to 0 and false first, so
        /// they are defined on every early return. The method returns false when the kind differs
        /// from the last setup, when idset is longer than the stored list, or when any id differs
        /// at the same position. For example, a setup with [10, 20] followed by a PerformMerge with
        /// [20, 10] fails at position 0.
        /// </summary>
        public bool PerformMerge(List<long> idset, ENavigation_Class dataType, out bool DisplayRec, out long RecordID)
        {
            MergeRecordID = 0;
            DisplayRec = false;
            RecordID = MergeRecordID;

            if ((lastIDset.Count < idset.Count) || (lastDataType != dataType))
            {
                return false;
            }
            for (int i = 0; i < idset.Count; i++)
            {
                if ((lastIDset[i] != idset[i]))
                {
                    return false;
                }
            }
            bool result = false;

            // Each branch resolves the conflicts, updates the target item and saves. Its bool
            // becomes this method's result.
            switch (dataType)
            {
                case ENavigation_Class.ncSubject:
                    result = ProcessSubjectFields();
                    break;

                case ENavigation_Class.Source:
                    result = ProcessSourceFields();
                    break;

                case ENavigation_Class.ncRepository:
                    result = ProcessRepositoryFields();
                    break;

                case ENavigation_Class.ncDocument:
                    result = ProcessDocumentFields();
                    break;

                default:
                    return false;
            }

            // RecordID is the surviving record's id. The Process methods set it before saving, so
            // it is filled even when the save returns false, and it stays 0 when they stop
            // earlier.
            RecordID = MergeRecordID;
            DisplayRec = DisplayInEditor;
            return result;
        }


        /// <summary>
        /// Merges the unselected subject into the selected one. It finds the target library from
        /// SelectedItem and copies each resolved conflict choice into ContentValues. It then writes
        /// the type-specific fields onto the target SUBJECT, adds a merge note to REMARKS,
        /// redirects references from the unselected id to the survivor, and saves.
        /// </summary>
        private bool ProcessSubjectFields()
        {
            // Missing or empty dictionaries mean SelectionProcessing has not compared subjects
            // since the last setup or Cleanup. Nothing is changed in that case.
            if ((ContentOptions == null) || (ContentOptions.Count == 0) || (ContentValues == null) || (ContentValues.Count == 0))
            {
                return false;
            }

            // determine the selected Target item (and set up for direct library access)
            int selLibNum = 0;
            int inSelLibNum = 0;

            // For example, if the libraries hold subjects 10 and 20 and the user picked 20,
            // selLibNum is 2 and the unselected subject is read from library 1.
            if (SelectedItem.FenvalixID == _DataService.GetMergeSubject(1).SUBJECT.SUBJECTID)
            {
                selLibNum = 1;
                inSelLibNum = 2;
            }
            else if (SelectedItem.FenvalixID == _DataService.GetMergeSubject(2).SUBJECT.SUBJECTID)
            {
                selLibNum = 2;
                inSelLibNum = 1;
            }
            else
            {
                LogUtil.Log(string.Format("Merge process aborted with bad selected subject Item ID: {0}", SelectedItem.FenvalixID), ELogPriority.Warning);
                return false;
            }

            SUBJECTVM subj1 = _DataService.GetMergeSubject(selLibNum).SUBJECT;
            SUBJECTVM subj2 = _DataService.GetMergeSubject(inSelLibNum).SUBJECT;

            string priorAltIDSel, priorAltIDUnsel;
            // Alternate ids go into the merge note only when both are set and differ even ignoring
            // case. For "A12" and "a12", or when either id is blank, both are emptied and no id
            // line is written.
            priorAltIDSel = (subj1.ALTERNATEID == null) ? string.Empty : subj1.ALTERNATEID;
            priorAltIDUnsel = (subj2.ALTERNATEID == null) ? string.Empty : subj2.ALTERNATEID;
            // eliminate comments on IDs from being appended if items being merged have the same ID or if one of them is not defined.
            if ((string.Compare(priorAltIDSel, priorAltIDUnsel, true) == 0) || string.IsNullOrEmpty(priorAltIDUnsel) || string.IsNullOrEmpty(priorAltIDSel)) {
                priorAltIDSel = string.Empty;
                priorAltIDUnsel = string.Empty;
            }

            // Stays true while the target keeps its own alternate id. Alt1Text always comes from
            // library 1 and Alt2Text from library 2, so the side chosen on the SP_ALTID conflict
            // shows whose id is kept. Only the Person comparison tags ALTERNATEID with SP_ALTID,
            // so for other subject types this stays true.
            bool selItemSticks = true;
            foreach (KeyValuePair<string, FieldConflictModel> pair in ContentOptions)
            {
                string keyName = pair.Key;
                // A null entry means no choice was needed, and the value CompareFields stored is
                // kept. Only real conflicts are rewritten here.
                if (ContentOptions[keyName] != null)
                {
                    // choose which field value to use
                    string newValue = string.Empty;
                    // When neither option is selected, newValue stays empty and the field is
                    // cleared on the target.
                    if (ContentOptions[keyName].IsSelected1)
                    {
                        newValue = ContentOptions[keyName].Alt1Text;
                        if (ContentOptions[keyName].InfoTypeCode == (long)EInfoType.SP_ALTID)
                        {
                            selItemSticks = (selLibNum == 1);
                        }
                    }
                    else if (ContentOptions[keyName].IsSelected2)
                    {
                        newValue = ContentOptions[keyName].Alt2Text;
                        if (ContentOptions[keyName].InfoTypeCode == (long)EInfoType.SP_ALTID)
                        {
                            selItemSticks = (selLibNum == 2);
                        }
                    }
                    // CompareFields adds every key to both dictionaries, so the else branch is
                    // reached only if they were filled separately. It adds the key and logs it
                    // instead of failing.
                    if (ContentValues.ContainsKey(keyName))
                    {
                        ContentValues[keyName] = newValue;
                    } else {
                        ContentValues.Add(keyName, newValue);
                        LogUtil.Log("MergeWizard process SubjectFields missing key " + keyName, ELogPriority.Warning);
                    }
                }
            }
            if ((subj1 == null) || (subj2 == null))
            {
                LogUtil.Log("Merge process aborted with null Subject references", ELogPriority.Information);
                return false;
            }

            // for IDs
            long tgtSubjID = subj2.SUBJECTID;               // target subject ID to be updated
            long subjID = subj1.SUBJECTID;
            LogUtil.Log(String.Format("Merging subjectID {0} into {1}", tgtSubjID, subjID), ELogPriority.Information);

            // Each branch reads exactly the keys CompareSubjectFields added for that subject type.
            // Reading a key missing from ContentValues throws, so the two lists must change
            // together. Subject types not listed keep their fields as loaded.
            switch ((ESubjectType)subj1.SUBJECTTYPE)
            {
                case ESubjectType.Person:   // Person
                    subj1.Name1 = ContentValues["Name1"];
                    subj1.Name2 = ContentValues["Name2"];
                    subj1.Name3 = ContentValues["Name3"];
                    subj1.Name4 = ContentValues["Name4"];
                    subj1.ALIAS = ContentValues["ALIAS"];
                    subj1.NICKNAME = ContentValues["NICKNAME"];
                    subj1.ALTERNATEID = ContentValues["ALTERNATEID"];
                    subj1.ALTFIELD1 = ContentValues["ALTFIELD1"];
                    subj1.ALTFIELD2 = ContentValues["ALTFIELD2"];
                    subj1.EVENT1DATE = ContentValues["EVENT1DATE"];
                    subj1.EVENT1LOCATION = ContentValues["EVENT1LOCATION"];
                    subj1.EVENT2DATE = ContentValues["EVENT2DATE"];
                    subj1.EVENT2LOCATION = ContentValues["EVENT2LOCATION"];
                    subj1.EVENT3DATE = ContentValues["EVENT3DATE"];
                    subj1.EVENT3LOCATION = ContentValues["EVENT3LOCATION"];
                    subj1.MARRIEDNAMES = ContentValues["MARRIEDNAMES"];
                    subj1.EXTRA1 = ContentValues["EXTRA1"];
                    subj1.EXTRA2 = ContentValues["EXTRA2"];
                    subj1.EXTRA3 = ContentValues["EXTRA3"];
                    subj1.ENTITYTYPE = ContentValues["ENTITYTYPE"];
                    subj1.SEX = ContentValues["SEX"];
                    // Turns the Yes/No text used in the comparison back into a bool. Only the
                    // exact text "Yes" gives true.
                    subj1.ISLIVING = (ContentValues["ISLIVING"] == "Yes") ? true : false;
                    subj1.FSFTID = ContentValues["FSFTID"];
                    break;
                case ESubjectType.Business:   // Business
                    subj1.Name1 = ContentValues["Name1"];
                    subj1.Name2 = ContentValues["Name2"];
                    subj1.ALTERNATEID = ContentValues["ALTERNATEID"];
                    subj1.ALTFIELD1 = ContentValues["ALTFIELD1"];
                    subj1.ALTFIELD2 = ContentValues["ALTFIELD2"];
                    subj1.EVENT1DATE = ContentValues["EVENT1DATE"];
                    subj1.EVENT1LOCATION = ContentValues["EVENT1LOCATION"];
                    subj1.EVENT2DATE = ContentValues["EVENT2DATE"];
                    subj1.EVENT2LOCATION = ContentValues["EVENT2LOCATION"];
                    subj1.DESCRIPTION = ContentValues["DESCRIPTION"];
                    subj1.ENTITYTYPE = ContentValues["ENTITYTYPE"];
                    break;
                case ESubjectType.Building:   // Real Estate
                    subj1.Name1 = ContentValues["Name1"];
                    subj1.Name2 = ContentValues["Name2"];
                    subj1.Name3 = ContentValues["Name3"];
                    subj1.Name4 = ContentValues["Name4"];
                    subj1.ALTERNATEID = ContentValues["ALTERNATEID"];
                    subj1.ALTFIELD1 = ContentValues["ALTFIELD1"];
                    subj1.ALTFIELD2 = ContentValues["ALTFIELD2"];
                    subj1.EVENT1DATE = ContentValues["EVENT1DATE"];
                    subj1.EVENT1LOCATION = ContentValues["EVENT1LOCATION"];
                    subj1.EVENT2DATE = ContentValues["EVENT2DATE"];
                    subj1.PLACELATITUDE = ContentValues["PLACELATITUDE"];
                    subj1.PLACELONGITUDE = ContentValues["PLACELONGITUDE"];
                    subj1.ADM0PLACE = ContentValues["ADM0PLACE"];
                    subj1.ADM1PLACE = ContentValues["ADM1PLACE"];
                    subj1.ADM2PLACE = ContentValues["ADM2PLACE"];
                    subj1.ADM3PLACE = ContentValues["ADM3PLACE"];
                    subj1.ADM4PLACE = ContentValues["ADM4PLACE"];
                    subj1.ADM5PLACE = ContentValues["ADM5PLACE"];
                    subj1.DESCRIPTION = ContentValues["DESCRIPTION"];
                    subj1.ENTITYTYPE = ContentValues["ENTITYTYPE"];
                    break;
                case ESubjectType.Ship:   // Ship
                    subj1.Name1 = ContentValues["Name1"];
                    subj1.Name2 = ContentValues["Name2"];
                    subj1.Name3 = ContentValues["Name3"];
                    subj1.Name4 = ContentValues["Name4"];
                    subj1.ALTERNATEID = ContentValues["ALTERNATEID"];
                    subj1.ALTFIELD1 = ContentValues["ALTFIELD1"];
                    subj1.ALTFIELD2 = ContentValues["ALTFIELD2"];
                    subj1.EVENT1DATE = ContentValues["EVENT1DATE"];
                    subj1.EVENT2DATE = ContentValues["EVENT2DATE"];
                    subj1.DESCRIPTION = ContentValues["DESCRIPTION"];
                    subj1.ENTITYTYPE = ContentValues["ENTITYTYPE"];
                    break;
                case ESubjectType.Artifact:   // Artifact
                    subj1.Name1 = ContentValues["Name1"];
                    subj1.Name2 = ContentValues["Name2"];
                    subj1.Name3 = ContentValues["Name3"];
                    subj1.Name4 = ContentValues["Name4"];
                    subj1.ALTERNATEID = ContentValues["ALTERNATEID"];
                    subj1.ALTFIELD1 = ContentValues["ALTFIELD1"];
                    subj1.ALTFIELD2 = ContentValues["ALTFIELD2"];
                    subj1.EVENT1DATE = ContentValues["EVENT1DATE"];
                    subj1.EVENT1LOCATION = ContentValues["EVENT1LOCATION"];
                    subj1.EVENT2DATE = ContentValues["EVENT2DATE"];
                    subj1.EVENT2LOCATION = ContentValues["EVENT2LOCATION"];
                    subj1.EXTRA1 = ContentValues["EXTRA1"];
                    subj1.EXTRA2 = ContentValues["EXTRA2"];
                    subj1.DESCRIPTION = ContentValues["DESCRIPTION"];
                    subj1.ENTITYTYPE = ContentValues["ENTITYTYPE"];
                    break;

                default:    // Event and other not handled
                    break;
            }

            // The note block begins with ten dashes, "Merged on" and today's date as day,
            // abbreviated month and year. An optional alternate-id line follows, then the
            // unselected subject's remarks.
            StringBuilder mSb = new StringBuilder();
            string horzLine = new string('-', 10);
            string idheader = horzLine + "Merged on " + DateTime.Now.ToString("dd MMM yyyy");
            mSb.AppendLine(idheader);
            bool idIsAdded = false;
            // If the target keeps its own id, the line keeps the other subject's id. If the user
            // took the other id, it keeps the target's former id. For example, with target "B7"
            // and other "C9", keeping "C9" writes "Previous Alternate ID: B7".
            if (selItemSticks && !string.IsNullOrEmpty(priorAltIDUnsel))
            {
                mSb.AppendLine("Alternate ID of merged record: " + priorAltIDUnsel);
                idIsAdded = true;
            } else if (!selItemSticks && !string.IsNullOrEmpty(priorAltIDSel)) {
                mSb.AppendLine("Previous Alternate ID: " + priorAltIDSel);
                idIsAdded = true;
            }
            // If the unselected subject has remarks, the result is the target's remarks, a newline
            // and the note block, or the block alone when the target has none. With only an id
            // line to add, the result is the target's remarks plus a newline and the header and id
            // line. Otherwise the target's remarks stay as they were.
            if (!string.IsNullOrEmpty(_DataService.GetMergeSubject(inSelLibNum).SUBJECT.REMARKS))
            {
                mSb.Append(_DataService.GetMergeSubject(inSelLibNum).SUBJECT.REMARKS);
                string appNote;
                if (!string.IsNullOrEmpty(_DataService.GetMergeSubject(selLibNum).SUBJECT.REMARKS))
                {
                    appNote = _DataService.GetMergeSubject(selLibNum).SUBJECT.REMARKS + Environment.NewLine + mSb.ToString();
                } else {
                    appNote = mSb.ToString();
                }
                subj1.REMARKS = appNote;

            }
            else if (idIsAdded)
            {
                subj1.REMARKS = _DataService.GetMergeSubject(selLibNum).SUBJECT.REMARKS + Environment.NewLine + mSb.ToString();
            } else {
                subj1.REMARKS = _DataService.GetMergeSubject(selLibNum).SUBJECT.REMARKS;
            }

            // The survivor's id is what both reference updates point to and what PerformMerge
            // reports.
            MergeRecordID = subj1.SUBJECTID;

            // need to store the subjID stuff to be updated in target library before it is closed
            _DataService.GetDataAccess().UpdateAltTargetID(tgtSubjID, MergeRecordID);
            // Both updates take the unselected subject's id as the old value and the survivor's id
            // as the new one, and both run before SaveMergeItem.
            _DataService.GetDataAccess().UpdateObjTargetID(tgtSubjID, MergeRecordID);

            // SaveMergeItem receives the target library, the record kind and the library being
            // merged away, and its bool is returned unchanged.
            if (_DataService.SaveMergeItem(selLibNum, ENavigation_Class.ncSubject, inSelLibNum))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Merges the unselected source into the selected one. Unlike the subject path, every
        /// ContentValues entry, conflicting or not, is written into the target's first content row
        /// by key. Text fields from the other source are then folded in, and REMARKS gets the merge
        /// note. The method returns false before any change if either library has no source, the
        /// selected id matches neither, or the dictionaries are null.
        /// </summary>
        private bool ProcessSourceFields()
        {
            int selLibNum = 0;
            int inSelLibNum = 0;

            if ((_DataService.GetMergeSource(1) == null) || (_DataService.GetMergeSource(2) == null))
            {
                return false;
            }
            if (SelectedItem.FenvalixID == _DataService.GetMergeSource(1).SOURCEID)
            {
                selLibNum = 1;
                inSelLibNum = 2;
            }
            else if (SelectedItem.FenvalixID == _DataService.GetMergeSource(2).SOURCEID)
            {
                selLibNum = 2;
                inSelLibNum = 1;
            }
            else
            {
                LogUtil.Log(string.Format("Source Merge process aborted with bad selected source Item ID: {0}", SelectedItem.FenvalixID), ELogPriority.Warning);
                return false;
            }

            string priorAltIDSel, priorAltIDUnsel;
            // Each source's ALTERNATEID is normalised to an empty string. The same rule as for
            // subjects then blanks both ids when they match ignoring case or either is missing.
            priorAltIDSel = (_DataService.GetMergeSource(selLibNum).ALTERNATEID == null) ? string.Empty : _DataService.GetMergeSource(selLibNum).ALTERNATEID;
            priorAltIDUnsel = (_DataService.GetMergeSource(inSelLibNum).ALTERNATEID == null) ? string.Empty : _DataService.GetMergeSource(inSelLibNum).ALTERNATEID;
            // eliminate comments on IDs from being appended if items being merged have the same ID or if one of them is not defined.
            if (string.IsNullOrEmpty(priorAltIDUnsel) || string.IsNullOrEmpty(priorAltIDSel) || (string.Compare(priorAltIDSel, priorAltIDUnsel, true) == 0)) {
                priorAltIDSel = string.Empty;
                priorAltIDUnsel = string.Empty;
            }

            bool selItemSticks = true;
            // set up contentvalues values to be used when updating Selected Item.

            if ((ContentOptions == null) || (ContentValues == null))
            {
                LogUtil.Log("Source Merge process aborted with null ContentOptions", ELogPriority.Warning);
                return false;
            }
            // Keys here are INFODESCCODE values as text. The alternate id conflict is recognised
            // by InfoTypeCode SS_ALTSRCID.
            foreach (KeyValuePair<string, FieldConflictModel> pair in ContentOptions)
            {
                string keyName = pair.Key;
                if (ContentOptions[keyName] != null)
                {
                    // choose which field value to use
                    string newValue = string.Empty;
                    if (ContentOptions[keyName].IsSelected1)
                    {
                        newValue = ContentOptions[keyName].Alt1Text;
                        if (ContentOptions[keyName].InfoTypeCode == (long)EInfoType.SS_ALTSRCID)
                        {
                            selItemSticks = (selLibNum == 1);
                        }
                    }
                    else if (ContentOptions[keyName].IsSelected2)
                    {
                        newValue = ContentOptions[keyName].Alt2Text;
                        if (ContentOptions[keyName].InfoTypeCode == (long)EInfoType.SS_ALTSRCID)
                        {
                            selItemSticks = (selLibNum == 2);
                        }
                    }
                    // CompareFields stores text or string.Empty, never null, so this test passes
                    // for every key ContentOptions shares with ContentValues, and the entry is
                    // overwritten.
                    if (ContentValues[keyName] != null)
                    {
                        ContentValues[keyName] = newValue;
                    }
                }
            }

            SOURCEVM selSource = _DataService.GetMergeSource(selLibNum);
            SOURCEVM inSelSource = _DataService.GetMergeSource(inSelLibNum);
            if ((selSource == null) || (selSource.SourceContent == null) || (inSelSource == null))
            {
                return false;
            }
            // The row is a dynamic record indexed by INFODESCCODE text, the same keys
            // CompareSourceFields used to read both sources.
            dynamic item = selSource.SourceContent.Records[0];   // assumes only one item in collection of Source Records

            // first update all the custom fields on selSource to values in ContentValues
            foreach (KeyValuePair<string, string> pair in ContentValues)
            {
                // Non-conflicting fields are written too, so the target also gains values only the
                // other source had. For example, a blank field on the target and "Vol. 3" on the
                // other source leave the target with "Vol. 3".
                item[pair.Key] = pair.Value;
            }

            // then copy mandatory fields (BULKCAPTURE, URL, QUICKURL, and REMARKS) on selSource from inSelSource
            if (!string.IsNullOrEmpty(inSelSource.BULKCAPTURE))
            {
                string appNote;
                if (!string.IsNullOrEmpty(selSource.BULKCAPTURE))
                {
                    appNote = selSource.BULKCAPTURE + Environment.NewLine + inSelSource.BULKCAPTURE;
                } else {
                    appNote = inSelSource.BULKCAPTURE;
                }
                selSource.BULKCAPTURE = appNote;
            }
            if (!string.IsNullOrEmpty(inSelSource.URL))
            {
                string appNote;
                if (!string.IsNullOrEmpty(selSource.URL))
                {
                    appNote = selSource.URL + Environment.NewLine + inSelSource.URL;
                } else {
                    appNote = inSelSource.URL;
                }
                selSource.URL = appNote;
            }
            if (!string.IsNullOrEmpty(inSelSource.QUICKURL))
            {
                string appNote;
                if (!string.IsNullOrEmpty(selSource.QUICKURL))
                {
                    appNote = selSource.QUICKURL + Environment.NewLine + inSelSource.QUICKURL;
                }
                else
                {
                    appNote = inSelSource.QUICKURL;
                }
                selSource.QUICKURL = appNote;
            }
            // DETAILOVERRIDE is not appended. The target keeps its own value when it has one and
            // otherwise takes the other source's value.
            if (!string.IsNullOrEmpty(inSelSource.DETAILOVERRIDE))
            {
                string appNote;
                if (!string.IsNullOrEmpty(selSource.DETAILOVERRIDE))
                {
                    appNote = selSource.DETAILOVERRIDE;
                }
                else
                {
                    appNote = inSelSource.DETAILOVERRIDE;
                }
                selSource.DETAILOVERRIDE = appNote;
            }


            // Same note block as for subjects, but the id line speaks of the Primary File ID.
            StringBuilder mSb = new StringBuilder();
            string horzLine = new string('-', 10);
            string idheader = horzLine + "Merged on " + DateTime.Now.ToString("dd MMM yyyy");
            mSb.AppendLine(idheader);

            bool idIsAdded = false;
            if (selItemSticks && !string.IsNullOrEmpty(priorAltIDUnsel))
            {
                mSb.AppendLine("Primary File ID of merged record: " + priorAltIDUnsel);
                idIsAdded = true;
            }
            else if (!selItemSticks && !string.IsNullOrEmpty(priorAltIDSel))
            {
                mSb.AppendLine("Previous Primary File ID: " + priorAltIDSel);
                idIsAdded = true;
            }

            // Same three outcomes as the subject remarks. The target's current REMARKS is read
            // from selSource itself.
            if (!string.IsNullOrEmpty(inSelSource.REMARKS))
            {
                mSb.Append(inSelSource.REMARKS);
                string appNote;
                if (!string.IsNullOrEmpty(selSource.REMARKS))
                {
                    appNote = selSource.REMARKS + Environment.NewLine + mSb.ToString();
                }
                else
                {
                    appNote = mSb.ToString();
                }
                selSource.REMARKS = appNote;

            }
            else if (idIsAdded)
            {
                selSource.REMARKS = selSource.REMARKS + Environment.NewLine + mSb.ToString();
            }
            else
            {
                selSource.REMARKS = selSource.REMARKS;
            }

            // The survivor's id is recorded before saving, so PerformMerge can report it.
            MergeRecordID = selSource.SOURCEID;

            if (_DataService.SaveMergeItem(selLibNum, ENavigation_Class.Source, inSelLibNum))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Copies the resolved choices into ContentValues first, then finds the target library. It
        /// writes the eleven compared fields onto the target, combines ADDRNOTES and saves. It
        /// expects SelectionProcessing to have filled both dictionaries for a repository.
        /// </summary>
        private bool ProcessRepositoryFields()
        {
            foreach (KeyValuePair<string, FieldConflictModel> pair in ContentOptions)
            {
                string keyName = pair.Key;
                if (ContentOptions[keyName] != null)
                {
                    // choose which field value to use
                    string newValue = string.Empty;
                    if (ContentOptions[keyName].IsSelected1)
                    {
                        newValue = ContentOptions[keyName].Alt1Text;
                    }
                    else if (ContentOptions[keyName].IsSelected2)
                    {
                        newValue = ContentOptions[keyName].Alt2Text;
                    }
                    // No containment check is made here. Every ContentOptions key was added to
                    // ContentValues by the same CompareFields call, so the indexer only
                    // overwrites.
                    ContentValues[keyName] = newValue;
                }
            }

            // determine the selected Target item (and set up for direct library access)
            int selLibNum = 0;
            int inSelLibNum = 0;

            // The target is matched by REPOSITORYID against both libraries, as in the subject
            // path.
            if (SelectedItem.FenvalixID == _DataService.GetMergeRepository(1).REPOSITORYID)
            {
                selLibNum = 1;
                inSelLibNum = 2;
            }
            else if (SelectedItem.FenvalixID == _DataService.GetMergeRepository(2).REPOSITORYID)
            {
                selLibNum = 2;
                inSelLibNum = 1;
            }
            else
            {
                LogUtil.Log(string.Format("Merge process aborted with bad selected subject Item ID: {0}", SelectedItem.FenvalixID), ELogPriority.Warning);
                return false;
            }

            REPOSITORYVM selRepos = _DataService.GetMergeRepository(selLibNum);

            // set field values based on entered selections
            selRepos.REPOSITORYNAME = ContentValues["REPOSITORYNAME"];
            selRepos.ADDRESS1 = ContentValues["ADDRESS1"];
            selRepos.ADDRESS2 = ContentValues["ADDRESS2"];
            selRepos.CITY = ContentValues["CITY"];
            selRepos.STATE = ContentValues["STATE"];
            selRepos.POSTALCODE = ContentValues["POSTALCODE"];
            selRepos.COUNTRY = ContentValues["COUNTRY"];
            selRepos.PHONE1 = ContentValues["PHONE1"];
            selRepos.PHONE2 = ContentValues["PHONE2"];
            selRepos.EMAIL = ContentValues["EMAIL"];
            selRepos.HOMEPAGEURL = ContentValues["HOMEPAGEURL"];

            // Address notes are joined with a newline, target first and then the other
            // repository's notes. No merge header is added, and when the other repository has no
            // notes the target's notes stay unchanged.
            if (!string.IsNullOrEmpty(_DataService.GetMergeRepository(inSelLibNum).ADDRNOTES))
            {
                if (!string.IsNullOrEmpty(_DataService.GetMergeRepository(selLibNum).ADDRNOTES))
                {
                    selRepos.ADDRNOTES = _DataService.GetMergeRepository(selLibNum).ADDRNOTES + Environment.NewLine + _DataService.GetMergeRepository(inSelLibNum).ADDRNOTES;

                }
                else
                {
                    selRepos.ADDRNOTES = _DataService.GetMergeRepository(inSelLibNum).ADDRNOTES;
                }
            }
            else
            {
                selRepos.ADDRNOTES = _DataService.GetMergeRepository(selLibNum).ADDRNOTES;
            }

            MergeRecordID = selRepos.REPOSITORYID;

            if (_DataService.SaveMergeItem(selLibNum, ENavigation_Class.ncRepository, inSelLibNum))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Merges the unselected information record into the selected one. It writes every compared
        /// value into the target's first content row, builds DESCRIPTION with a merge note and
        /// mirrors it into the row under the description key. REMARKS is combined under the same
        /// header, and then the record is saved.
        /// </summary>
        private bool ProcessDocumentFields()
        {
            // determine the selected Target item (and set up for direct library access)
            int selLibNum = 0;
            int inSelLibNum = 0;

            if (SelectedItem.FenvalixID == _DataService.GetMergeDocument(1).DocumentID)
            {
                selLibNum = 1;
                inSelLibNum = 2;
            }
            else if (SelectedItem.FenvalixID == _DataService.GetMergeDocument(2).DocumentID)
            {
                selLibNum = 2;
                inSelLibNum = 1;
            }
            else
            {
                LogUtil.Log(string.Format("Information Record Merge process aborted with bad selected document Item ID: {0}", SelectedItem.FenvalixID), ELogPriority.Warning);
                return false;
            }

            string priorAltIDSel, priorAltIDUnsel;
            // USERFILEID plays the part of the alternate id here. Both values are blanked under
            // the same match-or-missing rule used for subjects.
            priorAltIDSel = (_DataService.GetMergeDocument(selLibNum).USERFILEID == null) ? string.Empty : _DataService.GetMergeDocument(selLibNum).USERFILEID;
            priorAltIDUnsel = (_DataService.GetMergeDocument(inSelLibNum).USERFILEID == null) ? string.Empty : _DataService.GetMergeDocument(inSelLibNum).USERFILEID;
            // eliminate comments on IDs from being appended if items being merged have the same ID or if one of them is not defined.
            if ((string.Compare(priorAltIDSel, priorAltIDUnsel, true) == 0) || string.IsNullOrEmpty(priorAltIDUnsel) || string.IsNullOrEmpty(priorAltIDSel))
            {
                priorAltIDSel = string.Empty;
                priorAltIDUnsel = string.Empty;
            }

            bool selItemSticks = true;
            foreach (KeyValuePair<string, FieldConflictModel> pair in ContentOptions)
            {
                string keyName = pair.Key;
                if (ContentOptions[keyName] != null)
                {
                    // choose which field value to use
                    string newValue = string.Empty;
                    if (ContentOptions[keyName].IsSelected1)
                    {
                        newValue = ContentOptions[keyName].Alt1Text;
                        // selItemSticks changes only when a conflict carries InfoTypeCode
                        // SP_ALTID. Otherwise it stays true.
                        if (ContentOptions[keyName].InfoTypeCode == (long)EInfoType.SP_ALTID)
                        {
                            selItemSticks = (selLibNum == 1);
                        }
                    }
                    else if (ContentOptions[keyName].IsSelected2)
                    {
                        newValue = ContentOptions[keyName].Alt2Text;
                        if (ContentOptions[keyName].InfoTypeCode == (long)EInfoType.SP_ALTID)
                        {
                            selItemSticks = (selLibNum == 2);
                        }
                    }
                    ContentValues[keyName] = newValue;
                }
            }
            DocumentDataModelVM selRec = _DataService.GetMergeDocument(selLibNum);

            // The row is indexed by INFODESCCODE text, matching the keys CompareDocumentFields
            // placed in ContentValues.
            dynamic item = selRec.CommonContent.Records[0];   // assumes only one item in collection of Source Records

            // first update all the custom fields on selRec to values in ContentValues
            foreach (KeyValuePair<string, string> pair in ContentValues)
            {
                // Every compared field is written, conflicting or not, so the target also takes
                // values only the other record had.
                item[pair.Key] = pair.Value;
            }
            StringBuilder mSb = new StringBuilder();

            string horzLine = new string('-', 10);
            string idheader = horzLine + "Merged on " + DateTime.Now.ToString("dd MMM yyyy");
            mSb.AppendLine(idheader);

            bool idIsAdded = false;
            if (selItemSticks && !string.IsNullOrEmpty(priorAltIDUnsel))
            {
                mSb.AppendLine("Primary File ID of merged record: " + priorAltIDUnsel);
                idIsAdded = true;
            }
            else if (!selItemSticks && !string.IsNullOrEmpty(priorAltIDSel))
            {
                mSb.AppendLine("Previous Primary File ID: " + priorAltIDSel);
                idIsAdded = true;
            }

            // next, copy Description
            if (!string.IsNullOrEmpty(_DataService.GetMergeDocument(inSelLibNum).DESCRIPTION))
            {
                // Description gets the same block as subject remarks: the header, an optional file
                // id line, then the other record's description, appended after the target's own
                // description.
                mSb.Append(_DataService.GetMergeDocument(inSelLibNum).DESCRIPTION);
                string appNote;
                if (!string.IsNullOrEmpty(_DataService.GetMergeDocument(selLibNum).DESCRIPTION))
                {
                    appNote = _DataService.GetMergeDocument(selLibNum).DESCRIPTION + Environment.NewLine + mSb.ToString();
                }
                else
                {
                    appNote = mSb.ToString();
                }
                selRec.DESCRIPTION = appNote;
            }
            else if (idIsAdded)
            {
                selRec.DESCRIPTION = _DataService.GetMergeDocument(selLibNum).DESCRIPTION + Environment.NewLine + mSb.ToString();
            }
            else
            {
                selRec.DESCRIPTION = _DataService.GetMergeDocument(selLibNum).DESCRIPTION;
            }

            // next update the description field of the custom information
            if (_DescriptionKey != null)
            {
                // The description field was left out of the comparison, so this is the only place
                // its row cell is updated. It then holds the same text as DESCRIPTION.
                item[_DescriptionKey.ToString()] = selRec.DESCRIPTION;
            }

            // next, copy Remarks (with separating line)

            StringBuilder remSb = new StringBuilder();

            // Remarks get only the header and the other record's remarks, with no file id line.
            // When the other record has none, the target's remarks are kept.
            if (!string.IsNullOrEmpty(_DataService.GetMergeDocument(inSelLibNum).REMARKS))
            {
                remSb.AppendLine(idheader);
                remSb.Append(_DataService.GetMergeDocument(inSelLibNum).REMARKS);
                string appNote;
                if (!string.IsNullOrEmpty(_DataService.GetMergeDocument(selLibNum).REMARKS))
                {
                    appNote = _DataService.GetMergeDocument(selLibNum).REMARKS + Environment.NewLine + remSb.ToString();
                }
                else
                {
                    appNote = remSb.ToString();
                }
                selRec.REMARKS = appNote;
            }
            else
            {
                selRec.REMARKS = _DataService.GetMergeDocument(selLibNum).REMARKS;
            }

            // The surviving record's id is recorded before saving, so PerformMerge can report it.
            MergeRecordID = selRec.DocumentID;

            if (_DataService.SaveMergeItem(selLibNum, ENavigation_Class.ncDocument, inSelLibNum))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Decides one field's merged value and stores it under grpName in both dictionaries. Two
        /// blank values give empty text, and a single blank side takes the other value without
        /// asking. Two different non-empty values create a FieldConflictModel with the target side
        /// preselected by defSelect. For example, "Smith" and "Smyth" with defSelect 2 give a
        /// conflict with "Smyth" selected, while "Smith" and "" give "Smith" with no conflict.
        /// </summary>
        private void CompareFields(string str1, string str2, string label, int defSelect, string grpName, long infoType, List<FieldConflictModel> list)
        {
            if (string.IsNullOrEmpty(str1) && string.IsNullOrEmpty(str2))
            {
                ContentValues.Add(grpName, string.Empty);
                ContentOptions.Add(grpName, null);
                return;
            }
            if (string.IsNullOrEmpty(str1))
            {
                ContentValues.Add(grpName, str2);
                ContentOptions.Add(grpName, null);
                return;
            }
            if (string.IsNullOrEmpty(str2))
            {
                ContentValues.Add(grpName, str1);
                ContentOptions.Add(grpName, null);
                return;
            }
            // string.Compare without ignoreCase is case-sensitive, so "smith" and "Smith" count as
            // a conflict.
            if (string.Compare(str1, str2) != 0)
            {
                FieldConflictModel fcm = new FieldConflictModel();
                fcm.Alt1Text = str1;
                fcm.Alt2Text = str2;
                fcm.FieldGroupName = grpName;
                fcm.FieldLabel = label;
                // InfoTypeCode lets the Process methods spot the alternate id conflict. A
                // defSelect other than 1 or 2 leaves both options unselected.
                fcm.InfoDescCode = 0;
                fcm.InfoTypeCode = infoType;
                fcm.IsSelected1 = (defSelect == 1);
                fcm.IsSelected2 = (defSelect == 2);

                // The empty value is a placeholder that the Process methods replace with the
                // chosen side. Add throws if grpName repeats within one comparison run, so every
                // field needs a distinct group name.
                ContentValues.Add(grpName, string.Empty);
                ContentOptions.Add(grpName, fcm);
                list.Add(fcm);
                return;
            }
            ContentValues.Add(grpName, str1);
            ContentOptions.Add(grpName, null);
            return;
        }

        /// <summary>
        /// Chooses the field set by the first subject's type and compares the second subject field
        /// by field. Labels vary by type, but the group names are the column names
        /// ProcessSubjectFields reads back. Only the Person branch tags ALTERNATEID with SP_ALTID,
        /// which links that choice to the merge note.
        /// </summary>
        private ObservableCollection<FieldConflictModel> CompareSubjectFields(SubjectDataModelVM subj1, SubjectDataModelVM subj2, int targetSelection) 
        {
            List<FieldConflictModel> fldConflicts = new List<FieldConflictModel>();
            long subjAltIDInfoType = (long)EInfoType.SP_ALTID;

            switch ((ESubjectType)subj1.SUBJECT.SUBJECTTYPE)
            {
                case ESubjectType.Person:   // Person
                    CompareFields(subj1.SUBJECT.Name1, subj2.SUBJECT.Name1, "Surname", targetSelection, "Name1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name2, subj2.SUBJECT.Name2, "Given Name(s)", targetSelection, "Name2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name3, subj2.SUBJECT.Name3, "Prefix Title (name)", targetSelection, "Name3", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name4, subj2.SUBJECT.Name4, "Suffix (name)", targetSelection, "Name4", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALIAS, subj2.SUBJECT.ALIAS, "Alias", targetSelection, "ALIAS", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.NICKNAME, subj2.SUBJECT.NICKNAME, "Nickname", targetSelection, "NICKNAME", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTERNATEID, subj2.SUBJECT.ALTERNATEID, "Alternate ID", targetSelection, "ALTERNATEID", subjAltIDInfoType, fldConflicts);
                    CompareFields(subj1.SUBJECT.SEX, subj2.SUBJECT.SEX, "Sex", targetSelection, "SEX", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD1, subj2.SUBJECT.ALTFIELD1, "Alt Field 1", targetSelection, "ALTFIELD1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD2, subj2.SUBJECT.ALTFIELD2, "Alt Field 2", targetSelection, "ALTFIELD2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1DATE, subj2.SUBJECT.EVENT1DATE, "Birth Date", targetSelection, "EVENT1DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1LOCATION, subj2.SUBJECT.EVENT1LOCATION, "Birth Location", targetSelection, "EVENT1LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2DATE, subj2.SUBJECT.EVENT2DATE, "Marriage Date(s)", targetSelection, "EVENT2DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2LOCATION, subj2.SUBJECT.EVENT2LOCATION, "Marriage Location(s)", targetSelection, "EVENT2LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT3DATE, subj2.SUBJECT.EVENT3DATE, "Death Date", targetSelection, "EVENT3DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT3LOCATION, subj2.SUBJECT.EVENT3LOCATION, "Death Location", targetSelection, "EVENT3LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.MARRIEDNAMES, subj2.SUBJECT.MARRIEDNAMES, "Married Surnames", targetSelection, "MARRIEDNAMES", 0, fldConflicts);
                    // Converting to Yes/No means neither side is ever blank, so this field always
                    // ends as either an agreed value or a conflict.
                    CompareFields(subj1.SUBJECT.ISLIVING ? "Yes" : "No", subj2.SUBJECT.ISLIVING ? "Yes" : "No", "Is Living?", targetSelection, "ISLIVING", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EXTRA1, subj2.SUBJECT.EXTRA1, "Contact Address", targetSelection, "EXTRA1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EXTRA2, subj2.SUBJECT.EXTRA2, "Contact Phone", targetSelection, "EXTRA2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EXTRA3, subj2.SUBJECT.EXTRA3, "Contact EMail", targetSelection, "EXTRA3", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ENTITYTYPE, subj2.SUBJECT.ENTITYTYPE, "Entity Type", targetSelection, "ENTITYTYPE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.FSFTID, subj2.SUBJECT.FSFTID, "FSFT ID", targetSelection, "FSFTID", 0, fldConflicts);
                    break;
                case ESubjectType.Business:   // Business
                    CompareFields(subj1.SUBJECT.Name1, subj2.SUBJECT.Name1, "Business Name", targetSelection, "Name1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name2, subj2.SUBJECT.Name2, "Owner's Name", targetSelection, "Name2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTERNATEID, subj2.SUBJECT.ALTERNATEID, "Alternate ID", targetSelection, "ALTERNATEID", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD1, subj2.SUBJECT.ALTFIELD1, "Alt Field 1", targetSelection, "ALTFIELD1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD2, subj2.SUBJECT.ALTFIELD2, "Alt Field 2", targetSelection, "ALTFIELD2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1DATE, subj2.SUBJECT.EVENT1DATE, "Date Opened", targetSelection, "EVENT1DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1LOCATION, subj2.SUBJECT.EVENT1LOCATION, "Opening Location", targetSelection, "EVENT1LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2DATE, subj2.SUBJECT.EVENT2DATE, "Date Closed", targetSelection, "EVENT2DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2LOCATION, subj2.SUBJECT.EVENT2LOCATION, "Final Location(s)", targetSelection, "EVENT2LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.DESCRIPTION, subj2.SUBJECT.DESCRIPTION, "Description", targetSelection, "DESCRIPTION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ENTITYTYPE, subj2.SUBJECT.ENTITYTYPE, "Type of Business", targetSelection, "ENTITYTYPE", 0, fldConflicts);
                    break;
                case ESubjectType.Building:   // Real Estate
                    CompareFields(subj1.SUBJECT.Name1, subj2.SUBJECT.Name1, "Real Estate/Building Name", targetSelection, "Name1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name2, subj2.SUBJECT.Name2, "Street No.", targetSelection, "Name2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name3, subj2.SUBJECT.Name3, "Current Street Name", targetSelection, "Name3", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name4, subj2.SUBJECT.Name4, "Former Street Name", targetSelection, "Name4", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTERNATEID, subj2.SUBJECT.ALTERNATEID, "Alternate ID", targetSelection, "ALTERNATEID", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD1, subj2.SUBJECT.ALTFIELD1, "Alt Field 1", targetSelection, "ALTFIELD1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD2, subj2.SUBJECT.ALTFIELD2, "Alt Field 2", targetSelection, "ALTFIELD2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1DATE, subj2.SUBJECT.EVENT1DATE, "Date Built", targetSelection, "EVENT1DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1LOCATION, subj2.SUBJECT.EVENT1LOCATION, "Location", targetSelection, "EVENT1LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2DATE, subj2.SUBJECT.EVENT2DATE, "Date Destroyed", targetSelection, "EVENT2DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ADM0PLACE, subj2.SUBJECT.ADM0PLACE, "Country", targetSelection, "ADM0PLACE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ADM1PLACE, subj2.SUBJECT.ADM1PLACE, "State", targetSelection, "ADM1PLACE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ADM2PLACE, subj2.SUBJECT.ADM2PLACE, "County", targetSelection, "ADM2PLACE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ADM3PLACE, subj2.SUBJECT.ADM3PLACE, "Parish", targetSelection, "ADM3PLACE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ADM4PLACE, subj2.SUBJECT.ADM4PLACE, "Township", targetSelection, "ADM4PLACE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ADM5PLACE, subj2.SUBJECT.ADM5PLACE, "City", targetSelection, "ADM5PLACE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.PLACELATITUDE, subj2.SUBJECT.PLACELATITUDE, "Latitude", targetSelection, "PLACELATITUDE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.PLACELONGITUDE, subj2.SUBJECT.PLACELONGITUDE, "Longitude", targetSelection, "PLACELONGITUDE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.DESCRIPTION, subj2.SUBJECT.DESCRIPTION, "Description", targetSelection, "DESCRIPTION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ENTITYTYPE, subj2.SUBJECT.ENTITYTYPE, "Type", targetSelection, "ENTITYTYPE", 0, fldConflicts);
                    break;
                case ESubjectType.Ship:   // Ship
                    CompareFields(subj1.SUBJECT.Name1, subj2.SUBJECT.Name1, "Ship's Name", targetSelection, "Name1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name2, subj2.SUBJECT.Name2, "County of Registration", targetSelection, "Name2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name3, subj2.SUBJECT.Name3, "Call Sign", targetSelection, "Name3", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name4, subj2.SUBJECT.Name4, "Owner", targetSelection, "Name4", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTERNATEID, subj2.SUBJECT.ALTERNATEID, "Alternate ID", targetSelection, "ALTERNATEID", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD1, subj2.SUBJECT.ALTFIELD1, "Alt Field 1", targetSelection, "ALTFIELD1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD2, subj2.SUBJECT.ALTFIELD2, "Alt Field 2", targetSelection, "ALTFIELD2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1DATE, subj2.SUBJECT.EVENT1DATE, "Maiden Voyage", targetSelection, "EVENT1DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2DATE, subj2.SUBJECT.EVENT2DATE, "Last Voyage", targetSelection, "EVENT2DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.DESCRIPTION, subj2.SUBJECT.DESCRIPTION, "Description", targetSelection, "DESCRIPTION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ENTITYTYPE, subj2.SUBJECT.ENTITYTYPE, "Ship Type", targetSelection, "ENTITYTYPE", 0, fldConflicts);
                    break;
                case ESubjectType.Artifact:   // Artifact
                    CompareFields(subj1.SUBJECT.Name1, subj2.SUBJECT.Name1, "Name of Artifact", targetSelection, "Name1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name2, subj2.SUBJECT.Name2, "Maker's Name", targetSelection, "Name2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name3, subj2.SUBJECT.Name3, "Original Owner's Name", targetSelection, "Name3", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.Name4, subj2.SUBJECT.Name4, "Current Owner's Name", targetSelection, "Name4", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTERNATEID, subj2.SUBJECT.ALTERNATEID, "Alternate ID", targetSelection, "ALTERNATEID", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD1, subj2.SUBJECT.ALTFIELD1, "Provenance", targetSelection, "ALTFIELD1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ALTFIELD2, subj2.SUBJECT.ALTFIELD2, "Alt Field 2", targetSelection, "ALTFIELD2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1DATE, subj2.SUBJECT.EVENT1DATE, "Date Built", targetSelection, "EVENT1DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT1LOCATION, subj2.SUBJECT.EVENT1LOCATION, "Location", targetSelection, "EVENT1LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2DATE, subj2.SUBJECT.EVENT2DATE, "Date Destroyed", targetSelection, "EVENT2DATE", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EVENT2LOCATION, subj2.SUBJECT.EVENT2LOCATION, "Marriage Location(s)", targetSelection, "EVENT2LOCATION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EXTRA1, subj2.SUBJECT.EXTRA1, "Extra 1", targetSelection, "EXTRA1", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.EXTRA2, subj2.SUBJECT.EXTRA2, "Extra 2", targetSelection, "EXTRA2", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.DESCRIPTION, subj2.SUBJECT.DESCRIPTION, "Description", targetSelection, "DESCRIPTION", 0, fldConflicts);
                    CompareFields(subj1.SUBJECT.ENTITYTYPE, subj2.SUBJECT.ENTITYTYPE, "Type of Artifact", targetSelection, "ENTITYTYPE", 0, fldConflicts);
                    break;

                default:    // Event and other not handled
                    break;
            }

            return new ObservableCollection<FieldConflictModel>(fldConflicts);
        }

        /// <summary>
        /// Walks library 1's document field list and compares the visible fields of both records'
        /// first content rows. Each value is turned into text by ValueType with ObjectToText. A
        /// field's INFODESCCODE text serves as both the row key and the group name. The description
        /// field is skipped, and its code is kept for ProcessDocumentFields.
        /// </summary>
        private ObservableCollection<FieldConflictModel> CompareDocumentFields(DocumentDataModelVM doc1, DocumentDataModelVM doc2, int targetSelection)
        {
            List<FieldConflictModel> fldConflicts = new List<FieldConflictModel>();

            // fetch the Records array (should be a single item array)
            dynamic item1 = doc1.CommonContent.Records[0];
            dynamic item2 = doc2.CommonContent.Records[0];

            // get and look at document header fields - then compare the custom fields ... but exclude descriptions, create a custom cell in the record for it.
            _DescriptionKey = null;
            foreach (FieldModel field in _DataService.GetMergeDocumentFields(1))
            {
                if ((field.INFOTYPECODE != (long)EInfoType.D_DESCRIPTION) && field.ISVISIBLE)
                {
                    CompareFields(_DataService.ObjectToText(item1[field.INFODESCCODE.ToString()], field.VALUETYPE),
                        _DataService.ObjectToText(item2[field.INFODESCCODE.ToString()], field.VALUETYPE), field.HEADERLABEL, 
                        targetSelection, field.INFODESCCODE.ToString(), field.INFOTYPECODE, fldConflicts);
                }
                else if (field.INFOTYPECODE == (long)EInfoType.D_DESCRIPTION)
                {
                    _DescriptionKey = field.INFODESCCODE;
                }
            }
            return new ObservableCollection<FieldConflictModel>(fldConflicts);
        }

        /// <summary>
        /// Same row-by-row comparison for sources. Fields typed SS_BULKDATA and hidden fields are
        /// skipped, so they get no entry in either dictionary.
        /// </summary>
        private ObservableCollection<FieldConflictModel> CompareSourceFields(SOURCEVM src1, SOURCEVM src2, int targetSelection)
        {
            List<FieldConflictModel> fldConflicts = new List<FieldConflictModel>();

            // fetch the Records array (should be a single item array)
            dynamic item1 = src1.SourceContent.Records[0];
            dynamic item2 = src2.SourceContent.Records[0];

            // get and look at document header fields - then compare the custom fields
            foreach (FieldModel field in _DataService.GetMergeSourceFields(1))
            {
                if ((field.INFOTYPECODE != (long)EInfoType.SS_BULKDATA) && field.ISVISIBLE)
                {
                    CompareFields(_DataService.ObjectToText(item1[field.INFODESCCODE.ToString()], field.VALUETYPE),
                        _DataService.ObjectToText(item2[field.INFODESCCODE.ToString()], field.VALUETYPE), field.HEADERLABEL, 
                        targetSelection, field.INFODESCCODE.ToString(), field.INFOTYPECODE, fldConflicts);
                }
            }
            return new ObservableCollection<FieldConflictModel>(fldConflicts);
        }

        /// <summary>
        /// Compares a fixed set of eleven repository columns. The group names here are the exact
        /// keys ProcessRepositoryFields reads.
        /// </summary>
        private ObservableCollection<FieldConflictModel> CompareRepositoryFields(REPOSITORYVM repos1, REPOSITORYVM repos2, int targetSelection)
        {
            List<FieldConflictModel> fldConflicts = new List<FieldConflictModel>();

            CompareFields(repos1.REPOSITORYNAME, repos2.REPOSITORYNAME, "Repository Name", targetSelection, "REPOSITORYNAME", 0, fldConflicts);
            CompareFields(repos1.ADDRESS1, repos2.ADDRESS1, "Address (line 1)", targetSelection, "ADDRESS1", 0, fldConflicts);
            CompareFields(repos1.ADDRESS2, repos2.ADDRESS2, "Address (line 2)", targetSelection, "ADDRESS2", 0, fldConflicts);
            CompareFields(repos1.CITY, repos2.CITY, "City", targetSelection, "CITY", 0, fldConflicts);
            CompareFields(repos1.STATE, repos2.STATE, "State / Province", targetSelection, "STATE", 0, fldConflicts);
            CompareFields(repos1.POSTALCODE, repos2.POSTALCODE, "Postal Code", targetSelection, "POSTALCODE", 0, fldConflicts);
            CompareFields(repos1.COUNTRY, repos2.COUNTRY, "Country", targetSelection, "COUNTRY", 0, fldConflicts);
            CompareFields(repos1.PHONE1, repos2.PHONE1, "Phone (1)", targetSelection, "PHONE1", 0, fldConflicts);
            CompareFields(repos1.PHONE2, repos2.PHONE2, "Phone (2)", targetSelection, "PHONE2", 0, fldConflicts);
            CompareFields(repos1.EMAIL, repos2.EMAIL, "E-Mail", targetSelection, "EMAIL", 0, fldConflicts);
            CompareFields(repos1.HOMEPAGEURL, repos2.HOMEPAGEURL, "Homepage URL", targetSelection, "HOMEPAGEURL", 0, fldConflicts);

            return new ObservableCollection<FieldConflictModel>(fldConflicts);
        }

        /// <summary>
        /// Releases the state of one wizard run. It empties and drops both dictionaries, detaches
        /// every page's PanelControl, and clears and drops Pages, Selections and FieldConflicts. It
        /// also clears SelectedItem. Backing fields are set directly, so no change notification is
        /// raised. lastIDset and lastDataType are left as they are.
        /// </summary>
        public void Cleanup() {
            if (ContentValues != null)
            {
                ContentValues.Clear();
                ContentValues = null;
            }
            if (ContentOptions != null)
            {
                ContentOptions.Clear();
                ContentOptions = null;
            }

            if (_Pages != null)
            {
                // Each page's control reference is dropped before the collection is cleared. The
                // list is walked from the last page to the first.
                for (int i = _Pages.Count - 1; i >= 0; i--)
                {
                    if (_Pages[i].PanelControl != null)
                    {
                        _Pages[i].PanelControl = null;
                    }
                }
                _Pages.Clear();
            }
            _Pages = null;

            _SelectedItem = null;
            if (_Selections != null)
            {
                _Selections.Clear();
            }
            _Selections = null;
            if (_FieldConflicts != null)
            {
                _FieldConflicts.Clear();
            }
            _FieldConflicts = null;
        }
    }

}
