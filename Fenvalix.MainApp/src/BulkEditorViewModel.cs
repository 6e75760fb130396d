/*
 * Holds the state behind a bulk-edit panel that works in one of three modes chosen by
 * ENavigation_Class: document, subject or source repository. SetupEditType picks the mode, resets
 * the selections and loads the lists that the mode's controls bind to, and the view then binds to
 * the checkbox, fixed-text and selection properties. RecordCount has to be assigned after
 * SetupEditType, because its setter is what rebuilds HeaderText from the current NavClass. CanExit
 * checks subject mode before the panel closes. ExecutesCopyDataCommand turns the panel's choices
 * into the IncludeUserID, UserID, IncludeRecordID and RecordID results, and Cleanup releases the
 * lists afterward.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Fenvalix.Common;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    public class BulkEditorViewModel : FenvalixPanelViewModel
    {
        #region variables ...

        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;

        /// <summary>
        /// Record types for subject mode: RecordList1 holds every type returned by the data
        /// service, and RecordList2 holds the first three of those same item objects.
        /// </summary>
        private List<IndexedNameListItem> _RecordList1;
        private List<IndexedNameListItem> _RecordList2;
        /// <summary>
        /// RepositoryList is filled only in repository mode and SourcesList only in document mode.
        /// </summary>
        private ObservableCollection<IndexedNameListItem> _RepositoryList;
        private ObservableCollection<IndexedNameListItem> _SourcesList;

        /// <summary>
        /// Results read after ExecutesCopyDataCommand runs: the two Include flags say whether
        /// UserID and RecordID should be applied.
        /// </summary>
        private bool _IncludeUserID;
        private string _UserID;
        private bool _IncludeRecordID;
        private long? _RecordID;
        private int _RecordCount;

        /// <summary>
        /// Stored as object and exposed as dynamic, but the code that reads them casts them to
        /// IndexedNameListItem, so only such items or null belong here.
        /// </summary>
        private object _SubjSrcTypeSelection;
        private object _SubjDestTypeSelection;
        private object _DocSrcTypeSelection;
        private object _SourceReposSelection;
        private string _FixedDocText;
        private string _FixedUFld1Text;
        private string _FixedUFld2Text;
        private string _FixedSubjText;
        private string _UserField1Label;
        private string _UserField2Label;
        /// <summary>
        /// True only while a subject source type with ID 7 is selected.
        /// </summary>
        private bool _FixedEditEnabled;
        /// <summary>
        /// Document-mode checkboxes; ExecutesCopyDataCommand copies UserIDChecked and SrcChgChecked
        /// into the Include flags.
        /// </summary>
        private bool _UserIDChecked;
        private bool _UserFld1Checked;
        private bool _UserFld2Checked;
        private bool _SrcChgChecked;
        private string _HeaderText;
        #endregion

        #region bulk edit conflicts properties ...
        /// <summary>
        /// Bulk-edit conflict data bound by the view; this class only stores it and exposes it.
        /// </summary>
        private ObservableCollection<Object> _SelectedConflicts;
        private ObservableCollection<BulkEditConflictModel> _ConflictsList;
        private string _ConflictsHeader;
        #endregion

        #region properties ...

        public bool IncludeUserID
        {
            get { return _IncludeUserID; }
            set { _IncludeUserID = value; RaisePropertyChanged("IncludeUserID"); }
        }

        public string UserID
        {
            get { return _UserID; }
            set { _UserID = value; RaisePropertyChanged("UserID"); }
        }

        public bool IncludeRecordID
        {
            get { return _IncludeRecordID; }
            set { _IncludeRecordID = value; RaisePropertyChanged("IncludeRecordID"); }
        }

        public long? RecordID
        {
            get { return _RecordID; }
            set { _RecordID = value; RaisePropertyChanged("RecordID"); }
        }

        /// <summary>
        /// Setting the count also rebuilds HeaderText for the current NavClass before notifying, so
        /// the header always shows the latest count; for example, 5 in subject mode gives "Copy the
        /// value below to each of the 5 subject(s) you selected: ".
        /// </summary>
        public int RecordCount
        {
            get { return _RecordCount; }
            set
            {
                _RecordCount = value;
                SetHeaderText();
                RaisePropertyChanged("RecordCount");
            }
        }

        public bool UserIDChecked
        {
            get { return  _UserIDChecked; }
            set { _UserIDChecked = value; RaisePropertyChanged("UserIDChecked"); }
        }

        public bool UserFld1Checked
        {
            get { return _UserFld1Checked; }
            set { _UserFld1Checked = value; RaisePropertyChanged("UserFld1Checked"); }
        }

        public bool UserFld2Checked
        {
            get { return _UserFld2Checked; }
            set { _UserFld2Checked = value; RaisePropertyChanged("UserFld2Checked"); }
        }

        public bool SrcChgChecked
        {
            get { return _SrcChgChecked; }
            set { _SrcChgChecked = value; RaisePropertyChanged("SrcChgChecked"); }
        }

        public bool FixedEditEnabled
        {
            get { return _FixedEditEnabled; }
            set
            {
                _FixedEditEnabled = value;
                RaisePropertyChanged("FixedEditEnabled");
            }
        }

        /// <summary>
        /// Choosing a source type also sets FixedEditEnabled, which is true only for an item whose
        /// ID is 7 and false for any other item or for null. The value must be an
        /// IndexedNameListItem or null, because it is cast before its ID is read.
        /// </summary>
        public dynamic SubjectSrcTypeSelection
        {
            get { return _SubjSrcTypeSelection; }
            set
            {
                _SubjSrcTypeSelection = value;
                if (value != null)
                {
                    FixedEditEnabled = ((IndexedNameListItem)value).ID == 7;
                }
                else
                {
                    FixedEditEnabled = false;
                }

                RaisePropertyChanged("SubjectSrcTypeSelection");
            }
        }

        public dynamic SubjectDestTypeSelection
        {
            get { return _SubjDestTypeSelection; }
            set
            {
                _SubjDestTypeSelection = value;
                RaisePropertyChanged("SubjectDestTypeSelection");
            }
        }

        public dynamic DocSrcTypeSelection
        {
            get { return _DocSrcTypeSelection; }
            set
            {
                _DocSrcTypeSelection = value;
                RaisePropertyChanged("DocSrcTypeSelection");
            }
        }

        public dynamic SourceReposSelection
        {
            get { return _SourceReposSelection; }
            set
            {
                _SourceReposSelection = value;
                RaisePropertyChanged("SourceReposSelection");
            }
        }

        #region properties for Bulk Edit Conflicts ...

        public string ConflictsHeader
        {
            get { return _ConflictsHeader; }
            set
            {
                _ConflictsHeader = value;
                RaisePropertyChanged("ConflictsHeader");
            }
        }

        /// <summary>
        /// Created on first read, so the getter never returns null, even after null is assigned;
        /// this lazy creation raises no change notification.
        /// </summary>
        public ObservableCollection<Object> SelectedConflicts
        {
            get
            {
                if (_SelectedConflicts == null)
                    _SelectedConflicts = new ObservableCollection<Object>();

                return _SelectedConflicts;
            }
            set
            {
                _SelectedConflicts = value;
                RaisePropertyChanged("SelectedConflicts");
            }
        }
        
        public ObservableCollection<BulkEditConflictModel> ConflictsList
        {
            get { return _ConflictsList; }
            set
            {
                _ConflictsList = value;
                RaisePropertyChanged("ConflictsList");
            }
        }

        #endregion

        /// <summary>
        /// Set by SetupEditType; SetHeaderText, CanExit and ExecutesCopyDataCommand all branch on
        /// it, and it raises no change notification.
        /// </summary>
        public ENavigation_Class NavClass { get; set; }

        public ObservableCollection<IndexedNameListItem> RepositoryList
        {
            get { return _RepositoryList; }
            set
            {
                _RepositoryList = value;
                RaisePropertyChanged("RepositoryList");
            }
        }

        public ObservableCollection<IndexedNameListItem> SourcesList
        {
            get { return _SourcesList; }
            set
            {
                _SourcesList = value;
                RaisePropertyChanged("SourcesList");
            }
        }

        public List<IndexedNameListItem> RecordList1
        {
            get { return _RecordList1; }
            set
            {
                _RecordList1 = value;
                RaisePropertyChanged("RecordList1");
            }
        }

        public List<IndexedNameListItem> RecordList2
        {
            get { return _RecordList2; }
            set
            {
                _RecordList2 = value;
                RaisePropertyChanged("RecordList2");
            }
        }

        /// <summary>
        /// This setter and the other fixed-text, label and header setters turn null into an empty
        /// string, so once a value has been assigned, the bindings and ExecutesCopyDataCommand
        /// never see null.
        /// </summary>
        public string FixedDocText
        {
            get { return _FixedDocText; }
            set
            {
                _FixedDocText = value ?? string.Empty;
                RaisePropertyChanged("FixedDocText");
            }
        }

        public string FixedUFld1Text
        {
            get { return _FixedUFld1Text; }
            set
            {
                _FixedUFld1Text = value ?? string.Empty;
                RaisePropertyChanged("FixedUFld1Text");
            }
        }

        public string FixedUFld2Text
        {
            get { return _FixedUFld2Text; }
            set
            {
                _FixedUFld2Text = value ?? string.Empty;
                RaisePropertyChanged("FixedUFld2Text");
            }
        }

        public string FixedSubjText
        {
            get { return _FixedSubjText; }
            set
            {
                _FixedSubjText = value ?? string.Empty;
                RaisePropertyChanged("FixedSubjText");
            }
        }

        public string UserField1Label
        {
            get { return _UserField1Label; }
            set
            {
                _UserField1Label = value ?? string.Empty;
                RaisePropertyChanged("UserField1Label");
            }
        }

        public string UserField2Label
        {
            get { return _UserField2Label; }
            set
            {
                _UserField2Label = value ?? string.Empty;
                RaisePropertyChanged("UserField2Label");
            }
        }

        public string HeaderText
        {
            get { return _HeaderText; }
            set
            {
                _HeaderText = value ?? string.Empty;
                RaisePropertyChanged("HeaderText");
            }
        }

        #endregion

        #region create / destroy ...

        /// <summary>
        /// Only stores the services; no lists are loaded until SetupEditType runs.
        /// </summary>
        public BulkEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
        }

        #endregion

        #region public methods ...
        /// <summary>
        /// Switches the panel to a mode and reloads its data. The selection fields are cleared
        /// directly, with no change notification, and each mode then reassigns its own selections
        /// through the properties, which do notify. RecordCount is set to 0 before NavClass
        /// changes, so the header built at that moment still uses the previous mode.
        /// </summary>
        public void SetupEditType(ENavigation_Class navClass)
        {
            ///...null the controls we'll be showing for each selection
            _SubjSrcTypeSelection = null;
            _SubjDestTypeSelection = null;
            _DocSrcTypeSelection = null;
            _SourceReposSelection = null;

            ///...null the things we'll be accessing in the datacontext
            RecordCount = 0;
            // New lists replace the old ones without notification; subject mode announces
            // RecordList1 and RecordList2 itself after filling them.
            _RecordList1 = new List<IndexedNameListItem>();
            _RecordList2 = new List<IndexedNameListItem>();

            NavClass = navClass;
            switch (navClass)
            {
                case ENavigation_Class.ncDocument:
                ///...use only the Sources repository
                    SourcesList = _DataService.GetSourceTitlesList();

                    FixedDocText = "";
                    FixedUFld1Text = "";
                    FixedUFld2Text = "";

                    UserIDChecked = false;
                    UserFld1Checked = false;
                    UserFld2Checked = false;
                    SrcChgChecked = false;
                    DocSrcTypeSelection = null;
                    // The labels wrap the configured IR user field headers; for example, a header
                    // of "Notes" gives "Change Notes to: ".
                    UserField1Label = "Change " + _ConfigService.GetOptions().IRUserField1Header + " to: ";
                    UserField2Label = "Change " + _ConfigService.GetOptions().IRUserField2Header + " to: ";

                    break;

                case ENavigation_Class.ncSubject:

                    ///...build the list of record types we can use to verify valid transitions
                    var recTypes = _DataService.GetBulkRecordTypes();
                    // Record types with IntValue 1 and 2 take their display names from the
                    // configured user field headers, which overwrites Desc on the returned
                    // objects. Every type is then added to RecordList1, with IntValue as its ID.
                    foreach (var rt in recTypes)
                    {
                        if (rt.IntValue == 1)
                          rt.Desc = _ConfigService.GetOptions().UserField1Header;
                        if (rt.IntValue == 2)
                    rt.Desc = _ConfigService.GetOptions().UserField2Header;

                        
                        
                        _RecordList1.Add(new IndexedNameListItem { ID = rt.IntValue, Name = rt.Desc });
                    }
                    // Items were added to the backing list directly, so the change must be
                    // announced explicitly for the bound control to refresh.
                    RaisePropertyChanged("RecordList1");

                    // RecordList2 shares the first three RecordList1 items in order, so this step
                    // needs at least three record types from the data service.
                    for (var x = 0; x < 3; x++)
                    {
                        _RecordList2.Add(_RecordList1[x]);
                    }
                    RaisePropertyChanged("RecordList2");

                    // Going through the property setter also sets FixedEditEnabled to false.
                    SubjectSrcTypeSelection = null;
                    SubjectDestTypeSelection = null;
                    FixedSubjText = "";

                    break;

                case ENavigation_Class.SourceReposSelection:
                    ///...use all the repositories
                    RepositoryList = _DataService.GetRepositoriesList();

                    SourceReposSelection = null;

                    break;
            }
        }

        /// <summary>
        /// Builds the instruction line from NavClass and RecordCount; any other NavClass value
        /// leaves HeaderText unchanged.
        /// </summary>
        private void SetHeaderText()
        {
            switch (NavClass)
            {
                case ENavigation_Class.ncDocument:
                    HeaderText = string.Format("To change the {0} Information Record(s) you have selected, check the box for each field to be changed and enter the new value: ", RecordCount.ToString());
                    break;
                case ENavigation_Class.ncSubject:
                    HeaderText = string.Format("Copy the value below to each of the {0} subject(s) you selected: ", RecordCount.ToString());
                    break;
                case ENavigation_Class.SourceReposSelection:
                    HeaderText = string.Format("Select the repository to be applied to each of the {0} source(s) you selected: ", RecordCount.ToString());
                    break;
            }
        }

        /// <summary>
        /// Only subject mode is checked: both the From and To selections are required, and if
        /// either is missing an alert is shown and false is returned. Every other mode returns
        /// true.
        /// </summary>
        public bool CanExit()
        {
            var flag = true;
            switch (NavClass)
            {
                case ENavigation_Class.ncSubject:
                    if (_SubjSrcTypeSelection == null || _SubjDestTypeSelection == null)
                    {
                        _DialogService.ShowAlertMessage("Entries are required in the From and To fields.", "Invalid Request");
                        flag = false;
                    }
                    
                    break;
            }
            return flag;
        }

        /// <summary>
        /// Drops the selections and lists when the panel is done. The record lists are cleared and
        /// nulled without notification, while RepositoryList and SourcesList go through their
        /// setters and so notify the view. A second call skips each block, because each one checks
        /// for null first.
        /// </summary>
        public void Cleanup()
        {
            _SubjSrcTypeSelection = null;
            _SubjDestTypeSelection = null;
            _DocSrcTypeSelection = null;
            _SourceReposSelection = null;

            if (_RecordList1 != null)
            {
                _RecordList1.Clear();
                _RecordList2.Clear();
                _RecordList1 = null;
                _RecordList2 = null;
            }

            if (RepositoryList != null)
            {
                RepositoryList.Clear();
                RepositoryList = null;
            }

            if (SourcesList != null)
            {
                SourcesList.Clear();
                SourcesList = null;
            }
        }

        #endregion

        #region Command stuff ...
        /// <summary>
        /// Copy is always allowed; the result does not depend on the current selections.
        /// </summary>
        public bool CanPerformCopy()
        {
            return true;
        }

        #endregion

        #region Helpers ...

        /// <summary>
        /// Converts the panel's choices into the four result properties for the current mode. In
        /// document mode, IncludeUserID follows UserIDChecked, IncludeRecordID follows
        /// SrcChgChecked, and RecordID is the chosen document source ID or null. The subject and
        /// repository modes never include UserID; there IncludeRecordID starts true and becomes
        /// false, with RecordID null, only when nothing was selected.
        /// </summary>
        private void ExecutesCopyDataCommand()
        {
            switch (NavClass)
            {
                case ENavigation_Class.ncDocument:
                    IncludeUserID = UserIDChecked;
                    // In document mode UserID carries the document text even when the user ID box is
                    // unchecked; IncludeUserID tells the caller whether to apply it.
                    UserID = FixedDocText;
                    IncludeRecordID = SrcChgChecked;
                    if (DocSrcTypeSelection != null)
                        RecordID = ((IndexedNameListItem) DocSrcTypeSelection).ID;
                    else
                        RecordID = null;
                   break;
                case ENavigation_Class.ncSubject:
                    ///...if no FromRecordType, just changing the destination
                    IncludeRecordID = true;
                    IncludeUserID = false;
                    // Example: a From type with ID 2 gives IncludeRecordID true and RecordID 2,
                    // while no From type gives false and null.
                    if (SubjectSrcTypeSelection != null)
                        RecordID = ((IndexedNameListItem) SubjectSrcTypeSelection).ID;
                    else
                    {
                        IncludeRecordID = false;
                        RecordID = null;
                    }
                    // FixedSubjText is passed through UserID even though IncludeUserID is false in
                    // this mode.
                    UserID = FixedSubjText;

                    break;
                case ENavigation_Class.SourceReposSelection:
                    IncludeRecordID = true;
                    IncludeUserID = false;
                    if (SourceReposSelection != null)
                        RecordID = ((IndexedNameListItem) SourceReposSelection).ID;
                    else
                    {
                        IncludeRecordID = false;
                        RecordID = null;
                    }
                    break;
            }
        }

        #endregion

    }

}
