/*
 * Reads an external transfer file through a DataSet cached in dsDataSet and turns its people,
 * sources and repositories into grid rows, single-record lookups and detail-panel summaries.
 * Subclasses open the file and fill the DataSet through FillDTMgrDataSet, and they supply export,
 * date formatting and person-row mapping through the abstract members. GetDTMGridData fills the
 * cache when it is empty or a reread is forced, then hands off to one of three builders. The
 * lookups and detail methods only read whatever is cached at that moment, so the DataSet must
 * already be filled when they are called. Several virtual members are empty, identity or
 * always-true defaults that subclasses override.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO.Compression;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;

using Fenvalix;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;

using Microsoft.SqlServer.Server;

using Newtonsoft.Json;
using REPOSITORY = Fenvalix.Models.REPOSITORY;


namespace Fenvalix.DataService {
    /// <summary>
    /// Implements IExtDataAccess over a cached DataSet. File-specific reading and writing come from
    /// subclasses, while the grid builders, lookups and detail builders here are virtual and can be
    /// replaced.
    /// </summary>
    public abstract class cBaseDataAccess : IExtDataAccess {
        protected IExtDataService _parentService;
        protected Fenvalix.Common.IFenvalixDialogService _dialogService;
        protected Fenvalix.Common.IConfigService _configService;
        /// <summary>
        /// Cached contents of the external file, where null means not read yet. The builders read
        /// tables by position: 0 for people, 1 for sources, 2 for repositories. The lookups read
        /// tables by the names tblPeople, tblSource and tblRepos.
        /// </summary>
        protected DataSet dsDataSet;
        int mAdvancedImport;
        int mAdvancedExport;
        protected string strFilePath;
        protected int mSrcRefresh;
        /// <summary>
        /// Decides whether errors from the name lookups are logged as an export transfer or an
        /// import transfer. It starts as false.
        /// </summary>
        protected bool mbDocumentExportInProgress;
        protected string mDefaultMediaFolder, mMyDocsFolder, mLFTFolder;
        protected bool _mediaFolderWarningShown = false;
        private string exportfilename;
        public bool InAppendMode { get; set; }
        /// <summary>
        /// BuildDTMSubjects rebuilds this on every call, giving each person's UID list the index of
        /// that person's row.
        /// </summary>
        public UIDDirectory UIDDirectory { get; set; } = new UIDDirectory();
        protected bool bSourceMatchWarningDone = false;

        public abstract bool Close();
        public abstract void ConnectionClose();
        public abstract bool Open(string filepath);
        public abstract bool FillDTMgrDataSet();
        public abstract List<ExtSourceModel> GetListSourcesFromRepositoryID(long repositoryID, ESourceTitlingMode sourceTitleMode);
        public abstract List<TLinkModel> GetListSubjectIDsFromSourceID(long sourceID);
        public abstract List<ExtSourceModel> GetListSourceIDsFromSubjectID(long subjectID, ESourceTitlingMode srcTitleMode);
        public abstract CRepository GetRepositoryByID(long IDAR);
        public abstract CRepository GetRepositoryByName(string addrName);
        public abstract bool ExportSelectedPerson(CPerson udtPerson, TransferObj transferObj);
        public abstract bool ExportSelectedSource(CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs);
        public abstract bool ExportSelectedRepository(CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs);
        public abstract bool ExportInformationData(CSyncExport SyncExport);
        public abstract long ExportPerson(CPerson udtPerson, bool update = true);
        public abstract IEnumerable<MediaRecModel> GetMediaLinks(long extID, EMediaOwnerType attachType);
        public abstract long ExportRepository(CSyncExport SyncExport);
        public abstract long ExportSource(CSyncExport SyncExport);
        public abstract List<AssertedTargetModelVM> AddFamiliesToList(List<CPerson> people);
        public abstract bool GetExternalPersonByID(CPerson person);
        public abstract bool GetExternalRepositoryByName(CRepository repos);
        public abstract bool GetExternalSourceByID(CSource source);
        public abstract string GetDBVersion();
        public abstract string GetDefaultMediaFolder();
        protected abstract void FillPersonStruct(CPerson person, DataRow pRow);
        public abstract string GetStoredDate(string origdate, ref int sortdate, ref string formatedDate, int sizeLimit, bool bUseColon = true);
        public abstract string GetDisplayDate(object dateDBField);

        /// <summary>
        /// These are plain wrappers over the mAdvanced fields, and the constructor sets both fields
        /// to 0.
        /// </summary>
        public int AdvancedImport {
            get { return mAdvancedImport; }
            set { mAdvancedImport = value; }
        }

        public int AdvancedExport {
            get { return mAdvancedExport; }
            set { mAdvancedExport = value; }
        }

        public DataSet DataSet {
            get { return dsDataSet; }
            set { dsDataSet = value; }
        }

        public string ExportFileName {
            get { return exportfilename; }
            set { exportfilename = value; }
        }

        public string OutputFilePath { get; set; } = string.Empty;
        public string ExportDataType { get; set; } = "";
        public EFileInterfaceType ExtFileType { get; set; }
        public bool ExportOnlyMode { get; set; }
        public int PeopleExportedCount { get; set; }
        public string FilePath {
            get { return strFilePath; }
            set { strFilePath = value; }
        }
        /// <summary>
        /// Read from the parent service's current external link each time it is accessed and cast
        /// to int. Every person grid row is stamped with it.
        /// </summary>
        public int SyncFileID { get { return (int)_parentService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID; } }
        public bool ExportUIDs { get; set; }
        /// <summary>
        /// Asks the parent service on every access; nothing is cached in this class.
        /// </summary>
        protected  IDataService CurrentDataSvc { get { return _parentService.GetCurrentFenvalixDataService(); } }

        /// <summary>
        /// Takes the dialog and config services from the parent once, so parentService must be able
        /// to supply them at construction. mLFTFolder and strFilePath are left unset here, while
        /// the other folder fields start empty.
        /// </summary>
        public cBaseDataAccess(IExtDataService parentService) {
            _parentService = parentService;
            _dialogService = _parentService.GetDialogService();
            _configService = _parentService.GetConfigService();
            mbDocumentExportInProgress = false;
            mDefaultMediaFolder = "";
            mMyDocsFolder = "";
            mAdvancedImport = 0;
            mAdvancedExport = 0;
            bSourceMatchWarningDone = false;
            _mediaFolderWarningShown = false;
        }

        /// <summary>
        /// Returns a new grid collection for the chosen record type. The external file is read only
        /// when nothing is cached or forceReread is set. A rootType other than the three handled
        /// ones gives an empty collection, but any pending read still happens first.
        /// </summary>
        public virtual ChangeTrackingCollection<DTMGridModelVM> GetDTMGridData(ESyncType rootType, bool forceReread, bool log) {
            // Parameter log allows this method to be called from code while preserving the log panel 
            // Normally, this method is only called from the code behind for the transfer panels.
            // In this case, calling it from code behind kills the log panel.

            if (forceReread) {
                // Clearing the cache makes the null check below refill it.
                dsDataSet = null;
            }

            if (dsDataSet == null) {
                // With logging on, a setup status message carrying both database paths is sent
                // before the read starts.
                if (log) {
                    Messenger.Default.Send<InputErrorStatusMessage>(new InputErrorStatusMessage() {
                        FenvalixFilePath = _parentService.GetCurrentFenvalixDataService().GetDbPath(),
                        OtherFilePath = FilePath,
                        DataTransferType = EDataTransferType.DataTransferManager,
                        Setup = true
                    });
                }
                // A failed fill is reported only when logging is on. Either way the method goes on
                // to build the grid from dsDataSet.
                if(!FillDTMgrDataSet() && log) {   
                    Messenger.Default.Send<InputErrorStatusMessage>(new InputErrorStatusMessage() {
                        Setup = false // error found in reading of external file
                    });
                }
                // The log section is closed whether or not the fill succeeded.
                if (log) {
                    LogUtil.EndXLog("");
                }
            }

            switch (rootType) {
                case ESyncType.Person:
                    return new ChangeTrackingCollection<DTMGridModelVM>(BuildDTMSubjects());
                case ESyncType.Source:
                    return new ChangeTrackingCollection<DTMGridModelVM>(BuildDTMSources());
                case ESyncType.Repository:
                    return new ChangeTrackingCollection<DTMGridModelVM>(BuildDTMRepositories());
                default:
                    return new ChangeTrackingCollection<DTMGridModelVM>(new List<DTMGridModelVM>());
            }
        }

        /// <summary>
        /// Makes one grid row per row of table 0 and rebuilds UIDDirectory from scratch. If any
        /// row's UID list was rejected as a duplicate, one warning is shown at the end.
        /// </summary>
        protected virtual List<DTMGridModelVM> BuildDTMSubjects() {
            List<DTMGridModelVM> ItemSumths = new List<DTMGridModelVM>();

            // Clearing first stops UIDs from an earlier read from being counted as duplicates in
            // this one.
            UIDDirectory.UIDDict.Clear();
            int i=0;
            bool duplicatesFound = false;

            foreach (System.Data.DataRow dr in dsDataSet.Tables[0].Rows) {
                // A non-empty GivenT is used as it is. Otherwise the name is built from Given,
                // then Suffix, then Prefix. For example, Given "John", Suffix "Jr" and Prefix "Dr"
                // give "John Jr, Dr".
                string name2 = TextUtils.ObjectToString(dr["GivenT"]);
                if (string.IsNullOrEmpty(name2)) {
                    name2 = Convert.IsDBNull(dr["Given"]) ? "" : TextUtils.ObjectToString(dr["Given"]);
                    StringBuilder nm = new StringBuilder(name2);
                    string prfx = Convert.IsDBNull(dr["Prefix"]) ? "" : TextUtils.ObjectToString(dr["Prefix"]);
                    string sufx = Convert.IsDBNull(dr["Suffix"]) ? "" : TextUtils.ObjectToString(dr["Suffix"]);
                    if (!string.IsNullOrEmpty(sufx))
                        nm.Append(" " + sufx);
                    if (!string.IsNullOrEmpty(prfx))
                        nm.Append(", " + prfx);
                    name2 = nm.ToString();
                }

                // LinkedID fills both ID (as a number, 0 when null) and SYNCID1 (as text). RefNo,
                // AFN and FSID become SYNCID2 to SYNCID4, and any null column becomes an empty
                // string.
                ItemSumths.Add(new DTMGridModelVM(new DTMGridModel() {
                    IsSelected = false,
                    ID = Convert.IsDBNull(dr["LinkedID"]) ? 0L : TextUtils.ObjectToLong(dr["LinkedID"]),
                    NameCol1 = Convert.IsDBNull(dr["Surname"]) ? "" : TextUtils.ObjectToString(dr["Surname"]),
                    NameCol2 = name2,
                    IsExternal = true,
                    SYNCUNIQUEID = Convert.IsDBNull(dr["UniqueID"]) ? "" : TextUtils.ObjectToString(dr["UniqueID"]),
                    SYNCFILEID = SyncFileID,
                    SYNCID1 = Convert.IsDBNull(dr["LinkedID"]) ? "" : TextUtils.ObjectToString(dr["LinkedID"]),
                    SYNCID2 = Convert.IsDBNull(dr["RefNo"]) ? "" : TextUtils.ObjectToString(dr["RefNo"]),
                    SYNCID3 = Convert.IsDBNull(dr["AFN"]) ? "" : TextUtils.ObjectToString(dr["AFN"]),
                    SYNCID4 = Convert.IsDBNull(dr["FSID"]) ? "" : TextUtils.ObjectToString(dr["FSID"]),
                    UIDLIST = Convert.IsDBNull(dr["UID"]) ? "" : TextUtils.ObjectToString(dr["UID"])
                }));

                // i counts every row, including rows with no UID. This keeps the index passed to
                // UIDDirectory.Add equal to the row's position in table 0 and in the returned
                // list.
                var idx = ItemSumths.Count - 1;
                if(!string.IsNullOrEmpty(ItemSumths[idx].UIDLIST)) {
                    // A false result from Add is treated as a duplicate. duplicatesFound stays
                    // true once any such row is seen.
                    var ok = UIDDirectory.Add(ItemSumths[idx].UIDLIST, i);
                    duplicatesFound |= !ok;
                }
                i+=1;
            }

            // The message is shown at most once per build, not once per duplicate.
            if(duplicatesFound)
                _dialogService.ShowInfoMessage("There is duplication of unique identifiers (_UID) for one or more persons in the external file." + Environment.NewLine + 
                  "Use the tools in that program to check for duplicates and/or merge records.", "Duplicate People Found");

            return ItemSumths;
        }

        /// <summary>
        /// Makes grid rows from table 1, choosing the displayed name by the source titling option.
        /// SourceID serves as both the numeric ID and the unique-ID text.
        /// </summary>
        protected virtual List<DTMGridModelVM> BuildDTMSources() {
            List<DTMGridModelVM> ItemSumths = new List<DTMGridModelVM>();

            // In MODSTYLE the title comes first and the label is the fallback; in any other mode
            // the order is reversed. A row with neither value gets an empty name.
            bool subjTitlingMode = (_parentService.GetCurrentFenvalixDataService().ConfigService().GetOptions().SourceTitlingMode == ESourceTitlingMode.MODSTYLE);
            foreach (System.Data.DataRow dr in dsDataSet.Tables[1].Rows) {
                string sourceLabel;
                if (subjTitlingMode) {
                    sourceLabel = Convert.IsDBNull(dr["SourceTitle"]) ? "" : TextUtils.ObjectToString(dr["SourceTitle"]);
                    if (string.IsNullOrEmpty(sourceLabel))
                        sourceLabel = Convert.IsDBNull(dr["SourceLabel"]) ? "" : TextUtils.ObjectToString(dr["SourceLabel"]);
                } else {
                    sourceLabel = Convert.IsDBNull(dr["SourceLabel"]) ? "" : TextUtils.ObjectToString(dr["SourceLabel"]);
                    if (string.IsNullOrEmpty(sourceLabel))
                        sourceLabel = Convert.IsDBNull(dr["SourceTitle"]) ? "" : TextUtils.ObjectToString(dr["SourceTitle"]);

                }

                ItemSumths.Add(new DTMGridModelVM(new DTMGridModel() {
                    IsSelected  = false,
                    ID = Convert.IsDBNull(dr["SourceID"]) ? 0L : TextUtils.ObjectToLong(dr["SourceID"]),
                    NameCol1 = sourceLabel,
                    NameCol2 = "",
                    IsExternal = true,
                    SYNCUNIQUEID = Convert.IsDBNull(dr["SourceID"]) ? "" : TextUtils.ObjectToString(dr["SourceID"]),
                }));
            }
            return ItemSumths;
        }

        /// <summary>
        /// Makes grid rows from table 2, keyed on IDAR, with AddrName as the displayed name.
        /// </summary>
        protected virtual List<DTMGridModelVM> BuildDTMRepositories() {
            List<DTMGridModelVM> ItemSumths = new List<DTMGridModelVM>();

            foreach (System.Data.DataRow dr in dsDataSet.Tables[2].Rows) {
                ItemSumths.Add(new DTMGridModelVM(new DTMGridModel() {
                    IsSelected = false,
                    ID = Convert.IsDBNull(dr["IDAR"]) ? 0L : TextUtils.ObjectToLong(dr["IDAR"]),
                    NameCol1 = Convert.IsDBNull(dr["AddrName"]) ? "" : TextUtils.ObjectToString(dr["AddrName"]),
                    NameCol2 = "",
                    IsExternal = true,
                    SYNCUNIQUEID = Convert.IsDBNull(dr["IDAR"]) ? "" : TextUtils.ObjectToString(dr["IDAR"]),
                }));
            }
            return ItemSumths;
        }

        /// <summary>
        /// The base version just returns the stored path.
        /// </summary>
        public virtual string SelectFilePath() {
            return strFilePath;
        }

        /// <summary>
        /// Searches table 0 by numeric LinkedID. Empty text or "?" skips the search and returns a
        /// new CPerson. Non-numeric text shows an error and returns one too. UniqueID is set to
        /// empty as the not-found mark only after a successful parse, and FillPersonStruct runs
        /// only when a row matches.
        /// </summary>
        public virtual CPerson GetPersonByLinkedID(string LinkedID) {
            CPerson person = new CPerson();

            if (!string.IsNullOrEmpty(LinkedID) && LinkedID != "?") {
                long lngID = 0;
                if (long.TryParse(LinkedID.Trim(), out lngID)) {
                    person.UniqueID = "";   // indicate that a match was not found
                    if (dsDataSet != null && dsDataSet.Tables.Count > 0) {
                        // The filter uses the original text, which TryParse has just accepted as a
                        // long after trimming. Only the first matching row is used.
                        DataRow[] drows = dsDataSet.Tables[0].Select(string.Format("LinkedID = {0}", LinkedID));
                        if (drows.Length > 0) {
                            DataRow row = drows[0];
                            FillPersonStruct(person, row);
                        }
                    }
                } else
                    _dialogService.ShowErrorMessage("Invalid record ID value", "Invalid Entry");
            }
            return person;
        }

        /// <summary>
        /// Matches RefNo exactly. Apostrophes are doubled so a value such as O'Brien stays inside
        /// the quoted filter literal. An empty UniqueID on the result means no row matched.
        /// </summary>
        public virtual CPerson GetPersonByLinkedID2(string LinkedID2) {
            CPerson person = new CPerson();
            person.UniqueID = "";   // indicate that a match was not found
            if (dsDataSet != null && dsDataSet.Tables.Count > 0) {
                DataRow[] drows = dsDataSet.Tables[0].Select(string.Format("RefNo = '{0}'", TextUtils.ApostropheDoubler(LinkedID2)));
                if (drows.Length > 0) {
                    DataRow row = drows[0];
                    FillPersonStruct(person, row);
                }
            }
            return person;
        }

        /// <summary>
        /// AFN is matched as a substring with LIKE '*value*', so any row whose AFN contains the
        /// value can match. The first such row is the one used.
        /// </summary>
        public virtual CPerson GetPersonByLinkedID3(string LinkedID3) {
            CPerson person = new CPerson();
            person.UniqueID = "";   // indicate that a match was not found
            if (dsDataSet != null && dsDataSet.Tables.Count > 0) {
                DataRow[] drows = dsDataSet.Tables[0].Select(string.Format("AFN LIKE '*{0}*'", TextUtils.ApostropheDoubler(LinkedID3)));
                if (drows.Length > 0) {
                    DataRow row = drows[0];
                    FillPersonStruct(person, row);
                }
            }
            return person;
        }

        /// <summary>
        /// Uses the same substring match as the AFN lookup, applied to FSID.
        /// </summary>
        public virtual CPerson GetPersonByLinkedID4(string LinkedID4) {
            CPerson person = new CPerson();
            person.UniqueID = "";   // indicate that a match was not found
            if (dsDataSet != null && dsDataSet.Tables.Count > 0) {
                DataRow[] drows = dsDataSet.Tables[0].Select(string.Format("FSID LIKE '*{0}*'", TextUtils.ApostropheDoubler(LinkedID4)));
                if (drows.Length > 0) {
                    DataRow row = drows[0];
                    FillPersonStruct(person, row);
                }
            }
            return person;
        }

        /// <summary>
        /// Matches UniqueID exactly. The empty UniqueID set beforehand is left in place when
        /// nothing matches.
        /// </summary>
        public virtual CPerson GetPersonByUniqueID(string UniqueID) {
            CPerson person = new CPerson();
            person.UniqueID = "";   // indicate that a match was not found
            if (dsDataSet != null && dsDataSet.Tables.Count > 0) {
                DataRow[] drows = dsDataSet.Tables[0].Select(string.Format("UniqueID = '{0}'", TextUtils.ApostropheDoubler(UniqueID)));
                if (drows.Length > 0) {
                    DataRow row = drows[0];
                    FillPersonStruct(person, row);
                }
            }
            return person;
        }

        /// <summary>
        /// Copies a tblSource-style row into source. ExternalID becomes SourceID, and also
        /// ExternalID after a cast to int. The text columns go through ObjectToString, and
        /// BulkCapture also has its quotes doubled.
        /// </summary>
        public virtual void FillSourceFromRow(CSource source, DataRow srcRow) {
            source.SourceID = TextUtils.ObjectToLong(srcRow["ExternalID"]);
            source.ExternalID = (int)source.SourceID;
            source.IDAR = TextUtils.ObjectToLong(srcRow["IDAR"]);
            source.SourceLabel = TextUtils.ObjectToString(srcRow["SourceLabel"]);
            source.SourceTitle = TextUtils.ObjectToString(srcRow["SourceTitle"]);
            source.tAuthor = TextUtils.ObjectToString(srcRow["SourceAuthor"]);
            source.SrcNote = TextUtils.ObjectToString(srcRow["SrcNote"]);
            source.SrcMPub = TextUtils.ObjectToString(srcRow["SrcMPub"]);
            source.SrcRollNum = TextUtils.ObjectToString(srcRow["SrcRollNum"]);
            source.FilingRef = TextUtils.ObjectToString(srcRow["FilingRef"]);
            source.SrcCallNum = TextUtils.ObjectToString(srcRow["SrcCallNum"]);
            source.tPublisher = TextUtils.ObjectToString(srcRow["SrcPubl"]);
            source.URL = TextUtils.ObjectToString(srcRow["URL"]);
            source.BulkCapture = TextUtils.QuoteDoubler(TextUtils.ObjectToString(srcRow["BulkCapture"]));
            source.SrcType = TextUtils.ObjectToString(Convert.IsDBNull(srcRow["Document Type"]) ? "" : srcRow["Document Type"]);
            source.UseStandard = (TextUtils.ObjectToInt(srcRow["UseStandard"]) == 1);
            // A TemplateCode that does not parse as a long, including an empty one, falls back to
            // the document template constant.
            if (long.TryParse(TextUtils.ObjectToString(srcRow["TemplateCode"]), out long templ_code)) {
                source.TemplateCode = templ_code;
            } else {
                source.TemplateCode = Constants.SOURCE_TEMPLATE_DOCUMENT;
            }

            // The repository name is resolved through GetRepositoryByID. If IDAR is not positive,
            // or the lookup returns an IDAR that is not above 0, the source ends up with IDAR 0
            // and an empty repository name.
            if (source.IDAR <= 0) {
                source.tRepository = "";
            } else {
                CRepository repos = GetRepositoryByID(source.IDAR);
                if (repos.IDAR > 0) {
                    source.tRepository = repos.AddrName;
                } else {
                    source.IDAR = 0;
                    source.tRepository = "";
                }
            }
        }

        /// <summary>
        /// Looks up tblSource by ExternalID, compared as a quoted string. SourceID -1 on the
        /// returned object means no row matched. The object is always created in CITESTYLE titling
        /// mode.
        /// </summary>
        public virtual CSource GetSourceBySrcID(string srcID) {
            CSource src = new CSource(ESourceTitlingMode.CITESTYLE);
            src.SourceID = -1;      // default for not found
            if (dsDataSet != null && dsDataSet.Tables.Count>0) {
                DataRow[] drows = dsDataSet.Tables["tblSource"].Select(string.Format("ExternalID = '{0}'", TextUtils.ApostropheDoubler(srcID)));
                if (drows.Length > 0) {
                    DataRow srcRow = drows[0];
                    FillSourceFromRow(src, srcRow);
                }
            }
            return src;
        }

        /// <summary>
        /// Returns IDAR from the first tblSource row with this SourceID. It returns 0 when there is
        /// no DataSet, no matching row, or a null IDAR.
        /// </summary>
        public virtual long GetResposIDFromSourceID(long sourceID) {
            if (dsDataSet != null && dsDataSet.Tables.Count > 0) {
                DataRow[] drows = dsDataSet.Tables["tblSource"].Select(string.Format("SourceID = {0}", sourceID.ToString()));
                if (drows.Length > 0) {
                    DataRow srcRow = drows[0];
                    object repos_id = Convert.IsDBNull(srcRow["IDAR"]) ? 0 : srcRow["IDAR"];
                    return TextUtils.ObjectToLong(repos_id);
                }
            }
            return 0;
        }

        /// <summary>
        /// Returns the IDAR of every tblRepos row whose AddrName matches exactly, sorted by IDAR.
        /// An empty name, or a DataSet with fewer than three tables, gives an empty list.
        /// </summary>
        public virtual List<long> GetRepositoryListByName(string addrName) {
            var idList = new List<long>();
            // Apostrophes are doubled for the filter literal first, and QuoteDoubler is then
            // applied to that result.
            string strWhere = string.Format("AddrName = '{0}'", TextUtils.QuoteDoubler(TextUtils.ApostropheDoubler(addrName)));
            string strSort = "IDAR";
            if (!string.IsNullOrEmpty(addrName)) {
                try {
                    if (dsDataSet != null && dsDataSet.Tables.Count>2) {
                        var idars = dsDataSet.Tables["tblRepos"].Select(strWhere, strSort);
                        if (idars != null) {
                            foreach(var dr in idars) {
                                idList.Add(TextUtils.ObjectToLong(dr["IDAR"]));
                            }
                        }
                    }
                } catch (Exception ex) {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() {
                        Priority = ELogPriority.Error,
                        Description = String.Format("Error checking repository ({0}) in external file.", addrName),
                        TechInfo = "",
                        exception = ex,
                        TransferMode = (mbDocumentExportInProgress ? EDataTransferType.ExportFile : EDataTransferType.ImportFile)
                    });
                }
            }
            return idList;
        }

        /// <summary>
        /// Matches NameCol1 against either SourceLabel or SourceTitle, and AltNameCol1 against
        /// SourceLabel only. Results are ExternalIDs in ExternalID order. The search runs if either
        /// name is non-empty, and the other name is then still placed in the filter as an empty
        /// literal.
        /// </summary>
        public virtual List<long> GetSourceListByName(DTMGridModelVM gridItem) {
            var idList = new List<long>();
            string strWhere = string.Format("SourceLabel = '{0}' OR SourceTitle = '{0}' OR SourceLabel = '{1}'", TextUtils.ApostropheDoubler(gridItem.NameCol1), TextUtils.ApostropheDoubler(gridItem.AltNameCol1));
            string strSort = "ExternalID";
            if (!string.IsNullOrEmpty(gridItem.NameCol1) || !string.IsNullOrEmpty(gridItem.AltNameCol1)) {
                try {
                    if (dsDataSet != null && dsDataSet.Tables.Count>=3) {
                        var srcs = dsDataSet.Tables["tblSource"].Select(strWhere, strSort);
                        if (srcs != null) {
                            foreach (var dr in srcs) {
                                idList.Add(TextUtils.ObjectToLong(dr["ExternalID"]));
                            }
                        }
                    }
                } catch (Exception ex) {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() {
                        Priority = ELogPriority.Error,
                        Description = String.Format("Error checking source ({0}) in external file.", gridItem.NameCol1),
                        TechInfo = "",
                        exception = ex,
                        TransferMode = (mbDocumentExportInProgress ? EDataTransferType.ExportFile : EDataTransferType.ImportFile)
                    });
                }
            }
            return idList;
        }

        /// <summary>
        /// Builds the detail panel for the tblPeople row with this LinkedID. In order it adds
        /// birth, one entry per marriage, death, married names when sex is F, the non-empty IDs,
        /// and the last update. With no match, the list and headerText stay empty.
        /// </summary>
        public virtual ObservableCollection<DetailSummaryModel> GetSubjectDetails(long subjectID, out string headerText) {
            var detailsList = new ObservableCollection<DetailSummaryModel>();
            headerText = "";

            DataRow[] persons = dsDataSet.Tables["tblPeople"].Select("LinkedID = " + subjectID);
            if (persons != null && persons.Length>0) {
                DataRow pRow = persons[0];

                headerText = _parentService.GetCurrentFenvalixDataService().BuildFullName(TextUtils.ObjectToString(pRow["Surname"]),
                                    TextUtils.ObjectToString(pRow["Given"]), TextUtils.ObjectToString(pRow["Prefix"]), TextUtils.ObjectToString(pRow["Suffix"]), ESubjectType.EXTERNAL);


                // Birth and death are formatted as date, then place. A place with no date gives
                // text that starts with a comma. For example, an empty BirthYear with BirthLoc
                // "Leeds" gives ", Leeds".
                string birthdata = string.IsNullOrEmpty(TextUtils.ObjectToString(pRow["BirthYear"])) ? "" : GetDisplayDate(pRow["BirthYear"]);
                if (!string.IsNullOrEmpty(TextUtils.ObjectToString(pRow["BirthLoc"])))
                    birthdata = birthdata + ", " + TextUtils.ObjectToString(pRow["BirthLoc"]);

                string deathdata = string.IsNullOrEmpty(TextUtils.ObjectToString(pRow["DeathYear"])) ? "" : GetDisplayDate(pRow["DeathYear"]);
                if (!string.IsNullOrEmpty(TextUtils.ObjectToString(pRow["DeathLoc"])))
                    deathdata = deathdata + ", " + TextUtils.ObjectToString(pRow["DeathLoc"]);

                detailsList.Add(new DetailSummaryModel() { FieldName = "Birth", Content = birthdata, Children = null });

                CPerson person = new CPerson();
                person.LinkedID = subjectID.ToString();
                // Only the first character of Sex counts: 0, M or m map to M; 1, F or f map to F;
                // blank stays blank; anything else becomes ?.
                string sx = TextUtils.ObjectToString(pRow["Sex"]).Trim();
                if (!string.IsNullOrEmpty(sx))
                    if (sx.Length > 1)
                        sx = sx.Substring(0, 1);
                switch (sx) {
                    case "0":
                    case "M":
                    case "m":
                        person.Sex = "M";
                        break;
                    case "1":
                    case "F":
                    case "f":
                        person.Sex = "F";
                        break;
                    case "":
                        person.Sex = "";
                        break;
                    default:
                        person.Sex = "?";
                        break;
                }

                ProcessMarriagesByID(person, pRow);   // Fills in the next three properties = MarriageYear, MarriageLoc, MarriageSpouse
                // The three strings are parallel lists separated by '|'. The marriages list
                // decides how many entries there are, and a missing location or spouse at that
                // position is read as empty.
                string[] marriages = person.MarriageYear.Split('|');
                string[] locations = person.MarriageLoc.Split('|');
                string[] spouses = person.MarriageSpouse.Split('|');

                for (int i = 0; i < marriages.Length; i++) {
                    string marryYear = marriages[i].Trim();
                    string marryLoc = "";
                    string marrySpouse = "";
                    if (i < locations.Length)
                        marryLoc = locations[i].Trim();
                    if (i < spouses.Length)
                        marrySpouse = spouses[i].Trim();
                    StringBuilder m = new StringBuilder();
                    // With no spouse the entry is "year, place". With a spouse it is "spouse on
                    // year, place"; for example, "Ann Lee", "1850" and "York" give "Ann Lee on
                    // 1850, York". A marriage with all three parts empty still adds a row with
                    // empty content.
                    if (string.IsNullOrEmpty(marrySpouse)) {
                        if (!string.IsNullOrEmpty(marryYear)) {
                            m.Append(marryYear);
                            if (!string.IsNullOrEmpty(marryLoc))
                                m.Append(", " + marryLoc);
                        } else
                            if (!string.IsNullOrEmpty(marryLoc))
                            m.Append(marryLoc);
                    } else {
                        m.Append(marrySpouse);
                        if (!string.IsNullOrEmpty(marryYear))
                            m.Append(" on " + marryYear);
                        if (!string.IsNullOrEmpty(marryLoc))
                            m.Append(", " + marryLoc);
                    }
                    detailsList.Add(new DetailSummaryModel() { FieldName = "Marriage", Content = m.ToString(), Children = null });
                }

                detailsList.Add(new DetailSummaryModel() { FieldName = "Death", Content = deathdata, Children = null });

                // Married names are listed only when the sex code above resolved to F.
                if (person.Sex == "F")
                        detailsList.Add(new DetailSummaryModel() { FieldName = "Married Names", Content = Convert.IsDBNull(person.MarriedNames) ? "" : TextUtils.ObjectToString(person.MarriedNames), Children = null });

                string usrID = Convert.IsDBNull(pRow["RefNo"]) ? "" : TextUtils.ObjectToString(pRow["RefNo"]);
                string AFN = Convert.IsDBNull(pRow["AFN"]) ? "" : TextUtils.ObjectToString(pRow["AFN"]);
                string FSID = Convert.IsDBNull(pRow["FSID"]) ? "" : TextUtils.ObjectToString(pRow["FSID"]);

                if (!string.IsNullOrEmpty(usrID))
                    detailsList.Add(new DetailSummaryModel() { FieldName = "UserID", Content = usrID });

                if (!string.IsNullOrEmpty(AFN))
                    detailsList.Add(new DetailSummaryModel() { FieldName = "AFN", Content = AFN });

                if (!string.IsNullOrEmpty(FSID))
                    detailsList.Add(new DetailSummaryModel() { FieldName = "FS ID", Content = FSID });

                // An UpdtdDate that parses as a long is converted to a date string; any other
                // non-empty text is shown unchanged.
                string lastupdated = Convert.IsDBNull(pRow["UpdtdDate"]) ? "" : TextUtils.ObjectToString(pRow["UpdtdDate"]);
                if (!string.IsNullOrEmpty(lastupdated)) {
                    if (long.TryParse(lastupdated, out var lng)) {
                        lastupdated = DateTimeUtils.DateStringFromLong(lng, true);
                    }
                    detailsList.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = lastupdated, Children = null });
                }
            }
            return detailsList;
        }

        /// <summary>
        /// The base version has no link details to show.
        /// </summary>
        public virtual ObservableCollection<DetailSummaryModel> GetSubjectLinkDetails(long subjectID) {
            return new ObservableCollection<DetailSummaryModel>();
        }

        /// <summary>
        /// Looks up the tblSource row with this ExternalID. Label, title, type and author are
        /// always listed, even when empty. Call number, roll number, filing reference and
        /// repository are added only when they have text, and headerText is left empty.
        /// </summary>
        public virtual ObservableCollection<DetailSummaryModel> GetSourceDetails(long sourceID, out string headerText) {
            var detailsList = new ObservableCollection<DetailSummaryModel>();
            headerText = "";

            DataRow[] sources = dsDataSet.Tables["tblSource"].Select("ExternalID = " + sourceID);
            if (sources != null && sources.Length>0) {
                DataRow sRow = sources[0];

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Source Label", Content = (Convert.IsDBNull(sRow["SourceLabel"]) ? "" : TextUtils.ObjectToString(sRow["SourceLabel"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Source Title", Content = (Convert.IsDBNull(sRow["SourceTitle"]) ? "" : TextUtils.ObjectToString(sRow["SourceTitle"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Source Type", Content = (Convert.IsDBNull(sRow["Document Type"]) ? "" : TextUtils.ObjectToString(sRow["Document Type"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Author/Creator", Content = (Convert.IsDBNull(sRow["SourceAuthor"]) ? "" : TextUtils.ObjectToString(sRow["SourceAuthor"])), Children = null
                });

                string info = Convert.IsDBNull(sRow["SrcCallNum"]) ? "" : TextUtils.ObjectToString(sRow["SrcCallNum"]);
                if (!string.IsNullOrEmpty(info)) {
                    detailsList.Add(new DetailSummaryModel() { FieldName = "Call Number", Content = info, Children = null });
                }

                info = Convert.IsDBNull(sRow["SrcRollNum"]) ? "" : TextUtils.ObjectToString(sRow["SrcRollNum"]);
                if (!string.IsNullOrEmpty(info))
                    detailsList.Add(new DetailSummaryModel() { FieldName = "Roll Number", Content = info, Children = null });

                info = Convert.IsDBNull(sRow["FilingRef"]) ? "" : TextUtils.ObjectToString(sRow["FilingRef"]);
                if (!string.IsNullOrEmpty(info))
                    detailsList.Add(new DetailSummaryModel() { FieldName = "User Filing Reference", Content = info, Children = null });

                // The repository name comes from the row's own Repository Name column, or failing
                // that from tblRepos by IDAR.
                info = GetRepositoryNameForSource(sRow);
                if (!string.IsNullOrEmpty(GetRepositoryNameForSource(sRow))) {
                    detailsList.Add(new DetailSummaryModel() { FieldName = "Repository", Content = info, Children = null });
                }

            }
            return detailsList;
        }

        /// <summary>
        /// The base version has no link details to show.
        /// </summary>
        public virtual ObservableCollection<DetailSummaryModel> GetSourceLinkDetails(long sourceID) {
            return new ObservableCollection<DetailSummaryModel>();
        }

        /// <summary>
        /// Lists six address and web fields from the tblRepos row with this IDAR, each one even
        /// when empty. headerText is left empty.
        /// </summary>
        public virtual ObservableCollection<DetailSummaryModel> GetRepositoryDetails(long repositoryID, out string headerText) {
            var detailsList = new ObservableCollection<DetailSummaryModel>();
            headerText = "";

            DataRow[] repos = dsDataSet.Tables["tblRepos"].Select("IDAR = " + repositoryID);
            if (repos != null && repos.Length > 0) {
                DataRow rRow = repos[0];

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Address", Content = (Convert.IsDBNull(rRow["Address1"]) ? "" : TextUtils.ObjectToString(rRow["Address1"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Address (Line 2)", Content = (Convert.IsDBNull(rRow["Address2"]) ? "" : TextUtils.ObjectToString(rRow["Address2"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "City", Content = (Convert.IsDBNull(rRow["City"]) ? "" : TextUtils.ObjectToString(rRow["City"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "State", Content = (Convert.IsDBNull(rRow["State"]) ? "" : TextUtils.ObjectToString(rRow["State"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Country", Content = (Convert.IsDBNull(rRow["Country"]) ? "" : TextUtils.ObjectToString(rRow["Country"])), Children = null
                });

                detailsList.Add(new DetailSummaryModel() {
                    FieldName = "Web Site/URL", Content = (Convert.IsDBNull(rRow["HomePage"]) ? "" : TextUtils.ObjectToString(rRow["HomePage"])), Children = null
                });

            }

            return detailsList;
        }

        /// <summary>
        /// The base version has no link details to show.
        /// </summary>
        public virtual ObservableCollection<DetailSummaryModel> GetRepositoryLinkDetails(long repositoryID) {
            return new ObservableCollection<DetailSummaryModel>();
        }

        /// <summary>
        /// tPublisher is read only after FinalizePublicationInfo has run on Src.
        /// </summary>
        public virtual string GetPublString(CSource Src) {
            Src.FinalizePublicationInfo();
            return Src.tPublisher;
        }

        /// <summary>
        /// Returns Src.SourceTitle as it stands after FinalizeTitle has run in citation style.
        /// </summary>
        public virtual string GetTitleString(CSource Src) {
            string rname = string.Empty;
            // The repository name comes from the current Fenvalix database, not the external file.
            // With no repository the title is finalized with an empty name.
            if (Src.IDAR > 0) {
                REPOSITORY rpo = _parentService.GetCurrentFenvalixDataService().GetFenvalixEntity<REPOSITORY>(Src.IDAR);
                if (rpo != null && !string.IsNullOrEmpty(rpo.REPOSITORYNAME))
                    rname = rpo.REPOSITORYNAME;
            }
            Src.FinalizeTitle(rname, ESourceStylingMode.CITATION);
            return Src.SourceTitle;
        }

        /// <summary>
        /// Prefers the row's Repository Name column. Only when that is empty does it look up
        /// AddrName in tblRepos by IDAR, and it returns empty when IDAR is not positive or matches
        /// no row.
        /// </summary>
        public virtual string GetRepositoryNameForSource(DataRow srcRow) {
            string reposName = Convert.IsDBNull(srcRow["Repository Name"]) ? "" : TextUtils.ObjectToString(srcRow["Repository Name"]);
            if (string.IsNullOrEmpty(reposName)) {
                long idar = TextUtils.ObjectToLong(srcRow["IDAR"]);
                if (idar > 0) {
                    DataRow[] drows = dsDataSet.Tables["tblRepos"].Select("IDAR = " + idar.ToString());
                    if (drows != null && drows.Length > 0) {
                        reposName = TextUtils.ObjectToString(drows[0]["AddrName"]);
                    }
                }
            }
            return reposName;
        }

        public int GetPeopleExportedCount() {
            return PeopleExportedCount;
        }

        /// <summary>
        /// The base versions of these hooks do nothing, report success, or return the ID unchanged.
        /// Subclasses override them as needed.
        /// </summary>
        public virtual void MergeDatabase() {
            return;
        }

        public virtual bool FlushOutput() {
            return true;
        }

        public virtual long AdjustSubjectID(long id) {
            return id;
        }

        public virtual long AdjustRepositoryID(long idar) {
            return idar;
        }

        public virtual long AdjustSourceID(long idsr) {
            return idsr;
        }

        /// <summary>
        /// The base name lookups always return an empty list.
        /// </summary>
        public virtual List<long> GetExternalSourceIDByName(string srcName) {
            return new List<long>();
        }

        public virtual List<long> GetExternalRepositoryIDByName(string addrName) {
            return new List<long>();
        }

        /// <summary>
        /// Adds a trailing backslash when one is missing, so "C:\Data" becomes "C:\Data\". Null or
        /// empty input becomes an empty string, not a lone backslash.
        /// </summary>
        protected string EndingBackSlash(string astring) {
            if (string.IsNullOrEmpty(astring)) {
                astring = "";
            } else {
                if (!astring.EndsWith("\\"))
                    astring = astring + "\\";
            }
            return astring;
        }

        /// <summary>
        /// Cuts the string to maxLen characters, so "Genealogy" with maxLen 4 gives "Gene". Null or
        /// empty input is returned unchanged.
        /// </summary>
        protected string LimitStringLength(string oStr, int maxLen) {
            if (!string.IsNullOrEmpty(oStr)) {
                if (oStr.Length > maxLen)
                    oStr = oStr.Substring(0, maxLen);
            }
            return oStr;
        }

        /// <summary>
        /// The base version saves nothing.
        /// </summary>
        public virtual void SaveMediaLinks(List<MediaRecModel> mediaList, byte iderType, long ider, long idir) {
            return;
        }

        /// <summary>
        /// The base version leaves the person's marriage fields untouched. GetSubjectDetails
        /// depends on an override to fill MarriageYear, MarriageLoc and MarriageSpouse before it
        /// splits them.
        /// </summary>
        protected virtual void ProcessMarriagesByID(
                CPerson person,
                DataRow subject) {
            return;
        }

        /// <summary>
        /// The base version returns an empty string for any input.
        /// </summary>
        public virtual string TestStringLength(string str, int exportFieldType, string label) {
            return "";
        }
        /// <summary>
        /// Indexes the cached DataSet directly through the DataSet property, so both tableNo and
        /// rowNo must be in range.
        /// </summary>
        public DataRow GetDataSetRow(int tableNo, int rowNo) {
            return DataSet.Tables[tableNo].Rows[rowNo];
        }



    }
}
