/*
 * Defines the contract a data-layer implementation must meet: accessors for companion UI services,
 * database open, create, upgrade, close and MRU handling, generic entity CRUD, and query, save and
 * delete members for projects, objectives, tasks, documents, subjects, sources, repositories,
 * templates, lookups and external sync links. Many record families follow one pattern: a Create or
 * Load member returns a view model, and parameterless IsChanged, Save, Clear and Delete members
 * take no id, so they depend on current-record state the implementer keeps between calls. Merge
 * members likewise take only an int library number and no record id, so they also rely on state
 * set by earlier Setup calls. List members hand back ObservableCollection or
 * ChangeTrackingCollection instances for binding, while Refresh members return nothing. The using
 * aliases bind names such as PROJECT and RESEARCHTASK to Fenvalix.Models, so members that need the
 * same-named Fenvalix.DataAccess types spell out that namespace.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Threading;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.AccessSupport;
using Fenvalix.DataService.Wrappers;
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

namespace Fenvalix.DataService {
    /// <summary>
    /// This interface provides access to the methods for accessing the FenvalixLite database
    /// </summary>
    public interface IDataService {

        //********* USER INTERFACE AREAS ****************************
        IFenvalixDialogService DialogService();
        /// <summary>
        /// These are methods rather than properties, so a consumer holding only an IDataService
        /// reference reaches configuration and media handling through it instead of needing its own
        /// references to those services.
        /// </summary>
        IConfigService ConfigService();
        IMediaService MediaService();

        //******** MANAGE DATABASE ACCESS MODE *************
        bool WasDatabaseModified(string dbPath);
        /// <summary>
        /// Setter paired with WasDatabaseModified. Both take the database path as an argument, so
        /// modification status is addressed by path rather than tied implicitly to whichever
        /// database is open.
        /// </summary>
        void SetDatabaseStatus(string dbPath, bool newModificationStatus);
        bool FileRecentlyOpened(string dbPath);

        //******** MANAGE DATABASE GLOBALS *****************
        long? GetPrimaryExternalID();
        /// <summary>
        /// The external-database flag is a plain bool, but the primary external ID is a nullable
        /// long. Passing null to SetPrimaryExternalID is allowed by the signature, and
        /// GetPrimaryExternalID can return null, so callers must handle the no-ID case.
        /// </summary>
        void SetAsExternalDatabase(bool isExternalDB);
        void SetPrimaryExternalID(long? extID);
        /// <summary>
        /// The setter takes a non-nullable long, but the getter returns long?, so a read can report
        /// no value even though this setter cannot store null.
        /// </summary>
        void SetLastInfoRecID(long lastID);
        long? GetLastInfoRecID();

        //****** MANAGE SYNC FUNCTION ************
        //*** General DataGrid Synchronization service
        ChangeTrackingCollection<DTMGridModelVM> GetDTMGridSync(ESyncType recType, long syncFileID, EFileInterfaceType fileType, bool isOtherFile = false);

        #region DB Handling

        //******** BASIC FENVALIX ENTITY PASS-THROUGH SERVICES ***************
        List<T> GetFenvalixEntitiesList<T>();
        /// <summary>
        /// Paged counterpart of GetFenvalixEntitiesList. pageNumber and rowsPerPage select one
        /// slice. The result is an IEnumerable that may be evaluated lazily, so a caller that
        /// iterates it more than once should copy it to a list first.
        /// </summary>
        IEnumerable<T> GetFenvalixEntitiesPaged<T>(int pageNumber, int rowsPerPage);
        /// <summary>
        /// Returns a nullable key, unlike AddFenvalixEntity, which returns a plain long, so callers
        /// of this member must test for null before using the result as an id.
        /// </summary>
        long? SaveFenvalixLookup<T>(T extEntity);
        /// <summary>
        /// The generic CRUD members declare T with no constraint. The entity type is chosen per
        /// call, and a mismatch between T and the stored data can only surface at run time, not at
        /// compile time.
        /// </summary>
        long AddFenvalixEntity<T>(T entity);
        void UpdateFenvalixEntity<T>(T entity);
        /// <summary>
        /// No parameter here has type T, so the compiler cannot infer it. Callers must write the
        /// type argument explicitly, as in DeleteFenvalixEntity&lt;PROJECT&gt;(id); the same holds
        /// for GetFenvalixEntity and GetFenvalixEntitiesList.
        /// </summary>
        void DeleteFenvalixEntity<T>(long recID);
        T GetFenvalixEntity<T>(long recID);

        //******** CONVERT OBJECT TO DATABASE TEXT
        string ObjectToText(object valueObject, EInfoValueType valueType);

        //******** GET COUNT FROM SOME ARBITRARY TABLE USING AN ID ********************
        int GetRecordCount<T>(long ID, string column);

        #endregion

        //******** GENERATE A SORTING OVERRIDE DATE FROM UNNORMALIZABLE DATA *********
        string GetSortDate(string aDate);

        //******** PROJECT PLANNER METHODS ******************************

        //******* PROJECT PLANNER ASSESSMENT METHODS ***********
        bool IsFullyDocumented(long impSourceID, List<TLinkModel> impSubjects);
        /// <summary>
        /// Returns bare long values rather than objective records, keyed by both a source id and a
        /// project id.
        /// </summary>
        List<long> GetExistingObjectives(long sourceID, long projectID);
        /// <summary>
        /// RESEARCHTARGETLINK and ALTERNATETARGETLINK are qualified with Fenvalix.DataAccess here.
        /// GetResearchTargetModelsByObjective returns the Fenvalix.Models class of the same simple
        /// name, so the namespace qualification decides which class a caller receives.
        /// </summary>
        List<Fenvalix.DataAccess.RESEARCHTARGETLINK> GetTargetLinksForObjective(long objectiveID);
        List<Fenvalix.DataAccess.ALTERNATETARGETLINK> GetAlternateTargetLinks();
        /// <summary>
        /// The outer ObservableCollection raises change notifications when whole lists are added or
        /// removed. Each inner List&lt;string&gt; does not, so bound views do not see edits made
        /// inside an inner list.
        /// </summary>
        ObservableCollection<List<string>> GetSubjectAutoFillLists(List<ESubjectType> subjectTypes);
        /// <summary>
        /// Each of these three conflict queries takes a pair of long ids and returns its findings
        /// as plain strings. Only GetSyncConflicts also takes an ESyncType alongside the two ids.
        /// </summary>
        List<string> GetSyncConflicts(ESyncType syncType, long fenvalixID1, long fenvalixID2);
        List<string> GetSubjDocConflicts(long fenvalixID1, long fenvalixID2);
        List<string> GetDocSubjectConflicts(long fenvalixID1, long fenvalixID2);

        //******** BULK LIST DEFINITIONS *********************

        /// <summary>
        /// This event is raised when any list is updated so that it's observers can refresh their grids
        /// </summary>
        event EventHandler<ListRefreshEventArgs> ListDataUpdated;

        /// <summary>
        /// This is used to "flatten" the bioInfoClass-bioInfoType hierararchy to an fast-access array so content can be accessed via a grid.
        /// </summary>
        List<InfoSubjListModel> GetInfoSubjListModels();

        //******** SERVICES FOR NAVIGATOR LISTS ***********************
        ObservableCollection<DocListItemModel> GetGridListItems();
        /// <summary>
        /// subjectType is nullable, so a caller can pass null instead of choosing a specific type
        /// code.
        /// </summary>
        ObservableCollection<SubjListItemModel> GetReportSubjectListItems(long ? subjectType);
        /// <summary>
        /// sortByName is a required bool, so every caller must choose the sort order explicitly.
        /// </summary>
        ObservableCollection<SourceListItemModel> GetReportSourceListItems(long? sourceTemplateCode, bool sortByName);
        ObservableCollection<PlanningListItemModel> GetReportPlanningListItems(EListModelType rptType);
        ObservableCollection<MediaListItemModel> GetReportMediaListItems();
        /// <summary>
        /// Overloaded: this parameterless form returns an ObservableCollection for binding, while
        /// the form that takes a fenvalixID and a record-type code returns a plain List with no
        /// change notifications.
        /// </summary>
        ObservableCollection<ExtFileListItemModel> GetReportExtFileListItems();
        List<ExtFileListItemModel> GetReportExtFileListItems(long fenvalixID, long clzRecType);
        ObservableCollection<SubjListItemModel> GetSubjGridList();
        SubjListItemModel GetSubjListItem(long subjectID);
        /// <summary>
        /// Returns Fenvalix.DataAccess link records and needs both ids. The subject id comes first
        /// here, the reverse of DeleteSubjDocLink.
        /// </summary>
        List<Fenvalix.DataAccess.SUBJECTDOCUMENTLINK> GetSubjDocLinkList(long subjectID, long documentID);
        ObservableCollection<SourceListItemModel> GetSourceGridList();
        ObservableCollection<ReposListItemModel> GetRepositoryGridList();
        /// <summary>
        /// Accepts a null id through long?, so a caller holding an optional place-part reference
        /// can pass it straight through.
        /// </summary>
        string GetPlacePartName(long? ppID);
        ObservableCollection<ReportsListItemModel> GetReportGridList();
        /// <summary>
        /// rptTemplateGroupCode defaults to Constants.ALL_REPORTS_GROUP. C# copies
        /// optional-parameter defaults into each call site at compile time, so changing that
        /// constant needs callers that omit the argument to be recompiled.
        /// </summary>
        ObservableCollection<ReportsListItemModel> ListAllReports(EReportTypes reportType, long specialTemplateGroup, long rptTemplateGroupCode = Constants.ALL_REPORTS_GROUP);
        void DeleteReport(long rID);

        #region Report Model Handling
        //*********** REPORT MODEL HANDLER *******************************
        ReportModelVM GetReportByCode(long reportCode, long templateGroupCode);
        /// <summary>
        /// Two GetReport overloads exist: one keyed by a numeric id plus template group code, and
        /// one keyed by a string identifier. Overload resolution picks by argument types, so
        /// GetReport(5, g) binds here and GetReport("x") binds to the string form.
        /// </summary>
        ReportModelVM GetReport(long reportID, long templateGroupCode);
        ReportModelVM GetReport(string reportIdentifier);
        /// <summary>
        /// Takes the whole ReportModelVM and returns nothing, so a failed save can only show up as
        /// an exception.
        /// </summary>
        void SaveReport(ReportModelVM report);
        #endregion

        #region File Access
        //****** DATABASE ACCESS and MIGRATION SERVICE METHODS *****************
        bool IsDbVersionMigration();
        /// <summary>
        /// Returns the path as a string. SetDBPath is the matching setter, and the open and create
        /// members also take paths directly.
        /// </summary>
        string GetDbPath();
        /// <summary>
        /// A tricky business ... the connection may get sealed when a document is separated from an application behavior like DataContext
        /// </summary>
        SQLiteDataAccess GetDataAccess();
        /// <summary>
        /// A single bool switches the mode. The comments on GetSubjectDetails and
        /// GetSubjectLinkDetails label one as EDITOR MODE and the other as RESEARCHER MODE.
        /// </summary>
        void SetEditorMode(bool editorMode);
        /// <summary>
        /// Getter and setter for the EDatabaseType value, exposed as methods rather than as a
        /// property.
        /// </summary>
        EDatabaseType GetDatabaseType();
        void SetDatabaseType(EDatabaseType value);

        //********* DATABASE MANAGEMENT SERVICE METHODS ************************
        bool FenvalixDBReady();
        /// <summary>
        /// dbPath is passed by ref, so the implementation can assign a different path to the
        /// caller's variable. Callers should read dbPath again after the call rather than reuse a
        /// saved copy. UpgradeDatabaseTo3 has the same contract.
        /// </summary>
        bool UpgradeDatabase3To4(ref string dbPath);
        bool UpgradeDatabaseTo3(ref string dbPath);
        /// <summary>
        /// Takes a bool rather than acting as a bare cancel command, so the same member can set or
        /// clear the cancellation request.
        /// </summary>
        void CancelDBUpgrade(bool CancelUpgd);
        /// <summary>
        /// ShowDialog defaults to true. A caller that must not show UI, for example during
        /// automated setup, has to pass false explicitly.
        /// </summary>
        bool CreateNewDatabase(string dbPath, bool ShowDialog = true);
        /// <summary>
        /// Two OpenExistingDatabase overloads exist. This one takes the change-tracking flag and
        /// the path. The parameterless one receives neither, so it must get the path some other way
        /// than its arguments.
        /// </summary>
        bool OpenExistingDatabase(bool trackChanges, string dbPath);
        /// <summary>
        /// Takes the same trackChanges flag as OpenExistingDatabase, but no path.
        /// </summary>
        bool StartupFenvalixDb(bool trackChanges);
        void SetDBPath(string dbPath);
        /// <summary>
        /// Takes a path plus a useMRU flag and returns a bool result.
        /// </summary>
        bool SetupOpenExistingDatabase(string dbPath, bool useMRU);
        bool OpenExistingDatabase();
        /// <summary>
        /// Returns the chosen path as a string, which callers can then pass to the path-taking open
        /// members.
        /// </summary>
        string GetFileToOpen();
        void CloseFenvalixDatabase();

        /// <summary>
        /// Takes an explicit path rather than using the current database, so it can be pointed at
        /// any database file.
        /// </summary>
        void CompactDB(string dbPath);

        ObservableCollection<string> GetMostRecentFiles();
        void ResetMRUList();
        /// <summary>
        /// The MRU list can be edited in two ways: DeleteMRUListItem removes by int position, and
        /// RemoveMRUFileFromList removes by file name. A position is an index, so it must come from
        /// the current contents of GetMostRecentFiles.
        /// </summary>
        void DeleteMRUListItem(int psn);
        void RemoveMRUFileFromList(string nfile);
        /// <summary>
        /// Shuts down research libraries with no arguments; ShutDownMergeLibs is the separate
        /// member for merge libraries.
        /// </summary>
        void ShutDownResearchLibs();
        #endregion

        #region Project Planner
        //******** RESEARCHING PROJECTS **************************
        PROJECTVM GetCurrentProject();
        /// <summary>
        /// Returns the model type PROJECT, which the alias binds to Fenvalix.Models, whereas
        /// GetCurrentProject, CreateNewProject and LoadCurrentProject return the view model
        /// PROJECTVM.
        /// </summary>
        PROJECT GetProject(long projectID);
        /// <summary>
        /// immediateSave defaults to false, so a plain CreateNewProject() call returns a new
        /// PROJECTVM without requesting an immediate save.
        /// </summary>
        PROJECTVM CreateNewProject(bool immediateSave = false);
        PROJECTVM LoadCurrentProject(long projectID);
        /// <summary>
        /// CurrentProjectIsChanged, SaveCurrentProject and ClearCurrentProject take no id, so they
        /// act on the project the implementation holds as current rather than on one named by the
        /// caller.
        /// </summary>
        bool CurrentProjectIsChanged();
        void SaveCurrentProject();
        void ClearCurrentProject();
        /// <summary>
        /// DeleteProject is overloaded: this form takes a long id, and the other takes a
        /// PlanningListItemModel from a planning list.
        /// </summary>
        void DeleteProject(long projectID);
        void ReloadCurrentProjectObjectives();

        //******** RESEARCH OBJECTIVES ***************************
        RESEARCHOBJECTIVEVM GetCurrentResearchObjective();
        /// <summary>
        /// projectID is nullable while objectiveID is not, so an objective can be requested with a
        /// null project id.
        /// </summary>
        RESEARCHOBJECTIVE GetResearchObjective(long? projectID, long objectiveID);
        List<Fenvalix.Models.RESEARCHTARGETLINK> GetResearchTargetModelsByObjective(long objectiveID);
        /// <summary>
        /// resObjID defaults to -1, so calling GetTasksForObjective() with no argument passes -1 as
        /// the objective id.
        /// </summary>
        List<RESEARCHTASK> GetTasksForObjective(long resObjID = -1);
        /// <summary>
        /// Like CreateNewProject, immediateSave is optional and false by default. The project id is
        /// required.
        /// </summary>
        RESEARCHOBJECTIVEVM CreateNewResearchObjective(long projectID, bool immediateSave = false);
        RESEARCHOBJECTIVEVM LoadCurrentResearchObjective(long projectID, long objectiveID);
        bool CurrentResearchObjectiveIsChanged();
        void SaveCurrentResearchObjective();
        void ClearCurrentObjective();
        /// <summary>
        /// Objective deletion comes in two forms: a parameterless one acting on the current
        /// objective, and DeleteResearchObjective, which takes an explicit objective id.
        /// </summary>
        void DeleteCurrentResearchObjective();
        void DeleteResearchObjective(long objectiveID);

        //******** RESEARCH TASKS ********************************
        bool CurrentResearchTaskIsChanged();
        void ReloadCurrentObjectiveTasks();
        RESEARCHTASKVM GetCurrentResearchTask();
        /// <summary>
        /// sourceID is nullable, so a task can be created with null for the source. The project and
        /// objective ids are required.
        /// </summary>
        RESEARCHTASKVM CreateNewTask(long projectID, long objectiveID, long? sourceID, bool immediateSave = false);
        /// <summary>
        /// Loading a task needs its project, objective and task ids together, so callers must
        /// already hold all three.
        /// </summary>
        RESEARCHTASKVM LoadCurrentResearchTask(long projectID, long objectiveID, long taskID);
        void ReloadCurrentResearchTaskResults();
        void SaveCurrentResearchTask();
        void ClearCurrentTask();
        void DeleteCurrentResearchTask();
        void DeleteTask(long taskID);
        //*********** BUILD SEARCH RESULT MODEL
        void RemoveResultFromTask(SEARCHRESULTLINKVM searchResult);
        void UpdateTargetLink(RESEARCHTARGETLINKVM targetLinkVM);
        /// <summary>
        /// Both ids are nullable, so either the document id or the task id can be passed as null.
        /// </summary>
        SEARCHRESULTLINKVM BuildSearchResultLinkWithDoc(long? documentID, long? taskID);

        //************ RESEARCH TARGET METHODS **********************
        RESEARCHTARGETLINKVM GetNewResearchTargetLink(long lineID, RESEARCHOBJECTIVEVM objectiveData, long targetID, EResearchTargetType targetType);
        /// <summary>
        /// Takes only an objective id, the target id and its EResearchTargetType, and returns the
        /// resulting link view model.
        /// </summary>
        RESEARCHTARGETLINKVM AddNewResearchTargetLink(long objectiveID, long targetID, EResearchTargetType targetType);

        //*********** RESEARCH PROJECT and OBJECTIVE MANAGEMENT ***************
        void DeleteProject(PlanningListItemModel planningListItem);
        void DeleteCurrentProject();
        void UpdateSubjectTargetsForObjective(RESEARCHOBJECTIVEVM objective);
        /// <summary>
        /// GetObjectivesByProject and GetTasksByObjective take the parent as a BaseListItemModel,
        /// whereas GetTasksBySourceID takes a plain long.
        /// </summary>
        List<PlanningListItemModel> GetObjectivesByProject(BaseListItemModel parentProject);
        List<PlanningListItemModel>GetTasksByObjective(BaseListItemModel parentObjective);
        List<PlanningListItemModel> GetTasksBySourceID(long sourceID);
        /// <summary>
        /// Returns an ObservableCollection for binding, while the by-parent queries above return
        /// plain Lists.
        /// </summary>
        ObservableCollection<PlanningListItemModel> GetPlanningListItems();

        /// <summary>
        /// Each Setup*Content member returns object, so callers must cast the result to the type
        /// they expect. Each takes the field set together with the matching project, objective or
        /// task view model.
        /// </summary>
        object SetupProjectContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, PROJECTVM projectModelVM);
        object SetupObjectiveContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHOBJECTIVEVM objectiveModelVM);
        object SetupTaskContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHTASKVM taskModelVM);
        /// <summary>
        /// The value is typed object and comes with an EInfoValueType, the same pairing used by
        /// ObjectToText and PostToSourceModel. The ETemplateLevelType argument selects the template
        /// level.
        /// </summary>
        void PostToResearchModel(long infoTypeCode, object value, EInfoValueType valueType, ETemplateLevelType level);
        /// <summary>
        /// showHidden defaults to true, so hidden entries are included unless a caller passes
        /// false. ObjectivesListForProject uses the same default.
        /// </summary>
        List<IndexedNameListItem> ProjectNameList(bool showHidden = true);
        List<IndexedNameListItem> ObjectivesListForProject(long projectID, bool showHidden = true);

        //************* RESEARCH TASK MANAGEMENT ****************
        void ReloadCurrentDocumentTasks();
        void ReloadCurrentSourceTasks();
        void ReloadCurrentRepositoryTasks();
        void ReloadCurrentSubjectTasks();
        // Gets the list of subjects targeted during objective design
        ChangeTrackingCollection<RESEARCHTARGETLINKVM> GetSubjectTargetsForObjective(long researchObjectiveID);
        /// <summary>
        /// Get, Set and Reset all deal in the last project name. Reset also takes a name, so it is
        /// not a parameterless clear.
        /// </summary>
        string GetLastProjectName();
        void SetLastProjectName(string projName);
        void ResetLastProjectName(string projName);

        #endregion

        #region Command Palette

        //************* GENERAL PURPOSE LIBRARY MERGE COMPONENT ******************
        bool SetupMergeLibs(List<long> idset, ENavigation_Class navClass);
        /// <summary>
        /// The clone setup takes one source id, while SetupMergeLibs takes a list of ids. Both also
        /// take the ENavigation_Class that says which kind of record is involved.
        /// </summary>
        bool SetupCloneLibs(long idsrc, ENavigation_Class navClass);
        bool SetupConversionLibs();   // data is already open in the parent ...

        /// <summary>
        /// Takes only the new template code, so it acts on the current document and returns the
        /// converted DocumentDataModelVM.
        /// </summary>
        DocumentDataModelVM ConvertCurrentDocument(long newTemplateCode);

        /// <summary>
        /// The merge accessors take only an int libNum and no record id, so the record returned for
        /// a library number is whatever an earlier Setup call placed there.
        /// </summary>
        REPOSITORYVM GetMergeRepository(int libNum);
        SubjectDataModelVM GetMergeSubject(int libNum);
        SOURCEVM GetMergeSource(int libNum);
        List<FieldModel> GetMergeSourceFields(int libNum);
        List<FieldModel> GetMergeDocumentFields(int libNum);
        DocumentDataModelVM GetMergeDocument(int libNum);

        /// <summary>
        /// Takes two library numbers: libNum, the library being saved, and srcLibNum, a second
        /// library index. The navigation class says which record kind they hold.
        /// </summary>
        bool SaveMergeItem(int libNum, ENavigation_Class navClass, int srcLibNum);
        void DeleteMergeItem(int libNum, ENavigation_Class navClass);
        FieldSetModelVM GetMergeSourceLayout(int libNum);
        FieldSetModelVM GetCommonLayout(int libNum);
        /// <summary>
        /// Returns the multi-page details layout as a FieldPagesSetModelVM, whereas the common and
        /// source layouts are single FieldSetModelVM sets.
        /// </summary>
        FieldPagesSetModelVM GetDetailsLayout(int libNum);

        /// <summary>
        /// Each relink member takes the old id first and the new id second, and returns a bool. The
        /// ids are all long, so swapping them still compiles. RelinkSubject alone also needs the
        /// subject type.
        /// </summary>
        bool RelinkSubject(long oldSubjectID, long newSubjectID, ESubjectType subjType);
        bool RelinkSourceLinks(long oldSourceID, long newSourceID);
        bool RelinkReposLinks(long oldReposID, long newReposID);
        bool RelinkDocumentLinks(long oldDocumentID, long newDocumentID);

        #endregion

        #region Template Editor
        //********* EDITOR METHODS *********************

        bool CloneSubject(long subjectID);
        /// <summary>
        /// CloneDocument and CloneSubject take only the id to copy and return a bool rather than
        /// the new record.
        /// </summary>
        bool CloneDocument(long documentID);
        /// <summary>
        /// CreateNewDocument is overloaded. This form adds an int libNum, and a call with only a
        /// template code binds to the single-argument form in the document section.
        /// </summary>
        DocumentDataModelVM CreateNewDocument(long TemplateCode, int libNum);
        /// <summary>
        /// Parameterless counterpart to the Setup*Libs members.
        /// </summary>
        void ShutDownMergeLibs();

        //********* MODELS ********************************
        int GetPlanningListCount(long templateCode);
        /// <summary>
        /// These members take no template id, so they read from the template the implementation
        /// holds as current, which ResetCurrentTemplate sets by code.
        /// </summary>
        TEMPLATEVM GetCurrentTemplate();
        bool GetTemplateHasPrimaryField();
        FieldSetModelVM GetCurrentCommonLayout();
        FieldSetModelVM GetCurrentSourceLayout();
        FieldSetModelVM GetResearchSourceLayout();
        FieldSetModelVM GetCurrentResearchLayout(ETemplateLevelType level);
        FieldPagesSetModelVM GetCurrentDetailsLayout();
        /// <summary>
        /// Returns a non-nullable long, so there is no null result to signal that no template is
        /// loaded.
        /// </summary>
        long CurrentTemplateCode();
        ETemplateFormatType CurrentTemplateFormat();

        //********* TEMPLATE HANDLING SERVICES ********************
        /// <summary>
        /// This method takes a TemplateCode and uses that to re-initialize the the entire template.
        /// The group remains the same.
        /// </summary>
        void ResetCurrentTemplate(long tId, long tgrpId, bool fillLayouts);
        /// <summary>
        /// Takes an explicit template id, unlike most current-template members.
        /// </summary>
        void AddCurrentLayouts(long tId);
        void SaveCurrentTemplate();
        /// <summary>
        /// Despite its name, this takes an explicit template id rather than relying on current
        /// state.
        /// </summary>
        void DeleteCurrentTemplate(long tID);
        /// <summary>
        /// Copies layout from one template id to another. CopyCommon and CopyDetails choose which
        /// parts are copied.
        /// </summary>
        void CloneLayout(long FromID, long ToID, bool CopyCommon, bool CopyDetails);
        /// <summary>
        /// psnIdx is an out parameter, so the implementation must assign it before returning, and
        /// any value the caller had in it is ignored.
        /// </summary>
        void AddNewDetailsPage(int tabPsn, out int psnIdx);  // called by ViewModelDataControl
        void ClearCurrentTemplate();
        /// <summary>
        /// Three independent flags choose which of the common, details and source layouts are
        /// cleared; passing all false clears none.
        /// </summary>
        void ClearCurrentLayouts(bool clearCommon, bool clearDetails, bool clearSource);
        bool CurrentTemplateIsChanged();
        /// <summary>
        /// SetTemplateStatus takes an Accepted flag, while CancelCurrentTemplateChanges is a
        /// separate parameterless member.
        /// </summary>
        void SetTemplateStatus(bool Accepted);
        void CancelCurrentTemplateChanges();

        //********** FIELD HANDLING SERVICES *********************
        void AddInfoTypeToField(FieldModelVM Field, long infoTypeCode);
        /// <summary>
        /// infoTypeCode defaults to 0, so GetNewField(level, code) requests a field with
        /// information type code 0.
        /// </summary>
        FieldModelVM GetNewField(ETemplateLevelType Level, long templatecode, long infoTypeCode = 0);
        /// <summary>
        /// Every band and field member from here takes an int pageno as its first argument,
        /// selecting the page the band or field belongs to.
        /// </summary>
        void AddChildHeaderBand(int pageno, FenvalixTemplateHeaderBandVM parentBand);
        void DeleteHeaderBand(int pageno, FenvalixTemplateHeaderBandVM band);
        void AddNewField(int pageno, FieldModelVM newField, FieldModelVM ParentHeader);
        /// <summary>
        /// DeleteField is overloaded on the field's type: FieldModelVM here,
        /// FenvalixTemplateColumnVM in the next form. The static type of the argument picks the
        /// overload.
        /// </summary>
        void DeleteField(int pageno, FieldModelVM field);
        void DeleteField(int pageno, FenvalixTemplateColumnVM field);
        /// <summary>
        /// These three lookups map between fields, bands and columns on one page, each returning a
        /// single match.
        /// </summary>
        FieldModelVM GetFieldForBand(int pageno, FenvalixTemplateHeaderBandVM band);
        FenvalixTemplateHeaderBandVM GetBandForField(int pageno, FieldModelVM field);
        FenvalixTemplateColumnVM GetColumnForField(int pageno, FieldModelVM field);

        //***** REVISE META TABLES *************************
        void ExtendAllFields(int pageno);  // useful in combination with other operations
        void RetrackAllFields(int pageno);  // should be used sparingly

        //******** FIELD GRID UPDATING METHODS
        void UpdateHeaderText(int pageno, FieldModelVM fmBandHdr, string text);
        /// <summary>
        /// Width and height are doubles, while the field they apply to is identified by its header
        /// FieldModelVM.
        /// </summary>
        void UpdateColumnWidth(int pageno, FieldModelVM fmColHdr, double width);
        void UpdateRowHeight(int pageno, FieldModelVM fmHeader, double height);
        /// <summary>
        /// JoinHeaders takes a list of bands, while SplitHeader takes one band.
        /// SplitParentofColumnHeader starts from a column header instead.
        /// </summary>
        void JoinHeaders(int pageno, List<FenvalixTemplateHeaderBandVM> headers);
        void SplitHeader(int pageno, FenvalixTemplateHeaderBandVM header);
        void SplitParentofColumnHeader(int pageno, FenvalixTemplateColumnVM header);
        /// <summary>
        /// Looks the field up by a Guid band id rather than by object reference.
        /// </summary>
        FieldModelVM GetBandedColumnFieldModelByBandID(int pageno, Guid BandID);
        ChangeTrackingCollection<FieldModelVM> GetColumnCollection(int pageno);
        ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> GetBandsCollection(int pageno);
        /// <summary>
        /// forceRefresh is required, so every caller must state whether a fresh collection is
        /// wanted.
        /// </summary>
        ChangeTrackingCollection<FieldModelVM> GetBandedColumnsCollection(int pageno, bool forceRefresh);
        /// <summary>
        /// Try-style member. It returns a bool and hands back parentBands through out. An out
        /// argument must be assigned before a normal return, so the list variable is set on each
        /// return, but callers should check the bool first.
        /// </summary>
        bool GetHeaderParents(int pageno, object soughtHeader, out List<FenvalixTemplateHeaderBandVM> parentBands);
        void UpdateFixedSettings(int pageno, FieldModelVM fm);
        void UpdateVisbility(int pageno, FieldModelVM fm);
        void UpdateRepeats(int pageno, FieldModelVM fm);
        void MakeColumnAdjustments(int pageno);
        void DeletePage(int pageno);
        /// <summary>
        /// The header is typed object, so either a band or a column header object can be passed;
        /// which types are accepted is decided at run time.
        /// </summary>
        FieldModelVM FindFieldModel(int pageno, object header);
        #endregion

        #region Document Service

        //******** DOCUMENT HANDLING ************************
        long? CurrentDocumentID();
        /// <summary>
        /// The document members without ids work on the document the implementation holds as
        /// current. CurrentDocumentID returns long?, so null is possible.
        /// </summary>
        void ClearCurrentDocument();
        bool HasDocument();
        bool CurrentDocumentValidated();
        bool CurrentDocumentIsChanged();
        /// <summary>
        /// Returns a Guid with no argument, so it does not identify a particular record in the
        /// call.
        /// </summary>
        Guid GetGuid();
        /// <summary>
        /// Takes both the document view model and an AssertedTargetModelVM and answers with a bool.
        /// </summary>
        bool IsPrimeSource(DocumentDataModelVM document, AssertedTargetModelVM evt);
        DocumentDataModelVM GetCurrentDocument();
        DocumentDataModelVM CreateNewDocument(long templateCode);
        DocumentDataModelVM LoadCurrentDocument(long documentID);
        /// <summary>
        /// Save and DeleteCurrentDocument take no arguments and act on the current document.
        /// </summary>
        void SaveCurrentDocument();
        void DeleteCurrentDocument();
        /// <summary>
        /// listItem is optional and defaults to null, so a caller with only the id can delete
        /// without a list item.
        /// </summary>
        void DeleteDocument(long docID, DocListItemModel listItem = null);
        void UpdateDocSubjectsContent(DocumentDataModelVM docModelVM);

        /// <summary>
        /// Parameterless, with no document id.
        /// </summary>
        void SaveDocSettings();
        #endregion

        #region Activity Tracking
        /// <summary>
        /// Four AddActivity overloads exist. This one takes an object record and an optional
        /// mergingID that defaults to 0. The (string, EDataRecordTypes) and (string,
        /// EFileInterfaceType) forms share a string second argument, so the enum type of the third
        /// argument decides which one is called.
        /// </summary>
        void AddActivity(EActivityAction action, object record, long mergingID = 0);
        void AddActivity(EActivityAction action);
        void AddActivity(EActivityAction action, string desc, EDataRecordTypes recType);
        void AddActivity(EActivityAction action, string filename, EFileInterfaceType filetype);
        ObservableCollection<ActivityItemModel> GetActivityTrackerList();
        void ClearActivityTrackerList();
        /// <summary>
        /// Takes an ObservableCollection&lt;object&gt;, so the items are untyped and the
        /// implementation must handle whatever item objects are passed.
        /// </summary>
        void DeleteActivityTrackerItem(ObservableCollection<object> aims);
        #endregion

        #region Widget Accessing Services

        //******** WIDGET SERVICES 
        List<TreeMapInfoModel> GetSubjectMapCounts();
        List<TreeMapInfoModel> GetSourceMapCounts();
        List<TreeMapInfoModel> GetReposSourceMapCounts();
        List<TreeMapInfoModel> GetProjectMapCounts();
        /// <summary>
        /// Unlike the other map-count members, this takes an int level.
        /// </summary>
        List<TreeMapInfoModel> GetInfoRecMapCounts(int level);
        /// <summary>
        /// Looks media up by path string and returns the MEDIA model, which the alias binds to
        /// Fenvalix.Models.
        /// </summary>
        MEDIA GetMediaByPath(string pathname);
        #endregion

        #region Subject
        //******** SUBJECT HANDLING *************************
        SUBJECTVM GetSubject(long? subjectID, int subjectType = 0);
        /// <summary>
        /// Saves an explicit SUBJECTVM rather than the current subject, unlike SaveCurrentSubject.
        /// </summary>
        void SaveSubject(SUBJECTVM subjectVM);
        /// <summary>
        /// Try-style member: returns a bool and delivers the result through the out docSex string.
        /// The detail is typed object.
        /// </summary>
        bool FindDocSubjSex(object subjectDetail, out string docSex);
        void UpdateSubjectSex(object contentRecord, string newValue = "");
        void ClearCurrentSubject();
        bool CurrentSubjectIsChanged();
        SubjectDataModelVM GetCurrentSubject();
        /// <summary>
        /// Takes documentID before subjectID, the reverse of GetSubjDocLinkList. Both are long, so
        /// swapping them compiles without error.
        /// </summary>
        void DeleteSubjDocLink(long documentID, long subjectID);
        /// <summary>
        /// Takes the SUBJECT model, bound to Fenvalix.Models by the alias, rather than a subject
        /// id.
        /// </summary>
        SubjectDocDataModelVM DirectLinkSubjDocument(long documentID, SUBJECT subject);
        /// <summary>
        /// Takes ESubjectType, while GetSubject, NewSubjDocument and GetSubjectModel take the
        /// subject type as an int.
        /// </summary>
        SubjectDataModelVM CreateNewSubject(ESubjectType subjType, bool immediateSave = false);
        SubjectDataModelVM LoadCurrentSubject(long subjectID, ESubjectType subjType);
        /// <summary>
        /// The EChildListTabType argument selects which set of links is reloaded for the current
        /// subject.
        /// </summary>
        void ReloadCurrentSubjectLinks(EChildListTabType listType);
        bool AllowSelectionChange(object subjectDetail, EFormViewTypes currentViewType);
        /// <summary>
        /// This will save the currently open subject and all of the associated
        /// subject-document link records. It may contain references to one or more
        /// document definitions which, if they exist, will also be saved here.
        /// </summary>
        void SaveCurrentSubject(EAssertedTargetClass? targetClass = null);
        /// <summary>
        /// This is used by extended document services like Name Handling to check
        /// if the current subject is a new subject, in which case it will be deleted
        /// in the case the subject update panel is being canceled.
        /// </summary>
        bool CancelSubjectSave();
        /// <summary>
        /// Parameterless deletion of the current subject. DeleteSubject takes an explicit id and an
        /// optional fname.
        /// </summary>
        void DeleteCurrentSubject();
        /// <summary>
        /// Custom column settings are read and written by a long idCode; the save takes the column
        /// string first and the code second.
        /// </summary>
        string GetTemplateGroupDefaultColumns(long idCode);
        void SaveCustomColumnSettings(string customColumns, long idCode);
        void RemoveAssertedSubjectIDs(EAssertedTargetClass tClass, long SubjID);
        /// <summary>
        /// Two UpdateOtherSurnames overloads exist. UpdateOtherSurnames() binds to this one with
        /// subjID null, since the other requires a subject. A bare UpdateOtherSurnames(null) fails
        /// to compile as ambiguous, because null converts equally to long? and SUBJECTVM.
        /// </summary>
        void UpdateOtherSurnames(long? subjID = null);
        void UpdateOtherSurnames(SUBJECTVM subj, SUBJECTDOCUMENTLINKVM subjDocLink = null);
        void UpdateFamilyNames();
        /// <summary>
        /// These maintenance members take the config and dialog services as arguments even though
        /// this interface exposes ConfigService() and DialogService(), so a caller chooses which
        /// instances are used.
        /// </summary>
        void ReformatEventDates(bool subjectVitals, IConfigService configSvc, IFenvalixDialogService dialogSvc);
        void ReformatSurnameCaps(bool subjectVitals, IConfigService configSvc, IFenvalixDialogService dialogSvc);
        void InvalidRecordCleanup(IConfigService configSvc, IFenvalixDialogService dialogSvc);
        #endregion

        #region Subject Family Services

        /// <summary>
        /// Returns model objects, not view models, for one subject id.
        /// </summary>
        List<AssertedTargetModel> GetSubjectFamilies(long subjID);

        #endregion

        #region ListView Handling Services

        /// <summary>
        /// The Refresh* members return void, whereas their Build* counterparts return the
        /// collection, so a refreshed list reaches observers some way other than a return value.
        /// </summary>
        void RefreshPlanningList(EListControlTypes currentListType, long templateGroup);
        /// <summary>
        /// templateCode defaults to 0 in both the Refresh and Build forms.
        /// </summary>
        void RefreshDocumentsList(EListControlTypes currentListType, long templateGroup, long templateCode = 0);
        ObservableCollection<DocListItemModel> BuildDocumentsList(EListControlTypes currentListType, long templateGroup, long templateCode = 0);
        ObservableCollection<DocListItemModel> BuildConsolidatedDocsList(EListControlTypes currentListType, EChildListTabType subjTabType);
        /// <summary>
        /// Takes subjectType before the list type, the reverse of RefreshDocumentsList, and accepts
        /// a null subjectType.
        /// </summary>
        void RefreshSubjectsList(int? subjectType, EListControlTypes currentListType);
        /// <summary>
        /// primaryFileID is nullable, and addSupplementalData defaults to false, so extra data is
        /// only requested when asked for.
        /// </summary>
        IEnumerable<SubjListItemModel> GetSubjectListByDocument(BaseListItemModel document, long? primaryFileID, bool addSupplementalData = false);
        void RefreshRepositoryGridList(EListControlTypes currentListType);
        void RefreshSourceList(long? sourceTemplateCode, EListControlTypes currentListType, long? primaryFileID);
        void RefreshReportsList(EListControlTypes currentListType, long? rptTemplateGroupCode);
        /// <summary>
        /// Mirrors RefreshSubjectsList but returns the built collection, and takes a nullable
        /// primary link file id.
        /// </summary>
        ObservableCollection<SubjListItemModel> BuildSubjectsList(int? subjectType, EListControlTypes currentListType, long? primaryLinkfileID);
        ObservableCollection<PlanningListItemModel> BuildObjectivesList(EListControlTypes currentListType);
        /// <summary>
        /// GetDocumentsBySource takes a list item, while GetDocumentsBySourceID takes a raw long
        /// id.
        /// </summary>
        List<DocListItemModel> GetDocumentsBySource(BaseListItemModel source, bool addSupplementalData = false);
        List<DocListItemModel> GetDocumentsBySourceID(long sourceID);
        /// <summary>
        /// Returns a ChangeTrackingCollection rather than a List, so callers get the
        /// change-tracking collection type for one source id.
        /// </summary>
        ChangeTrackingCollection<SourceInfoRecListModelVM> GetInfoRecListForSourceID(long sourceID);
        List<DocListItemModel> GetDocumentIDsByTemplateCode(long templateCode);
        List<DocListItemModel> GetDocumentLinksBySubject(BaseListItemModel subject, bool addSupplementalData = false);
        /// <summary>
        /// Search-result lookups take a PlanningListItemModel rather than an id.
        /// </summary>
        List<SourceListItemModel> GetSourcesBySearchResult(PlanningListItemModel srchResult);
        List<DocListItemModel> GetDocumentsBySearchResult(PlanningListItemModel srchResult);
        DocListItemModel GetDocListItem(long documentID);
        List<SourceListItemModel> GetSourcesByRepository(BaseListItemModel repository);
        List<MediaOwnerListModel> GetMediaOwnerItemList(long mediaID);
        /// <summary>
        /// Media links are fetched per owner by id plus EMediaOwnerType. GetOwnerLinksForMedia goes
        /// the other way, from a media id to its owners.
        /// </summary>
        List<MediaLinkModel> GetMediaLinksForOwner(long ID, EMediaOwnerType ownerType);
        List<MediaOwnerListModel> GetOwnerLinksForMedia(long mediaID, long attachID, EMediaOwnerType ownerType);

        #endregion

        #region Subject Name Handling Services
        //******* SUBJECT NAME HANDLING SERVICES *************
        ObservableCollection<IndexedNameListItem> GetNameList(int subjType, int nameTable, long addtlInfoTypeCode = 0);
        /// <summary>
        /// Takes exactly four name components plus the subject type and returns a single string.
        /// </summary>
        string BuildFullName(string name1, string name2, string name3, string name4, ESubjectType subjType);

        CustomDocSettings GetCustomDocSettings();
        /// <summary>
        /// Both checks take a column mapping name string and return a bool.
        /// </summary>
        bool IsNameColumn(string mappingName);
        bool IsSexColumn(string mappingName);
        void CommonFieldsToDetails(object newRec);
        /// <summary>
        /// prevRec and newRec are typed object, so the record types accepted are decided at run
        /// time. IsLink and CopyModeOn are required flags.
        /// </summary>
        void PrepareDetailData(bool IsLink, bool CopyModeOn, object prevRec, object newRec);

        /// <summary>
        /// Determines the correct starting name as defined in the editor per the
        /// subject type.
        /// </summary>
        void FillDefaultName(object subject, bool isLocked);
        /// <summary>
        ///  Determine FullName from the name container values (each component
        /// of the name)
        /// </summary>
        void UpdateActualName(object subject);
        #endregion

        #region Navigation Tree
        /// <summary>
        /// includeNoShows is required, so callers must state whether entries that are not shown are
        /// included.
        /// </summary>
        NavTreeModel GetNavTreeModel(bool includeNoShows);
        NavTreeModel FillLayoutTreeModel();
        List<NavTreeModel> GetAllTemplates();
        #endregion

        #region Source Templates

        void SaveSourceTemplates(SourceTemplatesModelVM sourceTemplatesModel);
        SourceCategoryFormsVM GetSourceCategoryForms();
        SourceCategoriesVM GetSourceCategories();
        ObservableCollection<IndexedNameListItem> SourceFieldInfoTypeList();
        SourceTypesModelVM GetSourceTypes();
        SourceTemplatesModelVM GetSourceTemplates();
        /// <summary>
        /// Takes both the source type code and its name.
        /// </summary>
        SourceTemplateFormatModelVM GetSourceTemplateFormat(long sourceTypeCode, string sourceTypeName);
        /// <summary>
        /// Returns the PLACEFORMATLOOKUP model for a code; GetPlaceFormatList returns the whole
        /// list.
        /// </summary>
        PLACEFORMATLOOKUP GetPlaceFormat(long placeFormatCode);

        #endregion

        #region Source Model Handling

        void DeleteSource(long sourceID, EEditorContext editorContext);
        /// <summary>
        /// srcTemplateCode defaults to null and editorContext to EEditorContext.Source, so
        /// GetSource(id) uses that context.
        /// </summary>
        SOURCEVM GetSource(long sourceID, long? srcTemplateCode = null, EEditorContext editorContext = EEditorContext.Source);
        void SaveSourceModel(SOURCEVM sourceVM, EEditorContext editorContext);
        /// <summary>
        /// The new template code is nullable, and the changed source comes back as a SOURCEVM.
        /// </summary>
        SOURCEVM ChangeSourceType(long? newCiteTemplateCode, SOURCEVM sourceVM, EEditorContext editorContext);
        /// <summary>
        /// Takes the previous and new source view models in that order, plus the editor context.
        /// </summary>
        void TransferSourceContent(SOURCEVM prevSource, SOURCEVM newSource, EEditorContext editorContext);
        void ClearCurrentSource();
        bool CurrentSourceIsChanged();
        SOURCEVM GetCurrentSource();
        /// <summary>
        /// Replaces the current source with the given view model instead of loading it by id.
        /// </summary>
        void SetCurrentSource(SOURCEVM newSourceVM);
        /// <summary>
        /// Same object-plus-EInfoValueType pairing as PostToResearchModel, without a template
        /// level.
        /// </summary>
        void PostToSourceModel(long infoTypeCode, object value, EInfoValueType valueType);
        bool CurrentSourceValidated();
        SOURCEVM CreateNewCurrentSource(long? sourceTemplateCode);
        SOURCEVM LoadCurrentSource(long sourceID);
        void SaveCurrentSource();
        bool CancelSourceSave();
        /// <summary>
        /// Returns long?, so callers must handle a null result.
        /// </summary>
        long? SavePlacePart(string placename, long infoTypeCode);

        #endregion

        #region Source Manage Templates
        //********* INFORMATION CLASS SERVICES ********************
        //********* PLACE FORMAT SERVICES *************************
        //**** Place Format methods below ***************
        void SavePlaceFormats(PlaceFormatsModelVM PlaceFormatsModel);
        /// <summary>
        /// Returns an ObservableCollection for binding, unlike GetPlaceFormatList, which returns
        /// PLACEFORMATLOOKUP models.
        /// </summary>
        ObservableCollection<IndexedNameListItem> PlaceInfoTypeList();
        PlaceFormatsModelVM GetPlaceFormats();
        void FillPlaceFormatLevel(PLACEFORMATINFOTYPELINK pf);
        /// <summary>
        /// Like GetSourceTemplateFormat, this takes both a code and a name.
        /// </summary>
        PlaceTypeLinksModelVM GetPlaceTypeLinks(long placeFormatCode, string placeFormatName);
        void UpdatePlaceSummary(DocumentDataModelVM docModelVM);
        /// <summary>
        /// startLevel and endLevel are ints that bound which levels go into the partial summary.
        /// </summary>
        string GetPartialPlaceSummary(DocumentDataModelVM docModelVM, int startLevel, int endLevel);

        #endregion

        #region Manage Datastore
        //********* INFORMATION CLASS SERVICES ********************
        void SaveInformationClass(INFOCLASSLOOKUPVM model);
        /// <summary>
        /// Saves an INFORMATIONTYPEVM view model, while the Get* members in this region return
        /// plain models.
        /// </summary>
        void SaveInformationType(INFORMATIONTYPEVM infotype);

        //**** General Datastore methods below *********
        INFOCLASSLOOKUP GetInformationClass(long iclassId);
        EVENTTYPELOOKUP GetEventType(long eventTypeCode);
        /// <summary>
        /// GetEventType and GetListValue each take a single long key.
        /// </summary>
        LISTVALUELOOKUP GetListValue(long listValID);

        //******** EVENT ROLES ********************
        void SaveRoles(RolesModelVM RolesModel);
        /// <summary>
        /// infotypecode defaults to 0, so GetRolesModel() passes 0.
        /// </summary>
        RolesModelVM GetRolesModel(long infotypecode = 0);
        void SaveRoleModel(ROLELOOKUPVM model);
        /// <summary>
        /// SaveRoles takes the whole RolesModelVM, while SaveRoleModel saves a single ROLELOOKUPVM.
        /// </summary>
        ROLELOOKUP GetRole(long roleCode);

        /// <summary>
        /// The isParent flag chooses between the parent and non-parent forms of the list.
        /// </summary>
        ObservableCollection<IndexedNameListItem> FamilyRelationshipList(bool isParent);
        ObservableCollection<PLACEFORMATLOOKUP> GetPlaceFormatList();
        /// <summary>
        /// Parameterless check that returns a bool.
        /// </summary>
        bool CheckPlaceFormat();
        #endregion

        #region Template Groups
        /// <summary>
        /// Save takes the view model, while delete takes only a long id.
        /// </summary>
        void SaveTemplateGroup(TEMPLATEGROUPVM model);
        void DeleteTemplateGroup(long tGrpId);

        #region Navigation Tree

        //******** INFORMATION TYPES ********************
        Fenvalix.Models.TEMPLATEGROUP GetTemplateGroup(long tgrpId, long ptgrpId);
        /// <summary>
        /// TEMPLATEGROUP has no alias, so both types are qualified: GetTemplateGroup returns the
        /// Fenvalix.Models class and GetTemplateGroupByCode returns the Fenvalix.DataAccess class
        /// of the same name.
        /// </summary>
        Fenvalix.DataAccess.TEMPLATEGROUP GetTemplateGroupByCode(long idCode);
        /// <summary>
        /// IncludeGroups defaults to true here, whereas GetTemplateNavTreeItems takes the same flag
        /// with no default.
        /// </summary>
        IEnumerable<NavTreeModel> GetInfoClassNavTreeItems(bool IncludeGroups = true);
        void UpdateCustomColumnSet(NavTreeModel treeItem);
        /// <summary>
        /// UpdateCustomColumnSet and UpdateCustomColumns both take a NavTreeModel, and
        /// GetCustomColumns reads by a long id.
        /// </summary>
        void UpdateCustomColumns(NavTreeModel treeItem);
        string GetCustomColumns(long id);
        /// <summary>
        /// Takes the reordered view models as an IEnumerable, the same shape as
        /// UpdateICNavTreeOrder.
        /// </summary>
        void UpdateTPNavTreeOrder(IEnumerable<NavTreeViewModel> models);
        #endregion
        #endregion

        #region Source Category
        //********* SOURCE CATEGORY SERVICES ********************
        void DeleteInformationClass(long iclassId);
        SOURCETYPELOOKUP GetSourceType(long sourceTypeCode);
        SOURCECATEGORYLOOKUP GetSourceCategory(long categoryCode);
        /// <summary>
        /// The source template is fetched by source type code, the same key GetSourceType takes.
        /// </summary>
        SOURCETEMPLATE GetSourceTemplate(long sourceTypeCode);
        void SaveSourceTemplateFormat(SourceTemplateFormatModelVM SourceTypeLinksModel);
        /// <summary>
        /// ContentRecs is the collection the value is added to. dynData is typed object, so its
        /// expected shape is decided at run time.
        /// </summary>
        void AddValueToSourceContentData(long fieldID, string fieldValue, long infoTypeCode, ChangeTrackingCollection<SOURCEFIELDCONTENTVM> ContentRecs, object dynData);
        void SavePlaceTypeLinks(PlaceTypeLinksModelVM PlaceTypeLinksModel);
        void SavePlaceTypeLink(PLACEFORMATINFOTYPELINKVM model);
        /// <summary>
        /// IsNew defaults to false, and itName is passed alongside the two codes.
        /// </summary>
        PLACEFORMATINFOTYPELINK GetPlaceTypeLink(long placeFormatCode, long placeInfoTypeCode, string itName, bool IsNew = false);
        /// <summary>
        /// Same IEnumerable&lt;NavTreeViewModel&gt; shape as UpdateTPNavTreeOrder.
        /// </summary>
        void UpdateICNavTreeOrder(IEnumerable<NavTreeViewModel> models);
        #endregion

        #region Manage a Template's Content
        void DeleteInformationType(long itypeCode);
        /// <summary>
        /// The three trailing flags each default to false, so GetInformationType(code, classCode)
        /// passes false for all three.
        /// </summary>
        INFORMATIONTYPE GetInformationType(long itypeCode, long iclassCode, bool isPlacePart = false, bool isSourceDetail = false, bool isSourceField = false);
        void SaveEventTypes(EventTypesModelVM EventTypesModel);

        /// <summary>
        /// IncludeGroups has no default here, unlike GetInfoClassNavTreeItems.
        /// </summary>
        IEnumerable<NavTreeModel> GetTemplateNavTreeItems(bool IncludeGroups);

        #endregion

        #region Source Manage Templates

        SOURCECATEGORYFORMLOOKUP GetSourceCategoryForm(long categoryFormCode);
        /// <summary>
        /// Mirrors GetPlaceTypeLink: two codes, a label string and IsNew defaulting to false.
        /// </summary>
        SOURCEFIELDDESCRIPTOR GetSourceFieldDescriptor(long sourceTypeCode, long infoTypeCode, string infoTypeLabel, bool IsNew = false);
        void SaveSourceCategoryForms(SourceCategoryFormsVM sourceCategoryFormsModel);
        void SaveSourceCategories(SourceCategoriesVM sourceCategoriesModel);
        /// <summary>
        /// Each save in this region takes a whole view-model container rather than single records.
        /// </summary>
        void SaveSourceTypes(SourceTypesModelVM sourceTypesModel);
        #endregion

        #region Subject Doc Handling

        //******** SUBJECT DOCUMENT CONNECTIONS **************
        long GetPersFileIDCount(string pfID);
        /// <summary>
        /// Takes the subject type as an int rather than ESubjectType.
        /// </summary>
        DocumentSubjectModelVM NewSubjDocument(long detailLineID, int SubjectType);
        /// <summary>
        /// Takes only a subject id, while LinkExistingSubjDocument takes a nullable document id, a
        /// detail line id and a subject id.
        /// </summary>
        void UnlinkSubjDocument(long subjectID);
        DocumentSubjectModelVM LinkExistingSubjDocument(long? documentID, long detailLineID, long subjectID);
        /// <summary>
        /// Takes the subject type as an int and returns OrphanSubjectModel items.
        /// </summary>
        List<OrphanSubjectModel> GetOrphanSubjects(int subjectType);
        /// <summary>
        /// fname is optional and has an empty-string default.
        /// </summary>
        void DeleteSubject(long subjectID, string fname = "");
        /// <summary>
        /// subjectId is nullable and the subject type is an int, matching GetSubject's typing.
        /// </summary>
        SubjectDataModelVM GetSubjectModel(long? subjectId, int SubjectType);

        #endregion

        #region Researcher Handling
        /// <summary>
        /// GetCurrentResearcher returns the RESEARCHER model, and SetCurrentResearcherID changes
        /// the current one by id.
        /// </summary>
        RESEARCHER GetCurrentResearcher();
        void SetCurrentResearcherID(long currentID);
        /// <summary>
        /// Lookup by user name returns a RESEARCHERVM view model, while the list and by-id lookups
        /// return RESEARCHER models.
        /// </summary>
        RESEARCHERVM GetResearcherByName(string userName);
        List<RESEARCHER> GetResearchersList();
        /// <summary>
        /// The id is nullable, so a caller can pass null.
        /// </summary>
        RESEARCHER GetResearcherByID(long? researchID);
        #endregion

        #region Task Panel Support

        //************* TASK PANEL DATA MODEL
        List<TaskPanelRecord> GetTaskPanelData(long recordID, EEditorContext editorContext, EResearchTargetType targetType);
        /// <summary>
        /// Returns long?, so callers must handle a null result.
        /// </summary>
        long? GetCurrentExtFileID();
        #endregion

        #region External Link Support
        /// <summary>
        /// Resolves an external file id to its path string.
        /// </summary>
        string GetExtFilePath(long extFileID);
        List<EXTERNALSYNCFILE> GetAllExternalFiles();
        ExternalLinkModel NewExternalLinkModel();
        /// <summary>
        /// extFileID defaults to -1, so GetExternalLinksModel() passes -1 as the file id.
        /// </summary>
        ExternalLinkModel GetExternalLinksModel(long extFileID = -1);
        EXTERNALSYNCVM AddExternalLinkToList(ExternalLinkModelVM extLinkModel, ESyncType syncType);
        /// <summary>
        /// Only syncUniqID and syncID1 are required. syncID2 to syncID4 and uidList default to
        /// empty strings, so callers can pass as few id parts as they have.
        /// </summary>
        void UpdateExternalLinkInList(ExternalLinkModelVM extLinkModel, long fenvalixID, ESyncType syncType, string syncUniqID, string syncID1, string syncID2 = "", string syncID3 = "", string syncID4 = "", string uidList = "");
        void DeleteExternalLinkModel(ExternalLinkModelVM extLinkModelVM);
        void DeleteExternalFile(long extFileId);
        /// <summary>
        /// syncFileID is nullable and defaults to null, while NewExternalLink uses -1 as its
        /// default file id.
        /// </summary>
        void SaveExternalLinks(ChangeTrackingCollection<EXTERNALSYNCVM> syncList, long? syncFileID = null);
        void SaveExternalLinkModel(ExternalLinkModelVM extLinkModelVM);
        EXTERNALSYNCFILE NewExternalFile();
        void SaveExternalFile(EXTERNALSYNCFILEVM extFileVM);
        /// <summary>
        /// syncFileID defaults to -1 here.
        /// </summary>
        EXTERNALSYNC NewExternalLink(long syncFileID = -1);
        void SaveSyncLink(EXTERNALSYNCVM syncLinkVM);
        void DeleteExternalLink(long synclinkId);
        /// <summary>
        /// Returns a single EXTERNALSYNC for a record and one sync file, whereas
        /// GetExternalLinksByFenvalixID returns a list for the record with no file argument.
        /// </summary>
        EXTERNALSYNC GetExternalLinksByIDToFile(ESyncType syncType, long fenvalixID, long syncFileID);
        List<EXTERNALSYNC> GetExternalLinksByFenvalixID(ESyncType syncType, long fenvalixID);
        /// <summary>
        /// documentID and parentID are nullable, and isTarget is a required flag.
        /// </summary>
        AssertedTargetModel GetNewAssertedTargetModel(long? documentID, bool isTarget, long? parentID, EAssertionSubjType aType);
        /// <summary>
        /// idType defaults to 0, so UpdateDocumentBulkEditUserID(id, altID) passes 0.
        /// </summary>
        void UpdateDocumentBulkEditUserID(long documentID, string altID, int idType = 0);
        /// <summary>
        /// The source id is nullable, so null can be passed for the document's source.
        /// </summary>
        void UpdateDocumentBulkEditSrc(long documentID, long? sourceID);
        /// <summary>
        /// The EBulkRecordType argument identifies the bulk record type for the subject update.
        /// </summary>
        void UpdateSubjectAltID(long subjectID, string altID, EBulkRecordType recordType);

        //********** SOURCE REPOSITORY UPDATE
        void UpdateSourceReposID(long sourceID, long repositoryID);

        #endregion

        #region Media Link Support
        /// <summary>
        /// The caller supplies the mediaLinks collection. recordID and mediaId are nullable, and
        /// copyMsg defaults to null, so no AddNewMediaFileMessage is passed unless one is given.
        /// The bool result reports the outcome.
        /// </summary>
        bool AddNewMediaLink(ChangeTrackingCollection<MediaLinkModelVM> mediaLinks, long? recordID, EMediaOwnerType hosttype, string filePath, long? mediaId, AddNewMediaFileMessage copyMsg = null);

        #endregion

        #region Editor List Handling

        /// <summary>
        /// EDITOR MODE : This method retrieves the content of the currently selection subject for the detail editor (from the
        /// detail tabs).
        /// </summary>
        ObservableCollection<DetailSummaryModel> GetSubjectDetails(long subjectID, out string headerText);
        /// <summary>
        /// RESEARCHER MODE : Used as a summary view of subject info on the subject linkdetails tab.
        /// </summary>
        ObservableCollection<DetailSummaryModel> GetSubjectLinkDetails(long subjectID);
        /// <summary>
        /// The *Details members return a header string through out, and the *LinkDetails members
        /// return only the collection. Because headerText is out, the implementation assigns it and
        /// any incoming value is discarded.
        /// </summary>
        ObservableCollection<DetailSummaryModel> GetDocumentDetails(long documentID, out string headerText);
        ObservableCollection<DetailSummaryModel> GetDocumentLinkDetails(long documentID);
        ObservableCollection<DetailSummaryModel> GetSourceDetails(long sourceID, out string headerText);
        ObservableCollection<DetailSummaryModel> GetSourceLinkDetails(long sourceID);
        ObservableCollection<DetailSummaryModel> GetRepositoryDetails(long reposID, out string headerText);
        ObservableCollection<DetailSummaryModel> GetRepositoryLinkDetails(long reposID);
        ObservableCollection<DetailSummaryModel> GetProjectDetails(long projectID, out string headerText);
        ObservableCollection<DetailSummaryModel> GetProjectLinkDetails(long projectID);
        ObservableCollection<DetailSummaryModel> GetObjectiveDetails(long objectiveID, out string headerText);
        ObservableCollection<DetailSummaryModel> GetObjectiveLinkDetails(long objectiveID);
        ObservableCollection<DetailSummaryModel> GetTaskDetails(long taskID, out string headerText);
        ObservableCollection<DetailSummaryModel> GetTaskLinkDetails(long taskID);
        #endregion

        #region Content List Handling
        /// <summary>
        /// LUTable selects the lookup table, and the isDetail and isSource flags further qualify
        /// which values are returned for the information type code.
        /// </summary>
        ObservableCollection<IndexedNameListItem> GetAutoCompletionSource(long infoTypeCode, EValueLookupTable LUTable, bool isDetail, bool isSource);
        /// <summary>
        /// Omitting the flag passes EInfoTypeFlag.itNone.
        /// </summary>
        ObservableCollection<IndexedNameListItem> InfoTypeList(EInfoTypeFlag itFlag = EInfoTypeFlag.itNone);
        /// <summary>
        /// Parameterless list members return ObservableCollection items for binding, while
        /// GetTableNameList returns plain TABLENAMELOOKUP models.
        /// </summary>
        ObservableCollection<IndexedNameListItem> C3FieldList();
        ObservableCollection<IndexedNameListItem> C3TablenameList();
        List<TABLENAMELOOKUP> GetTableNameList();
        ObservableCollection<IndexedNameListItem> RoleList(long infotypecode);
        /// <summary>
        /// RoleList is filtered by an information type code, while StandardRoleList takes no
        /// filter.
        /// </summary>
        ObservableCollection<IndexedNameListItem> StandardRoleList();
        ObservableCollection<IndexedNameListItem> ListValueList(long infotypecode);
        ObservableCollection<IndexedNameListItem> PlacePartsList(long infotypecode);
        /// <summary>
        /// PlacePartsList returns IndexedNameListItem entries, whereas PlacePartLookupList returns
        /// the same kind of data as bare strings.
        /// </summary>
        List<string> PlacePartLookupList(long infotypecode);
        ObservableCollection<IndexedNameListItem> DetailContentList(long infotypecode);
        ObservableCollection<IndexedNameListItem> CommonContentList(long infotypecode);
        /// <summary>
        /// The only member in this region that returns a view model rather than a list.
        /// </summary>
        EventTypesModelVM GetEventTypes();
        ObservableCollection<IndexedNameListItem> SourceContentList(long infotypecode);
        /// <summary>
        /// Returns IEnumerable rather than ObservableCollection, so it carries no change
        /// notifications.
        /// </summary>
        IEnumerable<IndexedNameListItem> GetSourceTemplatesList();
        #endregion

        #region Repository List and Model Handling
        //******** RESEARCHING REPOSITORIES ************************
        void ClearCurrentRepository();
        /// <summary>
        /// These members without ids act on the repository the implementation holds as current.
        /// </summary>
        bool CurrentRepositoryIsChanged();
        REPOSITORYVM GetCurrentRepository();
        bool CurrentRepositoryValidated();
        REPOSITORYVM CreateNewRepository();
        REPOSITORYVM LoadCurrentRepository(long reposID);
        void SaveCurrentRepository();
        bool CancelRepositorySave();
        void DeleteCurrentRepository();
        /// <summary>
        /// reposID is nullable, so null can be passed.
        /// </summary>
        REPOSITORYVM GetRepositoryVM(long? reposID);
        void SaveRepository(REPOSITORYVM reposVM);
        void DeleteRepository(long reposID);
        /// <summary>
        /// Returns IndexedNameListItem entries for binding, the same shape as GetSourceTitlesList.
        /// </summary>
        ObservableCollection<IndexedNameListItem> GetRepositoriesList();

        //************ SOURCE TITLES LIST
        ObservableCollection<IndexedNameListItem> GetSourceTitlesList();
        #endregion

        #region general ListEditor Support
        /// <summary>
        /// GetTemplateList is overloaded by parameter list only: this form returns
        /// ObservableCollection&lt;IndexedNameListItem&gt;, while GetTemplateList(long) returns
        /// List&lt;InfoTypeUsageModel&gt;. C# allows this because overloads differ in parameters,
        /// not return type.
        /// </summary>
        ObservableCollection<IndexedNameListItem> GetTemplateList();
        /// <summary>
        /// Parameterless and returns bare strings.
        /// </summary>
        List<string> GetQuickURLList();

        //********** HANDLING NAVIGATION and VALUELIST TREE
        List<ListEditorTreeModel> GetListTree(long? templateCodeFilter);

        //********** HANDLING MULTIPLE CONTENT ITEMS
        ChangeTrackingCollection<ListItemContentModelVM> GetNameContentList(int pos, ESubjectType subjType, long infotypecode);
        /// <summary>
        /// The userDefined argument is an int, not a bool.
        /// </summary>
        ChangeTrackingCollection<ListItemContentModelVM> GetEventTypeList(int userDefined);
        ChangeTrackingCollection<ListItemContentModelVM> GetRolesList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetPlacesList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetSourcesList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetListValueList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetDocumentContentList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetCommonContentList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetDetailsContentList(long infoTypeCode);
        ChangeTrackingCollection<ListItemContentModelVM> GetSexContentList();
        /// <summary>
        /// EListEditorSearchMode controls how searchText is matched; the duplicates and orphans
        /// searches take no arguments.
        /// </summary>
        ChangeTrackingCollection<ListItemContentModelVM> SearchForContentList(string searchText, EListEditorSearchMode searchMode);
        ChangeTrackingCollection<ListItemContentModelVM> SearchForDuplicatesList();
        ChangeTrackingCollection<ListItemContentModelVM> SearchForOrphansList();

        //MERGING LISTEDITOR ITERMS
        long GetUsageCount(ListItemContentModelVM contentModel, long infoTypeCode);
        /// <summary>
        /// Both usage queries take the content item together with an information type code.
        /// </summary>
        List<ContentUsageModel> GetContentUsageList(ListItemContentModelVM contentModel, long infoTypeCode);
        List<InfoTypeUsageModel> GetTemplateList(long infoTypeCode);
        /// <summary>
        /// skipItem is passed alongside the target items and is the item the count should leave
        /// out.
        /// </summary>
        long GetCountAffectedRecords(ObservableCollection<ListItemContentModelVM> targetItems, ListItemContentModelVM skipItem, long infoTypeCode);
        /// <summary>
        /// keyItem is passed separately from mergeItems and is the item the others are merged into.
        /// </summary>
        void MergeTextItems(ObservableCollection<ListItemContentModelVM> mergeItems, ListItemContentModelVM keyItem);
        void DeleteTextItems(ObservableCollection<ListItemContentModelVM> deleteItems);
        /// <summary>
        /// Takes a ReadOnlyObservableCollection, so the implementation cannot add or remove items
        /// through it, though it can still change properties of the items themselves.
        /// </summary>
        bool EditTextItems(ReadOnlyObservableCollection<ListItemContentModelVM> modifiedItems);
        /// <summary>
        /// Returns long?, so the caller must check for null before using the result.
        /// </summary>
        long? InsertTextItems(ListItemContentModelVM addedItems);
        #endregion

        #region Enumerations and Code Tables
        //********* CONTROL ENUMERATIONS MODEL *************************
        List<C3DOCTYPE> GetC3DocTypes();
        /// <summary>
        /// removeBlank defaults to true, so a blank entry is only requested when the caller passes
        /// false.
        /// </summary>
        List<EnumLabelBinder> GetSubjectTypes(bool removeBlank = true);
        List<EnumLabelBinder> GetDocDetailFormats();
        List<EnumLabelBinder> GetNavigationClasses();
        List<EnumLabelBinder> GetUserStartupsTypes();
        List<EnumLabelBinder> GetInfoValueTypes();
        List<EnumLabelBinder> GetInfoControlTypes();
        List<EnumLabelBinder> GetFlagImages();
        List<EnumLabelBinder> GetLanguageTypes();
        List<EnumLabelBinder> GetUsageCategories();
        List<EnumLabelBinder> GetContentTypes();
        List<EnumLabelBinder> GetBulkRecordTypes();
        List<EnumLabelBinder> GetTextAlignmentTypes();
        List<EnumLabelBinder> GetReportPriorityTypes();
        List<EnumLabelBinder> GetSortTypes();
        List<EnumLabelBinder> GetSyncIDTypes();
        List<EnumLabelBinder> GetGroupClasses();
        List<EnumLabelBinder> GetGedcomTargets();
        /// <summary>
        /// The import and export lists both depend on the EFileInterfaceType passed in.
        /// </summary>
        List<EnumLabelBinder> GetAltIDImports(EFileInterfaceType fileType);
        List<EnumLabelBinder> GetAltIDExports(EFileInterfaceType fileType);
        #endregion

        #region C3 Conversion Support
        /// <summary>
        /// The row to update is identified by an int rowIndex rather than a record id.
        /// </summary>
        void UpdateLongDocConversion(int rowIndex);
        /// <summary>
        /// Returns a plain List of ExtFileListItemModel, unlike GetReportExtFileListItems(), which
        /// returns an ObservableCollection.
        /// </summary>
        List<ExtFileListItemModel> GetExternalLinksList();
        #endregion

        #region Custom Columns
        /// <summary>
        /// Like GetCustomColumns, this reads a column string by a long id.
        /// </summary>
        string GetSpecialCustomColumns(long id);
        #endregion

        #region FOR INTERNAL USE
        //************* SYNC ID SUPPORT FOR PRE-2.5 FILES ***********
        void RebuildSyncIDs(ESyncType recordType, long fenvalixID, out string fsftid, out string uidlist);

        //*********** FOR REPORTS
        string GetReportSettings(long reportCode);
        /// <summary>
        /// Settings are stored and read back as a single string keyed by report code.
        /// </summary>
        void SaveReportSettings(long reportCode, string ReportSettings);

        //********* MAINTENANCE PROC TO REFRESH EVENT DATES
        void UpdateDocSortDates();
        /// <summary>
        /// The deleteOld flag is required, so callers must state whether old entries are deleted.
        /// </summary>
        void BuildSubjIRLinkView(bool deleteOld);

        /// <summary>
        /// Three CalcAge overloads exist: an int month, a string month, or one event-date string.
        /// CalcAge(y, 5, d, b) resolves to the int-month form, and a string month argument selects
        /// the four-string form.
        /// </summary>
        string CalcAge(string evtYear, int evtMn, string evtDay, string birthDate);
        string CalcAge(string evtDate, string birthDate);
        string CalcAge(string evtYear, string evtMn, string evtDay, string birthDate);

        /// <summary>
        /// commonFieldCode and detailFieldCode default to -1, and maxControlHgt defaults to 0, so
        /// only the info type code is required.
        /// </summary>
        void InsertSourceDetailURLinALLTemplates(long infoTypeCode, long commonFieldCode = -1, long detailFieldCode = -1, double maxControlHgt = 0);
        /// <summary>
        /// Two info type codes are required, and commonFieldCode defaults to -1, matching the other
        /// ALL-templates insert.
        /// </summary>
        void InsertUserFieldsinALLTemplates(long infoTypeCode1, long infoTypeCode2, long commonFieldCode = -1);

        #endregion
    }
}
