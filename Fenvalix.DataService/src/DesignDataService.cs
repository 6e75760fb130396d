/*
 * Most members answer IDataService calls with no storage behind them: they do nothing, or return a
 * new empty collection, null, a fixed flag, or a small record filled with fixed values and built
 * afresh on each call, so views get objects of the right types. State is kept in only two places.
 * One is the current template with its common and details layouts, which the status, rollback and
 * getter members read and which ClearCurrentTemplate and ClearCurrentLayouts empty and drop. The
 * other is the enum label lists, each built on first use and then reused. Some getters return null
 * and others an empty collection, so callers must check each member on its own terms. The two
 * AltID list getters share LastAltIDActionFileType, so the order in which they are called decides
 * when the import list is rebuilt.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataService;
using Fenvalix.DataAccess;
using Fenvalix.AccessSupport;
using Fenvalix.Models;
using System;
using System.Linq;
using System.ComponentModel;
using C3DOCTYPE = Fenvalix.Models.C3DOCTYPE;
using EVENTTYPELOOKUP = Fenvalix.Models.EVENTTYPELOOKUP;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;
using EXTERNALSYNCFILE = Fenvalix.Models.EXTERNALSYNCFILE;
using INFOCLASSLOOKUP = Fenvalix.Models.INFOCLASSLOOKUP;
using INFORMATIONTYPE = Fenvalix.Models.INFORMATIONTYPE;
using LISTVALUELOOKUP = Fenvalix.Models.LISTVALUELOOKUP;
using MEDIA = Fenvalix.Models.MEDIA;
using PLACEFORMATINFOTYPELINK = Fenvalix.Models.PLACEFORMATINFOTYPELINK;
using PLACEFORMATLOOKUP = Fenvalix.Models.PLACEFORMATLOOKUP;
using PROJECT = Fenvalix.Models.PROJECT;
using RESEARCHER = Fenvalix.Models.RESEARCHER;
using RESEARCHOBJECTIVE = Fenvalix.Models.RESEARCHOBJECTIVE;
using RESEARCHTASK = Fenvalix.Models.RESEARCHTASK;
using ROLELOOKUP = Fenvalix.Models.ROLELOOKUP;
using SOURCECATEGORYFORMLOOKUP = Fenvalix.Models.SOURCECATEGORYFORMLOOKUP;
using SOURCECATEGORYLOOKUP = Fenvalix.Models.SOURCECATEGORYLOOKUP;
using SOURCEFIELDDESCRIPTOR = Fenvalix.Models.SOURCEFIELDDESCRIPTOR;
using SOURCETEMPLATE = Fenvalix.Models.SOURCETEMPLATE;
using SOURCETYPELOOKUP = Fenvalix.Models.SOURCETYPELOOKUP;
using SUBJECT = Fenvalix.Models.SUBJECT;
using TABLENAMELOOKUP = Fenvalix.Models.TABLENAMELOOKUP;
using REPOSITORY = Fenvalix.Models.REPOSITORY;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Design-time implementation of IDataService that lets views render without a database.
    /// Lookups return empty collections, null or a few fixed sample records, and save, delete and
    /// refresh calls do nothing. Only the template and layout members and the enum list caches keep
    /// any state.
    /// </summary>
    public class DesignDataService : IDataService
    {
        public event EventHandler<ListRefreshEventArgs> ListDataUpdated;

        /// <summary>
        /// The current template and its two layouts are only ever set to null within this class, so
        /// code paths that read them must allow for null.
        /// </summary>
        protected TEMPLATEVM CurrentTemplate { get; set; }
        /// <summary>
        /// Read by CurrentTemplateIsChanged and CancelCurrentTemplateChanges, returned as is by
        /// GetCurrentCommonLayout, and emptied and dropped by ClearCurrentLayouts when clearCommon
        /// is set.
        /// </summary>
        protected FieldSetModelVM CurrentCommonLayout { get; set; }
        /// <summary>
        /// Holds a set of pages, each with its own Fields collection. ClearCurrentLayouts walks
        /// every page, so a held layout whose Pages, or any page's Fields, is null would throw
        /// there instead of being cleared.
        /// </summary>
        protected FieldPagesSetModelVM CurrentDetailsLayout { get; set; }

        /// <summary>
        /// There is no dialog service here, so any design-time code that asks for one gets null and
        /// must check before it shows a dialog.
        /// </summary>
        public IFenvalixDialogService DialogService()
        {
            return null;
        }
        /// <summary>
        /// No configuration service exists either. ReformatEventDates and the other clean-up
        /// members further down take these services as arguments but do nothing with them.
        /// </summary>
        public IConfigService ConfigService() { return null; }
        
        /// <summary>
        /// A new Guid is returned on every call, so two calls never yield the same value.
        /// </summary>
        public Guid GetGuid() { return Guid.NewGuid(); }

        /// <summary>
        /// Media lookups get nothing as well: GetMediaByPath also returns null, and AddNewMediaLink
        /// reports that no link was added.
        /// </summary>
        public IMediaService MediaService() { return null; }

        /// <summary>
        /// Returns -1 when no template is current, so callers can tell "no template" apart from any
        /// real template code.
        /// </summary>
        public long CurrentTemplateCode()
        {
            // The code is read straight from the held template with no lookup. For example, a held
            // template with code 12 gives 12, and with none held the result is the -1 below.
            if (CurrentTemplate != null) { return CurrentTemplate.TEMPLATECODE; }
            return -1;
        }
        /// <summary>
        /// With no current template, screens fall back to the Document format.
        /// </summary>
        public ETemplateFormatType CurrentTemplateFormat()
        {
            // FORMATTYPE is cast to the enum as stored, with no range check, so a stored number
            // outside the enum comes back as that bare number rather than as Document.
            if (CurrentTemplate != null) { return (ETemplateFormatType)CurrentTemplate.FORMATTYPE; }
            return ETemplateFormatType.Document;
        }
        /// <summary>
        /// A template or layout that is not set counts as unchanged, as CurrentTemplateCode allows
        /// for no template.
        /// </summary>
        public bool CurrentTemplateIsChanged()
        {
            // Any one changed part is enough: an unchanged template with a changed details layout
            // still returns true. With all three null, every clause short-circuits to false, so no
            // member is read on a null reference.
            return (CurrentTemplate != null && CurrentTemplate.IsChanged) || (CurrentDetailsLayout != null && CurrentDetailsLayout.IsChanged) || (CurrentCommonLayout != null && CurrentCommonLayout.IsChanged);
        }
        /// <summary>
        /// Accepting or rejecting a template changes nothing. CancelCurrentTemplateChanges is the
        /// only member that acts on pending template edits.
        /// </summary>
        public void SetTemplateStatus(bool Accepted)
        {
        }
        /// <summary>
        /// Every path counts as neither recently opened nor modified. SetDatabaseStatus records
        /// nothing, so a status set there never shows up in a later WasDatabaseModified call.
        /// </summary>
        public Boolean FileRecentlyOpened(string dbPath) { return false; }
        public Boolean WasDatabaseModified(string dbPath) { return false; }
        public void SetDatabaseStatus(string dbPath, bool newModificationStatus) { }
        /// <summary>
        /// External-database mode and its IDs are not stored. The setters discard their values and
        /// both getters return null whatever was set before.
        /// </summary>
        public void SetAsExternalDatabase(bool isExternalDB) { }
        public long? GetPrimaryExternalID() { return null; }
        public void SetPrimaryExternalID(long? extID) { }
        public void SetLastInfoRecID(long lastID) { }
        public long? GetLastInfoRecID() { return null; }
        /// <summary>
        /// No place part is saved, so callers get null instead of a new ID. GetPlacePartName
        /// returns an empty string for any ID, null included.
        /// </summary>
        public long? SavePlacePart(string placename, long infoTypeCode) { return null; }
        public string GetPlacePartName(long? ppID) { return string.Empty; }
        public ChangeTrackingCollection<DTMGridModelVM> GetDTMGridSync(ESyncType recType, long syncFileID, EFileInterfaceType fileType, bool isOtherFile = false)
        {
            // The grid model list starts empty and is wrapped in a change-tracking collection, so
            // sync grids bind to a real, empty collection rather than null, whatever the record
            // type, file ID or file type.
            List<DTMGridModelVM> models = new List<DTMGridModelVM>();
            return new ChangeTrackingCollection<DTMGridModelVM>(models);
        }

        #region Generic Entity Handling Methods
        /// <summary>
        /// The generic list getter returns a new empty list for any T, but the paged getter below
        /// returns null for any page and row count, so callers of the two must handle different
        /// empty results.
        /// </summary>
        public List<T> GetFenvalixEntitiesList<T>()
        {
            return new List<T>();
        }
        public IEnumerable<T> GetFenvalixEntitiesPaged<T>(int pageNumber, int rowsPerPage)
        {
            return null;
        }
        /// <summary>
        /// The lookup save returns null and the add returns 0 as the new ID. Update and delete do
        /// nothing with the entity or the ID they are given.
        /// </summary>
        public long? SaveFenvalixLookup<T>(T extEntity) { return null; }
        public long AddFenvalixEntity<T>(T entity) { return 0; }
        public void UpdateFenvalixEntity<T>(T entity) { }
        public void DeleteFenvalixEntity<T>(long recID) { }
        /// <summary>
        /// default(T) is null for reference types and the zero value for value types, so callers
        /// must check against it before use.
        /// </summary>
        public T GetFenvalixEntity<T>(long recID) { return default; }
        /// <summary>
        /// Every value turns into an empty string, whatever valueType says it holds.
        /// </summary>
        public string ObjectToText(object valueObject, EInfoValueType valueType) { return string.Empty; }
        /// <summary>
        /// No source is ever reported as fully documented, whatever subjects are passed.
        /// </summary>
        public bool IsFullyDocumented(long impSourceID, List<TLinkModel> impSubjects) { return false; }
        /// <summary>
        /// The objective, target link and alternate link queries each hand back a new empty list,
        /// so callers can iterate without a null check.
        /// </summary>
        public List<long> GetExistingObjectives(long sourceID, long projectID) { return new List<long>(); }
        public List<Fenvalix.DataAccess.RESEARCHTARGETLINK> GetTargetLinksForObjective(long objectiveID) { return new List<Fenvalix.DataAccess.RESEARCHTARGETLINK>(); }
        public List<Fenvalix.DataAccess.ALTERNATETARGETLINK> GetAlternateTargetLinks() { return new List<Fenvalix.DataAccess.ALTERNATETARGETLINK>(); }
        /// <summary>
        /// An empty outer collection with no inner lists, whatever subject types are asked for, so
        /// no auto-fill list exists for any position.
        /// </summary>
        public ObservableCollection<List<string>> GetSubjectAutoFillLists(List<ESubjectType> subjectTypes)
        {
            return new ObservableCollection<List<string>>();
        }
        /// <summary>
        /// None of the three conflict checks finds anything. Each returns a new empty list, so a
        /// merge or sync sees nothing to report for any pair of IDs.
        /// </summary>
        public List<string> GetSyncConflicts(ESyncType syncType, long fenvalixID1, long fenvalixID2) { return new List<string>(); }
        public List<string> GetSubjDocConflicts(long fenvalixID1, long fenvalixID2) { return new List<string>(); }
        public List<string> GetDocSubjectConflicts(long fenvalixID1, long fenvalixID2) { return new List<string>(); }
        /// <summary>
        /// Every count is 0, whatever the entity type, ID or column name.
        /// </summary>
        public int GetRecordCount<T>(long ID, string column) { return 0; }
        /// <summary>
        /// Sort dates come back empty for any input string, null included, since the argument is
        /// never read.
        /// </summary>
        public string GetSortDate(string aDate) { return ""; }
        /// <summary>
        /// No media record is found for any path.
        /// </summary>
        public MEDIA GetMediaByPath(string pathname) { return null; }
        #endregion

        #region Media-owner link handling

        /// <summary>
        /// No link is added to mediaLinks and false is returned, so callers treat the attempt as
        /// not done. copyMsg, which defaults to null, is not read.
        /// </summary>
        public bool AddNewMediaLink(ChangeTrackingCollection<MediaLinkModelVM> mediaLinks,
                                    long? recordID, EMediaOwnerType hosttype, string filePath, long? mediaId, AddNewMediaFileMessage copyMsg = null)
        {
            return false;
        }
        #endregion

        #region Process Control Methods
        public void SetEditorMode(bool editorMode) { }
        /// <summary>
        /// A version migration is never reported, so flows that branch on it take the no-migration
        /// path at design time.
        /// </summary>
        public bool IsDbVersionMigration()
        { 
            return false; 
        }

        /// <summary>
        /// With no database, the path is empty and the type always reads as v2db. SetDatabaseType
        /// does not change what GetDatabaseType returns.
        /// </summary>
        public string GetDbPath() { return ""; }
        public EDatabaseType GetDatabaseType() { return EDatabaseType.v2db; }
        public void SetDatabaseType(EDatabaseType value) { }
        /// <summary>
        /// No data access object exists, so anything that reaches for it directly gets null.
        /// </summary>
        public SQLiteDataAccess GetDataAccess() { return null; }

        /// <summary>
        /// The database is never reported ready, although StartupFenvalixDb and CreateNewDatabase
        /// report success. Code that checks readiness therefore takes its not-ready path.
        /// </summary>
        public bool FenvalixDBReady() { return false; }

        /// <summary>
        /// Cancelling an upgrade records nothing. Neither upgrade step below runs: both return
        /// false and leave the ref path unchanged.
        /// </summary>
        public void CancelDBUpgrade(bool CancelUpgd) { }
        public bool UpgradeDatabase3To4(ref string dbPath)
        {
            return false;
        }
        public bool UpgradeDatabaseTo3(ref string dbPath)
        {
            return false;
        }
        /// <summary>
        /// Reports success so that design-time flows which create a database carry on as though one
        /// exists.
        /// </summary>
        public bool CreateNewDatabase(string dbPath, bool ShowDialog = true)

        {
            // The path and ShowDialog are not read, so the result is the same for any arguments.
            return true;
        }
        /// <summary>
        /// This overload, like the parameterless one below, reports failure for any path and either
        /// trackChanges value.
        /// </summary>
        public bool OpenExistingDatabase(bool trackChanges, string dbPath)
        {
            return false;
        }
        /// <summary>
        /// Returns true so startup proceeds as though the database opened.
        /// </summary>
        public bool StartupFenvalixDb(bool trackChanges)
        {
            return true;
        }
        /// <summary>
        /// No path is stored, so GetDbPath still returns an empty string afterwards.
        /// </summary>
        public void SetDBPath(string dbPath) { }
        /// <summary>
        /// Setup fails for any path, whether or not the recent-files list is used.
        /// </summary>
        public bool SetupOpenExistingDatabase(string dbPath, bool useMRU)
        {
            return false;
        }
        /// <summary>
        /// No file is picked: the path is empty, and the parameterless open below reports failure.
        /// </summary>
        public string GetFileToOpen() { return ""; }
        public bool OpenExistingDatabase() { return false; }
        public void CloseFenvalixDatabase() { }
        public void CompactDB(string dbPath) { }
        /// <summary>
        /// The recent-files list is a new empty collection on every call, and the reset, delete and
        /// remove members below change nothing, so later calls stay empty.
        /// </summary>
        public ObservableCollection<string> GetMostRecentFiles()
        {
            return new ObservableCollection<string>();
        }
        public void ResetMRUList() { }
        public void DeleteMRUListItem(int psn) { }
        public void RemoveMRUFileFromList(string nfile) { }

        /// <summary>
        /// Returns the file ID associated with the last synced file transfer that was 
        /// exported out of this data file. This is useful for down syncing.
        /// </summary>
        /// <returns>FileID on SYNCFILE</returns>
        public long? GetLastTransferExternalID() { return null; }
        /// <summary>
        /// Import and export both report UseCAFormat, and the matching setters do not change it.
        /// </summary>
        public EAltIDHandling GetImportAltID() { return EAltIDHandling.UseCAFormat; }
        public EAltIDHandling GetExportAltID() { return EAltIDHandling.UseCAFormat; }
        /// <summary>
        /// The string ID is ignored; GetLastTransferExternalID still returns null afterwards.
        /// </summary>
        public void SetLastTransferExternalID(string extID) { }
        public void SetImportAltID(EAltIDHandling importAltID) { }
        public void SetExportAltID(EAltIDHandling exportAltID) { }

        public void ShutDownResearchLibs() { }

        #endregion

        #region Research Model Methods

        public PROJECTVM GetCurrentProject()
        {
            // No project is ever loaded, so the local stays null and that is what the caller
            // receives.
            PROJECTVM projectModel = null;

            return projectModel;
        }
        /// <summary>
        /// Every project lookup, creation and load returns null, even with immediateSave set, so
        /// project views must allow for a null model.
        /// </summary>
        public PROJECT GetProject(long projectID)
        {
            return null;
        }
        public PROJECTVM CreateNewProject(bool immediateSave = false)
        {
            return null;
        }
        public PROJECTVM LoadCurrentProject(long projectID)
        {
            return null;
        }

        /// <summary>
        /// No project is ever dirty, and save, clear and delete do nothing, so save prompts for
        /// projects are skipped.
        /// </summary>
        public bool CurrentProjectIsChanged()
        {
            return false;
        }
        public void SaveCurrentProject()
        {
        }
        public void ClearCurrentProject()
        {
        }
        public void DeleteProject(long projectID) { }

        public void ReloadCurrentProjectObjectives()
        {
        }

        #region ResearchObjective Methods
        /// <summary>
        /// The objective getters, creators and loaders all return null, and no objective is kept
        /// between calls.
        /// </summary>
        public RESEARCHOBJECTIVEVM GetCurrentResearchObjective()
        {
            return null;
        }
        public RESEARCHOBJECTIVE GetResearchObjective(long? projectID, long objectiveID)
        {
            return null;
        }
        /// <summary>
        /// Null here, whereas GetTargetLinksForObjective returns an empty list, so the two target
        /// link queries need different checks by callers.
        /// </summary>
        public List<Fenvalix.Models.RESEARCHTARGETLINK> GetResearchTargetModelsByObjective(long objectiveID)
        {
            return null;
        }
        /// <summary>
        /// The default -1 for resObjID is accepted like any other value; null comes back either
        /// way.
        /// </summary>
        public List<RESEARCHTASK> GetTasksForObjective(long resObjID = -1)
        {
            return null;
        }
        public RESEARCHOBJECTIVEVM CreateNewResearchObjective(long projectID, bool immediateSave = false)
        {
            return null;
        }
        public RESEARCHOBJECTIVEVM LoadCurrentResearchObjective(long projectID, long objectiveID)
        {
            return null;
        }

        /// <summary>
        /// No objective is ever reported as changed, and save, clear and delete do nothing.
        /// </summary>
        public bool CurrentResearchObjectiveIsChanged()
        {
            return false;
        }
        public void SaveCurrentResearchObjective()
        {
        }
        public void ClearCurrentObjective()
        {
        }
        public void DeleteCurrentResearchObjective()
        {
        }

        public void DeleteResearchObjective(long objectiveID) { }
        #endregion

        #region ResearchTask
        /// <summary>
        /// Tasks follow the same pattern: never changed, nothing loaded, and CreateNewTask returns
        /// null even when a sourceID is given.
        /// </summary>
        public bool CurrentResearchTaskIsChanged()
        {
            return false;
        }
        public void ReloadCurrentObjectiveTasks()
        {
        }
        public RESEARCHTASKVM GetCurrentResearchTask()
        {
            return null;
        }
        public RESEARCHTASKVM CreateNewTask(long projectID, long objectiveID, long? sourceID, bool immediateSave = false)
        {
            return null;
        }
        public RESEARCHTASKVM LoadCurrentResearchTask(long projectID, long objectiveID, long taskID)
        {
            return null;
        }
        public void ReloadCurrentResearchTaskResults()
        {
        }
        public void SaveCurrentResearchTask()
        {
        }
        public void ClearCurrentTask()
        {
        }
        public void DeleteCurrentResearchTask()
        {
        }
        public void DeleteTask(long taskID) { }

        /// <summary>
        /// Removing a result does nothing, and building a result link returns null for any document
        /// and task pair, nulls included.
        /// </summary>
        public void RemoveResultFromTask(SEARCHRESULTLINKVM searchResult)
        {
        }

        public SEARCHRESULTLINKVM BuildSearchResultLinkWithDoc(long? documentID, long? taskID)
        {
            return null;
        }
        #endregion

        /// <summary>
        /// This overload, taking a planning list item, does as little as the one taking an ID.
        /// </summary>
        public void DeleteProject(PlanningListItemModel planningListItem)
        {
        }

        public void DeleteCurrentProject()
        {
        }
        public void UpdateSubjectTargetsForObjective(RESEARCHOBJECTIVEVM objective) { }

        // for BaseListItemModel, parameter type will be PROJECT
        public List<PlanningListItemModel> GetObjectivesByProject(BaseListItemModel parentProject)
        {
            // Children come back as new empty lists whether they are grouped by project, by
            // objective or by source ID.
            return new List<PlanningListItemModel>();
        }

        // for BaseListItemModel, parameter type will be RESEARCHOBJECTIVE
        public List<PlanningListItemModel> GetTasksByObjective(BaseListItemModel parentObjective)
        {
            return new List<PlanningListItemModel>();
        }
        public List<PlanningListItemModel> GetTasksBySourceID(long sourceID)
        {
            return new List<PlanningListItemModel>();
        }
        /// <summary>
        /// Unlike the child list getters above, the full planning list is null, not empty.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> GetPlanningListItems()
        {
            return null;
        }

        #endregion

        // The temporary ListItemModels allow us to track reports without getting the (very heavy) model
        #region Report List Methods
        public ObservableCollection<ReportsListItemModel> GetReportGridList()
        {
            // No report grid list exists, so null is returned.
            return null;
        }

        /// <summary>
        /// The default templateGroup value is passed through unchanged. Nothing is returned for any
        /// group.
        /// </summary>
        public ObservableCollection<ReportsListItemModel> ListAllReports(EReportTypes reportType, long specialTemplateGroup, long templateGroup = Constants.ALL_REPORTS_GROUP)
        {
            return null;
        }
        /// <summary>
        /// Refreshing does nothing for any list type or group code, null included.
        /// </summary>
        public void RefreshReportsList(EListControlTypes currentListType, long? rptTemplateGroupCode)
        {
        }

        #endregion

        #region Report Methods
        /// <summary>
        /// Reports are not stored. Saves and deletes are dropped, and every lookup returns null,
        /// whether by code, by ID or by identifier string.
        /// </summary>
        public void DeleteReport(long rID) { }
        public void SaveReport(ReportModelVM report) { }
        public ReportModelVM GetReportByCode(long reportCode, long templateGroupCode)
        {
            return null;
        }
        public ReportModelVM GetReport(long reportID, long templateGroupCode){ return null; }
        public ReportModelVM GetReport(string reportIdentifier) { return null; }
        #endregion

        #region Research UI Wrapper Support Methods
        /// <summary>
        /// No objectives list is built for any list type; the result is null.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> BuildObjectivesList(EListControlTypes currentListType)
        {
            return null;
        }

        // This method is largely an abstraction layer to keep the View and ViewModel 
        // from needing SuperFenvalix data class info. The information provided here is 
        // appropriate for any LayoutItemEditor object. 
        public object SetupProjectContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, PROJECTVM projectModelVM)
        {
            // Each of the three setup members takes a field set and a model and returns null, so
            // no editor content is produced for projects, objectives or tasks.
            return null;
        }
        public object SetupObjectiveContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHOBJECTIVEVM objectiveModelVM)
        {
            return null;
        }
        public object SetupTaskContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHTASKVM taskModelVM)
        {
            return null;
        }

        // write object to database 
        // 1) identify model and get instance using ProcessManager properties
        // 2) append value to infotype collection
        // 3) mark object as dirty for saving.
        public void PostToResearchModel(long infoTypeCode, object value, EInfoValueType valueType, ETemplateLevelType level)
        {
        }

        /// <summary>
        /// Updating granular information for a target link.
        /// </summary>
        /// <param name="targetLinkVM"></param>
        public void UpdateTargetLink(RESEARCHTARGETLINKVM targetLinkVM)
        {
        }

        /// <summary>
        /// No link model is made; null comes back for any line, objective, target and target type.
        /// </summary>
        public RESEARCHTARGETLINKVM GetNewResearchTargetLink(long lineID, RESEARCHOBJECTIVEVM objectiveData, long targetID, EResearchTargetType targetType)
        {
            return null;
        }

        /// <summary>
        /// Adding a target relationship to an objective. 
        /// </summary>
        /// <param name="objectiveID"></param>
        /// <param name="targetID"></param>
        /// <param name="targetType"></param>
        /// <returns>The target link model requested.</returns>
        public RESEARCHTARGETLINKVM AddNewResearchTargetLink(long objectiveID, long targetID, EResearchTargetType targetType)
        {
            return null;
        }

        /// <summary>
        /// Get a list of research projects for user selection.
        /// </summary>
        /// <param name="showHidden"></param>
        /// <returns></returns>
        public List<IndexedNameListItem> ProjectNameList(bool showHidden = true)
        {
            // Null for either showHidden value, not an empty list, so pickers bound to it must
            // allow for null.
            return null;
        }

        /// <summary>
        /// Returns a list of objective RECID numbers and text names to the machine client.
        /// </summary>
        /// <param name="projectID"></param>
        /// <param name="showHidden"></param>
        /// <returns></returns>
        public List<IndexedNameListItem> ObjectivesListForProject(long projectID, bool showHidden = true)
        {
            // Null for any project ID, in the same way as ProjectNameList.
            return null;
        }

        // Single task that applied to More Tasks tab on list editor.
        public void ReloadCurrentDocumentTasks() { }
        /// <summary>
        /// These four reloads do nothing, as there are no current records to reload.
        /// </summary>
        public void ReloadCurrentSourceTasks() { }
        public void ReloadCurrentRepositoryTasks() { }
        public void ReloadCurrentSubjectTasks() { }

        /// <summary>
        /// Null rather than an empty tracking collection, for any objective ID.
        /// </summary>
        public ChangeTrackingCollection<RESEARCHTARGETLINKVM> GetSubjectTargetsForObjective(long researchObjectiveID)
        {
            return null;
        }
        #endregion

        #region New Main Database Model

        #region Merge Operations
        
        /// <summary>
        /// The last project name is not kept: the getter always returns an empty string, and the
        /// setter and reset ignore their argument.
        /// </summary>
        public string GetLastProjectName() { return ""; }
        public void SetLastProjectName(string projName) { }
        public void ResetLastProjectName(string projName) { }
        /// <summary>
        /// Merge, clone and conversion setup all report false, so no merge library is ever ready
        /// and the merge getters below have nothing to serve.
        /// </summary>
        public bool SetupMergeLibs(List<long> idset, ENavigation_Class navClass) { return false; }
        public bool SetupCloneLibs(long idsrc, ENavigation_Class navClass) { return false; }
        public bool SetupConversionLibs() { return false; }
        /// <summary>
        /// Conversion yields no document, whatever template code is asked for.
        /// </summary>
        public DocumentDataModelVM ConvertCurrentDocument(long newTemplateCode) { return null; }
        /// <summary>
        /// This overload takes a library number as well as the template code, and still returns
        /// null.
        /// </summary>
        public DocumentDataModelVM CreateNewDocument(long TemplateCode, int libNum)
        {
            return null;
        }

        /// <summary>
        /// Every merge getter returns null for any library number; none gives an empty model
        /// instead.
        /// </summary>
        public REPOSITORYVM GetMergeRepository(int libNum)
        {
            return null;
        }
        public SubjectDataModelVM GetMergeSubject(int libNum)
        {
            return null;
        }
        public SOURCEVM GetMergeSource(int libNum)
        {
            return null;
        }
        public List<FieldModel> GetMergeSourceFields(int libNum)
        {
            return null;
        }
        public List<FieldModel> GetMergeDocumentFields(int libNum)
        {
            return null;
        }

        public DocumentDataModelVM GetMergeDocument(int libNum)
        {
            return null;
        }
        /// <summary>
        /// Saving a merge item reports failure, and deleting one does nothing.
        /// </summary>
        public bool SaveMergeItem(int libNum, ENavigation_Class navClass, int srcLibNum) { return false; }
        public void DeleteMergeItem(int libNum, ENavigation_Class navClass) { }

        /// <summary>
        /// Merge, common and details layouts are null for every library number.
        /// </summary>
        public FieldSetModelVM GetMergeSourceLayout(int libNum)
        {
            return null;
        }
        public FieldSetModelVM GetCommonLayout(int libNum)
        {
            return null;
        }
        public FieldPagesSetModelVM GetDetailsLayout(int libNum)
        {
            return null;
        }

        /// <summary>
        /// Relinking and cloning always report false, so no IDs are moved or copied between
        /// records.
        /// </summary>
        public bool RelinkSubject(long oldSubjectID, long newSubjectID, ESubjectType subjType) { return false; }
        public bool RelinkSourceLinks(long oldSourceID, long newSourceID) { return false; }
        public bool RelinkReposLinks(long oldReposID, long newReposID) { return false; }
        public bool RelinkDocumentLinks(long oldDocumentID, long newDocumentID) { return false; }
        public bool CloneSubject(long subjectID) { return false; }
        public bool CloneDocument(long documentID) { return false; }

        public void ShutDownMergeLibs() { }
        #endregion

        #region Layout Methods
        /// <summary>
        /// Source and research layouts are not held, so these return null. The three template
        /// getters below return whatever is currently held.
        /// </summary>
        public FieldSetModelVM GetCurrentSourceLayout() { return null; }
        public FieldSetModelVM GetResearchSourceLayout() { return null; }
        public FieldSetModelVM GetCurrentResearchLayout(ETemplateLevelType level) { return null; }
        /// <summary>
        /// These three getters hand back the held references as they are. A caller gets null once
        /// the layouts or template have been cleared.
        /// </summary>
        public TEMPLATEVM GetCurrentTemplate()
        {
            return CurrentTemplate;
        }
        public FieldSetModelVM GetCurrentCommonLayout()
        {
            return CurrentCommonLayout;
        }
        public FieldPagesSetModelVM GetCurrentDetailsLayout()
        {
            return CurrentDetailsLayout;
        }

        /// <summary>
        /// Fields are emptied before their collection reference is dropped, so anything still bound
        /// to the old collection sees it become empty rather than keep stale items. The details
        /// pages are not removed; only their field lists are. Nothing is held for the source
        /// layout, so that flag has no state to act on here.
        /// </summary>
        public void ClearCurrentLayouts(bool clearCommon, bool clearDetails, bool clearSource)
        {
            // Both the flag and a held layout are needed, so asking to clear a layout that is not
            // set is a no-op rather than an error.
            if (clearCommon && CurrentCommonLayout != null)
            {
                CurrentCommonLayout.Fields.Clear();
                CurrentCommonLayout.Fields = null;
                CurrentCommonLayout = null;
            }
            if (clearDetails && CurrentDetailsLayout != null)
            {
                // Every page in Pages is visited, so Pages itself must be non-null whenever a
                // details layout is held.
                foreach (var page in CurrentDetailsLayout.Pages)
                {
                    // A page whose Fields is already null would throw here, so every page in a
                    // held layout needs a non-null Fields collection.
                    page.Fields.Clear();
                    page.Fields = null;
                }

                // The reference is dropped only after every page has been emptied, so an exception
                // partway through the loop leaves the details layout still held.
                CurrentDetailsLayout = null;
            }
        }

        /// <summary>
        /// The template reference is dropped first, and then both layouts are cleared. Afterwards
        /// all three getters return null.
        /// </summary>
        public void ClearCurrentTemplate()
        {
            CurrentTemplate = null;
            // The template is already null during this call, so CurrentTemplateCode would report
            // -1 while the layouts are being cleared.
            ClearCurrentLayouts(true, true, true);
        }
        /// <summary>
        /// Resetting the template and adding layouts load nothing, so after ClearCurrentTemplate
        /// the template and both layouts stay null.
        /// </summary>
        public void ResetCurrentTemplate(long tId, long tgrpId, bool fillLayouts) { }
        public void AddCurrentLayouts(long tId) { }

        /// <summary>
        /// Saving writes nothing, so the only member here that acts on held template edits is
        /// CancelCurrentTemplateChanges.
        /// </summary>
        public void SaveCurrentTemplate()
        {
        }

        /// <summary>
        /// Each part is rolled back only if it is present. Any mix of null and loaded parts is
        /// therefore accepted, which is not true of CurrentTemplateIsChanged.
        /// </summary>
        public void CancelCurrentTemplateChanges()
        {
            if (CurrentTemplate != null)
            {
                // The parts are rolled back in the order template, common layout, details layout.
                // If one RejectChanges throws, the parts after it are not rolled back.
                CurrentTemplate.RejectChanges();
            }
            if (CurrentCommonLayout != null)
            {
                CurrentCommonLayout.RejectChanges();
            }
            if (CurrentDetailsLayout != null)
            {
                CurrentDetailsLayout.RejectChanges();
            }
        }

        /// <summary>
        /// Deleting a template and cloning layouts between IDs have no effect, whatever copy flags
        /// are given.
        /// </summary>
        public void DeleteCurrentTemplate(long tId) { }

        public void CloneLayout(long FromID, long ToID, bool CopyCommon, bool CopyDetails) { }

        /// <summary>
        /// When field controls are added to the template, the DataService is 
        /// responsible for determining the appropriate sort order.
        /// </summary>
        public FieldModelVM GetNewField(ETemplateLevelType Level, long templatecode, long infoTypeCode = 0)
        {
            // No field is created, so no sort order is worked out. infoTypeCode, which defaults to
            // 0, is not read.
            return null;
        }
        /// <summary>
        /// Attaching an info type to a field does nothing, and neither does the DeleteField below
        /// that takes a field ID.
        /// </summary>
        public void AddInfoTypeToField(FieldModelVM Field, long infoTypeCode)
        {
        }
        public void DeleteField(long FieldID) { }
        /// <summary>
        /// -1 tells the caller that no page position was assigned.
        /// </summary>
        public void AddNewDetailsPage(int tabPsn, out int psnIdx)
        {
            // tabPsn is not read. The out value is set on every call because C# requires an out
            // parameter to be assigned before the method returns.
            psnIdx = -1;
        }
        #region Header Band Support
        /// <summary>
        /// Adding and deleting header bands change nothing on any page.
        /// </summary>
        public void AddChildHeaderBand(int pageno, FenvalixTemplateHeaderBandVM parentBand) { }
        public void DeleteHeaderBand(int pageno, FenvalixTemplateHeaderBandVM band) { }
        #endregion
        /// <summary>
        /// The field add and delete overloads do nothing for any page number, field or column.
        /// </summary>
        public void AddNewField(int pageno, FieldModelVM newField, FieldModelVM ParentHeader) { }
        public void DeleteField(int pageno, FieldModelVM field) { }
        public void DeleteField(int pageno, FenvalixTemplateColumnVM field) { }
        /// <summary>
        /// The field, band and column lookups all return null, so no mapping between bands, columns
        /// and fields exists in either direction.
        /// </summary>
        public FieldModelVM GetFieldForBand(int pageno, FenvalixTemplateHeaderBandVM band)
        {
            return null;
        }
        public FenvalixTemplateHeaderBandVM GetBandForField(int pageno, FieldModelVM field)
        {
            return null;
        }
        public FenvalixTemplateColumnVM GetColumnForField(int pageno, FieldModelVM field)
        {
            return null;
        }
        /// <summary>
        /// Layout adjustments such as extend, retrack, header text, column width, row height, join
        /// and split leave every page as it was.
        /// </summary>
        public void ExtendAllFields(int pageno) { }
        public void RetrackAllFields(int pageno) { }
        public void UpdateHeaderText(int pageno, FieldModelVM fmBandHdr, string text) { }
        public void UpdateColumnWidth(int pageno, FieldModelVM fmColHdr, double width) { }
        public void UpdateRowHeight(int pageno, FieldModelVM fmHeader, double height) { }
        public void JoinHeaders(int pageno, List<FenvalixTemplateHeaderBandVM> headers) { }
        public void SplitHeader(int pageno, FenvalixTemplateHeaderBandVM header) { }
        public void SplitParentofColumnHeader(int pageno, FenvalixTemplateColumnVM header) { }

        /// <summary>
        /// No banded column is found for any band ID.
        /// </summary>
        public FieldModelVM GetBandedColumnFieldModelByBandID(int pageno, Guid BandID)
        {
            return null;

        }
        //gets binding from FieldModelVM and passes back columnID or bandID.
        public object GetHdrByBandedColumnFieldID(int pageno, Guid FieldID)
        {
            // Null for any field ID, so neither a column ID nor a band ID is produced.
            return null;
        }
        /// <summary>
        /// The column, band and banded column collections are all null for any page, forceRefresh
        /// included.
        /// </summary>
        public ChangeTrackingCollection<FieldModelVM> GetColumnCollection(int pageno)
        {
            return null;
        }
        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> GetBandsCollection(int pageno)
        {
            return null;
        }
        public ChangeTrackingCollection<FieldModelVM> GetBandedColumnsCollection(int pageno, bool forceRefresh)
        {
            return null;
        }
        public bool GetHeaderParents(int pageno, object soughtHeader, out List<FenvalixTemplateHeaderBandVM> parentBands)
        {
            // The out list is null, not empty, and the false result says no parents were found, so
            // callers should test the result before they touch parentBands.
            parentBands = null;
            return false;
        }
        /// <summary>
        /// Fixed settings, visibility, repeats and column adjustments are dropped for every page.
        /// </summary>
        public void UpdateFixedSettings(int pageno, FieldModelVM fm) { }
        public void UpdateVisbility(int pageno, FieldModelVM fm) { }
        public void UpdateRepeats(int pageno, FieldModelVM fm) { }
        public void MakeColumnAdjustments(int pageno) { }

        /// <summary>
        /// Deleting a page does nothing, and FindFieldModel returns null for any header object.
        /// </summary>
        public void DeletePage(int pageno) { }
        public FieldModelVM FindFieldModel(int pageno, object header)
        {
            return null;
        }

        /// <summary>
        /// This TEMPLATEGROUP from the data access layer is null, while the Models version below
        /// always builds a record.
        /// </summary>
        public Fenvalix.DataAccess.TEMPLATEGROUP GetTemplateGroupByCode(long idCode)
        {
            return null;
        }

        /// <summary>
        /// A tgrpId of 0 yields a blank top-level group classed as Template_Group with no parent.
        /// Any other id yields a fixed demo group that keeps the given id and is parented to
        /// ptgrpId. For example, (5, 2) gives code 5 with parent 2.
        /// </summary>
        public Fenvalix.Models.TEMPLATEGROUP GetTemplateGroup(long tgrpId, long ptgrpId)
        {
            Fenvalix.Models.TEMPLATEGROUP tgrp = new Fenvalix.Models.TEMPLATEGROUP();
            // Zero is the only id handled as the root. A negative id falls into the other branch
            // and keeps its value, so -3 gives code -3 under ptgrpId.
            if (tgrpId == 0)
            {
                tgrp.TEMPLATEGROUPCODE = 0;
                tgrp.GROUPTITLE = "";
                tgrp.USERDEFINED = false;
                tgrp.SHORTLABEL = "";
                tgrp.HELPTEXT = "";
                tgrp.SHOW = true;
                // The root's navigation class comes from the enum. The other branch sets this
                // property from a numeric literal.
                tgrp.NAVIGATIONCLASS = (long)ENavigation_Class.Template_Group;
                tgrp.IMAGENAME = "";
                tgrp.LEVEL = 0;
                tgrp.SORTORDER = 0;
                tgrp.PARENTGROUPCODE = 0;
            }
            else
            {
                tgrp.TEMPLATEGROUPCODE = tgrpId;
                tgrp.GROUPTITLE = "Demo Template Group";
                tgrp.USERDEFINED = false;
                tgrp.SHORTLABEL = "Demo";
                tgrp.HELPTEXT = "This group includes all sorts of things";
                tgrp.SHOW = true;
                tgrp.NAVIGATIONCLASS = (2);
                tgrp.IMAGENAME = "";
                tgrp.LEVEL = 0;
                tgrp.SORTORDER = 0;
                // The parent comes straight from ptgrpId, with no check that such a group exists
                // or that it differs from tgrpId.
                tgrp.PARENTGROUPCODE = ptgrpId;
            }
            return tgrp;
        }
        /// <summary>
        /// Template group saves and deletes do nothing.
        /// </summary>
        public void SaveTemplateGroup(TEMPLATEGROUPVM model) { }
        public void DeleteTemplateGroup(long tGrpId) { }


        /// <summary>
        /// A single "Documents" group node with item id 0 and no parent serves as the root, so tree
        /// views have one item to draw.
        /// </summary>
        public NavTreeModel GetNavTreeModel(bool includeNoShows)
        {
            // A new node is built on every call, so two calls never share an instance and a caller
            // may change its copy freely. includeNoShows is not read.
            NavTreeModel nav = new NavTreeModel
            {
                Caption = "Documents",
                ImageFilename = "",
                IsGroupItem = true,
                ItemID = 0,
                Level = 0,
                ParentItemID = 0,
                SortOrder = 0
            };
            return nav;
        }

        /// <summary>
        /// Null rather than a list, unlike GetTemplateNavTreeItems below.
        /// </summary>
        public List<NavTreeModel> GetAllTemplates()
        {
            return null;
        }

        /// <summary>
        /// Returns a one-element list holding the same kind of "Documents" root node, whatever
        /// IncludeGroups is.
        /// </summary>
        public IEnumerable<NavTreeModel> GetTemplateNavTreeItems(bool IncludeGroups)
        {
            // Built afresh on each call with the same values as the root from GetNavTreeModel,
            // then placed in a new one-element list.
            NavTreeModel nav = new NavTreeModel
            {
                Caption = "Documents",
                ImageFilename = "",
                IsGroupItem = true,
                ItemID = 0,
                Level = 0,
                ParentItemID = 0,
                SortOrder = 0
            };
            return new List<NavTreeModel> { nav };
        }

        /// <summary>
        /// Custom column and tree order updates store nothing, so tree order stays whatever the
        /// views hold.
        /// </summary>
        public void UpdateCustomColumnSet(NavTreeModel treeItem) { }

        public void UpdateCustomColumns(NavTreeModel treeItem) { }

        public void UpdateTPNavTreeOrder(IEnumerable<NavTreeViewModel> models)
        {
        }

        public void UpdateICNavTreeOrder(IEnumerable<NavTreeViewModel> models)
        {
        }

        /// <summary>
        /// Every request gets the same sample label, help text and Text control. Only the class
        /// code, the three flags and the info type code come from the arguments. INFOTYPECODE
        /// always ends up equal to itypeCode, including 0.
        /// </summary>
        public INFORMATIONTYPE GetInformationType(long itypeCode, long iclassCode, bool isPlacePart = false,
            bool isSourceDetail = false, bool isSourceField = false)
        {
            // All display and behaviour settings are fixed. CLASSCODE and the three flags are
            // copied from the arguments before the code is set below, so, for example, (7, 3,
            // true) gives class 3 with ISPLACETYPE true.
            INFORMATIONTYPE itype = new INFORMATIONTYPE()
            {
                CLASSCODE = iclassCode,
                LABEL = "Label Appears Here",
                HELPTEXT = "Help text string",
                SAMPLEINPUT = "Sample",
                VALIDATION = "",
                VALUETYPE = 0,
                MAXTEXTWIDTH = 0,
                TEXTALIGN = 0,
                CONTROLTYPE = (long)EInfoControlType.Text,
                CONTROLWIDTH = 0,
                BASELANGUAGE = (long)ELangType.English,
                ISPLACETYPE = isPlacePart,
                ISSOURCEDETAIL = isSourceDetail,
                ISSOURCEFIELD = isSourceField,
                CONSTRAINEDIT = false,
                AUTOFILL = false,
                HISTORY = false,
                REPORTINGPRIORITY = 0,
                REPORTINGLABEL = string.Empty,
                SORTABLE = false,
                SORTORDER = 0,
                SORTTYPE = 0,
                TABLENAMEID = 0
            };
            if (itypeCode == 0)
            {
                itype.INFOTYPECODE = 0;
            }
            else
            {
                itype.INFOTYPECODE = itypeCode;
            }

            return itype;
        }

        /// <summary>
        /// Info type saves and deletes do nothing.
        /// </summary>
        public void SaveInformationType(INFORMATIONTYPEVM infotype) { }

        public void DeleteInformationType(long itypeCode) { }

        /// <summary>
        /// CLASSCODE is set only in the zero branch; for any other id it keeps its default value. A
        /// nonzero id changes only the name to "Class Name".
        /// </summary>
        public INFOCLASSLOOKUP GetInformationClass(long iclassId)
        {
            // CLASSNAME starts empty and stays empty for id 0. The id is never copied into the
            // result, so, for example, id 9 gives "Class Name" with whatever code the model starts
            // with, not 9.
            INFOCLASSLOOKUP iclass = new INFOCLASSLOOKUP ()
            {
                CLASSNAME = "",
                SORTORDER = 0
            };

            if (iclassId == 0)
            {
                iclass.CLASSCODE = 0;
            }
            else
            {
                iclass.CLASSNAME = "Class Name";
            }
            return iclass;
        }

        /// <summary>
        /// Class saves and deletes do nothing.
        /// </summary>
        public void SaveInformationClass(INFOCLASSLOOKUPVM model) { }

        public void DeleteInformationClass(long iclassId) { }

        public IEnumerable<NavTreeModel> GetInfoClassNavTreeItems(bool IncludeGroups = true)
        {
            // The same shape as the documents root, captioned for info classes. IncludeGroups
            // defaults to true and is not read.
            NavTreeModel nav = new NavTreeModel
            {
                Caption = "Info Classes",
                ImageFilename = "",
                IsGroupItem = true,
                ItemID = 0,
                Level = 0,
                ParentItemID = 0,
                SortOrder = 0
            };
            return new List<NavTreeModel> { nav };
        }

        /// <summary>
        /// The flag is not consulted, so every filter gets the same five sample entries with ids 1
        /// to 5.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> InfoTypeList(EInfoTypeFlag itFlag = 0)
        {
            // A new collection is built on every call, so a caller that changes its copy does not
            // change what the next caller gets, unlike the cached enum lists further down.
            return new ObservableCollection<IndexedNameListItem>()
            {
                new IndexedNameListItem() { ID = 1, Name = "testtype1" },
                new IndexedNameListItem() { ID = 2, Name = "testtype2" },
                new IndexedNameListItem() { ID = 3, Name = "testtype3" },
                new IndexedNameListItem() { ID = 4, Name = "testtype4" },
                new IndexedNameListItem() { ID = 5, Name = "testtype5" }
            };
        }

        /// <summary>
        /// The roleCode argument is not used. ROLECODE is always 0.
        /// </summary>
        public ROLELOOKUP GetRole(long roleCode)
        {
            ROLELOOKUP role = new ROLELOOKUP()
            {
                ROLECODE = 0,
                ROLEDESCRIPTOR = "A Role",
                STANDARD = true
            };
            return role;
        }

        /// <summary>
        /// Role saves and deletes do nothing.
        /// </summary>
        public void SaveRoleModel(ROLELOOKUPVM model) { }

        public void DeleteRole(long roleCode) { }

        /// <summary>
        /// Wraps one sample role in a RolesModel, so role editors show a single row whatever
        /// infotypecode is.
        /// </summary>
        public RolesModelVM GetRolesModel(long infotypecode = 0)
        {
            // This descriptor differs from the one GetRole uses, and infotypecode is not read.
            ROLELOOKUP role = new ROLELOOKUP()
            {
                ROLECODE = 0,
                ROLEDESCRIPTOR = "A role...",
                STANDARD = true
            };

            List<ROLELOOKUP> roles = new List<ROLELOOKUP> { role };

            // The one-role list is put into a new RolesModel, which the view model then wraps.
            RolesModel rolelist = new RolesModel()
            {
                Roles = roles
            };

            return new RolesModelVM(rolelist);
        }
        /// <summary>
        /// Saving roles is ignored, so edits in the roles editor are not kept.
        /// </summary>
        public void SaveRoles(RolesModelVM RolesModel) { }

        /// <summary>
        /// No external file is current, and the path for any file ID is empty.
        /// </summary>
        public long? GetCurrentExtFileID() { return null; }
        public string GetExtFilePath(long extFileID) { return ""; }

        /// <summary>
        /// The event type code argument is not used. The sample always carries code 0.
        /// </summary>
        public EVENTTYPELOOKUP GetEventType(long eventTypeCode)
        {
            EVENTTYPELOOKUP eventrole = new EVENTTYPELOOKUP()
            {
                EVENTTYPECODE = 0,
                EVENTTYPENAME = "An Event Type",
                HIDDEN = false,
                USERDEFINED = false
            };
            return eventrole;
        }
        /// <summary>
        /// Event type saves and deletes do nothing, whether for one type or a whole set.
        /// </summary>
        public void SaveEventType(EVENTTYPELOOKUPVM model) { }
        public void DeleteEventType(long eventTypeCode) { }

        public void SaveEventTypes(EventTypesModelVM EventTypesModel) { }

        /// <summary>
        /// One sample event type, wrapped the same way as GetRolesModel, so the list editor has a
        /// row to show.
        /// </summary>
        public EventTypesModelVM GetEventTypes()
        {
            // The same values as GetEventType, built as a separate instance on each call.
            EVENTTYPELOOKUP ext = new EVENTTYPELOOKUP()
            {
                EVENTTYPECODE = 0,
                EVENTTYPENAME = "An Event Type",
                USERDEFINED = false,
                HIDDEN = false
            };

            List<EVENTTYPELOOKUP> exts = new List<EVENTTYPELOOKUP> { ext };

            EventTypesModel etypelist = new EventTypesModel()
            {
                EventTypes = exts
            };
            return new EventTypesModelVM(etypelist);
        }

        /// <summary>
        /// No document counts as a prime source for any event.
        /// </summary>
        public bool IsPrimeSource(DocumentDataModelVM document, AssertedTargetModelVM evt) { return false; }
        //Function to get All ExternalSyncfile list
        public List<EXTERNALSYNCFILE> GetAllExternalFiles()
        {
            // Null rather than an empty list, so callers must check before they iterate.
            return null;
        }
        //Function to delete UID from external link 
        public void DeleteExternalLinkModel(ExternalLinkModelVM extLinkModelVM)
        {
        }
        /// <summary>
        /// Deleting an external file, saving links and saving a link model all do nothing.
        /// </summary>
        public void DeleteExternalFile(long extFileId) { }
        public void SaveExternalLinks(ChangeTrackingCollection<EXTERNALSYNCVM> syncList, long? syncFileID) { }
        public void SaveExternalLinkModel(ExternalLinkModelVM extLinkModelVM) { }
        /// <summary>
        /// No new link model is made. GetExternalLinksModel below also returns null, even for its
        /// default -1.
        /// </summary>
        public ExternalLinkModel NewExternalLinkModel()
        {
            return null;
        }
        public ExternalLinkModel GetExternalLinksModel(long extFileID = -1)  
        {
            return null;
        }
        //Funtion to add items to extternalLink List
        public EXTERNALSYNCVM AddExternalLinkToList(ExternalLinkModelVM extLinkModel, ESyncType syncType)
        {
            // No sync record is added; null is returned for any link model and sync type.
            return null;
        }
        /// <summary>
        /// Every sync ID string, including the optional ones that default to empty, is ignored, and
        /// the list is not changed.
        /// </summary>
        public void UpdateExternalLinkInList(ExternalLinkModelVM extLinkModel, long fenvalixID, ESyncType syncType,
                                             string syncUniqID, string syncID1, string syncID2 = "", string syncID3 = "", 
                                             string syncID4 = "", string uidList = "")
        {
        }
        /// <summary>
        /// The factories for new files and new links return null, so callers get no blank record to
        /// fill, whatever syncFileID is passed.
        /// </summary>
        public EXTERNALSYNCFILE NewExternalFile() { return null; }
        public void SaveExternalFile(EXTERNALSYNCFILEVM extFileVM) { }

        public EXTERNALSYNC NewExternalLink(long syncFileID = -1) { return null; }
        public void SaveSyncLink(EXTERNALSYNCVM syncLinkVM) { }

        /// <summary>
        /// Deleting a sync link does nothing.
        /// </summary>
        public void DeleteExternalLink(long synclinkId) { }

        /// <summary>
        /// Link lookups return null, whether one link or a list is asked for.
        /// </summary>
        public EXTERNALSYNC GetExternalLinksByIDToFile(ESyncType syncType, long fenvalixID, long syncFileID)
        {
            return null;
        }

        public List<EXTERNALSYNC> GetExternalLinksByFenvalixID(ESyncType syncType, long fenvalixID)
        {
            return null;
        }

        /// <summary>
        /// No asserted target model is created for any document, parent or assertion type.
        /// </summary>
        public AssertedTargetModel GetNewAssertedTargetModel(long? documentID, bool isTarget, long? parentID, EAssertionSubjType aType)
        {
            return null;
        }
        public List<ExtFileListItemModel> GetExternalLinksList()
        {
            // The external links list is null.
            return null;
        }
        /// <summary>
        /// Special custom columns are empty for every ID.
        /// </summary>
        public string GetSpecialCustomColumns(long id)
        {
            return "";
        }

        #endregion

        #region List Editor Methods
        /// <summary>
        /// The id is not used. The sample value always has info type code 0.
        /// </summary>
        public LISTVALUELOOKUP GetListValue(long ListValueID)
        {
            LISTVALUELOOKUP listval = new LISTVALUELOOKUP()
            {
                INFOTYPECODE = 0,
                VALUE = "text item"
            };
            return listval;
        }
        /// <summary>
        /// List value saves and deletes do nothing.
        /// </summary>
        public void SaveListValueModel(LISTVALUELOOKUPVM model) { }
        public void DeleteListValue(long listValueID) { }
        #endregion

        #region Templates Methods

        public NavTreeModel FillLayoutTreeModel()
        {
            // Unlike most getters here, this returns a new default NavTreeModel rather than null.
            return new NavTreeModel();
        }

        #endregion

        #region Source Methods
        public SourceTemplateFormatModelVM GetSourceTemplateFormat(long sourceTypeCode, string sourceTypeName)
        {
            // Null for any source type code and name pair, and saving a format does nothing.
            return null;
        }

        public void SaveSourceTemplateFormat(SourceTemplateFormatModelVM SourceTypeLinksModel) { }

        /// <summary>
        /// Posting values to a source model or to its content records changes nothing. ContentRecs
        /// is left as passed and dynData is not read.
        /// </summary>
        public void PostToSourceModel(long infoTypeCode, object value, EInfoValueType valueType) { }

        public void AddValueToSourceContentData(long fieldID, string fieldValue, long infoTypeCode, ChangeTrackingCollection<SOURCEFIELDCONTENTVM> ContentRecs, object dynData) { }

        /// <summary>
        /// No descriptor is made, whether IsNew is set or not.
        /// </summary>
        public SOURCEFIELDDESCRIPTOR GetSourceFieldDescriptor(long sourceTypeCode, long infoTypeCode, string infoTypeLabel, bool IsNew = false) { return null; }

        /// <summary>
        /// SOURCETEMPLATECODE comes from UniqueID.NewID() on each call, so repeated calls for the
        /// same sourceTypeCode give different codes.
        /// </summary>
        public SOURCETEMPLATE GetSourceTemplate(long sourceTypeCode) 
        {
            // Apart from the code, every member is a fixed blank or zero. sourceTypeCode is not
            // copied, so SOURCETYPECODE is 0 for any request.
            SOURCETEMPLATE stemp = new SOURCETEMPLATE()
            {
                ID = 0,
                SOURCETEMPLATECODE = UniqueID.NewID(),
                SOURCETEMPLATENAME = "",
                DESCRIPTION = "",
                MAINTEMPLATE = "",
                SOURCEDETAILTEMPLATE = "",
                BIBLIOTEMPLATE = "",
                REPORTCITATIONTEMPLATE = "",
                SOURCETYPECODE = 0,
                CATEGORYCODE = 0,
                CATEGORYFORMCODE = 0
            };
            return stemp;
        }

        /// <summary>
        /// The template, type, category and form lookups all return null, and their saves do
        /// nothing.
        /// </summary>
        public SourceTemplatesModelVM GetSourceTemplates() {
            return null;
        }
        public void SaveSourceTemplates(SourceTemplatesModelVM sourceTemplatesModel) { }

        public SOURCECATEGORYLOOKUP GetSourceCategory(long categoryCode) { return null; }

        public SOURCECATEGORYFORMLOOKUP GetSourceCategoryForm(long categoryTypeCode) { return null; }
        public void SaveSourceTypes(SourceTypesModelVM sourceTypesModel) { }
        public SourceTypesModelVM GetSourceTypes()
        {
            return null;
        }
        public SOURCETYPELOOKUP GetSourceType(long sourceTypeCode)
        {
            return null;
        }
        public void SaveSourceCategoryForms(SourceCategoryFormsVM sourceCategoryFormsModel) { }
        public SourceCategoryFormsVM GetSourceCategoryForms()
        {
            return null;
        }
        public void SaveSourceCategories(SourceCategoriesVM sourceCategoriesModel) { }
        public SourceCategoriesVM GetSourceCategories()
        {
            return null;
        }

        /// <summary>
        /// Null here, while SourceContentList below gives an empty collection for any info type.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> SourceFieldInfoTypeList()
        {
            return null;
        }

        public ObservableCollection<IndexedNameListItem> SourceContentList(long infotypecode)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Changing the source type and transferring content do nothing. ChangeSourceType returns
        /// null rather than the source it was given.
        /// </summary>
        public void ChangeOfSourceType(long newCiteTemplateCode) { }
        /// <summary>
        /// Deleting and fetching a source ignore the editor context; GetSource returns null.
        /// </summary>
        public void DeleteSource(long sourceID, EEditorContext editorContext) { }
        public SOURCEVM GetSource(long sourceID, long? srcTemplateCode, EEditorContext editorContext) {
            return null; 
        }
        public void SaveSourceModel(SOURCEVM sourceVM, EEditorContext editorContext) { }
        public SOURCEVM ChangeSourceType(long? newCiteTemplateCode, SOURCEVM sourceVM, EEditorContext editorContext) { return null; }
        public void TransferSourceContent(SOURCEVM prevSource, SOURCEVM newSource, EEditorContext editorContext) { }

        public void ClearCurrentSource() { }
        /// <summary>
        /// Always reports a change and a valid source, so design-time save prompts behave as though
        /// there were edits to keep.
        /// </summary>
        public bool CurrentSourceIsChanged() { return true; }
        /// <summary>
        /// GetCurrentSource still returns null and SetCurrentSource stores nothing, so the true
        /// results around them never refer to a held source.
        /// </summary>
        public SOURCEVM GetCurrentSource() { return null; }
        public void SetCurrentSource(SOURCEVM newSourceVM) { }
        public bool CurrentSourceValidated() { return true; }
        public SOURCEVM CreateNewCurrentSource(long? sourceTemplateCode) { return null; }
        public SOURCEVM LoadCurrentSource(long sourceID) { return null; }
        public void SaveCurrentSource()
        {
        }
        /// <summary>
        /// Cancelling a source save returns false on every call.
        /// </summary>
        public bool CancelSourceSave() { return false; }
        /// <summary>
        /// Document lists by source, source ID, template code or subject are new empty lists, so
        /// list views have no rows.
        /// </summary>
        public List<DocListItemModel> GetDocumentsBySource(BaseListItemModel source, bool addSupplementalData = false) { 
            return new List<DocListItemModel>(); 
        }
        public List<DocListItemModel> GetDocumentsBySourceID(long sourceID)
        {
            return new List<DocListItemModel>();
        }
        public ChangeTrackingCollection<SourceInfoRecListModelVM> GetInfoRecListForSourceID(long sourceID)
        {
            // An empty list is wrapped so the info record grid binds to a real collection for any
            // source ID.
            var recList = new List<SourceInfoRecListModelVM>();
            return new ChangeTrackingCollection<SourceInfoRecListModelVM>(recList);
        }
        public List<DocListItemModel> GetDocumentIDsByTemplateCode(long templateCode)
        {
            return new List<DocListItemModel>();
        }
        public List<DocListItemModel> GetDocumentLinksBySubject(BaseListItemModel subject, bool addSupplementalData = false) 
        { 
            return new List<DocListItemModel>(); 
        }

        /// <summary>
        /// Search result lists of sources and documents are empty for any search result item.
        /// </summary>
        public List<SourceListItemModel> GetSourcesBySearchResult(PlanningListItemModel srchResult)
        {
            return new List<SourceListItemModel>();
        }

        public List<DocListItemModel> GetDocumentsBySearchResult(PlanningListItemModel srchResult)
        {
            return new List<DocListItemModel>();
        }

        public DocListItemModel GetDocListItem(long documentID)
        {
            // A new default item is returned for any document ID rather than null.
            return new DocListItemModel();
        }
        public List<SourceListItemModel> GetSourcesByRepository(BaseListItemModel repository)
        {
            return new List<SourceListItemModel>();
        }
        /// <summary>
        /// Media owner and media link lists are empty for every ID and owner type.
        /// </summary>
        public List<MediaOwnerListModel> GetMediaOwnerItemList(long mediaID)
        {
            return new List<MediaOwnerListModel>();
        }

        public List<MediaLinkModel> GetMediaLinksForOwner(long ID, EMediaOwnerType ownerType)
        {
            return new List<MediaLinkModel>();
        }

        public List<MediaOwnerListModel> GetOwnerLinksForMedia(long mediaID, long attachID, EMediaOwnerType ownerType)
        {
            return new List<MediaOwnerListModel>();
        }

        public SubjectDocDataModelVM DirectLinkSubjDocument(long documentID, SUBJECT subject)
        {
            // No link is made; null is returned for any document and subject.
            return null;
        }

        /// <summary>
        /// The count is 0 for any ID string.
        /// </summary>
        public long GetPersFileIDCount(string pfID) { return 0; }
        #endregion

        #region Place Handling

        public PLACEFORMATLOOKUP GetPlaceFormat(long placeFormatCode)
        {
            // The code argument is not used, so PLACEFORMATCODE is always 0 with the same format
            // name.
            PLACEFORMATLOOKUP format = new PLACEFORMATLOOKUP()
            {
                PLACEFORMATCODE = 0,
                FORMATNAME = "Test Place",
                USERDEFINED = false
            };
            return format;
        }
        /// <summary>
        /// Place format saves and deletes do nothing.
        /// </summary>
        public void SavePlaceFormat(PLACEFORMATLOOKUPVM model) { }
        public void DeletePlaceFormat(long placeFormatCode) { }
        public ObservableCollection<PLACEFORMATLOOKUP> GetPlaceFormatList()
        {
            // An empty collection, unlike GetPlaceFormats, which wraps an empty model.
            return new ObservableCollection<PLACEFORMATLOOKUP>();
        }
        public void FillPlaceFormatLevel(PLACEFORMATINFOTYPELINK pf)
        {
        }

        public PlaceFormatsModelVM GetPlaceFormats()
        {

            // Returns an empty but non-null model, so bindings get a real object instead of null.
            return new PlaceFormatsModelVM(new PlaceFormatsModel());
        }
        public void SavePlaceFormats(PlaceFormatsModelVM PlaceFormatsModel) { }

        /// <summary>
        /// Delegates with the Places flag, but InfoTypeList ignores the flag, so this returns the
        /// same five sample entries.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> PlaceInfoTypeList()
        {
            return InfoTypeList(EInfoTypeFlag.Places);
        }
        /// <summary>
        /// LEVEL -1 marks the link as not yet placed at a level. The format and info type codes are
        /// echoed from the arguments.
        /// </summary>
        public PLACEFORMATINFOTYPELINK GetPlaceTypeLink(long placeFormatCode, long placeInfoTypeCode, string itName, bool IsNew = false)
        {
            // itName and IsNew are not read.
            PLACEFORMATINFOTYPELINK link = new PLACEFORMATINFOTYPELINK()
            {
                PLACEFORMATCODE = placeFormatCode,
                INFOTYPECODE = placeInfoTypeCode,
                LEVEL = -1,
                PRIORITY = 0,
                SORTORDER = 0
            };
            return link;
        }
        /// <summary>
        /// Inserting, saving and deleting type links do nothing.
        /// </summary>
        public void InsertPlaceTypeLink(PLACEFORMATINFOTYPELINK model) { }
        public void SavePlaceTypeLink(PLACEFORMATINFOTYPELINKVM model) { }
        public void DeletePlaceTypeLink(long pFormatCode, long pInfoTypeCode) { }

        public PlaceTypeLinksModelVM GetPlaceTypeLinks(long placeFormatCode, string placeFormatName)
        {
            // Returns an empty non-null model, in the same way as GetPlaceFormats.
            return new PlaceTypeLinksModelVM(new PlaceTypeLinksModel());
        }
        public void SavePlaceTypeLinks(PlaceTypeLinksModelVM PlaceTypeLinksModel) { }

        /// <summary>
        /// The place format check always passes.
        /// </summary>
        public bool CheckPlaceFormat() { return true; }
        #endregion

        /// <summary>
        /// Summaries are not updated, and partial summaries are empty for any level range.
        /// </summary>
        public void UpdatePlaceSummary(DocumentDataModelVM docModelVM) { }
        public string GetPartialPlaceSummary(DocumentDataModelVM docModelVM, int startLevel, int endLevel) { return ""; }
        #region Subject (i.e., Person) Handling

        public ObservableCollection<IndexedNameListItem> GetNameList(int subjType, int nameTable, long addtlInfoTypeCode = 0)
        {
            // Null for any subject type, name table and extra info type.
            return null;
        }

        public string BuildFullName(string name1, string name2, string name3, string name4, ESubjectType subjType)
        {
            // The name parts and subject type are not read, so the result is the fixed text "Name"
            // even when every part is empty.
            return "Name";
        }

        public RESEARCHER GetCurrentResearcher()
        {
            // A new blank researcher on each call. SetCurrentResearcherID stores nothing, and the
            // lookups by name and ID below return null.
            return new RESEARCHER();
        }
        public void SetCurrentResearcherID(long currentID) { }
        public RESEARCHERVM GetResearcherByName(string userName) { return null; }
        /// <summary>
        /// The researcher list is null, not empty.
        /// </summary>
        public List<RESEARCHER> GetResearchersList() { return null; }
        public RESEARCHER GetResearcherByID(long? researcherID) { return null; }

        /// <summary>
        /// No task panel records for any record, context or target type.
        /// </summary>
        public List<TaskPanelRecord> GetTaskPanelData(long recordID, EEditorContext editorContext, EResearchTargetType targetType) { return null; }

        #endregion

        #region Subject-related Document Handling

        /// <summary>
        /// No document ID is current, so the result is null.
        /// </summary>
        public long? CurrentDocumentID() { return null; }
        public void ClearCurrentDocument()
        {
        }
        /// <summary>
        /// Reports that a valid document is present even though GetCurrentDocument returns null.
        /// </summary>
        public bool HasDocument() { return true; }
        /// <summary>
        /// Documents always validate and are never reported as changed.
        /// </summary>
        public bool CurrentDocumentValidated() { return true; }
        public bool CurrentDocumentIsChanged() { return false; }

        /// <summary>
        /// Null, so code that checks HasDocument still has to guard against having no document
        /// here.
        /// </summary>
        public DocumentDataModelVM GetCurrentDocument()
        {
            return null;
        }
        /// <summary>
        /// This single-argument CreateNewDocument returns null, as the merge overload does.
        /// </summary>
        public DocumentDataModelVM CreateNewDocument(long templatecode)
        {
            return null;
        }
        public DocumentDataModelVM LoadCurrentDocument(long documentID)
        {
            return null;
        }

        #region Record Save Methods
        /// <summary>
        /// Document and setting saves write nothing.
        /// </summary>
        public void SaveDocSettings()
        {
        }
        public void SaveCurrentDocument()
       {
       }
        #endregion

        #region Record Deletion Methods
        /// <summary>
        /// Deletes ignore the document ID and the optional list item.
        /// </summary>
        public void DeleteCurrentDocument() { }
        public void DeleteDocument(long docID, DocListItemModel listItem = null)
        {
        }
        #endregion

        public void UpdateDocSubjectsContent(DocumentDataModelVM docModelVM)
        {
        }

        #region Activity Tracking

        /// <summary>
        /// No AddActivity overload records anything, so there is no tracker list to read back.
        /// </summary>
        public void AddActivity(EActivityAction action, object record, long mergingID = 0)
        { }

        public void AddActivity(EActivityAction action) { }
        public void AddActivity(EActivityAction action, string desc, EDataRecordTypes recType) { }

        public void AddActivity(EActivityAction action, string filename, EFileInterfaceType filetype) { }

        public ObservableCollection<ActivityItemModel> GetActivityTrackerList()
        {
            // Null rather than an empty collection.
            return null;
        }
        /// <summary>
        /// Clearing and deleting tracker items do nothing.
        /// </summary>
        public void ClearActivityTrackerList()
        { }
        public void DeleteActivityTrackerItem(ObservableCollection<object> aims)
        { }
        #endregion

        #region Tree Map Data Methods for Statistics

        /// <summary>
        /// Tree map counts are empty for subjects, sources, repositories, projects and info records
        /// at any level.
        /// </summary>
        public List<TreeMapInfoModel> GetSubjectMapCounts()
        {
            return new List<TreeMapInfoModel>();
        }

        public List<TreeMapInfoModel> GetSourceMapCounts()
        {
            return new List<TreeMapInfoModel>();
        }

        public List<TreeMapInfoModel> GetReposSourceMapCounts()
        {
            return new List<TreeMapInfoModel>();
        }

        public List<TreeMapInfoModel> GetProjectMapCounts()
        {
            return new List<TreeMapInfoModel>();
        }

        public List<TreeMapInfoModel> GetInfoRecMapCounts(int level)
        {
            return new List<TreeMapInfoModel>();
        }

        #endregion

        #region Custom Column Set Handling

        /// <summary>
        /// No custom document settings exist, and saving them does nothing.
        /// </summary>
        public CustomDocSettings GetCustomDocSettings() { return null; }

        public void SaveCustomDocSettings() { }

        #endregion

        public List<InfoSubjListModel> GetInfoSubjListModels()
        {
            // Null for the subject list models.
            return null;

        }
        #region List Support Methods

        public ObservableCollection<DocListItemModel> GetGridListItems()
        {
            // The document grid list is null.
            return null;
        }

        #region Report List Methods

        /// <summary>
        /// Every report list getter returns null, whatever the subject type, template code, sort
        /// flag or record.
        /// </summary>
        public ObservableCollection<SubjListItemModel> GetReportSubjectListItems(long? subjectType)
        {
            return null;
        }

        public ObservableCollection<SourceListItemModel> GetReportSourceListItems(long? sourceTemplateCode,
            bool sortByName)
        {
            return null;
        }

        public ObservableCollection<PlanningListItemModel> GetReportPlanningListItems(EListModelType rptType)
        {
            return null;
        }

        public ObservableCollection<MediaListItemModel> GetReportMediaListItems()
        {
            return null;
        }

        public ObservableCollection<ExtFileListItemModel> GetReportExtFileListItems()
        {
            return null;
        }

        public List<ExtFileListItemModel> GetReportExtFileListItems(long fenvalixID, long clzRecType)
        {
            return null;
        }

        #endregion

        /// <summary>
        /// Refreshes do nothing for document or planning lists.
        /// </summary>
        public void RefreshDocumentsList(EListControlTypes currentListType, long templateGroup, long templateCode = 0)
        {
        }

        public void RefreshPlanningList(EListControlTypes currentListType, long templateGroup)
        { }
        
        public ObservableCollection<DocListItemModel> BuildDocumentsList(EListControlTypes currentListType, long templateGroup, long templateCode = 0)
        {
            // No documents list is built for any list type, group or template.
            return null;
        }
    
        // Complete - as in all data but is constrainted to list type values. ChildViewModelBase will load child content based on tab type.
        public ObservableCollection<DocListItemModel> BuildConsolidatedDocsList(EListControlTypes currentListType, EChildListTabType subjTabType)
        {
            // Null for every list type and tab type.
            return null;
        }

        #region Research UI Support Methods
        //UI ResearchObjectiveView
        //UI ResearchTaskView
        #endregion

        #region Document List Methods
        //UI DetailsControlList.ascx.cs

        #region Subject List Methods

        //UI DetailsControlList.ascx.cs

        #region Subject List Methods

        public ObservableCollection<SubjListItemModel> GetSubjGridList()
        {
            // The subject grid list is null, and refreshing it does nothing.
            return null;
        }

        public void RefreshSubjectsList(int? subjectType, EListControlTypes currentListType)
        {
        }
        // This method returns the subjects related to a document. 
        // UI GetDocumentDetails.aspx.cs
        // UI DetailPanelDockContainer.ascx.cs (Subject summary details panel)
        // UI Upper_Details.ascx.cs (Previous evidence tab content builder)
        public IEnumerable<SubjListItemModel> GetSubjectListByDocument(BaseListItemModel document, long? primaryFileID, bool addSupplementalData = false)
        {
            // Null for any document, primary file ID and flag.
            return null;
        }

        // uses the content of the subject list control (caller is the SubjectSummary and Previous Evidence User Controls)
        public ObservableCollection<SubjListItemModel> BuildSubjectsList(int? subjectType, EListControlTypes currentListType, long? primaryLinkfileID)
        {
            // Null for every subject type, list type and file ID.
            return null;
        }

        #endregion

        #endregion

        #region Source List Methods
        /// <summary>
        /// The source grid list is null, and the refresh ignores its arguments.
        /// </summary>
        public ObservableCollection<SourceListItemModel> GetSourceGridList()
        {
            return null;
        }
        public void RefreshSourceList(long? sourceTemplateCode, EListControlTypes currentListType, long? primaryFileID)
        { }

        #endregion

        #region Repository List Methods
        /// <summary>
        /// The repository grid list is null, and its refresh does nothing.
        /// </summary>
        public ObservableCollection<ReposListItemModel> GetRepositoryGridList()
        {
            return null;
        }

        public void RefreshRepositoryGridList(EListControlTypes currentListType)
        { }   
        #endregion
        #endregion
        #region Record Addition and Update Methods
        /// <summary>
        /// Copying common fields, preparing detail data, filling default names and updating names
        /// all leave their records untouched.
        /// </summary>
        public void CommonFieldsToDetails(object newRec)
        { }
        public void PrepareDetailData(bool IsLink, bool CopyModeOn, object prevRec, object newRec)
        {
        }

        public void FillDefaultName(object subject, bool isLocked)
        { }

        public void UpdateActualName(object subject)
        { }

        /// <summary>
        /// No mapping name is taken to be a sex or name column.
        /// </summary>
        public bool IsSexColumn(string mappingName) { return false; }
        public bool IsNameColumn(string mappingName) { return false; }
        #endregion

        #region Record Save Methods
        #region Subjects
        /// <summary>
        /// No subject is loaded for any ID and type, and saving one does nothing.
        /// </summary>
        public SUBJECTVM GetSubject(long? subjectID, int subjectType)
        {
            return null;
        }
        public void SaveSubject(SUBJECTVM subjectVM)
        {
        }
        /// <summary>
        /// Both UpdateOtherSurnames overloads and UpdateFamilyNames change nothing.
        /// </summary>
        public void UpdateOtherSurnames(long? subjID = null) { }

        public void UpdateFamilyNames() { }

        public void UpdateOtherSurnames(SUBJECTVM subj, SUBJECTDOCUMENTLINKVM subjDocLink = null) { }

        /// <summary>
        /// The three clean-up members take config and dialog services but act on nothing.
        /// </summary>
        public void ReformatEventDates(bool subjectVitals, IConfigService configSvc, IFenvalixDialogService dialogSvc) { }

        public void ReformatSurnameCaps(bool useCaps, IConfigService configSvc, IFenvalixDialogService dialogSvc) { }

        public void InvalidRecordCleanup(IConfigService configSvc, IFenvalixDialogService dialogSvc) { }
        #endregion
        #endregion

        #endregion

        #region Person-related Document Handling

        /// <summary>
        /// Families come back as a new empty list for any subject.
        /// </summary>
        public List<AssertedTargetModel> GetSubjectFamilies(long subjID) 
        {
            return new List<AssertedTargetModel>(); 
        }
        public void RemoveAssertedSubjectIDs(EAssertedTargetClass tClass, long SubjID) 
        { }

        /// <summary>
        /// New and linked subject documents are null, and unlinking does nothing.
        /// </summary>
        public DocumentSubjectModelVM NewSubjDocument(long detailLineID, int SubjectType) { return null; }

        public void UnlinkSubjDocument(long subjectID) { }

        public DocumentSubjectModelVM LinkExistingSubjDocument(long? documentID, long detailLineID, long subjectID) { return null; }

        /// <summary>
        /// Two fixed sample people in the "People" category. subjectType is not consulted.
        /// </summary>
        public List<OrphanSubjectModel> GetOrphanSubjects(int subjectType)
        {
            // A new list on each call; the entries are not read from any store.
            return new List<OrphanSubjectModel>()
            {
                new OrphanSubjectModel() {Name = "Thomas, Richard", SubjectId = 1, Category = "People"},
                new OrphanSubjectModel() {Name = "Smith, Jack", SubjectId = 1, Category = "People"},
            };
        }

        #region Record Deletion Methods
        /// <summary>
        /// Deleting a subject does nothing with either the ID or fname.
        /// </summary>
        public void DeleteSubject(long subjectID, string fname = "") { }
        #endregion
        /// <summary>
        /// Null for any subject ID and type.
        /// </summary>
        public SubjectDataModelVM GetSubjectModel(long? subjectId, int SubjectType)
        {
            return null;
        }
        public void ClearCurrentSubject() { }
        /// <summary>
        /// The out value is always an empty string and the result is always true.
        /// </summary>
        public bool FindDocSubjSex(object subjectDetail, out string docSex)
        {
            docSex = "";
            // subjectDetail is not read.
            return true;
        }
        /// <summary>
        /// Sex updates are dropped.
        /// </summary>
        public void UpdateSubjectSex(object contentRecord, string newValue = "") { }
        /// <summary>
        /// Subjects are never reported as changed, and the current subject below is null.
        /// </summary>
        public bool CurrentSubjectIsChanged() { return false; }

        public SubjectDataModelVM GetCurrentSubject()
        {
            return null;
        }
        /// <summary>
        /// Creating or loading a subject returns null for any type, immediateSave included.
        /// </summary>
        public SubjectDataModelVM CreateNewSubject(ESubjectType subjType, bool immediateSave = false)
        {
            return null;
        }
        public SubjectDataModelVM LoadCurrentSubject(long subjectID, ESubjectType subjType)
        {
            return null;
        }
        public void ReloadCurrentSubjectLinks(EChildListTabType listType) { }
        /// <summary>
        /// Selection changes are always allowed, whatever the view type.
        /// </summary>
        public bool AllowSelectionChange(object subjectDetail, EFormViewTypes currentViewType)
        {
            return true;
        }
        /// <summary>
        /// Saving ignores the optional target class and writes nothing.
        /// </summary>
        public void SaveCurrentSubject(EAssertedTargetClass? targetClass = null)
        {
        }
        /// <summary>
        /// Cancelling a subject save returns false.
        /// </summary>
        public bool CancelSubjectSave() { return false; }

        public void DeleteCurrentSubject()
        {
        }
        #endregion
        /// <summary>
        /// Default and custom columns are empty for every ID, and saving settings keeps nothing.
        /// </summary>
        public string GetTemplateGroupDefaultColumns(long idCode) { return ""; }

        public void SaveCustomColumnSettings(string customColumns, long idCode) { }

        public string GetCustomColumns(long id) { return ""; }

        public void DeleteSubjDocLink(long documentID, long subjectID) { }

        #region Subject Cascading Events

        /// <summary>
        /// No list item and no link list for any subject; both return null.
        /// </summary>
        public SubjListItemModel GetSubjListItem(long subjectID)
        {
            return null;
        }
        public List<Fenvalix.DataAccess.SUBJECTDOCUMENTLINK> GetSubjDocLinkList(long subjectID, long documentID) { return null; }
        #endregion

        #endregion

        #region Facts List Model Methods
        public ObservableCollection<IndexedNameListItem> GetAutoCompletionSource(long infoTypeCode, EValueLookupTable LUTable, bool isDetail, bool isSource)
        {
            // Null for any info type, lookup table and flags.
            return null;
        }
        /// <summary>
        /// The role, list value, place part and content lists are new empty collections, so
        /// drop-downs show no entries rather than failing on null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> RoleList(long infotypecode)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        public ObservableCollection<IndexedNameListItem> StandardRoleList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        public ObservableCollection<IndexedNameListItem> ListValueList(long infotypecode)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        public ObservableCollection<IndexedNameListItem> PlacePartsList(long infotypecode)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        public List<string> PlacePartLookupList(long infotypecode)
        {
            return new List<string>();
        }
        public ObservableCollection<IndexedNameListItem> DetailContentList(long infotypecode)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        public ObservableCollection<IndexedNameListItem> CommonContentList(long infotypecode)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// The C3 field and table name lists are empty, while GetTableNameList below gives one
        /// entry.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> C3FieldList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        public ObservableCollection<IndexedNameListItem> C3TablenameList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Declared as IEnumerable but built as an empty ObservableCollection.
        /// </summary>
        public IEnumerable<IndexedNameListItem> GetSourceTemplatesList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }

        public ObservableCollection<IndexedNameListItem> GetSourceTitlesList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// No quick URLs for any caller.
        /// </summary>
        public List<string> GetQuickURLList()
        {
            return new List<string>();
        }

        public ObservableCollection<IndexedNameListItem> GetTemplateList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        #endregion

        #region Repository Handling
        /// <summary>
        /// Repository saves and deletes do nothing.
        /// </summary>
        public void SaveRepository(REPOSITORYVM repos) { }
        public void DeleteRepository(long reposID) { }
        /// <summary>
        /// Returns a fresh, empty repository wrapper for any id, null included, so repository views
        /// never bind to null.
        /// </summary>
        public REPOSITORYVM GetRepositoryVM(long? reposID)
        {
            return new REPOSITORYVM(new REPOSITORY());
        }
        public void ClearCurrentRepository() { }
        /// <summary>
        /// Always reports unsaved changes, the same as CurrentSourceIsChanged.
        /// </summary>
        public bool CurrentRepositoryIsChanged() { return true; }
        /// <summary>
        /// Unlike GetRepositoryVM, the current repository is null.
        /// </summary>
        public REPOSITORYVM GetCurrentRepository()
        {
            return null;
        }
        /// <summary>
        /// Repositories always validate.
        /// </summary>
        public bool CurrentRepositoryValidated() { return true; }
        /// <summary>
        /// Creating or loading a repository returns null for any ID.
        /// </summary>
        public REPOSITORYVM CreateNewRepository()
        {
            return null;
        }
        public REPOSITORYVM LoadCurrentRepository(long reposID)
        {
            return null;
        }
        public void SaveCurrentRepository()
        {
        }
        /// <summary>
        /// Cancelling returns false, and deleting the current repository does nothing.
        /// </summary>
        public bool CancelRepositorySave() { return false; }
        public void DeleteCurrentRepository()
        {
        }

        /// <summary>
        /// Bulk edits of user IDs, sources, subject IDs and repository links change nothing.
        /// </summary>
        public void UpdateDocumentBulkEditUserID(long documentID, string altID, int idType = 0) { }
        public void UpdateDocumentBulkEditSrc(long documentID, long? sourceID) { }
        public void UpdateSubjectAltID(long subjectID, string altID, EBulkRecordType recordType) { }
        public void UpdateSourceReposID(long sourceID, long repositoryID) { }
        #endregion

        /// <summary>
        /// Repository and family relationship lists are empty, for either isParent value.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetRepositoriesList()
        {
            return new ObservableCollection<IndexedNameListItem>();
        }

        public ObservableCollection<IndexedNameListItem> FamilyRelationshipList(bool isParent)
        {
            return new ObservableCollection<IndexedNameListItem>();
        }
        #region List Editor Handling
        /// <summary>
        /// The list tree is empty for any filter, null included.
        /// </summary>
        public List<ListEditorTreeModel> GetListTree(long? templateCodeFilter)
        {
            return new List<ListEditorTreeModel>();
        }
        /// <summary>
        /// Every content list getter in this region returns null, not an empty collection, for any
        /// position, type or code.
        /// </summary>
        public ChangeTrackingCollection<ListItemContentModelVM> GetNameContentList(int pos, ESubjectType subjType, long infotypecode)
        {
            return null;
        }

        // Return data for event type list editor (infotype 202)
        public ChangeTrackingCollection<ListItemContentModelVM> GetEventTypeList(int userDefined)
        {
            // userDefined is not read, so the result is null for any value.
            return null;
        }

        // Return data from either the Roles or Assertions (stdroles) list editors depending 
        // on the infoTypeCode request.
        public ChangeTrackingCollection<ListItemContentModelVM> GetRolesList(long infoTypeCode)
        {
            return null;
        }
        public ChangeTrackingCollection<ListItemContentModelVM> GetPlacesList(long infoTypeCode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> GetSourcesList(long infoTypeCode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> GetListValueList(long infoTypeCode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> GetDocumentContentList(long infoTypeCode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> GetCommonContentList(long infoTypeCode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> GetDetailsContentList(long infoTypeCode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> GetSexContentList()
        {
            return null;
        }

        /// <summary>
        /// Searches find nothing: null for any text and mode, and for orphans and duplicates.
        /// </summary>
        public ChangeTrackingCollection<ListItemContentModelVM> SearchForContentList(string searchText,
            EListEditorSearchMode searchMode)
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> SearchForOrphansList()
        {
            return null;
        }

        public ChangeTrackingCollection<ListItemContentModelVM> SearchForDuplicatesList()
        {
            return null;
        }

        /// <summary>
        /// Usage and affected-record counts are both 0.
        /// </summary>
        public long GetUsageCount(ListItemContentModelVM contentModel, long infoTypeCode)
        {
            return 0;
        }

        public List<ContentUsageModel> GetContentUsageList(ListItemContentModelVM contentModel, long infoTypeCode)
        {
            // No usage list; null for any item and code.
            return null;
        }

        public List<InfoTypeUsageModel> GetTemplateList(long infoTypeCode)
        {
            // This GetTemplateList overload returns null, while the parameterless one gives an
            // empty collection.
            return null;
        }

        public long GetCountAffectedRecords(ObservableCollection<ListItemContentModelVM> targetItems,
            ListItemContentModelVM skipItem, long infoTypeCode)
        {
            return 0;
        }

        // used to merge two or more text items
        // keyItem is the item in mergeItems that should be used as the "survivor"
        public void MergeTextItems(ObservableCollection<ListItemContentModelVM> mergeItems,
            ListItemContentModelVM keyItem)
        { }

        // used to delete one or more text items
        public void DeleteTextItems(ObservableCollection<ListItemContentModelVM> deleteItems)
        { }

        // used to edit one or more text items
        // two ways this data could come back in:
        // 1) use the readonly collection that FilteredContentList gets sent and which can be constructed
        // and pushed around prior to being sent, or
        // 2) get the entire ContentList back and look for any changed items
        // approach 1 would appear to be more efficient in that all the content would not
        // have to be resent, only the changed stuff.
        public bool EditTextItems(ReadOnlyObservableCollection<ListItemContentModelVM> modifiedItems)
        {
            // Returns false to report that no edits were applied.
            return false;
        }

        // used to insert a brand-new, unique, text item; also does a uniqueness check
        public long? InsertTextItems(ListItemContentModelVM addedItems)
        {
            // No ID is assigned, so null tells the caller nothing was inserted.
            return null;
        }


        /// <summary>
        /// A single sample doc type with all codes 0, enough for dropdowns to show one entry.
        /// </summary>
        public List<C3DOCTYPE> GetC3DocTypes()
        {
            C3DOCTYPE c3d = new C3DOCTYPE()
            {
                TEMPLATECODE = 0,
                DOCTYPENAME = "v3 Doc Type",
                DOCTYPEC3ID = 0,
                ID = 0,
                ISDOCFIELD = false
            };
            return new List<C3DOCTYPE> { c3d };
        }

        /// <summary>
        /// A single sample table name with ID 0.
        /// </summary>
        public List<TABLENAMELOOKUP> GetTableNameList()
        {
            TABLENAMELOOKUP tnl = new TABLENAMELOOKUP()
            {
                ID = 0,
                TABLENAME = "Document Content"
            };
            return new List<TABLENAMELOOKUP> { tnl };
        }
        #endregion

        #region Detail Panel Handling

        #region Subject Details
        //UI DetailPanelDockContainer.ascx.cs
        public ObservableCollection<DetailSummaryModel> GetSubjectDetails(long subjectID, out string headerText)
        {
            // The header is set to empty before returning null, as an out parameter must be
            // assigned. Every detail getter with an out header below does the same.
            headerText = "";
            return null;
        }

        public ObservableCollection<DetailSummaryModel> GetSubjectLinkDetails(long subjectID)
        {
            // Link details are null for any subject.
            return null;
        }
        #endregion

        #region Document Details
        //UI DetailPanelDockContainer.ascx.cs
        public ObservableCollection<DetailSummaryModel> GetDocumentDetails(long documentID, out string headerText)
        {
            headerText = "";
            return null;
        }

        public ObservableCollection<DetailSummaryModel> GetDocumentLinkDetails(long documentID)
        {
            return null;
        }
        #endregion

        #region Source Details
        /// <summary>
        /// Source, repository, project, objective and task details follow the same form: an empty
        /// header and a null list.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetSourceDetails(long sourceID, out string headerText)
        {
            headerText = "";
            return null;
        }

        public ObservableCollection<DetailSummaryModel> GetSourceLinkDetails(long sourceID)
        {
            return null;
        }
        #endregion

        #region Respository Details
        public ObservableCollection<DetailSummaryModel> GetRepositoryDetails(long reposID, out string headerText)
        {
            headerText = "";
            return null;
        }
        public ObservableCollection<DetailSummaryModel> GetRepositoryLinkDetails(long reposID)
        {
            return null;
        }

        #endregion
        #region Research Project Details
        public ObservableCollection<DetailSummaryModel> GetProjectDetails(long projectID, out string headerText)
        {
            headerText = "";
            return null;
        }
        public ObservableCollection<DetailSummaryModel> GetProjectLinkDetails(long projectID)
        {
            return null;
        }
        #endregion

        #region Research Project Details
        public ObservableCollection<DetailSummaryModel> GetObjectiveDetails(long objectiveID, out string headerText)
        {
            headerText = "";
            return null;
        }
        public ObservableCollection<DetailSummaryModel> GetObjectiveLinkDetails(long objectiveID)
        {
            return null;
        }
        #endregion

        #region Research Project Details
        public ObservableCollection<DetailSummaryModel> GetTaskDetails(long taskID, out string headerText)
        {
            headerText = "";
            return null;
        }
        public ObservableCollection<DetailSummaryModel> GetTaskLinkDetails(long taskID)
        {
            return null;
        }
        #endregion
        #endregion

        #region Enum Lists to Support Binding
        /// <summary>
        /// Holds the subject type list with its first entry removed, filled by GetSubjectTypes when
        /// removeBlank is true.
        /// </summary>
        public List<EnumLabelBinder> LSubjectTypes { get; set; }
        /// <summary>
        /// Holds the full subject type list, filled by GetSubjectTypes when removeBlank is false.
        /// </summary>
        public List<EnumLabelBinder> LSubjectTypes2 { get; set; }

        /// <summary>
        /// Two separate caches are kept. When removeBlank is true, the first enum entry is dropped
        /// once, when the list is built, and the shortened list is reused after that. Otherwise the
        /// full list is built and cached apart from it. The same list instance is returned each
        /// time, so a caller who changes it changes what later callers see.
        /// </summary>
        public List<EnumLabelBinder> GetSubjectTypes(bool removeBlank = true)
        {
            if (removeBlank)
            {
                if (LSubjectTypes == null)
                {
                    // If the enum list came back empty, the RemoveAt(0) after this line would
                    // throw, so ESubjectType needs at least one entry.
                    LSubjectTypes = EnumBindingExt.GetEnumList<ESubjectType>();
                    // eliminate Undefined option
                    LSubjectTypes.RemoveAt(0);
                }

                return LSubjectTypes;
            }
            // Reached only when removeBlank is false.
            if (LSubjectTypes2 == null)
            {
                LSubjectTypes2 = EnumBindingExt.GetEnumList<ESubjectType>();
            }
            return LSubjectTypes2;
        }
        /// <summary>
        /// Filled on the first GetDocDetailFormats call.
        /// </summary>
        public List<EnumLabelBinder> LDocDetailFormats { get; set; }
        /// <summary>
        /// This and the getters below build their enum list on first use and then return the same
        /// instance on every later call.
        /// </summary>
        public List<EnumLabelBinder> GetDocDetailFormats()
        {
            if (LDocDetailFormats == null)
            {
                LDocDetailFormats = EnumBindingExt.GetEnumList<ETemplateFormatType>();
            }

            return LDocDetailFormats;
        }


        /// <summary>
        /// Each cache property here is public and can also be set from outside. Setting one to null
        /// makes its getter rebuild the list on the next call.
        /// </summary>
        public List<EnumLabelBinder> LNavigationClasses { get; set; }
        public List<EnumLabelBinder> GetNavigationClasses()
        {
            if (LNavigationClasses == null)
            {
                LNavigationClasses = EnumBindingExt.GetEnumList<ENavigation_Class>();
            }
            return LNavigationClasses;
        }

        public List<EnumLabelBinder> LUserStartups { get; set; }
        public List<EnumLabelBinder> GetUserStartupsTypes()
        {
            if (LUserStartups == null)
            {
                LUserStartups = EnumBindingExt.GetEnumList<EUserStartup>();
            }
            return LUserStartups;
        }

        public List<EnumLabelBinder> LInfoValueTypes { get; set; }
        public List<EnumLabelBinder> GetInfoValueTypes()
        {
            if (LInfoValueTypes == null)
            {
                LInfoValueTypes = EnumBindingExt.GetEnumList<EInfoValueType>();
            }
            return LInfoValueTypes;
        }

        public List<EnumLabelBinder> LInfoControlTypes { get; set; }
        public List<EnumLabelBinder> GetInfoControlTypes()
        {
            if (LInfoControlTypes == null)
            {
                LInfoControlTypes = EnumBindingExt.GetEnumList<EInfoControlType>();
            }
            return LInfoControlTypes;
        }

        public List<EnumLabelBinder> LFlagImages { get; set; }
        public List<EnumLabelBinder> GetFlagImages()
        {
            if (LFlagImages == null)
            {
                LFlagImages = EnumBindingExt.GetEnumList<EFlagImages>();
            }
            return LFlagImages;
        }

        public List<EnumLabelBinder> LLanguageTypes { get; set; }
        public List<EnumLabelBinder> GetLanguageTypes()
        {
            if (LLanguageTypes == null)
            {
                LLanguageTypes = EnumBindingExt.GetEnumList<ELangType>();
            }
            return LLanguageTypes;
        }

        public List<EnumLabelBinder> LBulkRecordTypes { get; set; }
        public List<EnumLabelBinder> GetBulkRecordTypes()
        {
            if (LBulkRecordTypes == null)
            {
                LBulkRecordTypes = EnumBindingExt.GetEnumList<EBulkRecordType>();
            }
            return LBulkRecordTypes;
        }

        public List<EnumLabelBinder> LContentTypes { get; set; }
        public List<EnumLabelBinder> GetContentTypes()
        {
            if (LContentTypes == null)
            {
                LContentTypes = EnumBindingExt.GetEnumList<EContentType>();
            }
            return LContentTypes;
        }

        public List<EnumLabelBinder> LUsageCategories { get; set; }
        public List<EnumLabelBinder> GetUsageCategories()
        {
            if (LUsageCategories == null)
            {
                LUsageCategories = EnumBindingExt.GetEnumList<EUsageCategory>();
            }
            return LUsageCategories;
        }

        /// <summary>
        /// The lists from here on are built with GetEnumListByDesc instead of GetEnumList.
        /// </summary>
        public List<EnumLabelBinder> LTextAlignmentTypes { get; set; }
        public List<EnumLabelBinder> GetTextAlignmentTypes()
        {
            if (LTextAlignmentTypes == null)
            {
                LTextAlignmentTypes = EnumBindingExt.GetEnumListByDesc<ETextAlignment>();
            }
            return LTextAlignmentTypes;
        }

        public List<EnumLabelBinder> LReportPriorityTypes { get; set; }
        public List<EnumLabelBinder> GetReportPriorityTypes()
        {
            if (LReportPriorityTypes == null)
            {
                LReportPriorityTypes = EnumBindingExt.GetEnumListByDesc<EReportPriority>();
            }
            return LReportPriorityTypes;
        }

        public List<EnumLabelBinder> LSortTypes { get; set; }
        public List<EnumLabelBinder> GetSortTypes()
        {
            if (LSortTypes == null)
            {
                LSortTypes = EnumBindingExt.GetEnumListByDesc<ESortType>();
            }
            return LSortTypes;
        }
        public List<EnumLabelBinder> LSyncIDTypes { get; set; }
        public List<EnumLabelBinder> GetSyncIDTypes()
        {
            if (LSyncIDTypes == null)
            {
                LSyncIDTypes = EnumBindingExt.GetEnumListByDesc<ESyncIDType>();
            }
            return LSyncIDTypes;
        }

        public List<EnumLabelBinder> LGroupClasses { get; set; }
        public List<EnumLabelBinder> GetGroupClasses()
        {
            if (LGroupClasses == null)
            {
                LGroupClasses = EnumBindingExt.GetEnumListByDesc<ETemplateGroupClass>();
            }
            return LGroupClasses;
        }

        /// <summary>
        /// This list is built with GetEnumList again, not with the ByDesc builder used just above.
        /// </summary>
        public List<EnumLabelBinder> LGedcomTargets { get; set; }
        public List<EnumLabelBinder> GetGedcomTargets()
        {
            if (LGedcomTargets == null)
            {
                LGedcomTargets = EnumBindingExt.GetEnumList<EGEDCOMTarget>();
            }
            return LGedcomTargets;
        }

        /// <summary>
        /// The import list, rebuilt only when the requested file type differs from the recorded
        /// one.
        /// </summary>
        public List<EnumLabelBinder> LAltIDImports { get; set; }
        /// <summary>
        /// The export list, replaced on every GetAltIDExports call.
        /// </summary>
        public List<EnumLabelBinder> LAltIDExports { get; set; }
        /// <summary>
        /// This one value is shared by GetAltIDImports and GetAltIDExports. A call to either one
        /// updates it; GetAltIDImports rebuilds its list when it differs from the type asked for.
        /// </summary>
        public EFileInterfaceType LastAltIDActionFileType { get; set; }

        /// <summary>
        /// The list is rebuilt only when none is cached or the file type differs from the last one
        /// recorded. For the known file types, entry 1 is relabelled and entry 3 is removed, which
        /// needs at least four entries. For example, a built list of five leaves four. Types not
        /// listed in the switch keep the list as built.
        /// </summary>
        public List<EnumLabelBinder> GetAltIDImports(EFileInterfaceType fileType)
        {
            // For example, asking for c3 twice in a row rebuilds the list on the first call and
            // returns the cached one on the second, as long as no call for another type changed
            // the recorded type in between.
            if (LAltIDImports == null || LastAltIDActionFileType != fileType)
            {
                LAltIDImports = EnumBindingExt.GetEnumListByDesc<EAltIDHandling>();
            }
            else
            {
                return LAltIDImports;
            }

            // The type is recorded only on the rebuild path, because the cached path has already
            // returned before this line.
            LastAltIDActionFileType = fileType;
            switch (fileType)
            {
                // c3, Gdm, v2DB and v3Lite label entry 1 "Reference No"; iclooz labels it "Custom
                // ID".
                case EFileInterfaceType.c3:
                    // The relabel is made on the newly built list, so it does not carry over into
                    // a later rebuild.
                    LAltIDImports[1].Desc = "Reference No";
                    LAltIDImports.RemoveAt(3);
                    break;
                case EFileInterfaceType.Gdm:
                    LAltIDImports[1].Desc = "Reference No";
                    LAltIDImports.RemoveAt(3);
                    break;
                case EFileInterfaceType.iclooz:
                    LAltIDImports[1].Desc = "Custom ID";
                    LAltIDImports.RemoveAt(3);
                    break;
                case EFileInterfaceType.v2DB:
                    LAltIDImports[1].Desc = "Reference No";
                    LAltIDImports.RemoveAt(3);
                    break;
                case EFileInterfaceType.v3Lite:
                    LAltIDImports[1].Desc = "Reference No";
                    LAltIDImports.RemoveAt(3);
                    break;
                // Any other file type returns the newly built list with its labels and count
                // unchanged.
                default:
                    break;
            }


            return LAltIDImports;
        }
        /// <summary>
        /// The same scheme as GetAltIDImports, except that Gdm keeps entry 3 on export; only its
        /// entry 1 is relabelled. The list is rebuilt on each call, since GetAltIDImports, called
        /// just before it for the same type, has already recorded that type.
        /// </summary>
        public List<EnumLabelBinder> GetAltIDExports(EFileInterfaceType fileType)
        {
            // A new list on every call, so no relabel or removal carries over from a previous
            // call.
            LAltIDExports = EnumBindingExt.GetEnumListByDesc<EAltIDHandling>();

            // This shares LastAltIDActionFileType with GetAltIDImports, so an exports call changes
            // which type the next imports call compares against.
            LastAltIDActionFileType = fileType;
            switch (fileType)
            {
                case EFileInterfaceType.c3:
                    LAltIDExports[1].Desc = "Reference No";
                    LAltIDExports.RemoveAt(3);
                    break;
                // No RemoveAt here, so Gdm exports list one more option than c3, iclooz, v2DB or
                // v3Lite.
                case EFileInterfaceType.Gdm:
                    LAltIDExports[1].Desc = "Reference No";
                    break;
                case EFileInterfaceType.iclooz:
                    LAltIDExports[1].Desc = "Custom ID";
                    LAltIDExports.RemoveAt(3);
                    break;
                case EFileInterfaceType.v2DB:
                    LAltIDExports[1].Desc = "Reference No";
                    LAltIDExports.RemoveAt(3);
                    break;
                case EFileInterfaceType.v3Lite:
                    LAltIDExports[1].Desc = "Reference No";
                    LAltIDExports.RemoveAt(3);
                    break;
                default:
                    break;
            }
            return LAltIDExports;
        }
         #endregion

        /// <summary>
        /// Conversion progress is not tracked for any row index.
        /// </summary>
        public void UpdateLongDocConversion(int rowIndex) { }

        /// <summary>
        /// The planning list count is 0 for any template.
        /// </summary>
        public int GetPlanningListCount(long templateCode) { return 0; }

        #region Concatenation Methods
        /// <summary>
        /// Both out values are set to empty strings, so callers always receive non-null strings.
        /// </summary>
        public void RebuildSyncIDs(ESyncType recordType, long fenvalixID, out string fsftid, out string uidlist)
        {
            fsftid = string.Empty;
            uidlist = string.Empty;
        }
        #endregion

        /// <summary>
        /// Report settings read back empty, and saves are dropped.
        /// </summary>
        public string GetReportSettings(long reportCode) { return string.Empty; }

        public void SaveReportSettings(long reportCode, string ReportSettings) { }

        /// <summary>
        /// No template reports a primary field.
        /// </summary>
        public Boolean GetTemplateHasPrimaryField() { return false; }

        /// <summary>
        /// Sort dates are not updated, and the link view is not rebuilt, whatever deleteOld is.
        /// </summary>
        public void UpdateDocSortDates() { }
        public void BuildSubjIRLinkView(bool deleteOld) { }

        // Returns calculated ages in the format #y #m #d
        public string CalcAge(string evtYear, string evtMn, string evtDay, string birthDate) { return String.Empty; }
        /// <summary>
        /// Every CalcAge overload returns an empty string, so no age in the format noted above is
        /// ever produced.
        /// </summary>
        public string CalcAge(string evtDate, string birthDate) { return String.Empty; }
        public string CalcAge(string evtYear, int evtMn, string evtDay, string birthDate) { return String.Empty; }

        //Data migration methods for V2 to V3
        public void InsertSourceDetailURLinALLTemplates(long infoTypeCode, long commonFieldCode = -1, long detailFieldCode = -1, double maxControlHgt = 0) { }
        /// <summary>
        /// Neither migration helper inserts anything into any template, and the default -1 field
        /// codes are not read.
        /// </summary>
        public void InsertUserFieldsinALLTemplates(long infoTypeCode1, long infoTypeCode2, long commonFieldCode = -1) { }
        #endregion
    }
}
