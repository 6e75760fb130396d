/*
 * Builds the data behind three analysis views from the SQLite data access that IDataService
 * supplies. The first is pivot rows of information records, subjects, events and families with
 * link counts, principal-name labels and drill-down children. The second is an early-census
 * worksheet that places the tally columns of several census templates on shared birth-year rows.
 * The third is an extended family that merges local family groups, families read from a linked
 * external file and document associates. The census work keeps state in fields between calls:
 * BuildEarlyCensusLayouts must run first, then BuildCensusColumnLayouts once per census in
 * worksheet order.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;
using FAMILYASSERTION = Fenvalix.Models.FAMILYASSERTION;
using INFORMATIONTYPE = Fenvalix.DataAccess.INFORMATIONTYPE;
using SUBJECTDOCUMENTLINK = Fenvalix.Models.SUBJECTDOCUMENTLINK;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Implements IAnalysisService. Besides the injected services, each instance keeps two sets of
    /// state in fields between calls: the current early-census build (layouts, birth-year rows,
    /// household members and running worksheet column offsets) and the open external-file access.
    /// Calls that use the same fields therefore affect one another.
    /// </summary>
    public class AnalysisService : IAnalysisService
    {
        // services
        private readonly IFenvalixDialogService _dialogService;
        private readonly IConfigService _configService;
        private readonly IMediaService _mediaService;
        private readonly IDataService _dataService;
        private readonly ISourceService _sourceService;

        /// <summary>
        /// Holds up to two principal names for one information record, plus an "et al." marker. It
        /// is a struct, so AddPrincipalSubjects changes Count only on its own copy, and callers
        /// must store the returned value back into their dictionary. The StringBuilder is a
        /// reference, so appended text is shared between copies either way.
        /// </summary>
        public struct PrincipalNameBuilder
        {
            /// <summary>
            /// Number of AddPrincipalSubjects steps taken so far: 0 and 1 mean names can still be
            /// added, 2 means the next call adds "; et al.", and 3 means nothing more is appended.
            /// </summary>
            public int Count { get; set; }
            public StringBuilder NameStringBuilder { get; set; }

            /// <summary>
            /// Callers pass 0. A new StringBuilder is made here, so each information record gets
            /// its own text rather than one shared with another builder.
            /// </summary>
            public PrincipalNameBuilder(int count)
            {
                Count = count;
                NameStringBuilder = new StringBuilder();
            }
        }
        /// <summary>
        /// Set by the constructor, so it refers to the most recently constructed service.
        /// </summary>
        public static AnalysisService Instance { get; set; }
        public long[] SelectedRecords { get; set; }
        public bool AnalysisInProgress { get; set; }
        public int? CurrentAnalysis { get; set; }

        #region Early Census Analysis-related variables

        /// <summary>
        /// Worksheet layouts for the current build. The outer key is the template ID, except for
        /// the generic head-of-household template, whose layouts are keyed by census year so that
        /// several years can coexist. The inner key is the cell's information-type code, or 0, 1, 3
        /// and 4 for the child cells added to extended-year layouts. The field is null until
        /// ResetEarlyCensusLayouts runs.
        /// </summary>
        private Dictionary<long, Dictionary<long, CensusWorksheetCell>> _CensusWorksheetLayout;
        /// <summary>
        /// Distinct birth-year boundaries (each cell's earliest and latest birth year) gathered
        /// from every base layout of one build. The lists are kept sorted latest first, and
        /// CollectYearRanges turns each neighbouring pair into one worksheet row.
        /// </summary>
        private List<int> _FreeWhiteBirthYears;
        private List<int> _FreeColoredBirthYears;
        private List<int> _SlavesBirthYears;
        /// <summary>
        /// Worksheet rows for each population group, latest birth years first. GenerateCellsLayout
        /// places each cell on a run of these rows by matching the cell's birth years against
        /// EarlyYear and LaterYear, and it can rewrite a row's end year and label in place.
        /// </summary>
        private List<CensusYearRange> _FreeWhiteYearRanges;
        private List<CensusYearRange> _FreeColoredYearRanges;
        private List<CensusYearRange> _SlavesYearRanges;
        /// <summary>
        /// Next free worksheet column for each group. ResetEarlyCensusLayouts sets it to 1.
        /// BuildCensusColumnLayouts gives the current value to a census and then advances it by
        /// that census's column count, so censuses processed in turn sit side by side.
        /// </summary>
        private int _FWWkSheetColOffset;
        private int _FCWkSheetColOffset;
        private int _SLWkSheetColOffset;
        /// <summary>
        /// Column counts of the census currently being laid out. BuildCensusColumnLayouts
        /// recomputes them on every call, and its loops read them to decide how many columns to
        /// generate for each group.
        /// </summary>
        private int _FWColumnCount;
        private int _FCColumnCount;
        private int _SLColumnCount;
        /// <summary>
        /// Latest census year seen in each template group, and the layout key it came from. The
        /// groups are US plus generic, Canada, and Nova Scotia with Prince Edward Island.
        /// BuildEarlyCensusLayouts picks the latest of the three as the base for extended-year
        /// layouts.
        /// </summary>
        private int _MaxEarlyUSYear;
        private int _MaxEarlyCanYear;
        private int _MaxEarlyNVPEIYear;
        /// <summary>
        /// Overall latest base census year and its layout key. A value of 0 means the build had no
        /// base early census; extended-year censuses then get neither members nor cells.
        /// </summary>
        private int _MaxEarlyCensusYear;
        private long _MaxEarlyUSYearTemplID;
        private long _MaxEarlyCanYearTemplID;
        private long _MaxEarlyNVPEIYearTemplID;
        private long _MaxEarlyCensusTemplateID;

        /// <summary>
        /// Household members of the extended-year censuses, keyed by template ID and filled by
        /// BuildEarlyCensusLayouts. BuildExtendedColumnCounts tallies them into worksheet cells.
        /// When the list is non-empty, CollectYearRanges opens the first free-white row upward.
        /// </summary>
        private Dictionary<long, List<CensusHouseholdMember>> _MemberList;

        #endregion

        #region External Family-related variables

        private ExtDataService _ExtDBService;           // The (optional) external data file interface class
        private IExtDataAccess _ExtDBAccess;            // The data access object for the optional external data file
        /// <summary>
        /// ID of the primary external file that _ExtDBAccess was set up for. BuildExtendedFamily
        /// compares it with the current primary ID and rebuilds the external access when the two
        /// differ. It is null when no external access is open.
        /// </summary>
        private long? PrimaryExtFileID;

        #endregion

        #region Constructor

        /// <summary>
        /// Stores the injected services and registers this object as Instance. The census and
        /// external-file fields stay unset until the first build call.
        /// </summary>
        public AnalysisService(IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService,
            IDataService dataService, ISourceService sourceService)
        {
            _dialogService = dialogService;
            _configService = configService;
            _mediaService = mediaService;
            _dataService = dataService;
            _sourceService = sourceService;

            Instance = this;
            _sourceService = sourceService;
            CurrentAnalysis = null;
            AnalysisInProgress = false;
        }

        #endregion

        #region Service Access Method Implementations

        public IDataService GetDataService() { return _dataService; }
        public IMediaService GetMediaService() { return _mediaService; }
        public ISourceService GetSourceService() { return _sourceService; }
        public IFenvalixDialogService GetDialogService() { return _dialogService; }
        public IConfigService GetConfigService() { return _configService; }
        #endregion
        #region Records Analysis Interface Methods
    
        /// <summary>
        /// Builds the pivot rows for one kind of data source, then attaches link counts and ID
        /// lists from separate count queries. Each count query returns a dictionary from a row's
        /// key to the linked IDs. A row with no entry keeps the counts it was created with. Without
        /// a data access, and for NONE or any kind not listed, the result is an empty collection.
        /// </summary>
        public ObservableCollection<AnalysisPivotItemModel> GetAnalysisData(EAnalysisDataSourceTypes datasetType)
        {
            // Checked once up front so the count queries below can use daccess directly. The row
            // builders called below fetch and check the data access again themselves.
            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess == null)
            {
                return GetEmptyData();
            }

            ObservableCollection<AnalysisPivotItemModel> list;

            switch (datasetType)
            {
                // The default label shares the NONE branch, so an unknown kind gives no rows
                // rather than an error.
                default:
                case EAnalysisDataSourceTypes.NONE:
                    list = GetEmptyData();
                    break;
                case EAnalysisDataSourceTypes.INFORECS:
                    list = GetInfoRecSourceData();
                    // get counts
                    Messenger.Default.Send(new UserMessage() { Message = "Getting Event/Family/Subjeect Counts." });
                    Dictionary<long, List<long>> infosEvtCount = daccess.GetEventsCount();
                    Dictionary<long, List<long>> infosFamilyCount = daccess.GetFamiliesCount(datasetType);
                    Dictionary<long, List<long>> infosSubjectCount = daccess.GetSubjectsCount(datasetType);
                    // attach counts to main list
                    foreach (AnalysisPivotItemModel ir in list)
                    {
                        // Information-record rows are matched on InfoRecID. Each list's length
                        // becomes the count, and the list itself is kept so the view can drill
                        // into the linked records. The count and the ID list therefore always
                        // agree.
                        long infoRecId = ir.InfoRecID;
                        if (infosEvtCount.ContainsKey(infoRecId))
                        {
                            ir.EventsCount = infosEvtCount[infoRecId].Count;
                            ir.EventIDs = infosEvtCount[infoRecId];
                        }
                        if (infosFamilyCount.ContainsKey(infoRecId))
                        {
                            ir.FamiliesCount = infosFamilyCount[infoRecId].Count;
                            ir.FamilyIDs = infosFamilyCount[infoRecId];
                        }
                        if (infosSubjectCount.ContainsKey(infoRecId))
                        {
                            ir.SubjectsCount = infosSubjectCount[infoRecId].Count;
                            ir.SubjectIDs = infosSubjectCount[infoRecId];
                        }
                    }
                    break;
                case EAnalysisDataSourceTypes.SUBJECTINFORECS:
                    list = GetSubjInfoRecData();
                    // get counts
                    Messenger.Default.Send(new UserMessage() { Message = "Getting Event/Family/Subjeect Counts." });
                    // Subject rows are matched on the subject-document link ID. Events are counted
                    // three ways, each with its own ID list: all assertions, principal ones and
                    // witness ones.
                    Dictionary<long, List<long>> sDocsEvtCount = daccess.GetTotalEventAssertions();
                    Dictionary<long, List<long>> sDocsEvtPCount = daccess.GetPrimaryEventAssertions();
                    Dictionary<long, List<long>> sDocsEvtWCount = daccess.GetWitnessEventAssertions();
                    Dictionary<long, List<long>> sDocsFamilyCount = daccess.GetFamilyAssertions();
                    // attach counts to main list
                    foreach (AnalysisPivotItemModel sd in list)
                    {
                        long sDocId = sd.SUBJECTDOCUMENTID;
                        if (sDocsEvtCount.ContainsKey(sDocId))
                        {
                            sd.EventsCount = sDocsEvtCount[sDocId].Count;
                            sd.EventIDs = sDocsEvtCount[sDocId];
                        }
                        if (sDocsEvtPCount.ContainsKey(sDocId))
                        {
                            sd.PrincipalEventsCount = sDocsEvtPCount[sDocId].Count;
                            sd.PEventIDs = sDocsEvtPCount[sDocId];
                        }
                        if (sDocsEvtWCount.ContainsKey(sDocId))
                        {
                            sd.WitnessEventsCount = sDocsEvtWCount[sDocId].Count;
                            sd.WEventIDs = sDocsEvtWCount[sDocId];
                        }
                        if (sDocsFamilyCount.ContainsKey(sDocId))
                        {
                            sd.FamiliesCount = sDocsFamilyCount[sDocId].Count;
                            sd.FamilyIDs = sDocsFamilyCount[sDocId];
                        }
                    }
                    break;
                case EAnalysisDataSourceTypes.EVENTINFORECS:
                    list = GetEventInfoRecData();
                    // get counts
                    Messenger.Default.Send(new UserMessage() { Message = "Getting Event/Family/Subjeect Counts." });
                    // Event rows get only a subject count. GetSubjectsCount receives the dataset
                    // kind, and its keys are matched against each row's EVENTID.
                    Dictionary<long, List<long>> evtInfoRecsPCount = daccess.GetSubjectsCount(datasetType);
                    // attach counts to main list
                    foreach (AnalysisPivotItemModel ei in list)
                    {
                        long eID = ei.EVENTID;
                        if (evtInfoRecsPCount.ContainsKey(eID))
                        {
                            ei.SubjectsCount = evtInfoRecsPCount[eID].Count;
                            ei.SubjectIDs = evtInfoRecsPCount[eID];
                        }
                    }
                    break;
                case EAnalysisDataSourceTypes.FAMILYINFORECS:
                    list = GetFamilyInfoRecData();
                    // get counts
                    Messenger.Default.Send(new UserMessage() { Message = "Getting Event/Family/Subjeect Counts." });
                    // Family rows likewise get only a subject count, with the dictionary keys
                    // matched against FAMILYID.
                    Dictionary<long, List<long>> famInfoRecsPCount = daccess.GetSubjectsCount(datasetType);
                    // attach counts to main list
                    foreach (AnalysisPivotItemModel fi in list)
                    {
                        long fID = fi.FAMILYID;
                        if (famInfoRecsPCount.ContainsKey(fID))
                        {
                            fi.SubjectsCount = famInfoRecsPCount[fID].Count;
                            fi.SubjectIDs = famInfoRecsPCount[fID];
                        }
                    }
                    break;
            }

            return list;
        }

        /// <summary>
        /// Returns a new empty collection, so callers can bind or clear a view without a null
        /// check.
        /// </summary>
        public ObservableCollection<AnalysisPivotItemModel> GetEmptyData()
        {
            ObservableCollection<AnalysisPivotItemModel> list = new ObservableCollection<AnalysisPivotItemModel>();
            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            return list;
        }

        /// <summary>
        /// Makes one row per subject-document link and, from the same rows, gathers up to two
        /// principal names per information record. A second pass appends ", names" to each row's
        /// information-record label, or ", description" when no principal name was found. All rows
        /// of one record get the same suffix. For example, principals A, B and C of one record give
        /// the suffix ", A; B; et al." on every link row of that record.
        /// </summary>
        public ObservableCollection<AnalysisPivotItemModel> GetSubjInfoRecData()
        {
            ObservableCollection<AnalysisPivotItemModel> list = new ObservableCollection<AnalysisPivotItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                IEnumerable<SubjectAnalysisDataModel> subjDocDataModelList = daccess.GetSubjectDocModelData();
                string countMsg = string.Format("Processing {0} Subject-InfoRec links.", subjDocDataModelList.Count());

                // One builder per information record. The values are structs, so every update has
                // to be written back into the dictionary.
                Dictionary<long, PrincipalNameBuilder> principalNamesDict = new Dictionary<long, PrincipalNameBuilder>();
                foreach (SubjectAnalysisDataModel subjDocDataModel in subjDocDataModelList)
                {
                    // Every link becomes a row, principal or not. Only principal links feed the
                    // name dictionary.
                    list.Add(new AnalysisPivotItemModel(subjDocDataModel, subjDocDataModel.SubjectID, EAnalysisDataSourceTypes.SUBJECTINFORECS));
                    // Build list of principal names.
                    if (subjDocDataModel.IsPrincipal)
                    {
                        // The dictionary is keyed by information record, so principals of the same
                        // record found on different links go into one builder.
                        if (!principalNamesDict.ContainsKey(subjDocDataModel.InfoRecID))
                        {
                            principalNamesDict.Add(subjDocDataModel.InfoRecID, new PrincipalNameBuilder(0));
                        }
                        // The returned struct must be stored back. AddPrincipalSubjects updates
                        // Count only on its copy, so without this assignment the count would stay
                        // 0 and every name would be appended with no separator, as if it were the
                        // first.
                        principalNamesDict[subjDocDataModel.InfoRecID] =
                            AddPrincipalSubjects(principalNamesDict[subjDocDataModel.InfoRecID],
                            StringBuilderHelpers.BuildNameStr(subjDocDataModel.ActualSurname,
                            subjDocDataModel.ActualGivenName, subjDocDataModel.ActualPrefix, subjDocDataModel.ActualSuffix, subjDocDataModel.SUBJECTTYPE));
                    }

                }
                // Fill in info rec principal names and description
                foreach (AnalysisPivotItemModel analysisPivotItemModel in list)
                {
                    // A builder can exist with no text when BuildNameStr returns an empty name for
                    // a principal. The length test sends such records to the description fallback
                    // below.
                    if (principalNamesDict.ContainsKey(analysisPivotItemModel.InfoRecID) &&
                        principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.Length > 0)
                    {
                        // Appends to the label already on the row. The rows are new on each call,
                        // so running the method again does not pile up suffixes.
                        analysisPivotItemModel.InfoRecLabel += ", " + principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.ToString();
                    }
                    else
                    {
                        // Fallback for records without principal names. An empty description
                        // leaves the label unchanged.
                        if (!String.IsNullOrEmpty(analysisPivotItemModel.IRSubjectDesc))
                        {
                            analysisPivotItemModel.InfoRecLabel += ", " + analysisPivotItemModel.IRSubjectDesc;
                        }
                    }
                }
            }


            return list;
        }

        /// <summary>
        /// Adds one name to the builder. The first name is appended as is, the second after "; ",
        /// and the third call appends "; et al." instead of its name; later calls change nothing.
        /// Empty names are ignored and do not advance Count. Example: A, B, C, D give "A; B; et
        /// al." with Count 3. The changed copy is returned, and the caller must store it.
        /// </summary>
        public PrincipalNameBuilder AddPrincipalSubjects(PrincipalNameBuilder nameBuilderStruct, string displayName)
        {
            if (string.IsNullOrEmpty(displayName))
            {
                return nameBuilderStruct;
            }
            if (nameBuilderStruct.Count == 0)
            {
                nameBuilderStruct.NameStringBuilder.Append(displayName);
                nameBuilderStruct.Count = 1;
            }
            else if (nameBuilderStruct.Count == 1)
            {
                nameBuilderStruct.NameStringBuilder.Append("; ");
                nameBuilderStruct.NameStringBuilder.Append(displayName);
                nameBuilderStruct.Count = 2;
            }
            else if (nameBuilderStruct.Count == 2)
            {
                // The third name is replaced by the marker, so at most two names are ever spelled
                // out.
                nameBuilderStruct.NameStringBuilder.Append("; et al.");
                nameBuilderStruct.Count = 3;
            }
            return nameBuilderStruct;
        }

        /// <summary>
        /// Makes one row per event. Principal names come from one query covering all information
        /// records, rather than one query per event. Names are keyed by the query's DocID and
        /// looked up by each row's InfoRecID, so DocID in that result has to carry the
        /// information-record ID.
        /// </summary>
        public ObservableCollection<AnalysisPivotItemModel> GetEventInfoRecData()
        {
            ObservableCollection<AnalysisPivotItemModel> list = new ObservableCollection<AnalysisPivotItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                IEnumerable<EventAnalysisDataModel> evtDataModelList = daccess.GetEventsModelData();
                string countMsg = string.Format("Processing {0} Event records.", evtDataModelList.Count());

                Dictionary<long, PrincipalNameBuilder> principalNamesDict = new Dictionary<long, PrincipalNameBuilder>();
                // Build list of events
                foreach (EventAnalysisDataModel evtDataModel in evtDataModelList)
                {
                    // The model passed to the row keeps the event's own ID as the row identifier,
                    // which GetAnalysisData then matches against the subject counts.
                    list.Add(new AnalysisPivotItemModel(evtDataModel, evtDataModel.EVENTID, EAnalysisDataSourceTypes.EVENTINFORECS));
                }

                // Build list of principal names, takes outside loop to just one select
                IEnumerable<BaseListItemModel> models = _dataService.GetDataAccess().GetPrincipalSubjectsForInfoRec();
                if (models != null)
                {
                    foreach (BaseListItemModel model in models)
                    {
                        // Only principal entries with a display name create or extend a builder,
                        // so every builder made here has text.
                        if (model.IsPrincipalSubj)
                        {
                            if (!string.IsNullOrEmpty(model.DISPLAYNAME))
                            {
                                if (!principalNamesDict.ContainsKey(model.DocID))
                                {
                                    principalNamesDict.Add(model.DocID, new PrincipalNameBuilder(0));
                                }
                                principalNamesDict[model.DocID] =
                                    AddPrincipalSubjects(principalNamesDict[model.DocID], model.DISPLAYNAME);
                            }
                        }
                    }

                    // Fill in info rec principal names and description
                    foreach (AnalysisPivotItemModel analysisPivotItemModel in list)
                    {
                        if (principalNamesDict.ContainsKey(analysisPivotItemModel.InfoRecID) &&
                            principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.Length > 0)
                        {
                            analysisPivotItemModel.InfoRecLabel += ", " + principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.ToString();
                        }
                        else
                        {
                            if (!String.IsNullOrEmpty(analysisPivotItemModel.IRSubjectDesc))
                            {
                                analysisPivotItemModel.InfoRecLabel += ", " + analysisPivotItemModel.IRSubjectDesc;
                            }
                        }
                    }
                }
            }
            return list;
        }
        /// <summary>
        /// Same shape as GetEventInfoRecData, with one row per family group. Here the label pass
        /// runs even when the principal query returns null; each row then falls back to its
        /// information-record subject description.
        /// </summary>
        public ObservableCollection<AnalysisPivotItemModel> GetFamilyInfoRecData()
        {
            ObservableCollection<AnalysisPivotItemModel> list = new ObservableCollection<AnalysisPivotItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                IEnumerable<FamilyAnalysisDataModel> famDataModelList = daccess.GetFamilyModelData();
                string countMsg = string.Format("Processing {0} Family Group records.", famDataModelList.Count());

                Dictionary<long, PrincipalNameBuilder> principalNamesDict = new Dictionary<long, PrincipalNameBuilder>();
                // Build list of families
                foreach (FamilyAnalysisDataModel famDataModel in famDataModelList)
                {
                    // Rows are identified by FAMILYID, which GetAnalysisData uses to attach
                    // subject counts.
                    list.Add(new AnalysisPivotItemModel(famDataModel, famDataModel.FAMILYID, EAnalysisDataSourceTypes.FAMILYINFORECS));
                }

                // Build list of principal names, takes outside loop to just one select
                IEnumerable<BaseListItemModel> models = _dataService.GetDataAccess().GetPrincipalSubjectsForInfoRec();
                if (models != null)
                {
                    foreach (BaseListItemModel model in models)
                    {
                        if (model.IsPrincipalSubj)
                        {
                            if (!string.IsNullOrEmpty(model.DISPLAYNAME))
                            {
                                if (!principalNamesDict.ContainsKey(model.DocID))
                                {
                                    principalNamesDict.Add(model.DocID, new PrincipalNameBuilder(0));
                                }
                                principalNamesDict[model.DocID] =
                                    AddPrincipalSubjects(principalNamesDict[model.DocID], model.DISPLAYNAME);
                            }
                        }
                    }
                }

                // Fill in info rec principal names and description
                foreach (AnalysisPivotItemModel analysisPivotItemModel in list)
                {
                    if (principalNamesDict.ContainsKey(analysisPivotItemModel.InfoRecID) &&
                        principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.Length > 0)
                    {
                        analysisPivotItemModel.InfoRecLabel += ", " + principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.ToString();
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(analysisPivotItemModel.IRSubjectDesc))
                        {
                            analysisPivotItemModel.InfoRecLabel += ", " + analysisPivotItemModel.IRSubjectDesc;
                        }
                    }
                }
            }

            return list;
        }
        /// <summary>
        /// Same pattern with one row per information record and source, keyed by InfoRecID. Names
        /// again come from the single all-records principal query, matched on DocID.
        /// </summary>
        public ObservableCollection<AnalysisPivotItemModel> GetInfoRecSourceData()
        {
            ObservableCollection<AnalysisPivotItemModel> list = new ObservableCollection<AnalysisPivotItemModel>();

            // A null data access gives an empty collection, as in the other row builders.
            if (_dataService.GetDataAccess() != null)
            {
                IEnumerable<SourceAnalysisDataModel> itemList = _dataService.GetDataAccess().GetSourceModelData();
                string countMsg = string.Format("Processing {0} Information Records-Sources.", itemList.Count());

                Dictionary<long, PrincipalNameBuilder> principalNamesDict = new Dictionary<long, PrincipalNameBuilder>();
                // Build list of info recs
                foreach (SourceAnalysisDataModel model in itemList)
                {
                    // The InfoRecID passed here serves both as the row identifier and as the key
                    // for the principal-name lookup below.
                    list.Add(new AnalysisPivotItemModel(model, model.InfoRecID, EAnalysisDataSourceTypes.INFORECS));
                }

                // Build list of principal names, takes outside loop to just one select
                IEnumerable<BaseListItemModel> models = _dataService.GetDataAccess().GetPrincipalSubjectsForInfoRec();
                if (models != null)
                {
                    foreach (BaseListItemModel model in models)
                    {
                        if (model.IsPrincipalSubj)
                        {
                            if (!string.IsNullOrEmpty(model.DISPLAYNAME))
                            {
                                if (!principalNamesDict.ContainsKey(model.DocID))
                                {
                                    principalNamesDict.Add(model.DocID, new PrincipalNameBuilder(0));
                                }
                                principalNamesDict[model.DocID] =
                                    AddPrincipalSubjects(principalNamesDict[model.DocID], model.DISPLAYNAME);
                            }
                        }
                    }
                }

                // Fill in info rec principal names and description
                foreach (AnalysisPivotItemModel analysisPivotItemModel in list)
                {
                    if (principalNamesDict.ContainsKey(analysisPivotItemModel.InfoRecID) &&
                        principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.Length > 0)
                    {
                        analysisPivotItemModel.InfoRecLabel += ", " + principalNamesDict[analysisPivotItemModel.InfoRecID].NameStringBuilder.ToString();
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(analysisPivotItemModel.IRSubjectDesc))
                        {
                            analysisPivotItemModel.InfoRecLabel += ", " + analysisPivotItemModel.IRSubjectDesc;
                        }
                    }
                }
            }

            return list;
        }

        #endregion

        #region Early Census Analysis Support Methods

        /// <summary>
        /// Lists the subjects under a tree node, choosing the query by the parent's model type:
        /// document (RECANALYSISBUILD), event or family. Each subject gets display text, the
        /// parent's data-source kind, a child count of its events plus families, and a new model
        /// type. Subject-level nodes (analysisSubject and RECANALYSISEVENTSUBJECT) give an empty
        /// list here. With no data access the result is also empty.
        /// </summary>
        public ObservableCollection<BaseListItemModel> GetDrillDownSubjects(BaseListItemModel parentItem, long? extFileID)
        {
            ObservableCollection<BaseListItemModel> list = new ObservableCollection<BaseListItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                // The cast expects ModelType to hold an EListModelType value. Any value not listed
                // falls through the switch and gives an empty list.
                switch ((EListModelType)parentItem.ModelType)
                {
                    case EListModelType.RECANALYSISEVENTSUBJECT:
                    case EListModelType.analysisSubject:
                        {
                        }
                        break;
                    // Document nodes from source queries: each subject gets an age and, where
                    // missing, a role appended to COLUMN2.
                    case EListModelType.RECANALYSISBUILD:
                        {
                            // This one is used for Records from Source queries.
                            foreach (BaseListItemModel model in daccess.GetDrillDownSubjectsByDocument(parentItem, extFileID))
                            {
                                // Age is taken from the first source that gives text, in this
                                // order: the recorded age, a five-year bucket, a next-age value,
                                // then separate years and months. Each source is a separate detail
                                // query for this subject-document link, so a subject can cost up
                                // to five lookups.
                                string age = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGE_INFOTYPECODE, model.SUBJECTDOCUMENTID); // calculated age
                                if (string.IsNullOrEmpty(age))
                                {
                                    age = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGERND5_INFOTYPECODE, model.SUBJECTDOCUMENTID); // age bucket
                                    if (!string.IsNullOrEmpty(age))
                                    {
                                        int iAgeLo;
                                        if (int.TryParse(age.Trim(), out iAgeLo))
                                        {
                                            // A bucket above 15 is shown as a five-year span; 20
                                            // becomes "20-24". A bucket of 15 or less, or text
                                            // that is not a number, is shown as stored.
                                            if (iAgeLo > 15)
                                            {
                                                age = String.Format("{0}-{1}", iAgeLo.ToString(), (iAgeLo + 4).ToString());
                                            }
                                        }
                                    }
                                }
                                if (string.IsNullOrEmpty(age))
                                {
                                    age = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE, model.SUBJECTDOCUMENTID); // less than one
                                    if (!string.IsNullOrEmpty(age))
                                    {
                                        int iAgeLo;
                                        if (int.TryParse(age.Trim(), out iAgeLo))
                                        {
                                            // The stored number is shown one lower, so 5 becomes
                                            // "4", and a stored 1 becomes "< 1". Text that does
                                            // not parse is shown as stored.
                                            age = (iAgeLo - 1).ToString();
                                            if (iAgeLo == 1)
                                            {
                                                age = "< 1";
                                            }
                                        }
                                    }
                                }
                                if (string.IsNullOrEmpty(age))
                                {
                                    string ageY = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE, model.SUBJECTDOCUMENTID); // year
                                    string ageM = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE, model.SUBJECTDOCUMENTID); // months
                                    // Both parts give text like "3y 6m"; one part alone gives "3"
                                    // or "6m". If neither exists, the age stays empty and no age
                                    // text is added.
                                    if (!string.IsNullOrEmpty(ageY) && !string.IsNullOrEmpty(ageM))
                                    {
                                        age = ageY + "y " + ageM + "m";
                                    }
                                    else if (!string.IsNullOrEmpty(ageY))
                                    {
                                        age = ageY;
                                    }
                                    else if (!string.IsNullOrEmpty(ageM))
                                    {
                                        age = ageM + "m";
                                    }
                                }
                                // Get role if not already linked
                                if (string.IsNullOrEmpty(model.ROLEDESC)) // role from subject category, not infoRec
                                {
                                    string roleCode = daccess.GetDetailContentItem(Constants.SUBJ_DOC_RELATIONTOINFORMANT_INFOTYPECODE, model.SUBJECTDOCUMENTID); // role from detail
                                    long lroleCode;
                                    if (!string.IsNullOrEmpty(roleCode) && long.TryParse(roleCode, out lroleCode))
                                    {
                                        model.ROLEDESC = daccess.GetRoleByCode(lroleCode).ROLEDESCRIPTOR;
                                    }
                                    if (!string.IsNullOrEmpty(model.ROLEDESC))
                                    {
                                        // The role is appended before the age, giving COLUMN2 text
                                        // such as ", <role> (Age: 40)".
                                        model.COLUMN2 += String.Format(", {0}", model.ROLEDESC);
                                    }
                                }

                                if (!string.IsNullOrEmpty(age))
                                {
                                    model.COLUMN2 += String.Format(" (Age: {0})", age);
                                }
                                // DocID comes from the parent document.
                                // GetDrillDownEventFamilyItemsBySubject copies it onto this
                                // subject's events and families, so deeper levels stay tied to the
                                // same document.
                                model.DocID = parentItem.DocID;
                                model.AnalysisDataSourceType = parentItem.AnalysisDataSourceType;
                                // Two count queries per subject. Their sum is the number of event
                                // and family children shown under the subject node.
                                model.CHILDCOUNT = daccess.GetCountSubjectEvents(model) + daccess.GetCountSubjectFamilies(model);
                                // The subject is retagged as analysisSubject. For that tag this
                                // method returns an empty list, so its children are listed by
                                // GetDrillDownEventFamilyItemsBySubject instead.
                                model.ModelType = (long)EListModelType.analysisSubject;
                                list.Add(model);
                            }
                        }
                        break;
                    // Event nodes from event queries. Recorded ages apply only to subjects on the
                    // main event; any subject can get a computed age afterwards.
                    case EListModelType.analysisEvent:
                        {
                            // This one is used for Records from Event queries.
                            foreach (BaseListItemModel model in daccess.GetDrillDownSubjectsByEvent(parentItem, extFileID))
                            {
                                // The age starts empty so that subjects not linked to the main
                                // event reach the calculated-age step below.
                                string age = string.Empty;
                                if (model.IsMainEvent)
                                {
                                    age = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGE_INFOTYPECODE, model.SUBJECTDOCUMENTID); // calculated age
                                    if (string.IsNullOrEmpty(age))
                                    {
                                        age = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGERND5_INFOTYPECODE, model.SUBJECTDOCUMENTID); // age bucket
                                        if (!string.IsNullOrEmpty(age))
                                        {
                                            int iAgeLo;
                                            if (int.TryParse(age.Trim(), out iAgeLo))
                                            {
                                                if (iAgeLo > 15)
                                                {
                                                    age = String.Format("{0}-{1}", iAgeLo.ToString(), (iAgeLo + 4).ToString());
                                                }
                                            }
                                        }
                                    }
                                    if (string.IsNullOrEmpty(age))
                                    {
                                        age = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE, model.SUBJECTDOCUMENTID); // less than one
                                        if (!string.IsNullOrEmpty(age))
                                        {
                                            int iAgeLo;
                                            if (int.TryParse(age.Trim(), out iAgeLo))
                                            {
                                                age = (iAgeLo - 1).ToString();
                                                if (iAgeLo == 1)
                                                {
                                                    age = "< 1";
                                                }
                                            }
                                        }
                                    }
                                    if (string.IsNullOrEmpty(age))
                                    {
                                        string ageY = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE, model.SUBJECTDOCUMENTID); // year
                                        string ageM = daccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE, model.SUBJECTDOCUMENTID); // months
                                        if (!string.IsNullOrEmpty(ageY) && !string.IsNullOrEmpty(ageM))
                                        {
                                            age = ageY + "y " + ageM + "m";
                                        }
                                        else if (!string.IsNullOrEmpty(ageY))
                                        {
                                            age = ageY;
                                        }
                                        else if (!string.IsNullOrEmpty(ageM))
                                        {
                                            age = ageM + "m";
                                        }
                                    }
                                }
                                // If no recorded age or age range, calculate age in fenvalix if practical
                                if (string.IsNullOrEmpty(age) && !string.IsNullOrEmpty(model.EvtDate) && !string.IsNullOrEmpty(model.BirthDate))
                                {
                                    age = _dataService.CalcAge(model.EvtDate, model.BirthDate);
                                }

                                if (!string.IsNullOrEmpty(age))
                                {
                                    model.COLUMN2 += " (Age: " + age + ")";
                                }
                                model.AnalysisDataSourceType = parentItem.AnalysisDataSourceType;
                                model.CHILDCOUNT = daccess.GetCountSubjectEvents(model) + daccess.GetCountSubjectFamilies(model);
                                // Tagged RECANALYSISEVENTSUBJECT rather than analysisSubject. This
                                // switch returns nothing for either tag.
                                model.ModelType = (long)EListModelType.RECANALYSISEVENTSUBJECT;
                                list.Add(model);
                            }
                        }
                        break;
                    // Family members get no age or role text, only the shared fields, the child
                    // count and the tag.
                    case EListModelType.analysisFamily:
                        {
                            foreach (BaseListItemModel model in daccess.GetDrillDownSubjectsByFamily(parentItem, extFileID))
                            {
                                model.AnalysisDataSourceType = parentItem.AnalysisDataSourceType;
                                model.CHILDCOUNT = daccess.GetCountSubjectEvents(model) + daccess.GetCountSubjectFamilies(model);
                                model.ModelType = (long)EListModelType.RECANALYSISEVENTSUBJECT;
                                list.Add(model);
                            }
                        }
                        break;
                }
            }

            return list;
        }

        /// <summary>
        /// Lists the events of a document node. Each event's principal subjects are appended to
        /// COLUMN0, and its child count is its subject count. 0 is passed as the subject argument;
        /// the subject drill-down passes the subject's own ID instead.
        /// </summary>
        public ObservableCollection<BaseListItemModel> GetDrillDownEventsByDocument(BaseListItemModel document)
        {
            ObservableCollection<BaseListItemModel> list = new ObservableCollection<BaseListItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                foreach (BaseListItemModel model in daccess.GetDrillDownEventsByDocument(document))
                {
                    model.AnalysisDataSourceType = document.AnalysisDataSourceType;
                    model.COLUMN0 = model.COLUMN0 + daccess.GetPrincipalSubjectsForEvent(model, false, 0);
                    model.CHILDCOUNT = daccess.GetCountEventSubjects(model);
                    model.ModelType = (long)EListModelType.analysisEvent;
                    list.Add(model);
                }
            }

            return list;
        }

        /// <summary>
        /// Lists the family groups of a document. The member count serves both as CHILDCOUNT and as
        /// the "N family group members" text in COLUMN1.
        /// </summary>
        public ObservableCollection<BaseListItemModel> GetDrillDownFamiliesByDocument(BaseListItemModel document)
        {
            ObservableCollection<BaseListItemModel> list = new ObservableCollection<BaseListItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                foreach (BaseListItemModel model in daccess.GetDrillDownFamiliesByDocument(document))
                {
                    model.AnalysisDataSourceType = document.AnalysisDataSourceType;
                    model.CHILDCOUNT = daccess.GetCountFamilySubjects(model);
                    model.COLUMN1 = String.Format("{0} family group members", model.CHILDCOUNT);
                    model.ModelType = (long)EListModelType.analysisFamily;
                    list.Add(model);
                }
            }

            return list;
        }

        /// <summary>
        /// Lists a subject's events and then its families in one collection, so events always come
        /// first. useAll is passed unchanged to both queries. Each child inherits the subject's
        /// DocID and data-source kind.
        /// </summary>
        public ObservableCollection<BaseListItemModel> GetDrillDownEventFamilyItemsBySubject(BaseListItemModel subj, bool useAll)
        {
            ObservableCollection<BaseListItemModel> list = new ObservableCollection<BaseListItemModel>();

            SQLiteDataAccess daccess = _dataService.GetDataAccess();
            if (daccess != null)
            {
                foreach (BaseListItemModel model in daccess.GetDrillDownEventsBySubject(subj, useAll))
                {
                    model.DocID = subj.DocID;
                    model.AnalysisDataSourceType = subj.AnalysisDataSourceType;
                    // event principal subjects
                    model.CHILDCOUNT = daccess.GetCountEventSubjects(model);
                    model.ModelType = (long)EListModelType.analysisEvent;
                    // Passes the subject's own ID to GetPrincipalSubjectsForEvent, where the
                    // document drill-down passes 0.
                    model.COLUMN0 = model.COLUMN0 + daccess.GetPrincipalSubjectsForEvent(model, false, subj.ID);
                    list.Add(model);
                }
                // Families are tagged analysisFamily, so expanding one calls GetDrillDownSubjects
                // with the family branch.
                foreach (BaseListItemModel model in daccess.GetDrillDownFamiliesBySubject(subj, useAll))
                {
                    model.DocID = subj.DocID;
                    model.AnalysisDataSourceType = subj.AnalysisDataSourceType;
                    model.CHILDCOUNT = daccess.GetCountFamilySubjects(model);
                    model.COLUMN1 = String.Format("{0} family group members", model.CHILDCOUNT);
                    model.ModelType = (long)EListModelType.analysisFamily;
                    list.Add(model);
                }
            }

            return list;
        }

        /// <summary>
        /// Builds a top-level (Level 0) node for one census template, loads its information records
        /// as children and appends the node only when at least one was found. extendedYear selects
        /// the extended or the regular query and is stored on the node. The node's ID and
        /// TemplateID are both the template code; the other IDs stay 0.
        /// </summary>
        private void AddEarlyCensusesToList(long TemplateCode, string TemplateTitle,
            ObservableCollection<EarlyCensusObject> censusList, bool extendedYear = false)
        {
            EarlyCensusObject eco = new EarlyCensusObject()
            {
                Name = TemplateTitle,
                ID = TemplateCode,
                SubjDocID = 0,
                SubjectID = 0,
                InfoRecID = 0,
                TemplateID = TemplateCode,
                Year = 0,
                Level = 0,
                ChildCount = 0,
                ExtendedYear = extendedYear
            };

            if (extendedYear)
            {
                // eco.ID is the template code, so the query returns every information record made
                // with that template.
                IEnumerable<EarlyCensusObject> infoRecList = _dataService.GetDataAccess().GetExtdEarlyCensusInfoRecs(eco.ID);
                if (infoRecList != null)
                {
                    eco.ChildCount = infoRecList.Count();
                    eco.ExtendedYear = true;
                    foreach (EarlyCensusObject obj in infoRecList)
                    {
                        eco.Children.Add(obj);
                    }
                    // A null result and an empty result both leave the census out of the list.
                    if (eco.ChildCount > 0)
                    {
                        censusList.Add(eco);
                    }
                }
            }
            else
            {
                IEnumerable<EarlyCensusObject> infoRecList = _dataService.GetDataAccess().GetEarlyCensusInfoRecs(eco.ID);
                if (infoRecList != null)
                {
                    eco.ChildCount = infoRecList.Count();
                    foreach (EarlyCensusObject obj in infoRecList)
                    {
                        eco.Children.Add(obj);
                    }
                    if (eco.ChildCount > 0)
                    {
                        censusList.Add(eco);
                    }
                }
            }
        }

        /// <summary>
        /// Reloads the information records under a top-level census node; nodes at any other level
        /// get an empty list. As a side effect it updates the node's ChildCount. For extended nodes
        /// each child is flagged ExtendedYear, so GetCensusHeads later uses the event query for it.
        /// A null query result leaves ChildCount as it was and returns an empty list.
        /// </summary>
        public ObservableCollection<EarlyCensusObject> GetEarlyCensusInfoRecList(EarlyCensusObject eoc)
        {
            ObservableCollection<EarlyCensusObject> list = new ObservableCollection<EarlyCensusObject>();
            if (eoc.Level != 0)
            {
                return list;
            }
            if (eoc.ExtendedYear)
            {
                IEnumerable<EarlyCensusObject> infoRecList = _dataService.GetDataAccess().GetExtdEarlyCensusInfoRecs(eoc.ID);
                if (infoRecList != null)
                {
                    eoc.ChildCount = infoRecList.Count();
                    foreach (EarlyCensusObject obj in infoRecList)
                    {
                        obj.ExtendedYear = true;
                        list.Add(obj);
                    }
                }
            }
            else
            {
                IEnumerable<EarlyCensusObject> infoRecList = _dataService.GetDataAccess().GetEarlyCensusInfoRecs(eoc.ID);
                if (infoRecList != null)
                {
                    eoc.ChildCount = infoRecList.Count();
                    foreach (EarlyCensusObject obj in infoRecList)
                    {
                        list.Add(obj);
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Builds a three-level selection tree (census, information record, household head) and
        /// checks the heads whose subject IDs are in subjectIDs. Check states roll up: a record is
        /// true when all its heads are checked, null when only some are, and false when none are. A
        /// census follows the same rule over its records. An alert is shown when subjects were
        /// given but none matched.
        /// </summary>
        public ObservableCollection<EarlyCensusObject> GetEarlyCensusesList(List<long> subjectIDs)
        {
            ObservableCollection<EarlyCensusObject> list = new ObservableCollection<EarlyCensusObject>();

            // Base templates are added in a fixed order, which is the tree's top-level order. A
            // template appears only when it has information records.
            AddEarlyCensusesToList(Constants.Generic_HeadHousehold_Template, "Generic Head of Household Censuses", list, false);
            AddEarlyCensusesToList(Constants.US_1790_Census_Template, "1790 US Census", list, false);
            AddEarlyCensusesToList(Constants.US_1800_Census_Template, "1800 US Census", list, false);
            AddEarlyCensusesToList(Constants.US_1810_Census_Template, "1810 US Census", list, false);
            AddEarlyCensusesToList(Constants.US_1820_Census_Template, "1820 US Census", list, false);
            AddEarlyCensusesToList(Constants.US_1830_Census_Template, "1830 US Census", list, false);
            AddEarlyCensusesToList(Constants.US_1840_Census_Template, "1840 US Census", list, false);
            AddEarlyCensusesToList(Constants.CanadaE_1825_Census_Template, "1825 Census for Lower Canada (English)", list, false);
            AddEarlyCensusesToList(Constants.CanadaFr_1825_Census_Template, "1825 Census for Lower Canada (French)", list, false);
            AddEarlyCensusesToList(Constants.CanadaE_1831_Census_Template, "1831 Census for Lower Canada (English)", list, false);
            AddEarlyCensusesToList(Constants.CanadaFr_1831_Census_Template, "1831 Census for Lower Canada (French)", list, false);
            AddEarlyCensusesToList(Constants.CanadaE_1842_Census_Template, "1842 Census for East Canada (English)", list, false);
            AddEarlyCensusesToList(Constants.CanadaFr_1842_Census_Template, "1842 Census for East Canada (French)", list, false);
            AddEarlyCensusesToList(Constants.CanadaWEng_1842_Census_Template, "1842 Census for Canada (West)", list, false);
            AddEarlyCensusesToList(Constants.CanadaNS_1851_Census_Template, "1851/2 Nova Scotia Census", list, false);
            AddEarlyCensusesToList(Constants.CanadaNS_1861_Census_Template, "1861 Nova Scotia Census", list, false);
            AddEarlyCensusesToList(Constants.CanadaPEI_1861_Census_Template, "1861 Prince Edward Island", list, false);

            // Extended-year censuses are tried only when some base early census produced a node.
            // The two 1842 templates are requested again here with the extended flag, so they can
            // appear twice, once for each kind.
            if (list.Count > 0)
            {
                AddEarlyCensusesToList(50922030589527923L, "1850 US Census", list, true);
                AddEarlyCensusesToList(50922030589355216L, "1860 US Census", list, true);
                AddEarlyCensusesToList(Constants.CanadaE_1842_Census_Template, "1842 Census for Canada (East, English)", list, true);
                AddEarlyCensusesToList(Constants.CanadaFr_1842_Census_Template, "1842 Census for Canada (East, French)", list, true);
                AddEarlyCensusesToList(50922030587998642L, "1851/2 Census for Canada (East and West)", list, true);
                AddEarlyCensusesToList(50922030589086288L, "1851/2 New Brunswick Census", list, true);
                AddEarlyCensusesToList(50922030588181404L, "1871 Canadian Census", list, true);
            }
            bool haveMatches = false;
            foreach (EarlyCensusObject eco in list)
            {
                // The children loaded by AddEarlyCensusesToList are replaced by a fresh query.
                // ChildCount is then recomputed from the new list.
                eco.Children = GetEarlyCensusInfoRecList(eco);
                eco.ChildCount = eco.Children.Count();

                bool? ecoChecked = false;
                int countSelected = 0;
                foreach (EarlyCensusObject ic in eco.Children)
                {
                    int countSubj = 0;
                    // Each record's heads come from GetCensusHeads, which picks events or subject
                    // heads by the record's ExtendedYear flag.
                    ic.Children = GetCensusHeads(ic);
                    foreach (EarlyCensusObject subj in ic.Children)
                    {
                        // List.Contains scans subjectIDs in full for every head, so the cost grows
                        // with heads times selected subjects.
                        if (subjectIDs.Contains(subj.SubjectID))
                        {
                            subj.Checked = true;
                            haveMatches = true;
                            countSubj++;
                        }
                    }
                    ic.ChildCount = ic.Children.Count();
                    // Some heads checked gives null, all gives true and none gives false. A record
                    // without heads gets true, since 0 equals 0.
                    if (countSubj > 0 && countSubj < ic.ChildCount)
                    {
                        ic.Checked = null;
                    }
                    else
                    {
                        ic.Checked = (countSubj == ic.ChildCount) ? true : false;
                    }
                    if (ic.Checked == null)
                    {
                        ecoChecked = null;
                    }
                    // Only fully checked records count toward the census's selected total; null
                    // ones were already recorded in ecoChecked above.
                    if (ic.Checked ?? false)
                    {
                        ++countSelected;
                    }
                }

                // Any null record makes the census null. Otherwise, with 3 records, 2 fully
                // checked gives null, 3 gives true and 0 gives false.
                if (ecoChecked == null)
                {
                    eco.Checked = null;
                }
                else if (countSelected > 0 && countSelected < eco.ChildCount)
                {
                    eco.Checked = null;
                }
                else
                {
                    eco.Checked = (countSelected == eco.ChildCount) ? true : false;
                }
            }
            // The alert appears only when the caller passed subject IDs, so an empty selection
            // loads the tree silently.
            if (subjectIDs.Count > 0 && !haveMatches)
            {
                this._dialogService.ShowAlertMessage("No early census records for the selected record(s).", "No Matching Records", null);
            }
            return list;
        }

        /// <summary>
        /// Returns the children of an information-record node: event records for extended-year
        /// nodes and head-of-household subjects otherwise, with extended children flagged. A null
        /// or empty query result gives an empty collection.
        /// </summary>
        public ObservableCollection<EarlyCensusObject> GetCensusHeads(EarlyCensusObject eco)
        {
            ObservableCollection<EarlyCensusObject> list = new ObservableCollection<EarlyCensusObject>();
            if (eco.ExtendedYear)
            {
                IEnumerable<EarlyCensusObject> censusList = _dataService.GetDataAccess().GetEarlyCensusEvents(eco.ID);
                if (censusList != null && censusList.Any())
                {
                    foreach (EarlyCensusObject obj in censusList)
                    {
                        obj.ExtendedYear = true;
                        list.Add(obj);
                    }
                }
            }
            else
            {
                IEnumerable<EarlyCensusObject> subjList = _dataService.GetDataAccess().GetEarlyCensusSubjectHeads(eco.ID);
                if (subjList != null && subjList.Any())
                {
                    foreach (EarlyCensusObject obj in subjList)
                    {
                        list.Add(obj);
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Backs the same field that GetCensusColLayout returns. Setting it replaces all layouts at
        /// once, as ResetEarlyCensusLayouts does.
        /// </summary>
        public Dictionary<long, Dictionary<long, CensusWorksheetCell>> CensusWorksheetLayout
        {
            get
            { return this._CensusWorksheetLayout; }
            set
            { _CensusWorksheetLayout = value; }
        }

        /// <summary>
        /// Looks up a layout by template ID, or by census year for generic layouts. A missing key
        /// returns a new empty dictionary that is not stored, so adding to it changes nothing. The
        /// layouts must have been reset or built first, because the field starts null.
        /// </summary>
        public Dictionary<long, CensusWorksheetCell> GetCensusLayoutDict(long templatecode)
        {
            if (CensusWorksheetLayout.ContainsKey(templatecode))
            {
                return CensusWorksheetLayout[templatecode];
            }
            return new Dictionary<long, CensusWorksheetCell>();
        }

        /// <summary>
        /// Returns the rows from the last build, or a new empty list when no build has run. The
        /// returned list is the live field, so edits that GenerateCellsLayout makes to the rows
        /// show up here too.
        /// </summary>
        public List<CensusYearRange> GetFreeWhiteYearRanges()
        {
            if (_FreeWhiteYearRanges != null)
            {
                return _FreeWhiteYearRanges;
            }
            return new List<CensusYearRange>();
        }
        public List<CensusYearRange> GetFreeColoredYearRanges()
        {
            if (_FreeColoredYearRanges != null)
            {
                return _FreeColoredYearRanges;
            }
            return new List<CensusYearRange>();
        }
        public List<CensusYearRange> GetSlavesYearRanges()
        {
            if (_SlavesYearRanges != null)
            {
                return _SlavesYearRanges;
            }
            return new List<CensusYearRange>();
        }

        /// <summary>
        /// Returns the same object as the CensusWorksheetLayout property, which is null before the
        /// first reset.
        /// </summary>
        public Dictionary<long, Dictionary<long, CensusWorksheetCell>> GetCensusColLayout()
        {
            return this._CensusWorksheetLayout;
        }
        
        /// <summary>
        /// Starts a fresh build: new empty layouts, birth-year lists and row lists, worksheet
        /// column offsets back to 1, and per-group maximum years and keys back to 0. The overall
        /// maximum, the member list and the column counts are not cleared here;
        /// BuildEarlyCensusLayouts and BuildCensusColumnLayouts set those themselves.
        /// </summary>
        public void ResetEarlyCensusLayouts()
        {
            this.CensusWorksheetLayout = new Dictionary<long, Dictionary<long, CensusWorksheetCell>>();
            this._FreeWhiteBirthYears = new List<int>();
            this._FreeColoredBirthYears = new List<int>();
            this._SlavesBirthYears = new List<int>();
            this._FreeWhiteYearRanges = new List<CensusYearRange>();
            this._FreeColoredYearRanges = new List<CensusYearRange>();
            this._SlavesYearRanges = new List<CensusYearRange>();
            // Offsets start at 1, so the first census's columns begin at worksheet column 1,
            // leaving column 0 free.
            this._FWWkSheetColOffset = 1;
            this._FCWkSheetColOffset = 1;
            this._SLWkSheetColOffset = 1;
            this._MaxEarlyUSYear = 0;
            this._MaxEarlyCanYear = 0;
            this._MaxEarlyNVPEIYear = 0;
            this._MaxEarlyUSYearTemplID = 0;
            this._MaxEarlyCanYearTemplID = 0;
            this._MaxEarlyNVPEIYearTemplID = 0;
        }

        /// <summary>
        /// Prepares the worksheet for a set of censuses in five passes. It builds each base layout
        /// once and sets header labels on every census, then picks the latest base census. Next it
        /// collects the household members of extended-year censuses and derives their layouts from
        /// the latest base layout. Finally it turns the gathered birth years into row ranges. It
        /// resets first, so any earlier build is discarded.
        /// </summary>
        public void BuildEarlyCensusLayouts(List<EarlyCensusObject> censuses)
        {
            this.ResetEarlyCensusLayouts();

            foreach (EarlyCensusObject eco in censuses)
            {
                switch (eco.TemplateID)
                {
                    case Constants.US_1790_Census_Template: // 1790 US Census
                        // Each template's layout is built once even when several censuses share
                        // it, so its birth years are gathered only once. Header labels, by
                        // contrast, are set on every census object.
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1790USEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        // Header labels map a column offset within a population group to the
                        // heading lines of that column. GenerateCellsLayout copies the list whose
                        // key equals the column number.
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M/F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M/F" });
                        // The template is taken from the census whose year ties or beats the
                        // current maximum. For equal years, the later one in the list wins.
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.TemplateID;
                        }
                        break;
                    // 1800 and 1810 use the same headings as 1790: free whites split by sex, and
                    // one combined column each for free colored and slaves.
                    case Constants.US_1800_Census_Template: // 1800 US Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1800USEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M/F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M/F" });
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.US_1810_Census_Template: // 1810 US Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1810USEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M/F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M/F" });
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.US_1820_Census_Template: // 1820 US Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1820USEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        // From 1820 on, free colored and slaves are split into male and female
                        // columns (offsets 0 and 1), matching the cells of the 1820 and later US
                        // layouts.
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { "F" });
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.US_1830_Census_Template: // 1830 US Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1830USEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { "F" });
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.US_1840_Census_Template: // 1840 US Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1840USEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { "F" });
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.CanadaE_1825_Census_Template: // 1825 Lower Canada
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1825LwrCanEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        // The Lower Canada headings split free whites into four columns by sex and
                        // marital state. Free colored and slaves get blank headings, but these
                        // layouts have no such cells, so their column counts are 0 and no columns
                        // are generated for them.
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "M", "Single" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(2, new List<string>() { "F", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(3, new List<string>() { "F", "Single" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { String.Empty });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { String.Empty });
                        // Canadian censuses keep their own maximum year, separate from the US one.
                        // On equal years the later census in the input list wins.
                        if (this._MaxEarlyCanYear <= eco.Year)
                        {
                            this._MaxEarlyCanYear = Math.Max(eco.Year, this._MaxEarlyCanYear);
                            this._MaxEarlyCanYearTemplID = eco.TemplateID;
                        }
                        break;
                    // 1831 reuses the 1825 headings with its own layout.
                    case Constants.CanadaE_1831_Census_Template: // 1831 Lower Canada
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1831LwrCanEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "M", "Single" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(2, new List<string>() { "F", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(3, new List<string>() { "F", "Single" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { String.Empty });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { String.Empty });
                        if (this._MaxEarlyCanYear <= eco.Year)
                        {
                            this._MaxEarlyCanYear = Math.Max(eco.Year, this._MaxEarlyCanYear);
                            this._MaxEarlyCanYearTemplID = eco.TemplateID;
                        }
                        break;
                    // All three 1842 templates use one layout builder, but each is stored under
                    // its own template ID, so up to three copies can exist in one build.
                    case Constants.CanadaWEng_1842_Census_Template: // 1842 Canada West
                    case Constants.CanadaE_1842_Census_Template: // 1842 Canada East
                    case Constants.CanadaFr_1842_Census_Template: // 1842 Canada East (French)
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1842CanEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "M", "Single" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(2, new List<string>() { "F", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(3, new List<string>() { "F", "Single" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { String.Empty });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { String.Empty });
                        if (this._MaxEarlyCanYear <= eco.Year)
                        {
                            this._MaxEarlyCanYear = Math.Max(eco.Year, this._MaxEarlyCanYear);
                            this._MaxEarlyCanYearTemplID = eco.TemplateID;
                        }
                        break;
                    // Nova Scotia and Prince Edward Island censuses share a third maximum,
                    // compared with the US and Canadian ones after this loop.
                    case Constants.CanadaNS_1851_Census_Template: // 1851/2 Nova Scotia Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1851NovaScotiaEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { String.Empty });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { String.Empty });
                        this._MaxEarlyNVPEIYear = Math.Max(eco.Year, this._MaxEarlyNVPEIYear);
                        if (this._MaxEarlyNVPEIYear <= eco.Year)
                        {
                            this._MaxEarlyNVPEIYear = Math.Max(eco.Year, this._MaxEarlyNVPEIYear);
                            this._MaxEarlyNVPEIYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.CanadaNS_1861_Census_Template: // 1861 Nova Scotia Census
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1861NovaScotiaEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "M", "Single" });
                        // Six free-white columns, married, single and widowed for each sex, at
                        // offsets 0 to 5, matching the 1861 Nova Scotia layout.
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(2, new List<string>() { "M", "Widower" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(3, new List<string>() { "F", "Married" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(4, new List<string>() { "F", "Single" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(5, new List<string>() { "F", "Widow" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { String.Empty });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { String.Empty });
                        if (this._MaxEarlyNVPEIYear <= eco.Year)
                        {
                            this._MaxEarlyNVPEIYear = Math.Max(eco.Year, this._MaxEarlyNVPEIYear);
                            this._MaxEarlyNVPEIYearTemplID = eco.TemplateID;
                        }
                        break;
                    case Constants.CanadaPEI_1861_Census_Template: // 1861 PEI
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            CensusWorksheetLayout.Add(eco.TemplateID, Build1861PEIEarlyCensusLayout());
                            FillCensusBirthYears(CensusWorksheetLayout[eco.TemplateID]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { String.Empty });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { String.Empty });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { String.Empty });
                        if (this._MaxEarlyNVPEIYear <= eco.Year)
                        {
                            this._MaxEarlyNVPEIYear = Math.Max(eco.Year, this._MaxEarlyNVPEIYear);
                            this._MaxEarlyNVPEIYearTemplID = eco.TemplateID;
                        }
                        break;
                    // Generic layouts are keyed by census year, so generic censuses of 1800 and
                    // 1810 get separate layouts. The year, not the template ID, is also recorded
                    // as the US maximum key, which keeps later lookups by that key working.
                    case Constants.Generic_HeadHousehold_Template: // Generic
                        if (!CensusWorksheetLayout.ContainsKey(eco.Year))
                        {
                            CensusWorksheetLayout.Add(eco.Year, BuildGenericEarlyCensusLayout(eco.Year));
                            FillCensusBirthYears(CensusWorksheetLayout[eco.Year]);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { "F" });
                        if (this._MaxEarlyUSYear <= eco.Year)
                        {
                            this._MaxEarlyUSYear = Math.Max(eco.Year, this._MaxEarlyUSYear);
                            this._MaxEarlyUSYearTemplID = eco.Year;
                        }
                        break;
                    // Extended-year censuses start with an empty layout, which is filled later
                    // from the latest base layout once that is known. They contribute no birth
                    // years and take no part in the maximum-year tracking.
                    case 50922030587998642: // 1851/2 Canada (East and West)
                    case 50922030588181404: // 1871 Canada
                    case 50922030589086288: // 1851/2 New Brunswick
                    case 50922030589355216: // 1860 US
                    case 50922030589527923: // 1850 US
                        if (!CensusWorksheetLayout.ContainsKey(eco.TemplateID))
                        {
                            Dictionary<long, CensusWorksheetCell> dict = new Dictionary<long, CensusWorksheetCell>();
                            CensusWorksheetLayout.Add(eco.TemplateID, dict);
                        }
                        eco.HeaderLabels = new Dictionary<ECensusType, Dictionary<int, List<string>>>();
                        eco.HeaderLabels.Add(ECensusType.FreeWhite, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeWhite].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.FreeColored, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.FreeColored].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.FreeColored].Add(1, new List<string>() { "F" });
                        eco.HeaderLabels.Add(ECensusType.Slaves, new Dictionary<int, List<string>>());
                        eco.HeaderLabels[ECensusType.Slaves].Add(0, new List<string>() { "M" });
                        eco.HeaderLabels[ECensusType.Slaves].Add(1, new List<string>() { "F" });
                        break;
                    default:
                        break;
                }
            }

            // Recreated here, before CollectYearRanges reads its Count at the end of the method.
            _MemberList = new Dictionary<long, List<CensusHouseholdMember>>();

            // US (including generic) wins ties against the other groups, because only a strictly
            // later year replaces it. Example: US 1840, Canada 1842 and Nova Scotia 1861 give 1861
            // and the Nova Scotia key.
            this._MaxEarlyCensusYear = this._MaxEarlyUSYear;
            this._MaxEarlyCensusTemplateID = this._MaxEarlyUSYearTemplID;
            if (this._MaxEarlyCanYear > this._MaxEarlyCensusYear)
            {
                this._MaxEarlyCensusYear = this._MaxEarlyCanYear;
                this._MaxEarlyCensusTemplateID = this._MaxEarlyCanYearTemplID;
            }
            if (this._MaxEarlyNVPEIYear > this._MaxEarlyCensusYear)
            {
                this._MaxEarlyCensusYear = this._MaxEarlyNVPEIYear;
                this._MaxEarlyCensusTemplateID = this._MaxEarlyNVPEIYearTemplID;
            }

            // Collect household members of the later censuses
            foreach (EarlyCensusObject eco in censuses)
            {
                // Only the five extended-year templates contribute members; every other template
                // falls to the default label.
                switch (eco.TemplateID)
                {
                    case 50922030587998642: // 1851/2 Canada (East and West)
                    case 50922030589086288: // 1851/2 New Brunswick
                    case 50922030589355216: // 1860 US
                    case 50922030589527923: // 1850 US
                    case 50922030588181404: // 1871 Canada
                        // Members are collected only when at least one base early census was
                        // present; otherwise extended censuses contribute nothing.
                        if (this._MaxEarlyCensusYear > 0)
                        {
                            if (!this._MemberList.ContainsKey(eco.TemplateID))
                            {
                                this._MemberList.Add(eco.TemplateID, new List<CensusHouseholdMember>());
                            }
                            // Members of several census objects with the same template are pooled
                            // into one list under that template.
                            foreach (CensusHouseholdMember member in eco.CensusHouseholdMembers)
                            {
                                this._MemberList[eco.TemplateID].Add(member);
                            }
                        }
                        break;
                    default:
                        break;
                }
            }
            // Copy base infotype code selections to later censuses
            foreach (EarlyCensusObject eco in censuses)
            {
                // Second pass over the same censuses. It must come after the maximum is known,
                // because every extended layout is derived from that single base layout.
                switch (eco.TemplateID)
                {
                    case 50922030587998642: // 1851/2 Canada (East and West)
                    case 50922030589086288: // 1851/2 New Brunswick
                    case 50922030589355216: // 1860 US
                    case 50922030589527923: // 1850 US
                    case 50922030588181404: // 1871 Canada
                        if (this._MaxEarlyCensusYear > 0)
                        {
                            // The first cell of the base layout gives the base census year through
                            // its latest birth year. That equals the census year when the cell's
                            // minimum age is 0, and each layout builder here lists a 0-age cell
                            // first.
                            CensusWorksheetCell ec = this.CensusWorksheetLayout[this._MaxEarlyCensusTemplateID].Values.First();
                            int numYears = ec.LatestBirthYear;
                            foreach (KeyValuePair<long, CensusWorksheetCell> kvp in this.CensusWorksheetLayout[this._MaxEarlyCensusTemplateID])
                            {
                                // Ages are shifted by the gap between the extended census year and
                                // the base year, so each derived cell covers the same birth years
                                // as its base cell. Example: base 1840, extended 1850, so the 5-10
                                // cell becomes 15-20, and both give births from 1830 to 1835.
                                int numExtraYears = eco.Year - numYears;
                                int minAge = kvp.Value.MinAge + numExtraYears;
                                int maxAge = kvp.Value.MaxAge + numExtraYears;
                                // Child cells for people born after the base census are added on
                                // the first base cell only, while the extended layout is still
                                // empty, and only when the extended census is later than the base.
                                // Example: base 1840, extended 1850, first cell 0-5 shifted to
                                // 10-15. Then boysMinAge is 9, key 0 covers male ages 0 to 8 in
                                // column 0, and key 1 covers female ages 0 to 9 in column 1.
                                if ((this.CensusWorksheetLayout[eco.TemplateID].Count == 0) && (numExtraYears > 0))
                                {
                                    int boysMinAge = Math.Max(minAge - 1, 0);
                                    this.CensusWorksheetLayout[eco.TemplateID].Add(0, CreateCellModel(0, ECensusType.FreeWhite, eco.Year, 0, 0, boysMinAge - 1, true));
                                    this.CensusWorksheetLayout[eco.TemplateID].Add(1, CreateCellModel(1, ECensusType.FreeWhite, eco.Year, 1, 0, boysMinAge, true));
                                    // Only US base layouts also get free colored child cells,
                                    // under keys 3 and 4 with ages 0 to boysMinAge.
                                    switch (this._MaxEarlyCensusTemplateID)
                                    {
                                        case Constants.US_1790_Census_Template: // 1790 US
                                        case Constants.US_1810_Census_Template: // 1810 US
                                        case Constants.US_1800_Census_Template: // 1800 US
                                        case Constants.US_1820_Census_Template: // 1820 US
                                        case Constants.US_1840_Census_Template: // 1840 US
                                        case Constants.US_1830_Census_Template: // 1830 US
                                            this.CensusWorksheetLayout[eco.TemplateID].Add(3, CreateCellModel(3, ECensusType.FreeColored, eco.Year, 0, 0, boysMinAge, true));
                                            this.CensusWorksheetLayout[eco.TemplateID].Add(4, CreateCellModel(4, ECensusType.FreeColored, eco.Year, 1, 0, boysMinAge, true));
                                            break;
                                        default:
                                            break;
                                    }
                                }
                                // Maps base cells to extended columns. For 1861 Nova Scotia only
                                // base columns 1 and 4 are kept, as columns 0 and 1. For the
                                // Canadian layouts, base columns 1 and 3 become 0 and 1. Other
                                // bases keep their offsets. Base cells in any other column are
                                // left out of the extended layout.
                                switch (this._MaxEarlyCensusTemplateID)
                                {
                                    case Constants.CanadaNS_1861_Census_Template: // 1861 NS
                                        if (kvp.Value.ColOffset == 1)
                                        {
                                            this.CensusWorksheetLayout[eco.TemplateID].Add(kvp.Key, CreateCellModel(kvp.Value.InfoTypeCode, kvp.Value.CensusType, eco.Year, 0, minAge, maxAge, true));
                                        }
                                        else if (kvp.Value.ColOffset == 4)
                                        {
                                            this.CensusWorksheetLayout[eco.TemplateID].Add(kvp.Key, CreateCellModel(kvp.Value.InfoTypeCode, kvp.Value.CensusType, eco.Year, 1, minAge, maxAge, true));
                                        }
                                        break;
                                    case Constants.CanadaFr_1842_Census_Template: // 1842 Canada East (French)
                                    case Constants.CanadaE_1825_Census_Template: // 1825 Lower Canada
                                    case Constants.CanadaE_1842_Census_Template: // 1842 Canada East
                                    case Constants.CanadaE_1831_Census_Template: // 1831 Lower Canada
                                    case Constants.CanadaWEng_1842_Census_Template: // 1842 Canada West
                                        if (kvp.Value.ColOffset == 1)
                                        {
                                            this.CensusWorksheetLayout[eco.TemplateID].Add(kvp.Key, CreateCellModel(kvp.Value.InfoTypeCode, kvp.Value.CensusType, eco.Year, 0, minAge, maxAge, true));
                                        }
                                        else if (kvp.Value.ColOffset == 3)
                                        {
                                            this.CensusWorksheetLayout[eco.TemplateID].Add(kvp.Key, CreateCellModel(kvp.Value.InfoTypeCode, kvp.Value.CensusType, eco.Year, 1, minAge, maxAge, true));
                                        }
                                        break;
                                    default:
                                        // Copied cells keep the base cell's key and
                                        // information-type code, and CreateCellModel derives their
                                        // birth years from the extended year and the shifted ages.
                                        this.CensusWorksheetLayout[eco.TemplateID].Add(kvp.Key, CreateCellModel(kvp.Value.InfoTypeCode, kvp.Value.CensusType, eco.Year, kvp.Value.ColOffset, minAge, maxAge, true));
                                        break;
                                }
                            }
                        }
                        break;
                    default:
                        break;
                }
            }

            // Row ranges are built after all base layouts have added birth years, so every census
            // in the build shares the same rows for each group.
            this.CollectYearRanges(this._FreeWhiteBirthYears, ECensusType.FreeWhite);
            this.CollectYearRanges(this._FreeColoredBirthYears, ECensusType.FreeColored);
            this.CollectYearRanges(this._SlavesBirthYears, ECensusType.Slaves);
        }

        /// <summary>
        /// Turns a latest-first list of distinct birth years into rows. The first year becomes a
        /// one-year row, each later year forms a row with the year before it, and a year below 1000
        /// (from an open 999 maximum age) becomes a "bef." row. Example, 1800 free whites: 1800,
        /// 1790, 1784, 1774, 1755, 801 give the rows 1800, 1790 - 1800, 1784 - 1790, 1774 - 1784,
        /// 1755 - 1774 and bef. 1755.
        /// </summary>
        private void CollectYearRanges(List<int> birthYears, ECensusType censusType)
        {
            int lastYear = 0;
            foreach (int year in birthYears)
            {
                switch (censusType)
                {
                    case ECensusType.FreeWhite:
                        if (this._FreeWhiteYearRanges.Count == 0)
                        {
                            // With extended-year members present, the top free-white row becomes
                            // "After year", running up to 2000. The extended child cells' birth
                            // years match no row, so they keep row index 0 in GenerateCellsLayout
                            // and land in this open row.
                            if (_MemberList.Count > 0)
                            {
                                this._FreeWhiteYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = 2000, YearRangeLabel = "After " + year.ToString() });
                            }
                            else
                            {
                                this._FreeWhiteYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = year, YearRangeLabel = year.ToString() });
                            }
                        }
                        else if (year < 1000)
                        {
                            // For free whites, only the first year below 1000 makes a "bef." row.
                            // A second one, from a base census of a different year, is skipped
                            // because the last row then already starts below 1000. Free colored
                            // and slaves have no such check.
                            if (_FreeWhiteYearRanges.Count > 0)
                            {
                                if (_FreeWhiteYearRanges[_FreeWhiteYearRanges.Count - 1].EarlyYear > 1000)
                                {
                                    this._FreeWhiteYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = lastYear, YearRangeLabel = "bef. " + lastYear.ToString() });
                                }
                            }
                        }
                        else
                        {
                            this._FreeWhiteYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = lastYear, YearRangeLabel = String.Format("{0} - {1}", year, lastYear) });
                        }
                        break;
                    case ECensusType.FreeColored:
                        if (this._FreeColoredYearRanges.Count == 0)
                        {
                            this._FreeColoredYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = year, YearRangeLabel = year.ToString() });
                        }
                        else if (year < 1000)
                        {
                            this._FreeColoredYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = lastYear, YearRangeLabel = "bef. " + lastYear.ToString() });
                        }
                        else
                        {
                            this._FreeColoredYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = lastYear, YearRangeLabel = String.Format("{0} - {1}", year, lastYear) });
                        }
                        break;
                    case ECensusType.Slaves:
                        if (this._SlavesYearRanges.Count == 0)
                        {
                            this._SlavesYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = year, YearRangeLabel = year.ToString() });
                        }
                        else if (year < 1000)
                        {
                            this._SlavesYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = lastYear, YearRangeLabel = "bef. " + lastYear.ToString() });
                        }
                        else
                        {
                            this._SlavesYearRanges.Add(new CensusYearRange() { EarlyYear = year, LaterYear = lastYear, YearRangeLabel = String.Format("{0} - {1}", year, lastYear) });
                        }
                        break;
                    default:
                        break;
                }
                // lastYear carries the previous, later boundary into the next row.
                lastYear = year;
            }
        }

        /// <summary>
        /// Adds each cell's latest and earliest birth year to its group's list, skipping years
        /// already present, then sorts all three lists latest first. It runs once per newly built
        /// layout, so each list ends up as the union over the build. Example: 1790 free-white cells
        /// 0-16, 16-999 and 0-999 add 1790, 1774 and 791.
        /// </summary>
        private void FillCensusBirthYears(Dictionary<long, CensusWorksheetCell> layoutRows)
        {
            foreach (KeyValuePair<long, CensusWorksheetCell> kvp in layoutRows)
            {
                switch (kvp.Value.CensusType)
                {
                    case ECensusType.FreeWhite:
                        if (!this._FreeWhiteBirthYears.Contains(kvp.Value.LatestBirthYear))
                        {
                            this._FreeWhiteBirthYears.Add(kvp.Value.LatestBirthYear);
                        }
                        if (!this._FreeWhiteBirthYears.Contains(kvp.Value.EarliestBirthYear))
                        {
                            this._FreeWhiteBirthYears.Add(kvp.Value.EarliestBirthYear);
                        }
                        break;
                    case ECensusType.FreeColored:
                        if (!this._FreeColoredBirthYears.Contains(kvp.Value.LatestBirthYear))
                        {
                            this._FreeColoredBirthYears.Add(kvp.Value.LatestBirthYear);
                        }
                        if (!this._FreeColoredBirthYears.Contains(kvp.Value.EarliestBirthYear))
                        {
                            this._FreeColoredBirthYears.Add(kvp.Value.EarliestBirthYear);
                        }
                        break;
                    case ECensusType.Slaves:
                        if (!this._SlavesBirthYears.Contains(kvp.Value.LatestBirthYear))
                        {
                            this._SlavesBirthYears.Add(kvp.Value.LatestBirthYear);
                        }
                        if (!this._SlavesBirthYears.Contains(kvp.Value.EarliestBirthYear))
                        {
                            this._SlavesBirthYears.Add(kvp.Value.EarliestBirthYear);
                        }
                        break;
                    default:
                        break;
                }
            }

            // All three lists are re-sorted even when only one changed, so every list is ordered
            // whenever CollectYearRanges reads it.
            this._FreeWhiteBirthYears.Sort(new SortIntDescending());
            this._FreeColoredBirthYears.Sort(new SortIntDescending());
            this._SlavesBirthYears.Sort(new SortIntDescending());
        }

        /// <summary>
        /// Adds a generic layout for one year outside a full build. The layouts must have been
        /// reset first, and Dictionary.Add throws if that year is already present. The layout's
        /// birth years are not added to the row lists.
        /// </summary>
        public void AddEarlyGenericCensusLayout(int year)
        {
            this.CensusWorksheetLayout.Add(year, BuildGenericEarlyCensusLayout(year));
        }

        /// <summary>
        /// Makes one worksheet cell for the age band from MinAge up to, but not including, MaxAge,
        /// in one column of a group. Birth years follow from the census year: earliest = year -
        /// MaxAge and latest = year - MinAge. Example: 1800 with ages 10-16 gives 1784 to 1790. An
        /// upper age of 999 gives a year below 1000, which CollectYearRanges turns into a "bef."
        /// row.
        /// </summary>
        private CensusWorksheetCell CreateCellModel(long infoTypeCode, ECensusType CensusType, int CensusYear, int Col, int MinAge, int MaxAge, bool extended = false)
        {
            CensusWorksheetCell cell = new CensusWorksheetCell();
            cell.InfoTypeCode = infoTypeCode;
            cell.CensusType = CensusType;
            cell.MinAge = MinAge;
            cell.MaxAge = MaxAge;
            cell.ColOffset = Col;
            cell.EarliestBirthYear = CensusYear - MaxAge;
            cell.LatestBirthYear = CensusYear - MinAge;

            // Every call runs an information-type query. Extended cells get an empty hint even
            // when help text exists, so that BuildExtendedColumnCounts can supply member names in
            // its place.
            INFORMATIONTYPE infoItem = _dataService.GetDataAccess().GetInfoType(infoTypeCode);
            if (infoItem != null && !extended)
            {
                cell.HintText = infoItem.HELPTEXT;
            }
            else { cell.HintText = string.Empty; }

            return cell;
        }

        /// <summary>
        /// Each builder returns a new dictionary keyed by the same information-type codes it passes
        /// to CreateCellModel, so stored counts, which GenerateCellsLayout looks up by code, line
        /// up with the cells. In 1790, free white males have two bands in column 0 and females one
        /// band in column 1; free colored and slaves have one all-age band each.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1790USEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714257880, CreateCellModel(50922524714257880, ECensusType.FreeWhite, 1790, 0, 0, 16)}, // Free white males
                {50922524714364101, CreateCellModel(50922524714364101, ECensusType.FreeWhite, 1790, 0, 16, 999)}, // Free white males
                {50922524714400081, CreateCellModel(50922524714400081, ECensusType.FreeWhite, 1790, 1, 0, 999)}, // Free white females
                {50922524714721080, CreateCellModel(50922524714721080, ECensusType.FreeColored, 1790, 0, 0, 999)}, // Free colored
                {50922524714475454, CreateCellModel(50922524714475454, ECensusType.Slaves, 1790, 0, 0, 999)}    // Slaves
            };
        }

        /// <summary>
        /// Five age bands per sex, in columns 0 and 1. The 1810 builder reuses the same codes and
        /// bands, so only the birth years differ, by ten.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1800USEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714295219, CreateCellModel(50922524714295219, ECensusType.FreeWhite, 1800, 0, 0, 10)}, // Free white males
                {50922524714338067, CreateCellModel(50922524714338067, ECensusType.FreeWhite, 1800, 0, 10, 16)}, // Free white males
                {50922524714709381, CreateCellModel(50922524714709381, ECensusType.FreeWhite, 1800, 0, 16, 26)}, // Free white males
                {50922524714529046, CreateCellModel(50922524714529046, ECensusType.FreeWhite, 1800, 0, 26, 45)}, // Free white males
                {50922524714398198, CreateCellModel(50922524714398198, ECensusType.FreeWhite, 1800, 0, 45, 999)}, // Free white males
                {50922524714323589, CreateCellModel(50922524714323589, ECensusType.FreeWhite, 1800, 1, 0, 10)}, // Free white females
                {50922524714225018, CreateCellModel(50922524714225018, ECensusType.FreeWhite, 1800, 1, 10, 16)}, // Free white females
                {50922524714450325, CreateCellModel(50922524714450325, ECensusType.FreeWhite, 1800, 1, 16, 26)}, // Free white females
                {50922524714615985, CreateCellModel(50922524714615985, ECensusType.FreeWhite, 1800, 1, 26, 45)}, // Free white females
                {50922524714357589, CreateCellModel(50922524714357589, ECensusType.FreeWhite, 1800, 1, 45, 999)}, // Free white females
                {50922524714721080, CreateCellModel(50922524714721080, ECensusType.FreeColored, 1800, 0, 0, 999)}, // Free colored
                {50922524714475454, CreateCellModel(50922524714475454, ECensusType.Slaves, 1800, 0, 0, 999)}    // Slaves
            };
        }

        /// <summary>
        /// Same codes and bands as 1800, with 1810 as the year.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1810USEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714295219, CreateCellModel(50922524714295219, ECensusType.FreeWhite, 1810, 0, 0, 10)}, // Free white males
                {50922524714338067, CreateCellModel(50922524714338067, ECensusType.FreeWhite, 1810, 0, 10, 16)}, // Free white males
                {50922524714709381, CreateCellModel(50922524714709381, ECensusType.FreeWhite, 1810, 0, 16, 26)}, // Free white males
                {50922524714529046, CreateCellModel(50922524714529046, ECensusType.FreeWhite, 1810, 0, 26, 45)}, // Free white males
                {50922524714398198, CreateCellModel(50922524714398198, ECensusType.FreeWhite, 1810, 0, 45, 999)}, // Free white males
                {50922524714323589, CreateCellModel(50922524714323589, ECensusType.FreeWhite, 1810, 1, 0, 10)}, // Free white females
                {50922524714225018, CreateCellModel(50922524714225018, ECensusType.FreeWhite, 1810, 1, 10, 16)}, // Free white females
                {50922524714450325, CreateCellModel(50922524714450325, ECensusType.FreeWhite, 1810, 1, 16, 26)}, // Free white females
                {50922524714615985, CreateCellModel(50922524714615985, ECensusType.FreeWhite, 1810, 1, 26, 45)}, // Free white females
                {50922524714357589, CreateCellModel(50922524714357589, ECensusType.FreeWhite, 1810, 1, 45, 999)}, // Free white females
                {50922524714721080, CreateCellModel(50922524714721080, ECensusType.FreeColored, 1810, 0, 0, 999)}, // Free colored
                {50922524714475454, CreateCellModel(50922524714475454, ECensusType.Slaves, 1810, 0, 0, 999)}    // Slaves
            };
        }

        /// <summary>
        /// Adds a 16-18 male band that overlaps the 16-26 band. Both end on birth year 1804, and
        /// GenerateCellsLayout moves the second one down a row and stars both. Free colored and
        /// slaves get four bands per sex, in columns 0 and 1.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1820USEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714295219, CreateCellModel(50922524714295219, ECensusType.FreeWhite, 1820, 0, 0, 10)}, // Free white males
                {50922524714338067, CreateCellModel(50922524714338067, ECensusType.FreeWhite, 1820, 0, 10, 16)}, // Free white males
                {50922524714215524, CreateCellModel(50922524714215524, ECensusType.FreeWhite, 1820, 0, 16, 18)}, // Free white males
                {50922524714709381, CreateCellModel(50922524714709381, ECensusType.FreeWhite, 1820, 0, 16, 26)}, // Free white males
                {50922524714529046, CreateCellModel(50922524714529046, ECensusType.FreeWhite, 1820, 0, 26, 45)}, // Free white males
                {50922524714398198, CreateCellModel(50922524714398198, ECensusType.FreeWhite, 1820, 0, 45, 999)}, // Free white males
                {50922524714323589, CreateCellModel(50922524714323589, ECensusType.FreeWhite, 1820, 1, 0, 10)}, // Free white females
                {50922524714225018, CreateCellModel(50922524714225018, ECensusType.FreeWhite, 1820, 1, 10, 16)}, // Free white females
                {50922524714450325, CreateCellModel(50922524714450325, ECensusType.FreeWhite, 1820, 1, 16, 26)}, // Free white females
                {50922524714615985, CreateCellModel(50922524714615985, ECensusType.FreeWhite, 1820, 1, 26, 45)}, // Free white females
                {50922524714357589, CreateCellModel(50922524714357589, ECensusType.FreeWhite, 1820, 1, 45, 999)}, // Free white females
                {50922524714381432, CreateCellModel(50922524714381432, ECensusType.Slaves, 1820, 0, 0, 14)}, // Boys
                {50922524714619718, CreateCellModel(50922524714619718, ECensusType.Slaves, 1820, 0, 14, 26)},
                {50922524714452001, CreateCellModel(50922524714452001, ECensusType.Slaves, 1820, 0, 26, 45)},
                {50922524714362661, CreateCellModel(50922524714362661, ECensusType.Slaves, 1820, 0, 45, 999)},
                {50922524714722058, CreateCellModel(50922524714722058, ECensusType.Slaves, 1820, 1, 0, 14)}, // Girls
                {50922524714344140, CreateCellModel(50922524714344140, ECensusType.Slaves, 1820, 1, 14, 26)},
                {50922524714653603, CreateCellModel(50922524714653603, ECensusType.Slaves, 1820, 1, 26, 45)},
                {50922524714576406, CreateCellModel(50922524714576406, ECensusType.Slaves, 1820, 1, 45, 999)},
                {50922524714250645, CreateCellModel(50922524714250645, ECensusType.FreeColored, 1820, 0, 0, 14)}, // Boys
                {50922524714585392, CreateCellModel(50922524714585392, ECensusType.FreeColored, 1820, 0, 14, 26)},
                {50922524714456256, CreateCellModel(50922524714456256, ECensusType.FreeColored, 1820, 0, 26, 45)},
                {50922524714310547, CreateCellModel(50922524714310547, ECensusType.FreeColored, 1820, 0, 45, 999)},
                {50922524714273949, CreateCellModel(50922524714273949, ECensusType.FreeColored, 1820, 1, 0, 14)}, // Girls
                {50922524714206862, CreateCellModel(50922524714206862, ECensusType.FreeColored, 1820, 1, 14, 26)},
                {50922524714501062, CreateCellModel(50922524714501062, ECensusType.FreeColored, 1820, 1, 26, 45)},
                {50922524714425904, CreateCellModel(50922524714425904, ECensusType.FreeColored, 1820, 1, 45, 999)}
            };
        }

        /// <summary>
        /// Thirteen bands per sex for free whites, and six per sex for slaves and free colored,
        /// each split into columns 0 and 1. The codes and bands are shared with the 1840 and
        /// generic builders.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1830USEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714548325, CreateCellModel(50922524714548325, ECensusType.FreeWhite, 1830, 0, 0, 5)}, // Free white males
                {50922524714563920, CreateCellModel(50922524714563920, ECensusType.FreeWhite, 1830, 0, 5, 10)}, // Free white males
                {50922524714331389, CreateCellModel(50922524714331389, ECensusType.FreeWhite, 1830, 0, 10, 15)}, // Free white males
                {50922524714286497, CreateCellModel(50922524714286497, ECensusType.FreeWhite, 1830, 0, 15, 20)}, // Free white males
                {50922524714335734, CreateCellModel(50922524714335734, ECensusType.FreeWhite, 1830, 0, 20, 30)}, // Free white males
                {50922524714274442, CreateCellModel(50922524714274442, ECensusType.FreeWhite, 1830, 0, 30, 40)}, // Free white males
                {50922524715120206, CreateCellModel(50922524715120206, ECensusType.FreeWhite, 1830, 0, 40, 50)}, // Free white males
                {50922524715172105, CreateCellModel(50922524715172105, ECensusType.FreeWhite, 1830, 0, 50, 60)}, // Free white males
                {50922524715116232, CreateCellModel(50922524715116232, ECensusType.FreeWhite, 1830, 0, 60, 70)}, // Free white males
                {50922524715024677, CreateCellModel(50922524715024677, ECensusType.FreeWhite, 1830, 0, 70, 80)}, // Free white males
                {50922524715246922, CreateCellModel(50922524715246922, ECensusType.FreeWhite, 1830, 0, 80, 90)}, // Free white males
                {50922524715063432, CreateCellModel(50922524715063432, ECensusType.FreeWhite, 1830, 0, 90, 100)}, // Free white males
                {50922524714890827, CreateCellModel(50922524714890827, ECensusType.FreeWhite, 1830, 0, 100, 999)}, // Free white males
                {50922524715249573, CreateCellModel(50922524715249573, ECensusType.FreeWhite, 1830, 1, 0, 5)}, // Free white females
                {50922524715112390, CreateCellModel(50922524715112390, ECensusType.FreeWhite, 1830, 1, 5, 10)}, // Free white females
                {50922524715054592, CreateCellModel(50922524715054592, ECensusType.FreeWhite, 1830, 1, 10, 15)}, // Free white females
                {50922524714748796, CreateCellModel(50922524714748796, ECensusType.FreeWhite, 1830, 1, 15, 20)}, // Free white females
                {50922524715044198, CreateCellModel(50922524715044198, ECensusType.FreeWhite, 1830, 1, 20, 30)}, // Free white females
                {50922524714806898, CreateCellModel(50922524714806898, ECensusType.FreeWhite, 1830, 1, 30, 40)}, // Free white females
                {50922524714989450, CreateCellModel(50922524714989450, ECensusType.FreeWhite, 1830, 1, 40, 50)}, // Free white females
                {50922524715226459, CreateCellModel(50922524715226459, ECensusType.FreeWhite, 1830, 1, 50, 60)}, // Free white females
                {50922524714733904, CreateCellModel(50922524714733904, ECensusType.FreeWhite, 1830, 1, 60, 70)}, // Free white females
                {50922524715144412, CreateCellModel(50922524715144412, ECensusType.FreeWhite, 1830, 1, 70, 80)}, // Free white females
                {50922524715126408, CreateCellModel(50922524715126408, ECensusType.FreeWhite, 1830, 1, 80, 90)}, // Free white females
                {50922524715181565, CreateCellModel(50922524715181565, ECensusType.FreeWhite, 1830, 1, 90, 100)}, // Free white females
                {50922524714789105, CreateCellModel(50922524714789105, ECensusType.FreeWhite, 1830, 1, 100, 999)}, // Free white females
                {50922524714940656, CreateCellModel(50922524714940656, ECensusType.Slaves, 1830, 0, 0, 10)}, // Boys
                {50922524714765372, CreateCellModel(50922524714765372, ECensusType.Slaves, 1830, 0, 10, 24)},
                {50922524714799894, CreateCellModel(50922524714799894, ECensusType.Slaves, 1830, 0, 24, 36)},
                {50922524714953705, CreateCellModel(50922524714953705, ECensusType.Slaves, 1830, 0, 36, 55)},
                {50922524715089533, CreateCellModel(50922524715089533, ECensusType.Slaves, 1830, 0, 55, 100)},
                {50922524714788954, CreateCellModel(50922524714788954, ECensusType.Slaves, 1830, 0, 100, 999)},
                {50922524714907069, CreateCellModel(50922524714907069, ECensusType.Slaves, 1830, 1, 0, 10)}, // Girls
                {50922524715163289, CreateCellModel(50922524715163289, ECensusType.Slaves, 1830, 1, 10, 24)},
                {50922524714934844, CreateCellModel(50922524714934844, ECensusType.Slaves, 1830, 1, 24, 36)},
                {50922524715054566, CreateCellModel(50922524715054566, ECensusType.Slaves, 1830, 1, 36, 55)},
                {50922524714811460, CreateCellModel(50922524714811460, ECensusType.Slaves, 1830, 1, 55, 100)},
                {50922524714862773, CreateCellModel(50922524714862773, ECensusType.Slaves, 1830, 1, 100, 999)},
                {50922524714843912, CreateCellModel(50922524714843912, ECensusType.FreeColored, 1830, 0, 0, 10)}, // Boys
                {50922524715134709, CreateCellModel(50922524715134709, ECensusType.FreeColored, 1830, 0, 10, 24)},
                {50922524714754784, CreateCellModel(50922524714754784, ECensusType.FreeColored, 1830, 0, 24, 36)},
                {50922524714948744, CreateCellModel(50922524714948744, ECensusType.FreeColored, 1830, 0, 36, 55)},
                {50922524714827260, CreateCellModel(50922524714827260, ECensusType.FreeColored, 1830, 0, 55, 100)},
                {50922524715013674, CreateCellModel(50922524715013674, ECensusType.FreeColored, 1830, 0, 100, 999)},
                {50922524714910874, CreateCellModel(50922524714910874, ECensusType.FreeColored, 1830, 1, 0, 10)}, // Girls
                {50922524715226457, CreateCellModel(50922524715226457, ECensusType.FreeColored, 1830, 1, 10, 24)},
                {50922524714775572, CreateCellModel(50922524714775572, ECensusType.FreeColored, 1830, 1, 24, 36)},
                {50922524714764843, CreateCellModel(50922524714764843, ECensusType.FreeColored, 1830, 1, 36, 55)},
                {50922524715025261, CreateCellModel(50922524715025261, ECensusType.FreeColored, 1830, 1, 55, 100)},
                {50922524714735393, CreateCellModel(50922524714735393, ECensusType.FreeColored, 1830, 1, 100, 999)}
            };
        }

        /// <summary>
        /// Same codes and bands as 1830, with 1840 as the year.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1840USEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714548325, CreateCellModel(50922524714548325, ECensusType.FreeWhite, 1840, 0, 0, 5)}, // Free white males
                {50922524714563920, CreateCellModel(50922524714563920, ECensusType.FreeWhite, 1840, 0, 5, 10)}, // Free white males
                {50922524714331389, CreateCellModel(50922524714331389, ECensusType.FreeWhite, 1840, 0, 10, 15)}, // Free white males
                {50922524714286497, CreateCellModel(50922524714286497, ECensusType.FreeWhite, 1840, 0, 15, 20)}, // Free white males
                {50922524714335734, CreateCellModel(50922524714335734, ECensusType.FreeWhite, 1840, 0, 20, 30)}, // Free white males
                {50922524714274442, CreateCellModel(50922524714274442, ECensusType.FreeWhite, 1840, 0, 30, 40)}, // Free white males
                {50922524715120206, CreateCellModel(50922524715120206, ECensusType.FreeWhite, 1840, 0, 40, 50)}, // Free white males
                {50922524715172105, CreateCellModel(50922524715172105, ECensusType.FreeWhite, 1840, 0, 50, 60)}, // Free white males
                {50922524715116232, CreateCellModel(50922524715116232, ECensusType.FreeWhite, 1840, 0, 60, 70)}, // Free white males
                {50922524715024677, CreateCellModel(50922524715024677, ECensusType.FreeWhite, 1840, 0, 70, 80)}, // Free white males
                {50922524715246922, CreateCellModel(50922524715246922, ECensusType.FreeWhite, 1840, 0, 80, 90)}, // Free white males
                {50922524715063432, CreateCellModel(50922524715063432, ECensusType.FreeWhite, 1840, 0, 90, 100)}, // Free white males
                {50922524714890827, CreateCellModel(50922524714890827, ECensusType.FreeWhite, 1840, 0, 100, 999)}, // Free white males
                {50922524715249573, CreateCellModel(50922524715249573, ECensusType.FreeWhite, 1840, 1, 0, 5)}, // Free white females
                {50922524715112390, CreateCellModel(50922524715112390, ECensusType.FreeWhite, 1840, 1, 5, 10)}, // Free white females
                {50922524715054592, CreateCellModel(50922524715054592, ECensusType.FreeWhite, 1840, 1, 10, 15)}, // Free white females
                {50922524714748796, CreateCellModel(50922524714748796, ECensusType.FreeWhite, 1840, 1, 15, 20)}, // Free white females
                {50922524715044198, CreateCellModel(50922524715044198, ECensusType.FreeWhite, 1840, 1, 20, 30)}, // Free white females
                {50922524714806898, CreateCellModel(50922524714806898, ECensusType.FreeWhite, 1840, 1, 30, 40)}, // Free white females
                {50922524714989450, CreateCellModel(50922524714989450, ECensusType.FreeWhite, 1840, 1, 40, 50)}, // Free white females
                {50922524715226459, CreateCellModel(50922524715226459, ECensusType.FreeWhite, 1840, 1, 50, 60)}, // Free white females
                {50922524714733904, CreateCellModel(50922524714733904, ECensusType.FreeWhite, 1840, 1, 60, 70)}, // Free white females
                {50922524715144412, CreateCellModel(50922524715144412, ECensusType.FreeWhite, 1840, 1, 70, 80)}, // Free white females
                {50922524715126408, CreateCellModel(50922524715126408, ECensusType.FreeWhite, 1840, 1, 80, 90)}, // Free white females
                {50922524715181565, CreateCellModel(50922524715181565, ECensusType.FreeWhite, 1840, 1, 90, 100)}, // Free white females
                {50922524714789105, CreateCellModel(50922524714789105, ECensusType.FreeWhite, 1840, 1, 100, 999)}, // Free white females
                {50922524714940656, CreateCellModel(50922524714940656, ECensusType.Slaves, 1840, 0, 0, 10)}, // Boys
                {50922524714765372, CreateCellModel(50922524714765372, ECensusType.Slaves, 1840, 0, 10, 24)},
                {50922524714799894, CreateCellModel(50922524714799894, ECensusType.Slaves, 1840, 0, 24, 36)},
                {50922524714953705, CreateCellModel(50922524714953705, ECensusType.Slaves, 1840, 0, 36, 55)},
                {50922524715089533, CreateCellModel(50922524715089533, ECensusType.Slaves, 1840, 0, 55, 100)},
                {50922524714788954, CreateCellModel(50922524714788954, ECensusType.Slaves, 1840, 0, 100, 999)},
                {50922524714907069, CreateCellModel(50922524714907069, ECensusType.Slaves, 1840, 1, 0, 10)}, // Girls
                {50922524715163289, CreateCellModel(50922524715163289, ECensusType.Slaves, 1840, 1, 10, 24)},
                {50922524714934844, CreateCellModel(50922524714934844, ECensusType.Slaves, 1840, 1, 24, 36)},
                {50922524715054566, CreateCellModel(50922524715054566, ECensusType.Slaves, 1840, 1, 36, 55)},
                {50922524714811460, CreateCellModel(50922524714811460, ECensusType.Slaves, 1840, 1, 55, 100)},
                {50922524714862773, CreateCellModel(50922524714862773, ECensusType.Slaves, 1840, 1, 100, 999)},
                {50922524714843912, CreateCellModel(50922524714843912, ECensusType.FreeColored, 1840, 0, 0, 10)}, // Boys
                {50922524715134709, CreateCellModel(50922524715134709, ECensusType.FreeColored, 1840, 0, 10, 24)},
                {50922524714754784, CreateCellModel(50922524714754784, ECensusType.FreeColored, 1840, 0, 24, 36)},
                {50922524714948744, CreateCellModel(50922524714948744, ECensusType.FreeColored, 1840, 0, 36, 55)},
                {50922524714827260, CreateCellModel(50922524714827260, ECensusType.FreeColored, 1840, 0, 55, 100)},
                {50922524715013674, CreateCellModel(50922524715013674, ECensusType.FreeColored, 1840, 0, 100, 999)},
                {50922524714910874, CreateCellModel(50922524714910874, ECensusType.FreeColored, 1840, 1, 0, 10)}, // Girls
                {50922524715226457, CreateCellModel(50922524715226457, ECensusType.FreeColored, 1840, 1, 10, 24)},
                {50922524714775572, CreateCellModel(50922524714775572, ECensusType.FreeColored, 1840, 1, 24, 36)},
                {50922524714764843, CreateCellModel(50922524714764843, ECensusType.FreeColored, 1840, 1, 36, 55)},
                {50922524715025261, CreateCellModel(50922524715025261, ECensusType.FreeColored, 1840, 1, 55, 100)},
                {50922524714735393, CreateCellModel(50922524714735393, ECensusType.FreeColored, 1840, 1, 100, 999)}
            };
        }

        /// <summary>
        /// Same codes and bands as 1830 and 1840, computed for any census year.
        /// BuildEarlyCensusLayouts stores the result under that year.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> BuildGenericEarlyCensusLayout(int censusyear)
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714548325, CreateCellModel(50922524714548325, ECensusType.FreeWhite, censusyear, 0, 0, 5)}, // Free white males
                {50922524714563920, CreateCellModel(50922524714563920, ECensusType.FreeWhite, censusyear, 0, 5, 10)}, // Free white males
                {50922524714331389, CreateCellModel(50922524714331389, ECensusType.FreeWhite, censusyear, 0, 10, 15)}, // Free white males
                {50922524714286497, CreateCellModel(50922524714286497, ECensusType.FreeWhite, censusyear, 0, 15, 20)}, // Free white males
                {50922524714335734, CreateCellModel(50922524714335734, ECensusType.FreeWhite, censusyear, 0, 20, 30)}, // Free white males
                {50922524714274442, CreateCellModel(50922524714274442, ECensusType.FreeWhite, censusyear, 0, 30, 40)}, // Free white males
                {50922524715120206, CreateCellModel(50922524715120206, ECensusType.FreeWhite, censusyear, 0, 40, 50)}, // Free white males
                {50922524715172105, CreateCellModel(50922524715172105, ECensusType.FreeWhite, censusyear, 0, 50, 60)}, // Free white males
                {50922524715116232, CreateCellModel(50922524715116232, ECensusType.FreeWhite, censusyear, 0, 60, 70)}, // Free white males
                {50922524715024677, CreateCellModel(50922524715024677, ECensusType.FreeWhite, censusyear, 0, 70, 80)}, // Free white males
                {50922524715246922, CreateCellModel(50922524715246922, ECensusType.FreeWhite, censusyear, 0, 80, 90)}, // Free white males
                {50922524715063432, CreateCellModel(50922524715063432, ECensusType.FreeWhite, censusyear, 0, 90, 100)}, // Free white males
                {50922524714890827, CreateCellModel(50922524714890827, ECensusType.FreeWhite, censusyear, 0, 100, 999)}, // Free white males
                {50922524715249573, CreateCellModel(50922524715249573, ECensusType.FreeWhite, censusyear, 1, 0, 5)}, // Free white females
                {50922524715112390, CreateCellModel(50922524715112390, ECensusType.FreeWhite, censusyear, 1, 5, 10)}, // Free white females
                {50922524715054592, CreateCellModel(50922524715054592, ECensusType.FreeWhite, censusyear, 1, 10, 15)}, // Free white females
                {50922524714748796, CreateCellModel(50922524714748796, ECensusType.FreeWhite, censusyear, 1, 15, 20)}, // Free white females
                {50922524715044198, CreateCellModel(50922524715044198, ECensusType.FreeWhite, censusyear, 1, 20, 30)}, // Free white females
                {50922524714806898, CreateCellModel(50922524714806898, ECensusType.FreeWhite, censusyear, 1, 30, 40)}, // Free white females
                {50922524714989450, CreateCellModel(50922524714989450, ECensusType.FreeWhite, censusyear, 1, 40, 50)}, // Free white females
                {50922524715226459, CreateCellModel(50922524715226459, ECensusType.FreeWhite, censusyear, 1, 50, 60)}, // Free white females
                {50922524714733904, CreateCellModel(50922524714733904, ECensusType.FreeWhite, censusyear, 1, 60, 70)}, // Free white females
                {50922524715144412, CreateCellModel(50922524715144412, ECensusType.FreeWhite, censusyear, 1, 70, 80)}, // Free white females
                {50922524715126408, CreateCellModel(50922524715126408, ECensusType.FreeWhite, censusyear, 1, 80, 90)}, // Free white females
                {50922524715181565, CreateCellModel(50922524715181565, ECensusType.FreeWhite, censusyear, 1, 90, 100)}, // Free white females
                {50922524714789105, CreateCellModel(50922524714789105, ECensusType.FreeWhite, censusyear, 1, 100, 999)}, // Free white females
                {50922524714940656, CreateCellModel(50922524714940656, ECensusType.Slaves, censusyear, 0, 0, 10)}, // Boys
                {50922524714765372, CreateCellModel(50922524714765372, ECensusType.Slaves, censusyear, 0, 10, 24)},
                {50922524714799894, CreateCellModel(50922524714799894, ECensusType.Slaves, censusyear, 0, 24, 36)},
                {50922524714953705, CreateCellModel(50922524714953705, ECensusType.Slaves, censusyear, 0, 36, 55)},
                {50922524715089533, CreateCellModel(50922524715089533, ECensusType.Slaves, censusyear, 0, 55, 100)},
                {50922524714788954, CreateCellModel(50922524714788954, ECensusType.Slaves, censusyear, 0, 100, 999)},
                {50922524714907069, CreateCellModel(50922524714907069, ECensusType.Slaves, censusyear, 1, 0, 10)}, // Girls
                {50922524715163289, CreateCellModel(50922524715163289, ECensusType.Slaves, censusyear, 1, 10, 24)},
                {50922524714934844, CreateCellModel(50922524714934844, ECensusType.Slaves, censusyear, 1, 24, 36)},
                {50922524715054566, CreateCellModel(50922524715054566, ECensusType.Slaves, censusyear, 1, 36, 55)},
                {50922524714811460, CreateCellModel(50922524714811460, ECensusType.Slaves, censusyear, 1, 55, 100)},
                {50922524714862773, CreateCellModel(50922524714862773, ECensusType.Slaves, censusyear, 1, 100, 999)},
                {50922524714843912, CreateCellModel(50922524714843912, ECensusType.FreeColored, censusyear, 0, 0, 10)}, // Boys
                {50922524715134709, CreateCellModel(50922524715134709, ECensusType.FreeColored, censusyear, 0, 10, 24)},
                {50922524714754784, CreateCellModel(50922524714754784, ECensusType.FreeColored, censusyear, 0, 24, 36)},
                {50922524714948744, CreateCellModel(50922524714948744, ECensusType.FreeColored, censusyear, 0, 36, 55)},
                {50922524714827260, CreateCellModel(50922524714827260, ECensusType.FreeColored, censusyear, 0, 55, 100)},
                {50922524715013674, CreateCellModel(50922524715013674, ECensusType.FreeColored, censusyear, 0, 100, 999)},
                {50922524714910874, CreateCellModel(50922524714910874, ECensusType.FreeColored, censusyear, 1, 0, 10)}, // Girls
                {50922524715226457, CreateCellModel(50922524715226457, ECensusType.FreeColored, censusyear, 1, 10, 24)},
                {50922524714775572, CreateCellModel(50922524714775572, ECensusType.FreeColored, censusyear, 1, 24, 36)},
                {50922524714764843, CreateCellModel(50922524714764843, ECensusType.FreeColored, censusyear, 1, 36, 55)},
                {50922524715025261, CreateCellModel(50922524715025261, ECensusType.FreeColored, censusyear, 1, 55, 100)},
                {50922524714735393, CreateCellModel(50922524714735393, ECensusType.FreeColored, censusyear, 1, 100, 999)}
            };
        }

        /// <summary>
        /// Free whites only, in columns 0 to 3. Bands in different columns overlap by age, but
        /// bands in the same column do not, since GenerateCellsLayout lays out each column
        /// separately. Column 0 starts at age 18 and column 2 at age 14, so their top rows stay
        /// empty.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1825LwrCanEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524721065670, CreateCellModel(50922524721065670, ECensusType.FreeWhite, 1825, 1, 0, 6)}, //"M1M Males under 6 yrs"
                {50922524721203466, CreateCellModel(50922524721203466, ECensusType.FreeWhite, 1825, 1, 6, 14)}, //"M2M Males between 6 and 14 yrs"
                {50922524721537923, CreateCellModel(50922524721537923, ECensusType.FreeWhite, 1825, 1, 14, 18)}, //"M3M Males between 14 and 18 yrs"
                {50922524721176968, CreateCellModel(50922524721176968, ECensusType.FreeWhite, 1825, 1, 18, 25)}, //"M4M Males between 18 and 25 yrs"
                {50922524721577912, CreateCellModel(50922524721577912, ECensusType.FreeWhite, 1825, 0, 18, 25)}, //"M4S Males between 18 and 25 yrs"
                {50922524721042718, CreateCellModel(50922524721042718, ECensusType.FreeWhite, 1825, 1, 25, 40)}, //"M5M Males between 25 and 40 yrs"
                {50922524721616728, CreateCellModel(50922524721616728, ECensusType.FreeWhite, 1825, 0, 25, 40)}, //"M5S Males between 25 and 40 yrs"
                {50922524721036254, CreateCellModel(50922524721036254, ECensusType.FreeWhite, 1825, 1, 40, 60)}, //"M6M Males between 40 and 60 yrs"
                {50922524721856116, CreateCellModel(50922524721856116, ECensusType.FreeWhite, 1825, 0, 40, 60)}, //"M6S Males between 40 and 60 yrs"
                {50922524721119701, CreateCellModel(50922524721119701, ECensusType.FreeWhite, 1825, 1, 60, 999)}, //"M7M Males over 60 yrs"
                {50922524721671249, CreateCellModel(50922524721671249, ECensusType.FreeWhite, 1825, 0, 60, 999)}, //"M7S Males over 60 yrs"
                {75406816449321904, CreateCellModel(75406816449321904, ECensusType.FreeWhite, 1825, 3, 0, 14)}, //"S1F Females under 14 yrs"
                {50922524721871229, CreateCellModel(50922524721871229, ECensusType.FreeWhite, 1825, 3, 14, 45)}, //"S2F Females over 14 yrs"
                {50922524721991566, CreateCellModel(50922524721991566, ECensusType.FreeWhite, 1825, 2, 14, 45)}, //"S2M Males over 14 yrs"
                {50922524721680132, CreateCellModel(50922524721680132, ECensusType.FreeWhite, 1825, 3, 45, 999)}, //"S3F Females over 45 yrs"
                {50922524721765954, CreateCellModel(50922524721765954, ECensusType.FreeWhite, 1825, 2, 45, 999)} //"S3M Males over 45 yrs"
            };
        }
        /// <summary>
        /// Same arrangement as 1825, for 1831. Two of its codes, in the 14-18 bands, are also used
        /// by the 1842 layout, and its under-14 female band has a code of its own.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1831LwrCanEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
            {50922524721065670, CreateCellModel(50922524721065670, ECensusType.FreeWhite, 1831, 1, 0, 6)}, //"M1M Males under 6 yrs"
            {50922524721203466, CreateCellModel(50922524721203466, ECensusType.FreeWhite, 1831, 1, 6, 14)}, //"M2M Males between 6 and 14 yrs"
            {74567535853702830, CreateCellModel(74567535853702830, ECensusType.FreeWhite, 1831, 0, 14, 18)}, //"M3S Males, grs names males under 14 bt 14 and 18"
            {74567578093816304, CreateCellModel(74567578093816304, ECensusType.FreeWhite, 1831, 1, 14, 18)}, //"M3M Males, grs names males under 14 bt 14 and 18"
            {50922524721577912, CreateCellModel(50922524721577912, ECensusType.FreeWhite, 1831, 0, 18, 25)}, //"M4S Males between 18 and 25 yrs"
            {50922524721176968, CreateCellModel(50922524721176968, ECensusType.FreeWhite, 1831, 1, 18, 25)}, //"M4M Males between 18 and 25 yrs"
            {50922524721616728, CreateCellModel(50922524721616728, ECensusType.FreeWhite, 1831, 0, 25, 40)}, //"M5S Males between 25 and 40 yrs"
            {50922524721042718, CreateCellModel(50922524721042718, ECensusType.FreeWhite, 1831, 1, 25, 40)}, //"M5M Males between 25 and 40 yrs"
            {50922524721856116, CreateCellModel(50922524721856116, ECensusType.FreeWhite, 1831, 0, 40, 60)}, //"M6S Males between 40 and 60 yrs"
            {50922524721036254, CreateCellModel(50922524721036254, ECensusType.FreeWhite, 1831, 1, 40, 60)}, //"M6M Males between 40 and 60 yrs"
            {50922524721671249, CreateCellModel(50922524721671249, ECensusType.FreeWhite, 1831, 0, 60, 999)}, //"M7S Males over 60 yrs"
            {50922524721119701, CreateCellModel(50922524721119701, ECensusType.FreeWhite, 1831, 1, 60, 999)}, //"M7M Males over 60 yrs"
            {50922524721668608, CreateCellModel(50922524721668608, ECensusType.FreeWhite, 1831, 3, 0, 14)}, //"S1F Females under 14 yrs"
            {50922524721991566, CreateCellModel(50922524721991566, ECensusType.FreeWhite, 1831, 2, 14, 45)}, //"S2M Males over 14 yrs"
            {50922524721871229, CreateCellModel(50922524721871229, ECensusType.FreeWhite, 1831, 3, 14, 45)}, //"S2F Females over 14 yrs"
            {50922524721765954, CreateCellModel(50922524721765954, ECensusType.FreeWhite, 1831, 2, 45, 999)}, //"S3M Males over 45 yrs"
            {50922524721680132, CreateCellModel(50922524721680132, ECensusType.FreeWhite, 1831, 3, 45, 999)} //"S3F Females over 45 yrs"
            };
        }
        /// <summary>
        /// Same four-column scheme, with 1842 bands: column 1 has seven bands from birth, column 3
        /// four, and columns 0 and 2 start at age 14. All three 1842 templates share it.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1842CanEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
            {74567342400833838, CreateCellModel(74567342400833838, ECensusType.FreeWhite, 1842, 1, 0, 5)}, //"M1M Males under 5 yrs"
            {74567433009291882, CreateCellModel(74567433009291882, ECensusType.FreeWhite, 1842, 3, 0, 5)}, //"S1F Females under 5 yrs"
            {74567466927919244, CreateCellModel(74567466927919244, ECensusType.FreeWhite, 1842, 1, 5, 14)}, //"M2M Males, grs names males 5 bt 5 and 14"
            {74567489991371070, CreateCellModel(74567489991371070, ECensusType.FreeWhite, 1842, 3, 5, 14)}, //"S2F Females, grs names females 5 bt 5 and 14"
            {74567535853702830, CreateCellModel(74567535853702830, ECensusType.FreeWhite, 1842, 0, 14, 18)}, //"M3S Males, grs names males 14 bt 14 and 18"
            {74567578093816304, CreateCellModel(74567578093816304, ECensusType.FreeWhite, 1842, 1, 14, 18)}, //"M3M Males, grs names males 14 bt 14 and 18"
            {74567633856070321, CreateCellModel(74567633856070321, ECensusType.FreeWhite, 1842, 0, 18, 21)}, //"M4S Males, grs names males 18 bt 18 and 21"
            {74567658349245600, CreateCellModel(74567658349245600, ECensusType.FreeWhite, 1842, 1, 18, 21)}, //"M4M Males, grs names males 18 bt 18 and 21"
            {74567680976254644, CreateCellModel(74567680976254644, ECensusType.FreeWhite, 1842, 0, 21, 30)}, //"M5S Males, grs names males 21 bt 21 and 30"
            {74567711623759318, CreateCellModel(74567711623759318, ECensusType.FreeWhite, 1842, 1, 21, 30)}, //"M5M Males, grs names males 21 bt 21 and 30"
            {74567730022535003, CreateCellModel(74567730022535003, ECensusType.FreeWhite, 1842, 0, 30, 60)}, //"M6S Males, grs names males 30 bt 30 and 60"
            {74567752330172430, CreateCellModel(74567752330172430, ECensusType.FreeWhite, 1842, 1, 30, 60)}, //"M6M Males, grs names males 30 bt 30 and 60"
            {74567770791502963, CreateCellModel(74567770791502963, ECensusType.FreeWhite, 1842, 0, 60, 999)}, //"M7S Males over 60 yrs"
            {74567794388055362, CreateCellModel(74567794388055362, ECensusType.FreeWhite, 1842, 1, 60, 999)}, //"M7M Males over 60 yrs"
            {74567814291820836, CreateCellModel(74567814291820836, ECensusType.FreeWhite, 1842, 2, 14, 45)}, //"S2M Males, grs names males 14 bt 14 and 45"
            {74567856534090812, CreateCellModel(74567856534090812, ECensusType.FreeWhite, 1842, 3, 14, 45)}, //"S2F Females, grs names females 14 bt 14 and 45"
            {74567877877628123, CreateCellModel(74567877877628123, ECensusType.FreeWhite, 1842, 2, 45, 999)}, //"S3M Males over 45 yrs"
            {74567901007396396, CreateCellModel(74567901007396396, ECensusType.FreeWhite, 1842, 3, 45, 999)} //"S3F Females over 45 yrs"
            };
        }
        /// <summary>
        /// Six bands per sex, males in column 0 and females in column 1. Several codes are shared
        /// with the US builders, and the rest belong to this layout alone.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1851NovaScotiaEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {50922524714295219, CreateCellModel(50922524714295219, ECensusType.FreeWhite, 1851, 0, 0, 10)}, // Free white males
                {50922524714323589, CreateCellModel(50922524714323589, ECensusType.FreeWhite, 1851, 1, 0, 10)}, // Free white females
                {117056746103813107, CreateCellModel(117056746103813107, ECensusType.FreeWhite, 1851, 0, 10, 20)}, // Free white males
                {117056672880620432, CreateCellModel(117056672880620432, ECensusType.FreeWhite, 1851, 1, 10, 20)}, // Free white females
                {50922524714335734, CreateCellModel(50922524714335734, ECensusType.FreeWhite, 1851, 0, 20, 30)}, // Free white males
                {50922524715044198, CreateCellModel(50922524715044198, ECensusType.FreeWhite, 1851, 1, 20, 30)}, // Free white females
                {50922524714274442, CreateCellModel(50922524714274442, ECensusType.FreeWhite, 1851, 0, 30, 40)}, // Free white males
                {50922524714806898, CreateCellModel(50922524714806898, ECensusType.FreeWhite, 1851, 1, 30, 40)}, // Free white females
                {50922524715120206, CreateCellModel(50922524715120206, ECensusType.FreeWhite, 1851, 0, 40, 50)}, // Free white males
                {50922524714989450, CreateCellModel(50922524714989450, ECensusType.FreeWhite, 1851, 1, 40, 50)}, // Free white females
                {117056794701532246, CreateCellModel(117056794701532246, ECensusType.FreeWhite, 1851, 0, 50, 999)}, // Free white males
                {117056814095622746, CreateCellModel(117056814095622746, ECensusType.FreeWhite, 1851, 1, 50, 999)} // Free white females
            };
        }
        /// <summary>
        /// Free whites in six columns, 0 to 5, matching the six 1861 Nova Scotia headings.
        /// Single-year bands under 5 and the 5-10 band exist only in columns 1 and 4. Columns 0 and
        /// 3 start at 10, and columns 2 and 5 at 15. From 20 up, every column has ten-year bands
        /// ending in 100 and over. As a base, only columns 1 and 4 carry over to extended censuses.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1861NovaScotiaEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {117060320721442802, CreateCellModel(117060320721442802, ECensusType.FreeWhite, 1861, 1, 0, 1)}, // under 1
                {117060337148720314, CreateCellModel(117060337148720314, ECensusType.FreeWhite, 1861, 4, 0, 1)}, // under 1
                {117060070737346085, CreateCellModel(117060070737346085, ECensusType.FreeWhite, 1861, 1, 1, 2)}, // 1
                {117060104249374417, CreateCellModel(117060104249374417, ECensusType.FreeWhite, 1861, 4, 1, 2)}, // 1
                {117060180556147821, CreateCellModel(117060180556147821, ECensusType.FreeWhite, 1861, 1, 2, 3)}, // 2
                {117060205165898954, CreateCellModel(117060205165898954, ECensusType.FreeWhite, 1861, 4, 2, 3)}, // 2
                {117060622943951309, CreateCellModel(117060622943951309, ECensusType.FreeWhite, 1861, 1, 3, 4)}, // 3
                {117060634695144787, CreateCellModel(117060634695144787, ECensusType.FreeWhite, 1861, 4, 3, 4)}, // 3
                {117060685981145958, CreateCellModel(117060685981145958, ECensusType.FreeWhite, 1861, 1, 4, 5)}, // 4
                {117060698846565293, CreateCellModel(117060698846565293, ECensusType.FreeWhite, 1861, 4, 4, 5)}, // 4
                {117060757275337220, CreateCellModel(117060757275337220, ECensusType.FreeWhite, 1861, 1, 5, 10)}, // 5/9
                {117060769700479821, CreateCellModel(117060769700479821, ECensusType.FreeWhite, 1861, 4, 5, 10)}, // 5/9
                {117060827366743602, CreateCellModel(117060827366743602, ECensusType.FreeWhite, 1861, 0, 10, 15)}, // 10/14
                {117060843138631440, CreateCellModel(117060843138631440, ECensusType.FreeWhite, 1861, 1, 10, 15)}, // 10/14
                {117060862568112534, CreateCellModel(117060862568112534, ECensusType.FreeWhite, 1861, 3, 10, 15)}, // 10/14
                {117060877485458294, CreateCellModel(117060877485458294, ECensusType.FreeWhite, 1861, 4, 10, 15)}, // 10/14
                {117060926518475958, CreateCellModel(117060926518475958, ECensusType.FreeWhite, 1861, 0, 15, 20)}, // 15/19
                {117060945586848048, CreateCellModel(117060945586848048, ECensusType.FreeWhite, 1861, 1, 15, 20)}, // 15/19
                {117060959992437996, CreateCellModel(117060959992437996, ECensusType.FreeWhite, 1861, 2, 15, 20)}, // 15/19
                {117061002464383134, CreateCellModel(117061002464383134, ECensusType.FreeWhite, 1861, 3, 15, 20)}, // 15/19
                {117061025362124377, CreateCellModel(117061025362124377, ECensusType.FreeWhite, 1861, 4, 15, 20)}, // 15/19
                {117061036622268137, CreateCellModel(117061036622268137, ECensusType.FreeWhite, 1861, 5, 15, 20)}, // 15/19
                {117061115564028898, CreateCellModel(117061115564028898, ECensusType.FreeWhite, 1861, 0, 20, 30)}, // 20/29
                {117061130598711566, CreateCellModel(117061130598711566, ECensusType.FreeWhite, 1861, 1, 20, 30)}, // 20/29
                {117061139210710950, CreateCellModel(117061139210710950, ECensusType.FreeWhite, 1861, 2, 20, 30)}, // 20/29
                {117061142746342366, CreateCellModel(117061142746342366, ECensusType.FreeWhite, 1861, 3, 20, 30)}, // 20/29
                {117061144927177492, CreateCellModel(117061144927177492, ECensusType.FreeWhite, 1861, 4, 20, 30)}, // 20/29
                {117061147251029643, CreateCellModel(117061147251029643, ECensusType.FreeWhite, 1861, 5, 20, 30)}, // 20/29
                {117061152335868382, CreateCellModel(117061152335868382, ECensusType.FreeWhite, 1861, 0, 30, 40)}, // 30/39
                {117061156022892979, CreateCellModel(117061156022892979, ECensusType.FreeWhite, 1861, 1, 30, 40)}, // 30/39
                {117061157503041873, CreateCellModel(117061157503041873, ECensusType.FreeWhite, 1861, 2, 30, 40)}, // 30/39
                {117061159067847748, CreateCellModel(117061159067847748, ECensusType.FreeWhite, 1861, 3, 30, 40)}, // 30/39
                {117061160498033986, CreateCellModel(117061160498033986, ECensusType.FreeWhite, 1861, 4, 30, 40)}, // 30/39
                {117061164453664779, CreateCellModel(117061164453664779, ECensusType.FreeWhite, 1861, 5, 30, 40)}, // 30/39
                {117061169030466532, CreateCellModel(117061169030466532, ECensusType.FreeWhite, 1861, 0, 40, 50)}, // 40/49
                {117061170872699913, CreateCellModel(117061170872699913, ECensusType.FreeWhite, 1861, 1, 40, 50)}, // 40/49
                {117061172347981251, CreateCellModel(117061172347981251, ECensusType.FreeWhite, 1861, 2, 40, 50)}, // 40/49
                {117061174107263732, CreateCellModel(117061174107263732, ECensusType.FreeWhite, 1861, 3, 40, 50)}, // 40/49
                {117061175515491789, CreateCellModel(117061175515491789, ECensusType.FreeWhite, 1861, 4, 40, 50)}, // 40/49
                {117061176942217251, CreateCellModel(117061176942217251, ECensusType.FreeWhite, 1861, 5, 40, 50)}, // 40/49
                {117061181371682565, CreateCellModel(117061181371682565, ECensusType.FreeWhite, 1861, 0, 50, 60)}, // 50/59
                {117061182902368522, CreateCellModel(117061182902368522, ECensusType.FreeWhite, 1861, 1, 50, 60)}, // 50/59
                {117061184291360834, CreateCellModel(117061184291360834, ECensusType.FreeWhite, 1861, 2, 50, 60)}, // 50/59
                {117061185805528818, CreateCellModel(117061185805528818, ECensusType.FreeWhite, 1861, 3, 50, 60)}, // 50/59
                {117061189291091306, CreateCellModel(117061189291091306, ECensusType.FreeWhite, 1861, 4, 50, 60)}, // 50/59
                {117061190524077858, CreateCellModel(117061190524077858, ECensusType.FreeWhite, 1861, 5, 50, 60)}, // 50/59
                {117061195498064476, CreateCellModel(117061195498064476, ECensusType.FreeWhite, 1861, 0, 60, 70)}, // 60/69
                {117061211019605002, CreateCellModel(117061211019605002, ECensusType.FreeWhite, 1861, 1, 60, 70)}, // 60/69
                {117061213095177344, CreateCellModel(117061213095177344, ECensusType.FreeWhite, 1861, 2, 60, 70)}, // 60/69
                {117061214404490897, CreateCellModel(117061214404490897, ECensusType.FreeWhite, 1861, 3, 60, 70)}, // 60/69
                {117061215860862748, CreateCellModel(117061215860862748, ECensusType.FreeWhite, 1861, 4, 60, 70)}, // 60/69
                {117061217227838758, CreateCellModel(117061217227838758, ECensusType.FreeWhite, 1861, 5, 60, 70)}, // 60/69
                {117061223615363459, CreateCellModel(117061223615363459, ECensusType.FreeWhite, 1861, 0, 70, 80)}, // 70/79
                {117061224954704994, CreateCellModel(117061224954704994, ECensusType.FreeWhite, 1861, 1, 70, 80)}, // 70/79
                {117061226048998106, CreateCellModel(117061226048998106, ECensusType.FreeWhite, 1861, 2, 70, 80)}, // 70/79
                {117061227299350771, CreateCellModel(117061227299350771, ECensusType.FreeWhite, 1861, 3, 70, 80)}, // 70/79
                {117061228661925957, CreateCellModel(117061228661925957, ECensusType.FreeWhite, 1861, 4, 70, 80)}, // 70/79
                {117061230075960836, CreateCellModel(117061230075960836, ECensusType.FreeWhite, 1861, 5, 70, 80)}, // 70/79
                {117061234136682723, CreateCellModel(117061234136682723, ECensusType.FreeWhite, 1861, 0, 80, 90)}, // 80/89
                {117062096426957589, CreateCellModel(117062096426957589, ECensusType.FreeWhite, 1861, 1, 80, 90)}, // 80/89
                {117062099091843468, CreateCellModel(117062099091843468, ECensusType.FreeWhite, 1861, 2, 80, 90)}, // 80/89
                {117062100546679963, CreateCellModel(117062100546679963, ECensusType.FreeWhite, 1861, 3, 80, 90)}, // 80/89
                {117062102022847974, CreateCellModel(117062102022847974, ECensusType.FreeWhite, 1861, 4, 80, 90)}, // 80/89
                {117062103356544085, CreateCellModel(117062103356544085, ECensusType.FreeWhite, 1861, 5, 80, 90)}, // 80/89
                {117062109095147928, CreateCellModel(117062109095147928, ECensusType.FreeWhite, 1861, 0, 90, 100)}, // 90/99
                {117062112220367392, CreateCellModel(117062112220367392, ECensusType.FreeWhite, 1861, 1, 90, 100)}, // 90/99
                {117062113487738729, CreateCellModel(117062113487738729, ECensusType.FreeWhite, 1861, 2, 90, 100)}, // 90/99
                {117062117736529389, CreateCellModel(117062117736529389, ECensusType.FreeWhite, 1861, 3, 90, 100)}, // 90/99
                {117062119153371488, CreateCellModel(117062119153371488, ECensusType.FreeWhite, 1861, 4, 90, 100)}, // 90/99
                {117062120450327806, CreateCellModel(117062120450327806, ECensusType.FreeWhite, 1861, 5, 90, 100)}, // 90/99
                {117062124506481884, CreateCellModel(117062124506481884, ECensusType.FreeWhite, 1861, 0, 100, 999)}, // 100+
                {117062125825177737, CreateCellModel(117062125825177737, ECensusType.FreeWhite, 1861, 1, 100, 999)}, // 100+
                {117062127010295747, CreateCellModel(117062127010295747, ECensusType.FreeWhite, 1861, 2, 100, 999)}, // 100+
                {117062128253019235, CreateCellModel(117062128253019235, ECensusType.FreeWhite, 1861, 3, 100, 999)}, // 100+
                {117062129808960209, CreateCellModel(117062129808960209, ECensusType.FreeWhite, 1861, 4, 100, 999)}, // 100+
                {117062131236042827, CreateCellModel(117062131236042827, ECensusType.FreeWhite, 1861, 5, 100, 999)} // 100+
            };
        }
        /// <summary>
        /// Six bands per sex, males in column 0 and females in column 1.
        /// </summary>
        private Dictionary<long, CensusWorksheetCell> Build1861PEIEarlyCensusLayout()
        {
            return new Dictionary<long, CensusWorksheetCell>()
            {
                {76383855956278125, CreateCellModel(76383855956278125, ECensusType.FreeWhite, 1861, 0, 0, 5)}, // Free white males
                {76383890054567137, CreateCellModel(76383890054567137, ECensusType.FreeWhite, 1861, 0, 5, 16)}, // Free white males
                {76383924771024774, CreateCellModel(76383924771024774, ECensusType.FreeWhite, 1861, 0, 16, 21)}, // Free white males
                {76383942938153251, CreateCellModel(76383942938153251, ECensusType.FreeWhite, 1861, 0, 21, 45)}, // Free white males
                {76383955993348506, CreateCellModel(76383955993348506, ECensusType.FreeWhite, 1861, 0, 45, 60)}, // Free white males
                {76383970519567245, CreateCellModel(76383970519567245, ECensusType.FreeWhite, 1861, 0, 60, 999)}, // Free white males
                {76384036474758800, CreateCellModel(76384036474758800, ECensusType.FreeWhite, 1861, 1, 0, 5)}, // Free white females
                {76384060112459129, CreateCellModel(76384060112459129, ECensusType.FreeWhite, 1861, 1, 5, 16)}, // Free white females
                {76384081400946188, CreateCellModel(76384081400946188, ECensusType.FreeWhite, 1861, 1, 16, 21)}, // Free white females
                {76384095806444160, CreateCellModel(76384095806444160, ECensusType.FreeWhite, 1861, 1, 21, 45)}, // Free white females
                {76384110253283900, CreateCellModel(76384110253283900, ECensusType.FreeWhite, 1861, 1, 45, 60)}, // Free white females
                {76384144051253421, CreateCellModel(76384144051253421, ECensusType.FreeWhite, 1861, 1, 60, 999)} // Free white females
            };
        }

#region Census Column Layout Methods
        /// <summary>
        /// Builds one worksheet column. For each cell of the given group and column, it finds the
        /// rows matching the cell's birth years and makes a RowSpan with the count and hint. It
        /// then stretches the last span to the bottom row and attaches the heading for that column.
        /// Rows are the group's year ranges, latest first, so TopRow is the row of the cell's
        /// latest birth year and Span runs down to its earliest. Any exception is logged and shown,
        /// and the column is then not added.
        /// </summary>
        private void GenerateCellsLayout(EarlyCensusObject eco, CensusColumnLayout colLayout,
            ECensusType censusType, int colOffset, Dictionary<long, MemberCount> counts, Dictionary<long, CensusWorksheetCell> censusInfo)
        {
            try
            {
                // The rows are the shared field lists, not copies, so the edits below change them
                // for every later column and census in the build.
                List<CensusYearRange> yearRanges = null;
                switch (censusType)
                {
                    case ECensusType.FreeWhite:
                        yearRanges = this._FreeWhiteYearRanges;
                        break;
                    case ECensusType.FreeColored:
                        yearRanges = this._FreeColoredYearRanges;
                        break;
                    case ECensusType.Slaves:
                        yearRanges = this._SlavesYearRanges;
                        break;
                    default:
                        // A group that is not one of the three known ones produces no column.
                        return;
                }

                // CensusColumnNo is the column offset within the group, which is also the key used
                // below to pick the heading.
                CensusColumnCells colCells = new CensusColumnCells();
                colCells.CensusColumnNo = colOffset;

                foreach (KeyValuePair<long, CensusWorksheetCell> kvp in censusInfo)
                {
                    if (kvp.Value.CensusType == censusType && kvp.Value.ColOffset == colOffset)
                    {
                        int earlyYear = kvp.Value.EarliestBirthYear;
                        int lateYear = kvp.Value.LatestBirthYear;
                        int firstIndex = 0;
                        int lastIndex = 0;
                        // firstIndex ends at the row whose EarlyYear equals the cell's earliest
                        // birth year, and lastIndex at the row whose LaterYear equals its latest.
                        // The loop stops only once both are above 0, so a later row can replace a
                        // match found at row 0. Example, 1800 males 0-10 (births 1790 to 1800):
                        // row 0 matches 1800 first, then row 1 (1790 - 1800) matches both, giving
                        // top row 1 and span 1. A year found in no row leaves its index at 0.
                        for (int x = 0; x < yearRanges.Count; x++)
                        {
                            if (earlyYear == yearRanges[x].EarlyYear)
                            {
                                firstIndex = x;
                            }
                            if (lateYear == yearRanges[x].LaterYear)
                            {
                                lastIndex = x;
                            }
                            if (firstIndex > 0 && lastIndex > 0)
                            {
                                break;
                            }
                        }
                        string cellValString = String.Empty;
                        // Overlap handling. When this cell's top row is at or above the previous
                        // span's top, the top moves to just below the previous span and both
                        // values get a "* " mark. This relies on each column's cells being met
                        // youngest first. Example, 1820 males: 16-18 takes row 3 (1802 - 1804);
                        // 16-26 also ends on row 3, so it moves to row 4 (1794 - 1802), whose end
                        // year the next check rewrites from 1802 to 1804 with a new label.
                        if (colCells.RowSpans.Count > 0)
                        {
                            RowSpan last = colCells.RowSpans[colCells.RowSpans.Count - 1];
                            int lastTopRow = last.TopRow;
                            int lastSpan = colCells.RowSpans[colCells.RowSpans.Count - 1].Span;
                            if (lastIndex <= lastTopRow)
                            {
                                lastIndex = (lastSpan + lastTopRow);
                                cellValString = "* ";
                                last.Value = "* " + last.Value;
                                if (yearRanges[lastIndex].LaterYear == 1802)
                                {
                                    yearRanges[lastIndex].LaterYear = 1804;
                                    yearRanges[lastIndex].YearRangeLabel = String.Format("{0} - {1}",
                                        yearRanges[lastIndex].EarlyYear, yearRanges[lastIndex].LaterYear);
                                }
                            }
                        }
                        // Counts are matched by information-type code. A cell with no count shows
                        // only the "* " mark, or nothing.
                        if (counts.ContainsKey(kvp.Value.InfoTypeCode))
                        {
                            cellValString += counts[kvp.Value.InfoTypeCode].Value;
                        }
                        string hintText = kvp.Value.HintText;
                        // A cell without its own hint takes the member names that
                        // BuildExtendedColumnCounts collected for it, one name per line.
                        if (string.IsNullOrEmpty(hintText) && counts.ContainsKey(kvp.Value.InfoTypeCode) && !string.IsNullOrEmpty(counts[kvp.Value.InfoTypeCode].ExtdHint))
                        {
                            hintText = counts[kvp.Value.InfoTypeCode].ExtdHint;
                        }
                        // EarliestYear keeps the cell's earliest birth year. TopRow and Span are
                        // row indexes into the group's year ranges, counted from the latest row.
                        RowSpan rowSpan = new RowSpan()
                        {
                            EarliestYear = earlyYear,
                            TopRow = lastIndex,
                            Span = firstIndex - lastIndex + 1,
                            InfoTypeCode = kvp.Value.InfoTypeCode,
                            Value = cellValString,
                            Comment = hintText
                        };
                        colCells.RowSpans.Add(rowSpan);
                    }
                }
                // The column's last span is stretched to the last row, so the bottom of the
                // worksheet is always covered. If no cell matched this column, RowSpans is empty,
                // indexing it throws, and the catch reports the error.
                int maxEditRow = yearRanges.Count - 1;
                RowSpan lastRow = colCells.RowSpans[colCells.RowSpans.Count - 1];
                if ((lastRow.TopRow + lastRow.Span - 1) < maxEditRow)
                {
                    lastRow.Span = yearRanges.Count - lastRow.TopRow;
                }

                // Only the heading list whose key equals this column number is copied, and a
                // missing key adds no heading. HeaderLabels must hold an entry for the group,
                // which BuildEarlyCensusLayouts sets for every template it recognises.
                foreach (KeyValuePair<int, List<string>> colLabel in eco.HeaderLabels[censusType])
                {
                    List<string> headerTexts = colLabel.Value;
                    if (colLabel.Key == colCells.CensusColumnNo)
                    {
                        foreach (string text in headerTexts)
                        {
                            colCells.HeaderText.Add(text);
                        }
                    }
                }

                colLayout.Columns.Add(colCells);
            }
            catch (Exception ex)
            {
                // The exception is logged and also shown to the user. The method then returns
                // without adding the column, and the caller goes on with the next one.
                LogUtil.LogException(ex);
                this._dialogService.ShowExceptionMessage(
                    "An error occurred while generating cells layout for early censuses.",
                    "Contact Fenvalix support.",
                    ex.Message, true, null);
            }
        }

        /// <summary>
        /// Counts the household members of an extended-year census into the cells of its derived
        /// layout, returning count text and member-name hints per key. Slave cells are never
        /// counted. The result is empty when no members were collected.
        /// </summary>
        private Dictionary<long, MemberCount> BuildExtendedColumnCounts(long templateID, Dictionary<long, CensusWorksheetCell> censusInfo)
        {
            Dictionary<long, int> counts = new Dictionary<long, int>();
            Dictionary<long, string> hints = new Dictionary<long, string>();
            Dictionary<long, MemberCount> extCounts = new Dictionary<long, MemberCount>();
            if (_MemberList == null || _MemberList.Count == 0)
            {
                return extCounts;
            }
            // Expects _MemberList to hold an entry for this template. BuildEarlyCensusLayouts adds
            // one for each extended-year census when a base census exists.
            foreach (CensusHouseholdMember member in _MemberList[templateID])
            {
                int memberAge = member.Age;
                // The sex text is lower-cased and tested for a leading "f": "Female" and "F" give
                // 1, and anything else, including an empty string, gives 0. The value is compared
                // with the column offset, so extended layouts keep males in column 0 and females
                // in column 1.
                int memberSex = member.Sex.ToLower().StartsWith("f") ? 1 : 0;
                bool haveFW = true;
                bool haveFC = true;
                foreach (KeyValuePair<long, CensusWorksheetCell> kvp in censusInfo)
                {
                    CensusWorksheetCell cell = kvp.Value;
                    // A member counts in every non-slave cell of its sex whose band holds its age,
                    // with the lower bound included and the upper one excluded. Age 15 falls in
                    // 15-20, not in 10-15.
                    if (memberAge >= cell.MinAge && memberAge < cell.MaxAge &&
                        memberSex == cell.ColOffset && cell.CensusType != ECensusType.Slaves)
                    {
                        if (!counts.ContainsKey(cell.InfoTypeCode))
                        {
                            counts.Add(cell.InfoTypeCode, 0);
                        }
                        ++counts[cell.InfoTypeCode];
                        if (!hints.ContainsKey(cell.InfoTypeCode))
                        {
                            hints.Add(cell.InfoTypeCode, String.Empty);
                        }
                        // Names build up one per line and become the hover hint for cells that
                        // have no help text of their own.
                        hints[cell.InfoTypeCode] += member.SubjectName + Environment.NewLine;
                    }
                    else if (memberAge < cell.MinAge && memberSex == cell.ColOffset &&
                        cell.CensusType == ECensusType.FreeWhite && haveFW)
                    {
                        // A member younger than a cell's lower bound is counted under a key made
                        // from the group's numeric value plus the sex, rather than under a code.
                        // This happens only while the first free-white cell met for this member is
                        // being examined.
                        if (!counts.ContainsKey((long)cell.CensusType + memberSex))
                        {
                            counts.Add((long)cell.CensusType + memberSex, 0);
                        }
                        ++counts[(long)cell.CensusType + memberSex];
                        if (!hints.ContainsKey(cell.InfoTypeCode))
                        {
                            hints.Add(cell.InfoTypeCode, String.Empty);
                        }
                        hints[cell.InfoTypeCode] += member.SubjectName + Environment.NewLine;
                    }
                    else if (memberAge < cell.MinAge && memberSex == cell.ColOffset &&
                        cell.CensusType == ECensusType.FreeColored && haveFC)
                    {
                        // The same applies for the first free-colored cell met, with 2 added to
                        // the key so its keys differ from the free-white ones.
                        if (!counts.ContainsKey((long)cell.CensusType + 2 + memberSex))
                        {
                            counts.Add((long)cell.CensusType + 2 + memberSex, 0);
                        }
                        ++counts[(long)cell.CensusType + 2 + memberSex];
                        if (!hints.ContainsKey(cell.InfoTypeCode))
                        {
                            hints.Add(cell.InfoTypeCode, String.Empty);
                        }
                        hints[cell.InfoTypeCode] += member.SubjectName + Environment.NewLine;
                    }
                    // These flags are cleared after the first cell of each group, so each member
                    // adds to the younger-than-band keys at most once per group.
                    if (cell.CensusType == ECensusType.FreeWhite)
                    {
                        haveFW = false;
                    }
                    if (cell.CensusType == ECensusType.FreeColored)
                    {
                        haveFC = false;
                    }
                }
            }

            // Counts become text so that they fit MemberCount.Value, like the stored counts from
            // GetEarlyCensusCounts.
            foreach (KeyValuePair<long, int> kvp in counts)
            {
                extCounts.Add(kvp.Key, new MemberCount() { Value = kvp.Value.ToString(), ExtdHint = hints[kvp.Key] });
            }

            return extCounts;
        }

        /// <summary>
        /// Lays out one census in the worksheet. It counts the census's columns per group and
        /// creates three CensusColumnLayout entries (free white, free colored, slaves) at the
        /// running worksheet offsets. It then fetches member counts and generates each column.
        /// Afterwards the offsets advance, so the order of calls sets the order of censuses across
        /// the worksheet. BuildEarlyCensusLayouts must already have built this census's layout.
        /// </summary>
        public void BuildCensusColumnLayouts(EarlyCensusObject eco)
        {
            this._FWColumnCount = 0;
            this._FCColumnCount = 0;
            this._SLColumnCount = 0;

            long TemplateCode = eco.TemplateID;
            // Generic layouts are stored by year, so the year becomes the lookup key.
            if (TemplateCode == Constants.Generic_HeadHousehold_Template)  // Generic Early Census
            {
                TemplateCode = eco.Year;
            }
            Dictionary<long, CensusWorksheetCell> cLayout = this._CensusWorksheetLayout[TemplateCode];
            foreach (KeyValuePair<long, CensusWorksheetCell> kvp in cLayout)
            {
                switch (kvp.Value.CensusType)
                {
                    case ECensusType.FreeWhite:
                        // A column is counted each time a cell's offset is at or beyond the count
                        // so far. Example, 1800 free whites with offsets 0 (five cells) then 1
                        // (five cells): the first 0 raises the count to 1, and the first 1 raises
                        // it to 2.
                        if (kvp.Value.ColOffset > _FWColumnCount - 1)
                        {
                            ++this._FWColumnCount;
                        }
                        break;
                    case ECensusType.FreeColored:
                        if (kvp.Value.ColOffset > _FCColumnCount - 1)
                        {
                            ++this._FCColumnCount;
                        }
                        break;
                    case ECensusType.Slaves:
                        if (kvp.Value.ColOffset > _SLColumnCount - 1)
                        {
                            ++this._SLColumnCount;
                        }
                        break;
                    default:
                        break;
                }
            }

            // Always three entries, in a fixed group order; callers index them as 0 free white, 1
            // free colored and 2 slaves.
            eco.ColumnLayouts = new List<CensusColumnLayout>();
            eco.ColumnLayouts.Add(new CensusColumnLayout());
            eco.ColumnLayouts.Add(new CensusColumnLayout());
            eco.ColumnLayouts.Add(new CensusColumnLayout());
            eco.ColumnLayouts[0].NumCensusColumns = this._FWColumnCount;
            eco.ColumnLayouts[1].NumCensusColumns = this._FCColumnCount;
            eco.ColumnLayouts[2].NumCensusColumns = this._SLColumnCount;
            eco.ColumnLayouts[0].WrkSheetColumnNo = Math.Max(this._FWWkSheetColOffset, 0);
            eco.ColumnLayouts[1].WrkSheetColumnNo = Math.Max(this._FCWkSheetColOffset, 0);
            eco.ColumnLayouts[2].WrkSheetColumnNo = Math.Max(this._SLWkSheetColOffset, 0);

            Dictionary<long, MemberCount> memCounts;
            // Extended censuses are counted from the collected household members. Base censuses
            // read the counts stored for this census's subject-document link.
            if (eco.ExtendedYear)
            {
                memCounts = this.BuildExtendedColumnCounts(eco.TemplateID, cLayout);
            }
            else
            {
                memCounts = _dataService.GetDataAccess().GetEarlyCensusCounts(eco.SubjDocID);
            }

            // One GenerateCellsLayout call per counted column. A group with a count of 0 gets no
            // columns.
            for (int y = 0; y < _FWColumnCount; y++)
            {
                this.GenerateCellsLayout(eco, eco.ColumnLayouts[0], ECensusType.FreeWhite, y, memCounts, cLayout);
            }
            for (int y = 0; y < _FCColumnCount; y++)
            {
                this.GenerateCellsLayout(eco, eco.ColumnLayouts[1], ECensusType.FreeColored, y, memCounts, cLayout);
            }
            for (int y = 0; y < _SLColumnCount; y++)
            {
                this.GenerateCellsLayout(eco, eco.ColumnLayouts[2], ECensusType.Slaves, y, memCounts, cLayout);
            }
            // Advancing after the layout means the next census starts right after this one's
            // columns. A group with no cells adds nothing.
            this._FWWkSheetColOffset += this._FWColumnCount;
            this._FCWkSheetColOffset += this._FCColumnCount;
            this._SLWkSheetColOffset += this._SLColumnCount;
        }
#endregion
#endregion
#region External ExtendedFamily-related Methods

        /// <summary>
        /// Gathers the families around one subject into an ExtendedFamily. Local family groups come
        /// first, then families from the primary external file when requested and available, then
        /// document associates when requested, and finally a merged composite with relationship
        /// labels. External access is rebuilt only when the primary external file has changed since
        /// the last call.
        /// </summary>
        public ExtendedFamily BuildExtendedFamily(long SubjectID, string SubjName, bool inclExternal, bool inclAssociates, bool bShowAsHead)
        {
            ExtendedFamily extendedFamily = new ExtendedFamily();

            // Make sure the external data service matches the primary external file
            long? primaryExtFileId;
            primaryExtFileId = _dataService.GetPrimaryExternalID();
            if (inclExternal)
            {
                // Comparing with the stored ID avoids reopening the external file on every call.
                // The first call differs whenever a primary file exists, because the stored ID
                // starts null.
                if (PrimaryExtFileID != primaryExtFileId)
                {
                    PrimaryExtFileID = primaryExtFileId;
                    this._ExtDBAccess = null;
                    this._ExtDBService = null;
                    // On a failed setup, the cached access and the stored ID are cleared, so the
                    // next call sees a difference again and retries.
                    if (PrimaryExtFileID != null && !SetupExternalData(PrimaryExtFileID))
                    {
                        this._ExtDBAccess = null;
                        this._ExtDBService = null;
                        PrimaryExtFileID = null;
                    }
                }
            }

            extendedFamily.PrimarySubjectID = SubjectID;
            extendedFamily.PrimarySubjectName = SubjName;
            extendedFamily.ShowAsHead = bShowAsHead;

            // Local families come first, because AddExternalFamilies looks up external links for
            // the subjects already gathered.
            AddFamilies(extendedFamily);
            
            if (inclExternal && this._ExtDBAccess != null)
            {
                AddExternalFamilies(extendedFamily);
            }
            // Associates are added after the external step, so their subjects are not sent to the
            // external file.
            if (inclAssociates)
            {
                AddAssociates(extendedFamily);
            }

            // The composite is built last, so it covers local, external and associate entities
            // alike.
            FillCompositeFamily(extendedFamily);
            return extendedFamily;
        }

        /// <summary>
        /// Adds one FAMILYACT entity per family assertion of the primary subject, holding every
        /// member of that family group keyed by subject ID. A missing group ID is read as 0, and
        /// groups with no members are skipped.
        /// </summary>
        private void AddFamilies(ExtendedFamily extendedFamily)
        {
            // GetRecordList takes a where clause with named parameters; the subject ID is passed
            // as @sID instead of being written into the text.
            IEnumerable<FAMILYASSERTION> subjectFamilies = this._dataService.GetDataAccess().GetRecordList<FAMILYASSERTION>("where SUBJECTID = @sID", new { sID = extendedFamily.PrimarySubjectID });
            foreach (FAMILYASSERTION family in subjectFamilies)
            {
                List<SubjectInfo> members = _dataService.GetDataAccess().GetFamilySubjectsList(family.FAMILYGROUPID.GetValueOrDefault());
                if (members != null && members.Count > 0)
                {
                    FamilyEntity fe = new FamilyEntity();
                    fe.SourceType = EFamilySourceType.FAMILYACT;
                    foreach (SubjectInfo info in members)
                    {
                        fe.Subjects.Add(info.SubjectID, info);
                    }
                    extendedFamily.FamilyEntities.Add(fe);
                }
            }
        }

        /// <summary>
        /// Adds one ASSOCIATE entity per document linked to the primary subject, holding the
        /// subjects associated with that document. A missing document ID is read as 0, and
        /// documents with no associated subjects add nothing.
        /// </summary>
        private void AddAssociates(ExtendedFamily extendedFamily)
        {
            IEnumerable<SUBJECTDOCUMENTLINK> subjectDocs = this._dataService.GetDataAccess().GetRecordList<SUBJECTDOCUMENTLINK>("where SUBJECTID = @sID", new { sID = extendedFamily.PrimarySubjectID });
            foreach (SUBJECTDOCUMENTLINK link in subjectDocs)
            {
                List<SubjectInfo> members = _dataService.GetDataAccess().GetAssociatedSubjectsList(link.DOCUMENTID.GetValueOrDefault());
                if (members != null && members.Count > 0)
                {
                    FamilyEntity fe = new FamilyEntity();
                    fe.SourceType = EFamilySourceType.ASSOCIATE;
                    foreach (SubjectInfo info in members)
                    {
                        fe.Subjects.Add(info.SubjectID, info);
                    }
                    extendedFamily.FamilyEntities.Add(fe);
                }
            }
        }

        /// <summary>
        /// Finds the external-file people linked to the subjects already gathered, asks the
        /// external access for their families, and adds one RELSYNC entity per family. Members not
        /// yet matched to a local subject are looked up in the sync table by their external record
        /// number and, when found, get the local ID, so they merge with local entries later. It
        /// logs and stops when no subject is linked or no family list comes back.
        /// </summary>
        private void AddExternalFamilies(ExtendedFamily extendedFamily)
        {
            List<CPerson> extPeople = GetPeople(extendedFamily);
            if (extPeople.Count == 0)
            {
                LogUtil.Log("None of the extended family members in Fenvalix are linked to the external file.", ELogPriority.Information , null);
                return;
            }

            // Retrieve the family groups from the external file
            List<Fenvalix.DataService.Wrappers.AssertedTargetModelVM> results = new List<Fenvalix.DataService.Wrappers.AssertedTargetModelVM>();
            // The external access receives the linked people in one call and returns one target
            // per family, with the members in SubGroups.
            results = _ExtDBAccess.AddFamiliesToList(extPeople);

            if (results == null)
            {
                LogUtil.Log("No related families identified in the external file.", ELogPriority.Information , null);
                return;
            }
            foreach (Fenvalix.DataService.Wrappers.AssertedTargetModelVM result in results)
            {
                if (result == null)
                {
                    LogUtil.Log("Building Ext Families: Null family", ELogPriority.Error, null);
                }
                if (result.SubGroups == null)
                {
                    LogUtil.Log("Building Ext Families: Null family.SubGroups", ELogPriority.Error, null);
                }
                if (result != null && result.SubGroups != null)
                {
                    foreach (Fenvalix.DataService.Wrappers.AssertedTargetModelVM subj in result.SubGroups)
                    {
                        // SUBJECT1ID holds the local subject. A value of 0 or less marks a member
                        // without one; members whose value is null are left as they are.
                        if (subj.SUBJECT1ID != null && subj.SUBJECT1ID <= 0)
                        {
                            long rinId = subj.RIN;
                            // The record number is matched as text against the sync record's first
                            // linked-ID column, for the primary external file only.
                            EXTERNALSYNC sy = _dataService.GetDataAccess().GetSyncRecByLinkedID(ESyncType.Subject, rinId.ToString(), PrimaryExtFileID.GetValueOrDefault(), "SYNCID1");
                            if (sy != null)
                            {
                                subj.SUBJECT1ID = sy.CLOOZID;
                            }
                        }
                    }
                }
                extendedFamily.FamilyEntities.Add(BuildFamilyEntity(result));
            }
        }

        /// <summary>
        /// Merges every entity that contains the primary subject into one composite keyed by
        /// subject ID, labelling each member relative to the primary. A member seen in an earlier
        /// entity keeps its first entry and label. Entities without the primary subject are left
        /// out of the composite.
        /// </summary>
        private void FillCompositeFamily(ExtendedFamily extendedFamily)
        {
            extendedFamily.CompositeFamily = new FamilyEntity();
            foreach (FamilyEntity fe in extendedFamily.FamilyEntities)
            {
                if (fe.Subjects.Count > 0 && fe.Subjects.ContainsKey(extendedFamily.PrimarySubjectID))
                {
                    EFamilyRole ownRole = fe.Subjects[extendedFamily.PrimarySubjectID].FamilyRole;
                    // The primary's role is read first and then set to Partner, so the primary is
                    // labelled "Self". The change is made on the entity's own entry as well, not
                    // only in the composite.
                    fe.Subjects[extendedFamily.PrimarySubjectID].FamilyRole = EFamilyRole.Partner;
                    foreach (var sInfo in fe.Subjects)
                    {
                        if (!extendedFamily.CompositeFamily.Subjects.ContainsKey(sInfo.Key))
                        {
                            extendedFamily.CompositeFamily.Subjects.Add(sInfo.Key, sInfo.Value);
                            // Labels: both parents give "Partner"; a parent, when the primary is a
                            // child, gives "Parent"; a child, when the primary is a parent, gives
                            // "Child"; both children give "Sibling". Other combinations keep the
                            // existing RoleDesc. Labels are written on the same SubjectInfo
                            // objects that the entity holds, so the entity shows them too.
                            switch (sInfo.Value.FamilyRole)
                            {
                                case EFamilyRole.Partner:
                                    sInfo.Value.RoleDesc = "Self";
                                    break;
                                case EFamilyRole.Parent:
                                    if (ownRole == EFamilyRole.Parent)
                                    {
                                        sInfo.Value.RoleDesc = "Partner";
                                    }
                                    else if (ownRole == EFamilyRole.Child)
                                    {
                                        sInfo.Value.RoleDesc = "Parent";
                                    }
                                    break;
                                case EFamilyRole.Child:
                                    if (ownRole == EFamilyRole.Parent)
                                    {
                                        sInfo.Value.RoleDesc = "Child";
                                    }
                                    else if (ownRole == EFamilyRole.Child)
                                    {
                                        sInfo.Value.RoleDesc = "Sibling";
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Opens the primary external file for family lookups. It reads the file's path and type
        /// from the external links model, sets up the transfer log, creates an ExtDataService,
        /// initializes it, and keeps its data access in _ExtDBAccess. It returns false, leaving
        /// _ExtDBAccess unset, when no ID is given, when the file details cannot be read, or when
        /// initialization fails; BuildExtendedFamily then clears its own state.
        /// </summary>
        private bool SetupExternalData(long? PrimaryExternalFileID)
        {
            // check on having an external file designated
            EFileInterfaceType externalType = EFileInterfaceType.None;
            string externalPath = "No primary external file is designated!";

            // Without a primary file ID there is nothing to open, so setup stops with a log entry.
            if ((PrimaryExternalFileID == null) && (externalType == EFileInterfaceType.None))
            {
                LogUtil.Log("External family load aborted, no Primary external file.", ELogPriority.Information, null);
                return false;
            }

            try
            {
                // The external links model is fetched twice, once for the path and once for the
                // type. A failure in either, including a missing external-file entry, lands in the
                // catch.
                externalPath = _dataService.GetExternalLinksModel((long)PrimaryExternalFileID).ExternalFile.SYNCFILEPATH;
                externalType = (EFileInterfaceType)_dataService.GetExternalLinksModel((long)PrimaryExternalFileID).ExternalFile.SYNCFILETYPE;
            }
            catch (Exception ex)
            {
                LogUtil.Log(String.Format("Attempting to get family info related to external file ID {0}", PrimaryExternalFileID.ToString()), ELogPriority.Information, null);
                this._dialogService.ShowExceptionMessage("An error occurred while trying to retrieve information about the external file.",
                    "Contact support@helpdesk.example", ex, true, null);
                PrimaryExternalFileID = null;
                externalType = EFileInterfaceType.None;
                return false;
            }

            if (!string.IsNullOrEmpty(externalPath))
            {
                // The transfer log is set up only when a path was read, pairing the database path
                // with the external file path.
                LogUtil.SetupXferLog(this._dataService.GetDbPath(), externalPath, EDataTransferType.FAMLOAD);
            }

            _ExtDBService = new ExtDataService(_dialogService, _dataService, _configService, _mediaService);
            
            // keepAlive is true for the two XMLV2 file types and false for the others, and is
            // passed to Initialize together with the type and path.
            bool keepAlive = PrimaryExternalFileID == null || externalType == EFileInterfaceType.XMLV2 || externalType == EFileInterfaceType.XMLV2BAK1;
            if (!_ExtDBService.Initialize(this, externalType, true, keepAlive, externalPath))
            {
                LogUtil.Log(String.Format("ExtTrfrVM.InitExternalDataService: ExtDataService.Initialize failed. Type: {0}  File: {1}", externalType.ToString(), externalPath), ELogPriority.Information, null);
                PrimaryExternalFileID = null;
                externalType = EFileInterfaceType.None;
                return false;
            }
            // Only a successful initialization reaches this line, so a non-null _ExtDBAccess
            // always comes from an initialized service.
            _ExtDBAccess = this._ExtDBService.GetExtOtherDataAccess();

            return true;
        }

        /// <summary>
        /// Collects the distinct subjects across all entities that have a sync link to the primary
        /// external file. Each becomes a CPerson with the external ID in LinkedID and the local
        /// subject ID in PersonID. Subjects without a link are skipped, and without external access
        /// the list is empty.
        /// </summary>
        public List<CPerson> GetPeople(ExtendedFamily extendedFamily)
        {
            Dictionary<long, string> extFamMembers = new Dictionary<long, string>();
            List<CPerson> people = new List<CPerson>();

            if (_ExtDBAccess != null)
            {
                foreach (FamilyEntity fe in extendedFamily.FamilyEntities)
                {
                    foreach (var item in fe.Subjects)
                    {
                        // A subject appearing in several entities is looked up only once; one sync
                        // query runs for each distinct subject.
                        if (!extFamMembers.ContainsKey(item.Key))
                        {
                            EXTERNALSYNC link = _dataService.GetDataAccess().GetSyncsByIDandFile(ESyncType.Subject, item.Key, PrimaryExtFileID.GetValueOrDefault());
                            if (link != null)
                            {
                                extFamMembers.Add(item.Key, link.SYNCID1);
                            }
                        }
                    }
                }

                foreach (var link in extFamMembers)
                {
                    CPerson clientPerson = new CPerson();
                    clientPerson.LinkedID = link.Value;
                    clientPerson.UniqueID = "";
                    clientPerson.PersonID = link.Key;
                    people.Add(clientPerson);
                }
            }

            return people;
        }

        /// <summary>
        /// Converts one external family into a RELSYNC entity. Each member gets a parent or child
        /// role from PARENTCHILD, the external role text, a "name (BMD)" display name, and the
        /// local subject ID, or 0 when none is set.
        /// </summary>
        private FamilyEntity BuildFamilyEntity(Fenvalix.DataService.Wrappers.AssertedTargetModelVM familyTarget)
        {
            FamilyEntity fe = new FamilyEntity();
            fe.SourceType = EFamilySourceType.RELSYNC;
            foreach (Fenvalix.DataService.Wrappers.AssertedTargetModelVM member in familyTarget.SubGroups)
            {
                SubjectInfo info = new SubjectInfo();
                info.FamilyRole = (member.PARENTCHILD == EParentChild.Parent) ? EFamilyRole.Parent : EFamilyRole.Child;
                info.RoleDesc = member.Role1;
                info.Name = $"{member.SubjectName} ({member.BMD})";
                info.SubjectID = member.SUBJECT1ID == null ? 0 : (long)member.SUBJECT1ID;
                info.InfoRecYr = string.Empty;
                // Members are keyed by their local ID when it is positive and by their external
                // record number otherwise, so matched members line up with local entries in the
                // composite.
                long keyID = (info.SubjectID > 0) ? info.SubjectID : member.RIN;
                fe.Subjects.Add(keyID, info);
            }
            return fe;
        }
#endregion

#region Auxiliary Classes

        /// <summary>
        /// Orders integers latest first, which gives the birth-year lists their top-down row order.
        /// It compares the values instead of subtracting them, so no difference can overflow.
        /// </summary>
        private class SortIntDescending : IComparer<int>
        {
            int IComparer<int>.Compare(int a, int b)
            {
                if (a > b)
                {
                    return -1;
                }
                else if (a < b)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
        }

        #endregion
    }
}
