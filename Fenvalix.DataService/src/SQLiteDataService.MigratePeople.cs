/*
 * Forwards record counts, conflict lists and value-to-text conversion to the data layer, and
 * tracks per-file modification flags. It also deletes rows whose required link columns are null,
 * refreshes document sort dates, and converts a v3 file into a new SQLite database. MigrateV3to4
 * creates the XRef dictionaries, which map each old v3 record id to its new id, and then runs the
 * conversion stages in a fixed order. ProcessPeople, ProcessBusinesses and ProcessBuildings insert
 * subjects and record their mappings before the document and link stages are called. Each stage or
 * group of stages closes its transaction before FreeMemory runs. v3 lists are cleared as soon as
 * no later stage in the sequence touches them.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime;
using SUBJECT = Fenvalix.Models.SUBJECT;
using DOCUMENT = Fenvalix.Models.DOCUMENT;
using DOCUMENTCOMMONCONTENT = Fenvalix.Models.DOCUMENTCOMMONCONTENT;
using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
using EVENT = Fenvalix.Models.EVENT;
using EVENTASSERTION = Fenvalix.Models.EVENTASSERTION;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;
using FAMILYASSERTION = Fenvalix.Models.FAMILYASSERTION;
using FAMILYGROUP = Fenvalix.Models.FAMILYGROUP;
using OWNERMEDIALINK = Fenvalix.Models.OWNERMEDIALINK;
using RESEARCHOBJECTIVE = Fenvalix.Models.RESEARCHOBJECTIVE;
using RESEARCHTARGETLINK = Fenvalix.Models.RESEARCHTARGETLINK;
using RESEARCHTASK = Fenvalix.Models.RESEARCHTASK;
using SEARCHRESULTLINK = Fenvalix.Models.SEARCHRESULTLINK;
using SUBJECTDOCUMENTLINK = Fenvalix.Models.SUBJECTDOCUMENTLINK;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Both ids are passed to the data access object unchanged, and its list is returned as is.
        /// </summary>
        public List<string> GetDocSubjectConflicts(long fenvalixID1, long fenvalixID2)
          => _SQLiteDataAccess.GetDocSubjectConflicts(fenvalixID1, fenvalixID2);

        /// <summary>
        /// Both overloads count rows of table type T through the data access layer. One matches an
        /// id in the named column, and the other passes a where clause as written.
        /// </summary>
        public int GetRecordCount<T>(long ID, string column) => _SQLiteDataAccess.GetCount<T>(ID, column);
        public int GetRecordCount<T>(string where) => _SQLiteDataAccess.GetCount<T>(where);
        /// <summary>
        /// The value type picks how DataContentLib renders the object as text.
        /// </summary>
        public string ObjectToText(object valueObject, EInfoValueType valueType) => DataContentLib.ObjectToText(valueObject, valueType);

        #region Database Modifications

        // Track database modification status across file opens since we get and close a database access component
        // when a file is accessed.  Once the initial modification bit is set by the database access component, we dont
        // need to keep setting it until it is reset sometime in the future when a file is saved and the change bit
        // is cleared by the file access component.

        public bool FileRecentlyOpened(string dbPath)
        {
            // Neither this method nor the two below add a path to the dictionary. A path that was
            // never put there reports false here.
            return _DatabaseModificationStatus.ContainsKey(dbPath);
        }

        public bool WasDatabaseModified(string dbPath)
        {
            // A null, empty or untracked path returns false without touching the dictionary
            // indexer, which would throw on a missing key.
            if (!string.IsNullOrEmpty(dbPath) && _DatabaseModificationStatus.ContainsKey(dbPath))
            {
                // While a data access object exists, its DbModified flag is copied into the entry
                // keyed by _DbPath before the entry for dbPath is read and returned.
                if (_SQLiteDataAccess != null)
                {   // The modification status might have been determnined while the app was running an edit session
                    _DatabaseModificationStatus[_DbPath] = _SQLiteDataAccess.DbModified;
                }
                return _DatabaseModificationStatus[dbPath];
            }
            return false;
        }

        public void SetDatabaseStatus(string dbPath, bool newModificationStatus)
        {
            // Only paths already tracked are updated, so an unknown path is silently ignored and
            // this call never starts tracking a file.
            if (!string.IsNullOrEmpty(dbPath) && _DatabaseModificationStatus.ContainsKey(dbPath))
            {
                _DatabaseModificationStatus[dbPath] = newModificationStatus;
            }
        }
        #endregion Database Modifications

        // Remove records whose required link fields are missing
        public void InvalidRecordCleanup(IConfigService configSvc, IFenvalixDialogService dialogSvc)
        {
            // Each delegate deletes the rows of one table whose required link columns are null and
            // returns how many it removed. Because they are delegates, nothing runs until the loop
            // below, and each one calls GetDataAccess when it runs.
            List<Func<int>> cleanups = new List<Func<int>>
            {
                () => GetDataAccess().InvalidRecordCleanup<SUBJECTDOCUMENTLINK>("Where SUBJECTID IS NULL OR DOCUMENTID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<DOCUMENTCOMMONCONTENT>("Where DOCUMENTID IS NULL OR INFODESCCODE IS NULL OR INFOTYPECODE IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<DOCUMENTDETAILSCONTENT>("Where SUBJECTDOCUMENTID IS NULL OR INFODESCCODE IS NULL OR INFOTYPECODE IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<EVENT>("Where DOCUMENTID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<EVENTASSERTION>("Where DOCUMENTID IS NULL OR SUBJECTID IS NULL OR EVENTID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<EXTERNALSYNC>("Where SYNCFILEID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<FAMILYGROUP>("Where DOCUMENTID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<FAMILYASSERTION>("Where DOCUMENTID IS NULL OR SUBJECTID IS NULL OR FAMILYGROUPID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<OWNERMEDIALINK>("Where MEDIAID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<RESEARCHOBJECTIVE>("Where PROJECTID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<RESEARCHTARGETLINK>("Where RESEARCHOBJECTIVEID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<RESEARCHTASK>("Where RESEARCHOBJECTIVEID IS NULL"),
                () => GetDataAccess().InvalidRecordCleanup<SEARCHRESULTLINK>("Where TASKID IS NULL OR DOCUMENTID IS NULL")
            };

            // The list holds thirteen delegates, so the progress maximum is 13. It is a double
            // because it feeds the message's Maximum directly.
            double maxSteps = cleanups.Count;
            long step = 0;
            int deletedCount = 0;

            // The progress display for CheckboxSeq 3 is opened at zero before any deletion runs,
            // so it shows even if the first table takes long.
            Messenger.Default.Send(new DataCleanupStatusMessage { CheckboxSeq = 3, Active = true, Value = 0d, Maximum = maxSteps });

            foreach (Func<int> cleanup in cleanups)
            {
                // Deleted counts are summed across tables. An exception from any delegate leaves
                // the method before the final status message is sent.
                deletedCount += cleanup();
                step++;
                Messenger.Default.Send(new DataCleanupStatusMessage { CheckboxSeq = 3, Active = true, Value = step, Maximum = maxSteps });
            }

            // For example, 2 rows removed from EVENT and 5 from FAMILYGROUP give "Invalid records
            // deleted: 7". A total of 0 gives the no-records text instead.
            string resultText = deletedCount > 0
                ? string.Format("Invalid records deleted: {0}", deletedCount)
                : "No invalid records were found.";

            // The last message sets Value equal to Maximum so the display shows completion
            // alongside the result text.
            Messenger.Default.Send(new DataCleanupStatusMessage { CheckboxSeq = 3, Active = true, Text = resultText, Maximum = maxSteps, Value = maxSteps });
        }

        public void BuildSubjIRLinkView(bool deleteOld)
        {
            // The view name is fixed as SubjIRLinks; deleteOld is passed through unchanged.
            GetDataAccess().BuildSubjLRLinkView("SubjIRLinks", deleteOld);
        }

        public void UpdateDocSortDates()
        {
            try
            {
                // Every document's sort date is recomputed from DAY, MONTH and YEAR, with a null
                // MONTH passed as 0. A row is written back only when the new value differs, so a
                // database already in step costs no updates.
                foreach (DOCUMENT doc in GetDataAccess().GetAllRecords<DOCUMENT>())
                {
                    string sortDate = DataContentLib.GetSortDate3(doc.DAY, doc.MONTH.GetValueOrDefault(), doc.YEAR);
                    // A null on either side compares as an empty string, so a null result against
                    // an empty stored date is not written. The false argument makes the comparison
                    // case-sensitive.
                    if (string.Compare(sortDate ?? string.Empty, doc.SORTDATE ?? string.Empty, false) != 0)
                    {
                        doc.SORTDATE = sortDate;
                        GetDataAccess().UpdateRecord<DOCUMENT>(doc);
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged and then rethrown with its original stack, so the caller
                // still sees the failure.
                LogUtil.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Runs a full garbage collection, waits for finalizers, and pumps pending events through
        /// DBUtils.DoEvents. SetMemClean(true) and SetMemClean(false) bracket the whole pause. The
        /// migration calls this between stages, after clearing lists that no later stage reads.
        /// </summary>
        private void FreeMemory()
        {
            SetMemClean(true);
            GC.Collect();
            GC.WaitForPendingFinalizers();
            DBUtils.DoEvents();
            SetMemClean(false);
        }

        // Migration from Fenvalix 3 to 4
        internal bool MigrateV3to4(AccessService V3Service, string v3FilePath, ref string v4FilePath)
        {
            // This stays false through setup and is set true only once the first copy transaction
            // opens. Cancel, a failed setup or a failed copy all return false.
            bool successfulMigration = false;

            // Each lookup maps an old v3 id to its new id. They are created fresh on every call
            // and emptied and nulled at the end, so they only hold data during a migration.
            XRefPeople = new Dictionary<long, long>();
            XRefBusinesses = new Dictionary<long, long>();
            // XRefBuildings maps a building id to a zero-based sequence number, not to a subject
            // id; XRefBuildingSubjects holds the subject id.
            XRefBuildings = new Dictionary<long, int>();
            XRefBuildingSubjects = new Dictionary<long, long>();
            XRefRepositories = new Dictionary<long, long>();
            XRefMedia = new Dictionary<long, long>();
            XRefSources = new Dictionary<long, long>();
            XRefDocuments = new Dictionary<long, long>();

            XRefMediaDocs = new Dictionary<long, long>();
            // XRefMediaLinked is the only lookup keyed by a string, and XRefPhotoIDMedia maps to
            // int rather than long.
            XRefMediaLinked = new Dictionary<string, long>();
            XRefPhotoIDMedia = new Dictionary<long, int>();

            XRefSyncFile = new Dictionary<long, long>();

            // One lookup per place level, from city and village up to country, plus farms.
            XRefCities = new Dictionary<long, long>();
            XRefVillages = new Dictionary<long, long>();
            XRefTownships = new Dictionary<long, long>();
            XRefStreets = new Dictionary<long, long>();
            XRefStates = new Dictionary<long, long>();
            XRefParishes = new Dictionary<long, long>();
            XRefCounties = new Dictionary<long, long>();
            XRefCountries = new Dictionary<long, long>();
            XRefFarms = new Dictionary<long, long>();

            try
            {
                // The task opens with a maximum of 100 before the v3 setup call. It is ended only
                // after the new database has been created.
                BeginConversionTask("Selection requested of filename to be used for the new Fenvalix 5 database file.", 100);
                // IsDbVersionMigration reports true from here until the reset that follows closing
                // the v3 file.
                _IsDbVersionMigration = true;
                // SetupV3to4Upgrade can change v3FilePath through ref, so every path below,
                // including the trial-copy deletion, uses the value it leaves. If it returns
                // false, nothing is converted or closed.
                if (V3Service.SetupV3to4Upgrade(ref v3FilePath))
                {
                    // The new name keeps the v3 file's folder and base name and adds the extension
                    // constant. For example, C:\Data\Family.x becomes C:\Data\Family followed by
                    // that extension.
                    v4FilePath = Path.GetDirectoryName(v3FilePath) + @"\" + Path.GetFileNameWithoutExtension(v3FilePath) + FENVALIX5DBEXT;

                    int seq = 0;

                    // If the name is taken, a counter is appended until a free name is found:
                    // Family (1).clz, then Family (2).clz, and so on. The loop's names use .clz.
                    while (File.Exists(v4FilePath))
                    {
                        seq++;
                        v4FilePath = Path.GetDirectoryName(v3FilePath) + @"\" + Path.GetFileNameWithoutExtension(v3FilePath) + $" ({seq.ToString().Trim()}).clz"; ;
                    }

                    // If creation fails, nothing is copied, but the v3 file is still closed and a
                    // .cdbt file is still deleted below.
                    if (CreateNewDatabase(v4FilePath, true))
                    {
                        v4FilePath = _DbPath;   // set v4FilePath here based on _DBPath that has been set in CreateNewDatabase, as it may have been cleaned of unsupporte chars

                        // The logged name is the one taken back from _DbPath, so it matches the
                        // file actually created.
                        ConversionLogMessage(string.Format("Filename to be used for Fenvalix 5 file: {0}", v4FilePath), ELogPriority.Warning, true);
                        EndConversionTask();

                        // A cancelled upgrade copies no data, leaving the new, empty database
                        // file in place; the old file is still closed below.
                        V3Migration v3Data = new V3Migration();

                        // Copying runs only when the _V3Service field reports no cancel, the path
                        // is set, and the database-ready check passes.
                        if (!_V3Service.CancelDBUpgrade
                            && !string.IsNullOrEmpty(v4FilePath)
                            && FenvalixDBReady())
                        {
                            try
                            {
                                // Each stage opens a transaction and closes it before the next
                                // begins. People are closed on their own, and businesses and
                                // buildings share the next transaction.
                                this._SQLiteDataAccess.BeginTransaction();
                                // Set as soon as the first transaction opens; an exception
                                // afterwards resets it to false in the handler below.
                                successfulMigration = true;

                                // Do all people/Businesses/Buildings related stuff

                                ProcessPeople(v3Data);
                                // The subject count is cumulative. For example, 500 people, 20
                                // businesses and 5 buildings report 500, then 520, then 525.
                                long itemsConverted = XRefPeople.Count;
                                ConversionCountUpdate(itemsConverted, EConvCountType.Subjects);
                                // The parameterless close ends the people stage; the failure
                                // handler below uses CloseTransaction(false) instead.
                                _SQLiteDataAccess.CloseTransaction();

                                FreeMemory(); // Free up memory

                                _SQLiteDataAccess.BeginTransaction();
                                // Buildings add the size of XRefBuildingSubjects, not
                                // XRefBuildings, to the subject count.
                                ProcessBusinesses(v3Data);
                                itemsConverted += XRefBusinesses.Count;
                                ConversionCountUpdate(itemsConverted, EConvCountType.Subjects);

                                ProcessBuildings(v3Data);
                                itemsConverted += XRefBuildingSubjects.Count;
                                ConversionCountUpdate(itemsConverted, EConvCountType.Subjects);
                                _SQLiteDataAccess.CloseTransaction();

                                // Free up memory
                                v3Data.People.Clear();
                                // People and businesses are released once all three subject stages
                                // are done; the buildings list stays in v3Data.
                                v3Data.Businesses.Clear();

                                FreeMemory();

                                // Do repositories
                                _SQLiteDataAccess.BeginTransaction();
                                // Repositories are counted from their lookup after the transaction
                                // closes.
                                ProcessRepositories(v3Data);
                                _SQLiteDataAccess.CloseTransaction();
                                // Every count reported comes from a lookup, so it counts records
                                // mapped, not rows read.
                                long repCount = XRefRepositories.Count;
                                ConversionCountUpdate(repCount, EConvCountType.Repositories);

                                FreeMemory();

                                // Do media
                                _SQLiteDataAccess.BeginTransaction();
                                // Media are converted before sources and documents, and their
                                // count comes from XRefMedia.
                                ProcessMedia(v3Data);
                                _SQLiteDataAccess.CloseTransaction();
                                long mediaCount = XRefMedia.Count;
                                ConversionCountUpdate(mediaCount, EConvCountType.Media);

                                FreeMemory();

                                // Do sources
                                _SQLiteDataAccess.BeginTransaction();
                                ProcessSources(v3Data);
                                _SQLiteDataAccess.CloseTransaction();

                                // The source count is read before the sources list is cleared and
                                // memory is freed, and it is reported afterwards.
                                long sourceCount = XRefSources.Count;

                                // Free up memory
                                v3Data.Sources.Clear();

                                FreeMemory();

                                ConversionCountUpdate(sourceCount, EConvCountType.Sources);

                                // Do documents and the links

                                ProcessDocuments(v3Data);
                                

                                // ProcessDocuments runs without a transaction opened in this
                                // method. Its count is read straight afterwards but reported only
                                // after the link stages.
                                long documentCount = XRefDocuments.Count;


                                FreeMemory();

                                // Building and research document links share one transaction, and
                                // research documents are cleared once it closes.
                                _SQLiteDataAccess.BeginTransaction();
                                // The link stuff
                                ProcessBuildingDocs(v3Data);
                                ProcessResearchDocs(v3Data);
                                _SQLiteDataAccess.CloseTransaction();

                                //  Free up memory
                                v3Data.ResearchDocs.Clear();

                                FreeMemory();

                                _SQLiteDataAccess.BeginTransaction();
                                // Media document links get their own transaction, and the document
                                // count is reported only after this stage.
                                ProcessMediaDocs(v3Data);
                                _SQLiteDataAccess.CloseTransaction();

                                FreeMemory();

                                ConversionCountUpdate(documentCount, EConvCountType.Documents);

                                // Remove docs to save memory
                                v3Data.Documents.Clear();

                                // ProcessMediaLinks runs after the documents list is cleared but
                                // before Media and DocPhotoLinks are. Those two lists are released
                                // only once it returns.
                                _SQLiteDataAccess.BeginTransaction();
                                // Link media objects to links
                                ProcessMediaLinks(v3Data);
                                _SQLiteDataAccess.CloseTransaction();

                                // Clean up media and xref
                                v3Data.Media.Clear();
                                v3Data.DocPhotoLinks.Clear();
                                // XRefDocuments is emptied ahead of the final cleanup, so
                                // ProcessSyncs runs with an empty document lookup.
                                XRefDocuments.Clear();

                                FreeMemory();

                                // Do import/export of external files
                                _SQLiteDataAccess.BeginTransaction();
                                // Import and export sync records are the last stage.
                                ProcessSyncs(v3Data);
                                successfulMigration = true;
                                _SQLiteDataAccess.CloseTransaction();

                                FreeMemory();
                            }
                            catch (Exception ex)
                            {
                                // Any exception in a stage ends the copy. The open transaction is
                                // closed with false, the error is logged and shown, and the method
                                // returns false. Stages closed earlier are not undone here.
                                successfulMigration = false;
                                _SQLiteDataAccess.CloseTransaction(false);

                                LogUtil.LogException(ex);
                                _dialogService.ShowExceptionMessage("An error occurred while upgrading your Fenvalix database file.", "Contact Fenvalix support.", ex.Message, true);
                            }
                        }

                        // v3Data is released whether the copy ran, was skipped or failed.
                        v3Data.ClearAll();
                        v3Data = null;
                    }

                    // if this is V3 Update, defer closing the file until end of processing
                    V3Service.CloseV3File();

                    // The flag is reset only after CloseV3File, so IsDbVersionMigration stays true
                    // while the v3 file closes.
                    _IsDbVersionMigration = false;

                    FreeMemory();
                    // If trial version delete copied file
                    if (Path.GetExtension(v3FilePath).ToLower() == ".cdbt")
                    {
                        // The extension test is case-insensitive because of ToLower, so .CDBT
                        // matches too, and the deleted path is the one left by setup.
                        File.Delete(v3FilePath);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures outside the copy, such as in setup, name building, database creation,
                // closing or deletion, end here. successfulMigration keeps whatever value it had.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("The operation to upgrade your Fenvalix database has failed.", "Contact Fenvalix support.", ex.Message, true);
            }

            // Runs on every path, so the conversion display is closed after success, failure or
            // cancel.
            EndConversionMessage();

            // Each lookup listed here is emptied and then set to null, on success, failure and
            // cancel alike.
            XRefPeople.Clear();
            XRefBusinesses.Clear();
            XRefBuildings.Clear();
            XRefBuildingSubjects.Clear();
            XRefRepositories.Clear();
            XRefMedia.Clear();
            XRefSources.Clear();
            XRefDocuments.Clear();
            XRefMediaDocs.Clear();
            XRefMediaLinked.Clear();
            XRefPhotoIDMedia.Clear();
            XRefCities.Clear();
            XRefVillages.Clear();
            XRefTownships.Clear();
            XRefStreets.Clear();
            XRefStates.Clear();
            XRefParishes.Clear();
            XRefCounties.Clear();
            XRefCountries.Clear();
            XRefFarms.Clear();

            XRefPeople = null;
            XRefBusinesses = null;
            XRefBuildings = null;
            XRefBuildingSubjects = null;
            XRefRepositories = null;
            XRefMedia = null;
            XRefSources = null;
            XRefDocuments = null;
            XRefMediaDocs = null;
            XRefMediaLinked = null;
            XRefPhotoIDMedia = null;
            XRefCities = null;
            XRefVillages = null;
            XRefTownships = null;
            XRefStreets = null;
            XRefStates = null;
            XRefParishes = null;
            XRefCounties = null;
            XRefCountries = null;
            XRefFarms = null;
            return successfulMigration;
        }

        public bool IsDbVersionMigration()
        {
            // Returns the flag MigrateV3to4 sets before v3 setup and clears after closing the v3
            // file.
            return _IsDbVersionMigration;
        }

        #region Setup people subjects

        /// <summary>
        /// For each of the four name slots, looks up an existing name id by text, subject type and
        /// slot number, and adds a new name only when none is found. SUBJECTTYPE and Name1 to Name4
        /// must already be set. The ids are only set on the object, and saving happens when the
        /// caller inserts it.
        /// </summary>
        private void FillNameIDs(SUBJECT subject)
        {
            // NameID's
            subject.NAMEID1 = DataContentLib.FindNameID(subject.Name1, subject.SUBJECTTYPE, 1);
            if (!subject.NAMEID1.HasValue)
            {
                subject.NAMEID1 = DataContentLib.AddNewName(subject.Name1, subject.SUBJECTTYPE, 1);
            }

            subject.NAMEID2 = DataContentLib.FindNameID(subject.Name2, subject.SUBJECTTYPE, 2);
            if (!subject.NAMEID2.HasValue)
            {
                subject.NAMEID2 = DataContentLib.AddNewName(subject.Name2, subject.SUBJECTTYPE, 2);
            }

            subject.NAMEID3 = DataContentLib.FindNameID(subject.Name3, subject.SUBJECTTYPE, 3);
            if (!subject.NAMEID3.HasValue)
            {
                subject.NAMEID3 = DataContentLib.AddNewName(subject.Name3, subject.SUBJECTTYPE, 3);
            }

            subject.NAMEID4 = DataContentLib.FindNameID(subject.Name4, subject.SUBJECTTYPE, 4);
            if (!subject.NAMEID4.HasValue)
            {
                subject.NAMEID4 = DataContentLib.AddNewName(subject.Name4, subject.SUBJECTTYPE, 4);
            }
        }

        private void ProcessPeople(V3Migration v3Data)
        {
            // Inserts one person subject per v3 row and maps PersonID to the new subject id in
            // XRefPeople. Only blank rows with PersonID 0 are skipped.
            List<v3Person> v3People = v3Data.People;

            // DoEvents runs each time the mapped count passes a multiple of 1000, at 1001, then
            // 2001, and so on.
            int sendMessageAt = 1000;
            // newRecord starts true and is only ever set to false, never back. After the first
            // named row with PersonID 0, that row and every later row are inserted with id -1, the
            // same id that businesses and buildings use.
            bool newRecord = true;
            BeginConversionTask("Processing people records...", v3People.Count);

            foreach (v3Person v3Rec in v3People)
            {
                // Remove prefix or suffix from v3 given name (for v4 Middle name)

                string MidName = v3Rec.Given;
                // The given name becomes the middle name once a leading prefix and a trailing
                // suffix are stripped. For Prefix "Dr", Suffix "Jr" and Given "Dr John Paul, Jr",
                // the steps give "John Paul, Jr", then "John Paul,", then "John Paul".
                if (!string.IsNullOrEmpty(v3Rec.Prefix))
                {
                    if (MidName.StartsWith(v3Rec.Prefix))
                    {
                        MidName = v3Rec.Given.Remove(0, v3Rec.Prefix.Length).Trim();
                    }
                }

                if (!string.IsNullOrEmpty(v3Rec.Suffix))
                {
                    if (MidName.EndsWith(v3Rec.Suffix))
                    {
                        MidName = MidName.Remove(MidName.Length - v3Rec.Suffix.Length, v3Rec.Suffix.Length).Trim();

                        if (MidName.EndsWith(","))
                        {
                            MidName = MidName.Remove(MidName.Length - 1, 1).Trim();
                        }
                    }
                }

                // Create a subject for person

                long id = v3Rec.PersonID;
                // A row with PersonID 0 and neither a given name nor a surname is skipped. One
                // with either name is kept and inserted with id -1.
                if (v3Rec.PersonID == 0)
                {
                    // This record is generated later on in the case of unmatched person subjects in the document details data

                    // Record item: ["Person ID #4075",130,1374,1505]

                    // Issue occurred with V3 Fenvalix upgrade for a customer.  V3 Fenvalix has a field value that is zero

                    // indicating a placeholder for the person.  In one case there is an actual person record in the subject

                    // table that gets used when that person ID is subsequently resolved in the document details associted

                    // with the document. 

                    // The subsequent additional missing accustion person record in v3 (for a person with id = 0), results

                    // in a case where that same person record further down the line also has a zero value. This fails in V4

                    // as there is now an existing record in the subject table with subject ID zero.  I am not sure where 

                    // the erroneous record comes from, v3 app or is added by mistake, just going to code around this by checking 

                    // to see if we have a missing id == 0 occurrence.

                    if (string.IsNullOrEmpty(v3Rec.Given)
                        && string.IsNullOrEmpty(v3Rec.Surname))
                    {
                        continue;
                    }
                    else
                    {
                        newRecord = false;
                    }
                }

                if (!newRecord)
                {
                    id = -1;
                }

                // Person slots are: Name1 surname, Name2 the cleaned middle name, Name3 prefix,
                // Name4 suffix. Events 1 to 3 hold the birth, marriage and death years with empty
                // sort dates, and the created and updated fields both come from UpdatedBy and
                // UpdateDate.
                SUBJECT subj = new SUBJECT
                {
                    SUBJECTID = id,
                    SUBJECTTYPE = 1,// Person
                    Name1 = v3Rec.Surname,
                    Name2 = MidName,
                    Name3 = v3Rec.Prefix,
                    Name4 = v3Rec.Suffix,

                    NAMEID1 = null,
                    NAMEID2 = null,
                    NAMEID3 = null,
                    NAMEID4 = null,

                    ALTERNATEID = v3Rec.AlternatePersonID,
                    ALIAS = string.Empty,
                    NICKNAME = string.Empty,

                    ALTFIELD1 = string.Empty,
                    ALTFIELD2 = string.Empty,

                    EVENT1DATE = v3Rec.BirthYear,
                    EVENT1LOCATION = string.Empty,
                    EVENT1SORTDATE = string.Empty,

                    EVENT2DATE = v3Rec.MarriageYear,
                    EVENT2LOCATION = string.Empty,
                    EVENT2SORTDATE = string.Empty,

                    EVENT3DATE = v3Rec.DeathYear,
                    EVENT3LOCATION = string.Empty,
                    EVENT3SORTDATE = string.Empty,

                    ADM0PLACEPARTID = null,
                    ADM1PLACEPARTID = null,
                    ADM2PLACEPARTID = null,
                    ADM3PLACEPARTID = null,
                    ADM4PLACEPARTID = null,
                    ADM5PLACEPARTID = null,
                    PLACELATITUDE = string.Empty,
                    PLACELONGITUDE = string.Empty,

                    OTHERSURNAMES = v3Rec.AltSurnames,

                    MARRIEDNAMES = v3Rec.MarriedNames,
                    REMARKS = v3Rec.Remarks,

                    EXTRA1 = string.Empty,
                    ENTITYTYPE = string.Empty,
                    FSFTID = string.Empty,
                    UIDLIST = string.Empty,

                    CREATEDBYID = V4ResearcherID(v3Rec.UpdatedBy),
                    CREATEDDATE = V4UpdateDate(v3Rec.UpdateDate),

                    UPDATEDBYID = V4ResearcherID(v3Rec.UpdatedBy),
                    UPDATEDDATE = V4UpdateDate(v3Rec.UpdateDate)
                };

                // Name ids are filled before the insert so the saved subject carries them rather
                // than the nulls set above.
                FillNameIDs(subj);

                // SUBJECTID is read after InsertSubject returns, so the mapping uses whatever id
                // the subject holds at that point.
                DataContentLib.InsertSubject(subj);
                // The lookup is keyed by the old person id; a second placeholder with id 0 keeps
                // the first mapping.
                if (!XRefPeople.ContainsKey(v3Rec.PersonID))
                {
                    XRefPeople.Add(v3Rec.PersonID, subj.SUBJECTID);
                }
                // Progress follows the lookup count, so skipped blank rows and repeat PersonID 0
                // rows do not advance it.
                EndRowConversion(XRefPeople.Count);

                if (XRefPeople.Count > sendMessageAt)
                {
                    sendMessageAt += 1000;
                    DBUtils.DoEvents();
                }
            }

            EndConversionTask();
            // The logged total counts mapped ids. With two named PersonID 0 rows, one more subject
            // is inserted than reported.
            ConversionLogMessage(string.Format("Conversion of {0} People completed.", XRefPeople.Count), ELogPriority.Warning, true);
        }

        /// <summary>
        /// A v3 time with no kind is treated as local time and converted to UTC, and a Utc value
        /// passes through unchanged. For example, an unspecified 10:00 on a machine at UTC+2
        /// becomes 08:00 UTC.
        /// </summary>
        private DateTime V4UpdateDate(DateTime v3UpdateDate)
        {
            if (v3UpdateDate.Kind == DateTimeKind.Unspecified)
            {
                v3UpdateDate = DateTime.SpecifyKind(v3UpdateDate, DateTimeKind.Local);
            }
            return v3UpdateDate.ToUniversalTime();
        }

        private void ProcessBusinesses(V3Migration v3Data)
        {
            // BusinessID values must be unique, because Add throws on a repeat and MigrateV3to4
            // catches that as a failed migration.
            List<v3Business> v3Businesses = v3Data.Businesses;
            BeginConversionTask("Processing business records...", v3Businesses.Count);

            foreach (v3Business v3Rec in v3Businesses)
            {
                // Business slots are: Name1 business name and Name2 owner; the opening and closing
                // dates go into events 1 and 2.
                SUBJECT subj = new SUBJECT
                {
                    SUBJECTID = -1,
                    SUBJECTTYPE = 2,// Business
                    Name1 = v3Rec.BusinessName,
                    Name2 = v3Rec.OwnerName,
                    Name3 = string.Empty,
                    Name4 = string.Empty,

                    NAMEID1 = null,
                    NAMEID2 = null,
                    NAMEID3 = null,
                    NAMEID4 = null,

                    ALTERNATEID = v3Rec.AlternateBusinessID,
                    ALIAS = string.Empty,
                    NICKNAME = string.Empty,

                    ALTFIELD1 = string.Empty,
                    ALTFIELD2 = string.Empty,

                    EVENT1DATE = v3Rec.DateOpened,
                    EVENT1LOCATION = string.Empty,
                    EVENT1SORTDATE = string.Empty,

                    EVENT2DATE = v3Rec.DateClosed,
                    EVENT2LOCATION = string.Empty,
                    EVENT2SORTDATE = string.Empty,

                    EVENT3DATE = string.Empty,
                    EVENT3LOCATION = string.Empty,
                    EVENT3SORTDATE = string.Empty,

                    ADM0PLACEPARTID = null,
                    ADM1PLACEPARTID = null,
                    ADM2PLACEPARTID = null,
                    ADM3PLACEPARTID = null,
                    ADM4PLACEPARTID = null,
                    ADM5PLACEPARTID = null,

                    PLACELATITUDE = string.Empty,
                    PLACELONGITUDE = string.Empty,

                    OTHERSURNAMES = string.Empty,
                    MARRIEDNAMES = string.Empty,
                    REMARKS = v3Rec.Remarks,
                    EXTRA1 = string.Empty,
                    ENTITYTYPE = string.Empty,
                    FSFTID = string.Empty,
                    UIDLIST = string.Empty,

                    CREATEDBYID = V4ResearcherID(v3Rec.UpdatedBy),
                    CREATEDDATE = V4UpdateDate(v3Rec.UpdateDate),

                    UPDATEDBYID = V4ResearcherID(v3Rec.UpdatedBy),
                    UPDATEDDATE = V4UpdateDate(v3Rec.UpdateDate)
                };
                FillNameIDs(subj);

                DataContentLib.InsertSubject(subj);
                XRefBusinesses.Add(v3Rec.BusinessID, subj.SUBJECTID);
                EndRowConversion(XRefBusinesses.Count);
            }

            EndConversionTask();
            ConversionLogMessage(string.Format("Conversion of {0} Businesses completed.", XRefBusinesses.Count), ELogPriority.Warning, true);
        }

        /// <summary>
        /// An empty name resolves to the current researcher without touching the cache. Otherwise
        /// the last name looked up and its id are remembered, so consecutive rows by the same
        /// researcher need only one lookup. Each subject calls this twice with the same name, so a
        /// non-empty name's second call always takes the cached id.
        /// </summary>
        private long? V4ResearcherID(string v3Researcher)
        {
            long? v4Researcher = null;

            if (string.IsNullOrEmpty(v3Researcher))
            {
                v4Researcher = GetCurrentResearcher().RESEARCHERID;
            }
            else if (prevResearcher != v3Researcher)
            {
                v4Researcher = DataContentLib.GetResearcherByName(v3Researcher, !EditingMasterDB).RESEARCHERID;
                prevResearcher = v3Researcher;
                prevV4ResearcherID = v4Researcher;
            }
            else
            {
                v4Researcher = prevV4ResearcherID;
            }

            return v4Researcher;
        }

        // v3 Buildings map to entire subjects in v4
        private void ProcessBuildings(V3Migration v3Data)
        {
            // Each building becomes a full subject of type 4, and its mappings go to both
            // XRefBuildingSubjects and XRefBuildings.
            List<v3Building> v3Buildings = v3Data.Buildings;

            BeginConversionTask("Processing building records...", v3Buildings.Count);

            // Build a lookup list for the buildings
            int newID = 0;
            // newID numbers buildings 0, 1, 2 in list order, so the first building maps to 0 in
            // XRefBuildings whatever subject id it gets.
            foreach (v3Building v3Rec in v3Buildings)
            {
                // Building slots are: Name1 building name, Name2 street number, Name3 street name,
                // Name4 former street name. Address text fills ADM0PLACE to ADM5PLACE, and Style
                // goes into ENTITYTYPE.
                SUBJECT subj = new SUBJECT
                {
                    SUBJECTID = -1,
                    SUBJECTTYPE = 4,// Building
                    Name1 = v3Rec.BuildingName,
                    Name2 = v3Rec.StreetNumber,
                    Name3 = v3Rec.StreetName,
                    Name4 = v3Rec.FormerStreetName,

                    NAMEID1 = null,
                    NAMEID2 = null,
                    NAMEID3 = null,
                    NAMEID4 = null,

                    ALTERNATEID = v3Rec.AlternateBuildingID,
                    ALIAS = string.Empty,
                    NICKNAME = string.Empty,

                    ALTFIELD1 = string.Empty,
                    ALTFIELD2 = string.Empty,

                    EVENT1DATE = v3Rec.DateBuilt,
                    EVENT1LOCATION = v3Rec.Location,
                    EVENT1SORTDATE = string.Empty,

                    EVENT2DATE = v3Rec.DateDestroyed,
                    EVENT2LOCATION = string.Empty,
                    EVENT2SORTDATE = string.Empty,

                    EVENT3DATE = string.Empty,
                    EVENT3LOCATION = string.Empty,
                    EVENT3SORTDATE = string.Empty,

                    ADM0PLACEPARTID = null,
                    ADM1PLACEPARTID = null,
                    ADM2PLACEPARTID = null,
                    ADM3PLACEPARTID = null,
                    ADM4PLACEPARTID = null,
                    ADM5PLACEPARTID = null,

                    PLACELATITUDE = string.Empty,
                    PLACELONGITUDE = string.Empty,
                    ADM0PLACE = v3Rec.Country,
                    ADM1PLACE = v3Rec.State,
                    ADM2PLACE = v3Rec.County,
                    ADM3PLACE = string.Empty,
                    ADM4PLACE = v3Rec.Township,
                    ADM5PLACE = v3Rec.City,

                    OTHERSURNAMES = string.Empty,
                    MARRIEDNAMES = string.Empty,
                    REMARKS = v3Rec.Remarks,
                    EXTRA1 = string.Empty,
                    ENTITYTYPE = v3Rec.Style,
                    FSFTID = string.Empty,
                    UIDLIST = string.Empty,

                    CREATEDBYID = V4ResearcherID(v3Rec.UpdatedBy),
                    CREATEDDATE = V4UpdateDate(v3Rec.UpdateDate),

                    UPDATEDBYID = V4ResearcherID(v3Rec.UpdatedBy),
                    UPDATEDDATE = V4UpdateDate(v3Rec.UpdateDate)
                };
                FillNameIDs(subj);
                // Place-part ids are filled after the name and entity ids and before the insert,
                // so the inserted subject carries them.
                DataContentLib.UpdateEntityID(subj);

                // Address parts
                subj.ADM0PLACEPARTID = DataContentLib.SavePlacePart(subj.ADM0PLACE, EPlacePartField.Country);
                subj.ADM1PLACEPARTID = DataContentLib.SavePlacePart(subj.ADM1PLACE, EPlacePartField.State);
                subj.ADM2PLACEPARTID = DataContentLib.SavePlacePart(subj.ADM2PLACE, EPlacePartField.County);
                // ADM3PLACE is empty for every building, and that empty string is what gets saved
                // as the parish part.
                subj.ADM3PLACEPARTID = DataContentLib.SavePlacePart(subj.ADM3PLACE, EPlacePartField.Parish);
                subj.ADM4PLACEPARTID = DataContentLib.SavePlacePart(subj.ADM4PLACE, EPlacePartField.Township);
                subj.ADM5PLACEPARTID = DataContentLib.SavePlacePart(subj.ADM5PLACE, EPlacePartField.City);

                // Both building lookups use Add, so BuildingID values must be unique. A repeat
                // throws after its subject has already been inserted.
                DataContentLib.InsertSubject(subj);
                // The buildingIDs link to subject IDs

                XRefBuildingSubjects.Add(v3Rec.BuildingID, subj.SUBJECTID);

                // The building ID exists in the links table, and links BUILDINGID to PERSONID1
                // to build the relationship, so we still need the record
                // actual ID in the lookup list for the doc loading part (will be used
                // as link to subject field)

                XRefBuildings.Add(v3Rec.BuildingID, newID);
                newID++;

                // Progress follows the count of building subjects mapped so far.
                EndRowConversion(XRefBuildingSubjects.Count);
            }

            EndConversionTask();
            ConversionLogMessage(string.Format("Conversion of {0} buildings completed.", XRefBuildingSubjects.Count), ELogPriority.Warning, true);
        }
        #endregion Setup people subjects
    }
}
