/*
 * Keeps a running log of user actions, serves report definitions and saved report parameters, and
 * fronts repository editing for the UI. Storage is handed off to GetDataAccess, _SQLiteDataAccess,
 * ReportLib and DataContentLib. The activity log lives in _activityTracker between
 * StartActivityTracker, which loads stored entries, and EndActivityTracker, which trims the stored
 * entries and drops the list. Every AddActivity overload records nothing while that list is null;
 * each recorded entry is appended to the list and then posted to storage, so list and store grow
 * together. Repository and report changes are announced to other views through Messenger string
 * messages or the ListDataUpdated event after the library call returns.
 */
using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows;
using System.Data.Common;
using DevExpress.XtraReports.Parameters;
using System.Windows.Controls;
using Fenvalix.AccessSupport;
using TEMPLATE = Fenvalix.DataAccess.TEMPLATE;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {        
        #region Properties
        /// <summary>
        /// In-memory copy of the activity log; null means tracking is off and AddActivity calls
        /// record nothing.
        /// </summary>
        private ObservableCollection<ActivityItemModel> _activityTracker = null;
        /// <summary>
        /// Set to true after each activity is posted and reset to false when the tracker starts or
        /// ends.
        /// </summary>
        private bool _activitiesChanged = false;

        // Repository support data
        private readonly DataContentLib DataContentLib;

        // Report support data
        private ReportLib ReportLib;
        /// <summary>
        /// Last report-settings row fetched by GetReportSettings or SaveReportSettings; a save for
        /// the same REPORTCODE reuses it instead of fetching again.
        /// </summary>
        private REPORTSETTINGS _CurrentReportSettings;

        private PROJECTVM _currentProject;
        private RESEARCHOBJECTIVEVM _currentResearchObjective;
        private RESEARCHTASKVM _currentResearchTask;
        private SEARCHRESULTLINKVM _currentSearchResult;
        private ObservableCollection<PlanningListItemModel> planningListItems;

        // Template and Fenvalix data components
        private TemplateLib TemplateLib;      // legacy data/template version
        private TemplateLib TemplateLib1;     // Fenvalix4 data version
        private TemplateLib TemplateLib2;     // master ClozDb version
        private TemplateLib TemplateLib3;     // master Fenvalix4 version;
        private DataContentLib DataContentLib1; // Fenvalix4 data version
        private DataContentLib DataContentLib2; // ClozDb data version
        private DataContentLib DataContentLib3; // master Fenvalix4 version;

        // Data Service supporting components
        public const int MASTER_CLOOZDBVERSION = 150;        // last version of a new ClozDB database
        public int currentDbVersion = -1;
        public bool updateReports = false;

        private List<FieldModel> _SrcFieldsCollection = null;
        private List<FieldModel> _TargetFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappedPersonFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappablePersonFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _UnmappedPersonFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappedBusFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappableBusFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _UnmappedBusFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappedBldgFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappedShipFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappedArtifactFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappableBldgFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _UnmappedBldgFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappableShipFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _UnmappedShipFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _MappableArtifactFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _UnmappedArtifactFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _CommonMappedFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _CommonMappableFieldsCollection = null;
        private ObservableCollection<MappedFieldModel> _CommonUnmappedFieldsCollection = null;
        private Dictionary<long, long> _CommonDescCodeMapping = null;
        private Dictionary<long, long> _PersonDescCodeMapping = null;
        private Dictionary<long, long> _BusinessDescCodeMapping = null;
        private Dictionary<long, long> _BuildingDescCodeMapping = null;
        private Dictionary<long, long> _ShipDescCodeMapping = null;
        private Dictionary<long, long> _ArtifactDescCodeMapping = null;

        public ObservableCollection<DocListItemModel> DocGridListItems;
        public ObservableCollection<SourceListItemModel> SourceGridListItems;
        public ObservableCollection<ReposListItemModel> RepositoryListItems;
        public ObservableCollection<SubjListItemModel> SubjGridListItems;

        private readonly string appname;
        const string MASTERCLOOZ5DBNAME = "Fenvalix5D.dbm";
        const string FENVALIX5DBEXT = ".clz";
        private IFenvalixDialogService _dialogService;
        private IConfigService _configService;
        private IMediaService _mediaService;            
        private SQLiteDataAccess _SQLiteDataAccess;     // provides access to SQLite data
        private EDatabaseType _dbType = EDatabaseType.NONE;
        private AccessService _V3Service;             // provides access to IXOS Access data
        private bool _InEditorMode = false;             // editing a master template database
        private long? _CurrentExtFileID;
        private bool _IsExternalDatabase = false;
        private bool _IsDbVersionMigration = false;

        private Dictionary<long, long> XRefPeople;
        private Dictionary<long, long> XRefBusinesses;
        private Dictionary<long, int> XRefBuildings;
        private Dictionary<long, long> XRefBuildingSubjects;
        private Dictionary<long, long> XRefRepositories;
        private Dictionary<long, long> XRefMedia;
        private Dictionary<long, long> XRefSources;
        private Dictionary<long, long> XRefDocuments;
        private Dictionary<long, long> XRefMediaDocs;
        private Dictionary<string, long> XRefMediaLinked;
        private Dictionary<long, int> XRefPhotoIDMedia;
        private Dictionary<long, long> XRefSyncFile;
        private Dictionary<long, long> XRefCities;
        private Dictionary<long, long> XRefVillages;
        private Dictionary<long, long> XRefTownships;
        private Dictionary<long, long> XRefStreets;
        private Dictionary<long, long> XRefStates;
        private Dictionary<long, long> XRefParishes;
        private Dictionary<long, long> XRefCounties;
        private Dictionary<long, long> XRefCountries;
        private Dictionary<long, long> XRefFarms;
        private Dictionary<long, long> AccessDatesDict;
        private Dictionary<long, XRefLookupModel> cityDict;
        private Dictionary<long, XRefLookupModel> countryDict;
        private Dictionary<long, XRefLookupModel> countyDict;
        private Dictionary<long, XRefLookupModel> stateDict;
        private Dictionary<long, XRefLookupModel> parishDict;
        private Dictionary<long, XRefLookupModel> townshipDict;
        private Dictionary<long, XRefLookupModel> villageDict;
        private Dictionary<long, XRefLookupModel> streetDict;
        private Dictionary<long, XRefLookupModel> farmDict;
        private long? prevV4ResearcherID;
        #endregion Properties






        #region Activity tracker management
        /// <summary>
        /// Rebuilds the in-memory log from every stored activity, replacing any previous list, and
        /// clears the change flag. On failure the exception is logged and shown, and
        /// _activityTracker keeps whatever was added before the error, so tracking stays on with a
        /// partial list.
        /// </summary>
        public void StartActivityTracker()
        {
            try
            {
                _activityTracker = new ObservableCollection<ActivityItemModel>();
                foreach (ActivityItemModel a in GetDataAccess().LoadAllActivities())
                {
                    _activityTracker.Add(a);
                }
                _activitiesChanged = false;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while starting the Activity Tracker.", "Contact Fenvalix support.", ex.Message);
            }
        }

        public void EndActivityTracker()
        {
            try
            {
                // Trimming runs before the list is dropped because it reads the count and a
                // timestamp from _activityTracker.
                TrimActivityCollection(); // trim the size of the activity tracker store

                _activitiesChanged = false;
                // Once null, all AddActivity overloads skip recording until StartActivityTracker
                // runs again.
                _activityTracker = null;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while ending the Activity Tracker.", "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// Cuts the stored log to the configured maximum through a date cut-off rather than by
        /// count; only the database is trimmed, and the in-memory list is left as it is.
        /// </summary>
        private void TrimActivityCollection()
        {
            // Read on each call, so a changed option takes effect at the next trim.
            int nMax = _configService.GetOptions().MaxNumberActivitiesTracked;
            if (_activityTracker != null)
            {
                if (nMax > 0) // we don't delete anything if the user has set it to zero (unlimited).
                {
                    int arCount = _activityTracker.Count;
                    if (arCount > nMax)
                    {
                        // Example: 120 tracked items with a limit of 100 gives nDelete 20, so the
                        // cut-off is the DateTime of the item at index 20. Because nMax is above
                        // zero, nDelete is always below arCount and the index is in range. Which
                        // entries fall on each side of the cut-off depends on the order
                        // LoadAllActivities returned them in.
                        int nDelete = arCount - nMax; // find amount to delete
                        DateTime dtDel = _activityTracker[nDelete].DateTime;
                        GetDataAccess().TrimActivitiesByDate(dtDel);
                    }
                }
            }
        }



        /// <summary>
        /// Builds the text for a document record: a bracketed ID prefix, an optional year, the
        /// label, an optional "(Was ...)" note, an optional place summary and a subject count.
        /// Example: action Merged, id 12, mergingID 7, year "1850", label "Census", not converted,
        /// plsummary "Ohio" and docCount 3 yield "[7 into 12]  1850 Census ; Ohio (3 subjects)".
        /// </summary>
        private string InfoRecDescription(EActivityAction action, long id, string year, string label, 
            bool wasConverted, string prevTmplLabel, string plsummary, int docCount, long mergingID)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("[");
            // With a mergingID, a Merged action reads "mergingID into id" and any other action
            // reads "id as mergingID"; without one the prefix is just the ID. The repository,
            // source and subject builders repeat the same prefix rule.
            if (mergingID > 0)
            {
                if (action == EActivityAction.Merged)
                {
                    sb.Append(mergingID.ToString());
                    sb.Append(" into ");
                    sb.Append(id.ToString());
                }
                else
                {
                    sb.Append(id.ToString());
                    sb.Append(" as ");
                    sb.Append(mergingID.ToString());
                }
            }
            else
            {
                sb.Append(id.ToString());
            }
            sb.Append("]  ");

            if (!string.IsNullOrEmpty(year))
            {
                sb.Append(year);
                sb.Append(" ");
            }
            sb.Append(label);
            if (wasConverted)
            {
                sb.Append(" (Was ");
                sb.Append(prevTmplLabel);
                sb.Append(")");
            }

            // This space is always appended, so "label ; summary" gets its spacing and a label
            // with nothing after it ends in a trailing space, which AddActivity trims away.
            sb.Append(" ");
            if (!string.IsNullOrEmpty(plsummary))
            {
                sb.Append("; ");
                sb.Append(plsummary);
            }
            
            if (docCount > 0)
            {
                sb.Append(" (");
                sb.Append(docCount.ToString());
                // Singular only for exactly one subject; a count of zero adds no count text at
                // all.
                if (docCount > 1)
                {
                    sb.Append(" subjects");
                }
                else
                {
                    sb.Append(" subject");
                }
                sb.Append(")");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Repository text is the bracketed ID prefix followed by the name, e.g. "[5]  County
        /// Archive" when mergingID is 0.
        /// </summary>
        private string ReposDescription(EActivityAction action, long id, string name, long mergingID)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("[");
            if (mergingID > 0)
            {
                if (action == EActivityAction.Merged)
                {
                    sb.Append(mergingID.ToString());
                    sb.Append(" into ");
                    sb.Append(id.ToString());
                }
                else
                {
                    sb.Append(id.ToString());
                    sb.Append(" as ");
                    sb.Append(mergingID.ToString());
                }
            }
            else
            {
                sb.Append(id.ToString());
            }
            sb.Append("]  ");

            sb.Append(name);

            return sb.ToString();
        }

        /// <summary>
        /// Source text uses the label and falls back to the title only when the label is null or
        /// empty; e.g. id 9, no label and title "Parish Register" give "[9]  Parish Register".
        /// </summary>
        private string SourceDescription(EActivityAction action, long id, string label, string title, long mergingID)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("[");
            if (mergingID > 0)
            {
                if (action == EActivityAction.Merged)
                {
                    sb.Append(mergingID.ToString());
                    sb.Append(" into ");
                    sb.Append(id.ToString());
                }
                else
                {
                    sb.Append(id.ToString());
                    sb.Append(" as ");
                    sb.Append(mergingID.ToString());
                }
            }
            else
            {
                sb.Append(id.ToString());
            }
            sb.Append("]  ");

            if (!string.IsNullOrEmpty(label))
            {
                sb.Append(label);
            }
            else
            {
                sb.Append(title);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Subject text is the bracketed ID prefix plus the full name that AddActivity builds with
        /// BuildFullName.
        /// </summary>
        private string SubjectDescription(EActivityAction action, long id, string fullName, long mergingID)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("[");
            if (mergingID > 0)
            {
                if (action == EActivityAction.Merged)
                {
                    sb.Append(mergingID.ToString());
                    sb.Append(" into ");
                    sb.Append(id.ToString());
                }
                else
                {
                    sb.Append(id.ToString());
                    sb.Append(" as ");
                    sb.Append(mergingID.ToString());
                }
            }
            else
            {
                sb.Append(id.ToString());
            }
            sb.Append("]  ");

            sb.Append(fullName);

            return sb.ToString();
        }

        // Records involved in this action.
        public void AddActivity(EActivityAction action, object record, long mergingID = 0)
        {
            // Picks a record type and description by the record's exact runtime type. Because
            // GetType() is compared with ==, a subclass of a listed type matches no branch and is
            // only logged as unexpected. A null record throws at GetType, lands in the catch and
            // is shown as an error. mergingID reaches the description only for documents,
            // repositories, sources and subjects, and the document list-item branch always passes
            // 0.
            try
            {
                if (_activityTracker != null)
                {
                    string desc = string.Empty;
                    EDataRecordTypes? type = null;

                    if (record.GetType() == typeof(DocumentDataModelVM))
                    {
                        type = EDataRecordTypes.Document;
                        string lbl = string.Empty;
                        // A null TEMPLATECODE is looked up as code 0, and a missing template
                        // leaves the label empty before the event names are merged in.
                        TEMPLATE templ = GetDataAccess().GetTemplateByCode(((DocumentDataModelVM)record).TEMPLATECODE ?? 0);
                        if (templ != null)
                        {
                            lbl = templ.SHORTLABEL;
                        }

                        // Event type and sub-event names are fetched only when their codes are
                        // set; TextUtils.UpdateEventDesc then combines them with the template
                        // short label.
                        string et = ((DocumentDataModelVM)record).EVENTTYPECODE == null ? string.Empty : GetEventType((long)((DocumentDataModelVM)record).EVENTTYPECODE).EVENTTYPENAME;
                        string set = ((DocumentDataModelVM)record).SUBEVENTID == null ? string.Empty : GetListValue(((DocumentDataModelVM)record).SUBEVENTID ?? 0).VALUE;
                        lbl = TextUtils.UpdateEventDesc(et, lbl, set);
                        // Converted documents carry their previous template label into the "(Was
                        // ...)" note, and the subject count is taken from DocSubjects.
                        desc = InfoRecDescription(action, ((DocumentDataModelVM)record).DocumentID,
                            ((DocumentDataModelVM)record).YEAR, lbl, ((DocumentDataModelVM)record).WasConverted,
                            ((DocumentDataModelVM)record).PrevTemplateLabel, ((DocumentDataModelVM)record).PLACESUMMARY,
                            ((DocumentDataModelVM)record).DocSubjects.Count, mergingID);
                    }
                    else if (record.GetType() == typeof(DocListItemModel))
                    {
                        type = EDataRecordTypes.Document;
                        string lbl = TextUtils.UpdateEventDesc(((DocListItemModel)record).EventType, ((DocListItemModel)record).SHORTLABEL, ((DocListItemModel)record).SubEventType);
                        // List rows supply no conversion or subject data here, so the description
                        // omits both and has no merge prefix.
                        desc = InfoRecDescription(action, ((DocListItemModel)record).DOCUMENTID,
                            ((DocListItemModel)record).YEAR, lbl, false,
                            string.Empty, ((DocListItemModel)record).PLACESUMMARY, 0, 0);
                    }
                    else if (record.GetType() == typeof(REPOSITORYVM))
                    {
                        type = EDataRecordTypes.Repository;
                        desc = ReposDescription(action, ((REPOSITORYVM)record).REPOSITORYID,
                            ((REPOSITORYVM)record).REPOSITORYNAME, mergingID);
                    }
                    else if (record.GetType() == typeof(SOURCEVM))
                    {
                        type = EDataRecordTypes.Source;
                        desc = SourceDescription(action, ((SOURCEVM)record).SOURCEID,
                            ((SOURCEVM)record).SOURCELABEL, ((SOURCEVM)record).SOURCETITLE, mergingID);
                    }
                    else if (record.GetType() == typeof(SourceListItemModel))
                    {
                        type = EDataRecordTypes.Source;
                        // SOURCEID and SOURCETITLE are read through BaseListItemModel, while
                        // SOURCELABEL comes from SourceListItemModel.
                        desc = SourceDescription(action, ((BaseListItemModel)record).SOURCEID,
                            ((SourceListItemModel)record).SOURCELABEL, ((BaseListItemModel)record).SOURCETITLE, mergingID);
                    }
                    else if (record.GetType() == typeof(PROJECTVM))
                    {
                        type = EDataRecordTypes.Project;
                        // Projects, whether view model or data row, are described by title alone,
                        // with no ID prefix.
                        desc = ((PROJECTVM)record).TITLE;
                    }
                    else if (record.GetType() == typeof(DataAccess.PROJECT))
                    {
                        type = EDataRecordTypes.Project;
                        desc = ((DataAccess.PROJECT)record).TITLE;
                    }
                    else if (record.GetType() == typeof(SubjectDataModelVM))
                    {
                        type = EDataRecordTypes.Subject;
                        // The subject type is cast to ESubjectType so BuildFullName can assemble
                        // the four name parts for that kind of subject.
                        string fullName = BuildFullName(((SubjectDataModelVM)record).SUBJECT.Name1,
                            ((SubjectDataModelVM)record).SUBJECT.Name2, ((SubjectDataModelVM)record).SUBJECT.Name3,
                            ((SubjectDataModelVM)record).SUBJECT.Name4, (ESubjectType)((SubjectDataModelVM)record).SUBJECT.SUBJECTTYPE);
                        desc = SubjectDescription(action, ((SubjectDataModelVM)record).SUBJECT.SUBJECTID,
                            fullName, mergingID);
                    }
                    else if (record.GetType() == typeof(SUBJECTVM))
                    {
                        type = EDataRecordTypes.Subject;
                        string fullName = BuildFullName(((SUBJECTVM)record).Name1,
                            ((SUBJECTVM)record).Name2, ((SUBJECTVM)record).Name3,
                            ((SUBJECTVM)record).Name4, (ESubjectType)((SUBJECTVM)record).SUBJECTTYPE);
                        desc = SubjectDescription(action, ((SUBJECTVM)record).SUBJECTID,
                            fullName, mergingID);
                    }
                    else if (record.GetType() == typeof(ReportsListItemModel))
                    {
                        type = EDataRecordTypes.Report;
                        desc = ((ReportsListItemModel)record).ReportName;
                    }
                    else if (record.GetType() == typeof(string))
                    {
                        // A plain string is recorded as a File activity, with the string itself as
                        // the description.
                        type = EDataRecordTypes.File;
                        desc = record.ToString();
                    }
                    if (type != null)
                    {
                        // Action and record type are stored as the enums' display labels, and
                        // trimming the description removes the trailing space InfoRecDescription
                        // can leave.
                        _activityTracker.Add(new ActivityItemModel()
                        { DateTime = DateTime.Now, Action = EnumBindingExt.GetLabel(action), RecordType = EnumBindingExt.GetLabel((EDataRecordTypes)type), Description = desc.Trim() });
                    }
                    else
                    {
                        Fenvalix.Common.LogUtil.Log("Unexpected record type in Activity Tracker", ELogPriority.Information, null);
                    }

                    // The entry just added is the last element, so posting the final element
                    // persists exactly that activity; records that match no type are neither added
                    // nor posted.
                    if (_activityTracker != null && type != null) // save new activities in DB
                    {
                        GetDataAccess().PostActivity(_activityTracker[_activityTracker.Count - 1]);
                        _activitiesChanged = true;
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(string.Format("An error occurred while adding an {0} Activity to the tracker.", action.ToString()), "Contact Fenvalix support.", ex.Message);
            }
        }

        // For no 'context' items, such as file reader ops, cur ds location, etc
        public void AddActivity(EActivityAction action)
        {
            // Records a database-level action described by the current database file name, and
            // records nothing while EditingMasterDB is true.
            try
            {
                if (_activityTracker != null && !EditingMasterDB)
                {
                    _activityTracker.Add(new ActivityItemModel()
                    { DateTime = DateTime.Now, Action = action.GetLabel(), 
                        RecordType = EDataRecordTypes.Database.GetLabel(), Description 
                        = Path.GetFileName(_SQLiteDataAccess.GetDbPath()) });
                    GetDataAccess().PostActivity(_activityTracker[_activityTracker.Count - 1]);
                    _activitiesChanged = true;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(string.Format("An error occurred while adding an {0} Activity to the tracker.", action.ToString()), "Contact Fenvalix support.", ex.Message);
            }
        }

        // For no 'context' items, such as server ops, repository ops, etc
        public void AddActivity(EActivityAction action, string desc, EDataRecordTypes recType)
        {
            // The caller's description and record type are stored as given, without trimming;
            // unlike the database overload there is no EditingMasterDB check.
            try
            {
                if (_activityTracker != null )
                {
                    _activityTracker.Add(new ActivityItemModel()
                    {
                        DateTime = DateTime.Now,
                        Action = action.GetLabel(),
                        RecordType = recType.GetLabel(),
                        Description
                        = desc
                    });
                    GetDataAccess().PostActivity(_activityTracker[_activityTracker.Count - 1]);
                    _activitiesChanged = true;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(string.Format("An error occurred while adding an {0} Activity to the tracker.", action.ToString()), "Contact Fenvalix support.", ex.Message);
            }
        }

        // file u/d/c operations
        public void AddActivity(EActivityAction action, string filename, EFileInterfaceType filetype)
        {
            try
            {
                // The prefix shows the direction: Imported gives "From ", Exported gives "To ",
                // anything else nothing. Example: Exported, a file type labelled "CSV" and file
                // "people.csv" give "To CSV file:  people.csv".
                string pre;
                if(action == EActivityAction.Imported)
                {
                    pre = "From ";
                }else if(action == EActivityAction.Exported)
                {
                    pre = "To ";
                }else
                {
                    pre = "";
                }
                if (_activityTracker != null)
                {
                    _activityTracker.Add(new ActivityItemModel()
                    {
                        DateTime = DateTime.Now,
                        Action = action.GetLabel(),
                        RecordType = EDataRecordTypes.File.GetLabel(),
                        Description
                        = pre + filetype.GetLabel() + " file:  " + filename
                    });
                    GetDataAccess().PostActivity(_activityTracker[_activityTracker.Count - 1]);
                    _activitiesChanged = true;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage(string.Format("An error occurred while adding an {0} Activity to the tracker.", action.ToString()), "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// Returns the live collection itself, so callers see later additions and get null while
        /// tracking is off.
        /// </summary>
        public ObservableCollection<ActivityItemModel> GetActivityTrackerList()
        {
            return _activityTracker;
        }

        /// <summary>
        /// Order matters: ending first trims and drops the in-memory list, the store is then
        /// emptied, and the restart reloads from that empty store so list and store agree.
        /// </summary>
        public void ClearActivityTrackerList()
        {
            EndActivityTracker();
            GetDataAccess().ClearActivities();
            StartActivityTracker(); // to reload after DB clear. Always do after end/begin.
        }

        /// <summary>
        /// Each selected row is identified to the data layer only by its DateTime and RecordType
        /// pair, not by an ID; the list is then reloaded from storage rather than edited in place.
        /// </summary>
        public void DeleteActivityTrackerItem(ObservableCollection<object> aims)
        {
            EndActivityTracker();
            foreach(object row in aims)
            {
                ActivityItemModel item = (row as ActivityItemModel);
                GetDataAccess().DeleteActivities(item.DateTime, item.RecordType);
            }
            StartActivityTracker(); // to reload after DB clear. Always do after end/begin.
        }
        #endregion Activity tracker management


        #region Subject Cloud/Map info
        /// <summary>
        /// Each map-count method forwards to its data access query with a fixed argument of 200;
        /// the info-record query passes 300.
        /// </summary>
        public List<TreeMapInfoModel> GetSubjectMapCounts()
        {
            return GetDataAccess().SubjectCountData(200);
        }

        public List<TreeMapInfoModel> GetSourceMapCounts()
        {
            return GetDataAccess().SourceCountData(200);
        }

        public List<TreeMapInfoModel> GetReposSourceMapCounts()
        {
            return GetDataAccess().ReposCountData(200);
        }

        public List<TreeMapInfoModel> GetProjectMapCounts()
        {
            return GetDataAccess().ProjectCountData(200);
        }

        public List<TreeMapInfoModel> GetInfoRecMapCounts(int level)
        {
            return GetDataAccess().InfoRecCountData(300);
        }
        #endregion





        #region Reports

        /// <summary>
        /// Saving and deleting both broadcast the same refresh string through the DevExpress
        /// Messenger, so any recipient listening for that exact text reloads the reports list.
        /// </summary>
        public void SaveReport(ReportModelVM report)
        {
            ReportLib.SaveReportModel(report);
            Messenger.Default.Send<string>("REFRESH THE REPORTS LIST");
        }

        public void DeleteReport(long rID)
        {
            ReportLib.DeleteReport(rID);
            Messenger.Default.Send<string>("REFRESH THE REPORTS LIST");
        }

        /// <summary>
        /// Each getter wraps the ReportLib result in a new ReportModelVM, so every call returns a
        /// fresh view model.
        /// </summary>
        public ReportModelVM GetReportByCode(long reportCode, long templateGroupCode)
        {
            return (new ReportModelVM(ReportLib.GetReportByCode(reportCode, templateGroupCode)));
        }

        public ReportModelVM GetReport(long reportID, long templateGroupCode)
        {
            return (new ReportModelVM(ReportLib.GetReport(reportID, templateGroupCode)));
        }

        public ReportModelVM GetReport(string reportIdentifier)
        {
            return (new ReportModelVM(ReportLib.GetReport(reportIdentifier)));
        }

        public ObservableCollection<ReportsListItemModel> GetReportGridList()
        {
            return (ReportLib.GetReportGridList());
        }

        /// <summary>
        /// The library list is refreshed first, then ListDataUpdated is raised for the Reports
        /// screen with template code 0 and a null group code sent as 0; with no subscribers no
        /// event args are built.
        /// </summary>
        public void RefreshReportsList(EListControlTypes currentListType, long? rptTemplateGroupCode)
        {
            ReportLib.RefreshReportsList(rptTemplateGroupCode);
            if (ListDataUpdated != null)
            {
                var args = new ListRefreshEventArgs();
                args.DataType = EClzScreenTypes.Reports;
                args.UpdatedListType = currentListType;
                args.TemplateCode = 0;
                args.TemplateGroupCode = rptTemplateGroupCode ?? 0;
                ListDataUpdated?.Invoke(this, args);
            }
        }

        public ObservableCollection<ReportsListItemModel> ListAllReports(EReportTypes reportType, long specialTemplateGroup, long rptTemplateGroupCode = Constants.ALL_REPORTS_GROUP)
        {
            return (ReportLib.ListAllReports(reportType, specialTemplateGroup, rptTemplateGroupCode));
        }

        /// <summary>
        /// A report code of zero or below returns an empty string and leaves the cache untouched.
        /// Otherwise the fetched row becomes the cached current settings, and its PARAMETERVALUES
        /// is returned, or an empty string when that is null.
        /// </summary>
        public string GetReportSettings(long reportCode)
        {
            string result = string.Empty;

            if (reportCode > 0)
            {
                _CurrentReportSettings = _SQLiteDataAccess.GetReportSettingsByCode(reportCode);
                result = _CurrentReportSettings.PARAMETERVALUES ?? string.Empty;
            }
            return result;
        }

        /// <summary>
        /// Reuses the cached settings only when they belong to the same report code, otherwise
        /// fetches that report's row first. An ID of -1 sends the row to InsertRecord and any other
        /// ID to UpdateRecord. Either way the cache keeps the row with the new parameter string.
        /// </summary>
        public void SaveReportSettings(long reportCode, string ReportSettings)
        {
            if (_CurrentReportSettings == null || _CurrentReportSettings.REPORTCODE != reportCode)
            {
                _CurrentReportSettings = _SQLiteDataAccess.GetReportSettingsByCode(reportCode);
            }
            _CurrentReportSettings.PARAMETERVALUES = ReportSettings;

            if (_SQLiteDataAccess != null)
            {
                if (_CurrentReportSettings.ID == -1)
                {
                    _SQLiteDataAccess.InsertRecord<REPORTSETTINGS>(_CurrentReportSettings);
                }
                else
                {
                    _SQLiteDataAccess.UpdateRecord<REPORTSETTINGS>(_CurrentReportSettings);
                }
            }
        }

        #endregion

        #region Current repository editing
        
        /// <summary>
        /// Does nothing when DataContentLib is null; the other repository methods here call it
        /// without that check.
        /// </summary>
        public void ClearCurrentRepository()
        {
            if (DataContentLib != null)
            {
                DataContentLib.ClearCurrentRepository();
            }
        }

        public bool CurrentRepositoryIsChanged()
        {
            return DataContentLib.CurrentRepositoryIsChanged();
        }

        public REPOSITORYVM GetCurrentRepository()
        {
            return DataContentLib.GetCurrentRepository();
        }

        public bool CurrentRepositoryValidated()
        {
            return true;
        }

        /// <summary>
        /// IsNew is set here so that SaveCurrentRepository records the first save as an addition
        /// rather than a change.
        /// </summary>
        public REPOSITORYVM CreateNewRepository()
        {
            REPOSITORYVM result = DataContentLib.CreateNewRepository();
            result.IsNew = true;
            return result;
        }

        public REPOSITORYVM LoadCurrentRepository(long reposID)
        {
            return DataContentLib.LoadCurrentRepository(reposID);
        }

        /// <summary>
        /// The changed flag and IsNew are both read before DataContentLib saves, so the activity
        /// reflects the edits being saved. The activity is added only when something changed, using
        /// the repository as it stands after the save, while the refresh message is sent in every
        /// case.
        /// </summary>
        public void SaveCurrentRepository()
        {
            bool wasChanged = CurrentRepositoryIsChanged();

            EActivityAction action = EActivityAction.CHANGED_1;
            if (GetCurrentRepository().IsNew)
            {
                action = EActivityAction.ADDED_INFOREC;
            }

            DataContentLib.SaveCurrentRepository();
            if (wasChanged)
            {
                AddActivity(action, GetCurrentRepository());
            }
            Messenger.Default.Send<string>("REFRESH THE REPOSITORIES LIST");
        }
                
        public bool CancelRepositorySave()
        {
            return DataContentLib.CancelRepositorySave();
        }

        /// <summary>
        /// The activity is recorded before the delete so the repository's ID and name are still
        /// there for its description.
        /// </summary>
        public void DeleteCurrentRepository()
        {
            AddActivity(EActivityAction.Deleted, GetCurrentRepository());
            DataContentLib.DeleteCurrentRepository();
        }

        /// <summary>
        /// Wraps the repository row for the given ID in a new REPOSITORYVM on each call.
        /// </summary>
        public REPOSITORYVM GetRepositoryVM(long? reposID)
        {
            return new REPOSITORYVM(DataContentLib.GetRepository(reposID));
        }

        #endregion
    }
}
