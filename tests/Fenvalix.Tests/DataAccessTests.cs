/*
 * Runs the SQLite data-access layer against real database files in temporary folders. Both classes
 * share the "DataAccess" xUnit collection, so their tests do not run in parallel with each other.
 * xUnit builds a new instance for each test, so each constructor makes a fresh folder, file and
 * SQLiteDataAccess, and Dispose frees the connection and deletes the folder. The first class
 * starts from an empty file with two hand-made tables. The second class copies the master database
 * and inserts a few linked rows that its list, lookup, merge and upgrade queries read back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Data-access jobs through SQLiteDataAccess on a real SQLite file in a temporary folder; each
    /// test creates just the tables its calls need.
    /// </summary>
    [Collection("DataAccess")]
    public class DataAccessTests : IDisposable
    {
        /// <summary>
        /// Each test gets its own instance, so each gets its own folder.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-da-" + Guid.NewGuid().ToString("N"));
        readonly SQLiteDataAccess da;

        public DataAccessTests()
        {
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "test.fvx");
            // An empty file is written first because SQLiteDataAccess opens only a file that
            // exists (see OpensAnExistingFileAndNotAMissingOne).
            File.WriteAllBytes(file, new byte[0]);
            // The program's own mock dialog service (internal to Fenvalix.Common).
            var dialogs = (IFenvalixDialogService)Activator.CreateInstance(typeof(IFenvalixDialogService).Assembly.GetType("Fenvalix.Common.MockDialogService"));
            da = new SQLiteDataAccess(file, dialogs);
            da.ExecuteSQL("CREATE TABLE SYSTEM (ID INTEGER PRIMARY KEY, FIELD TEXT, VALUE TEXT);" +
                          "CREATE TABLE ACTIVITY (DATETIME DATETIME, RECORDTYPE TEXT, ACTION TEXT, DESCRIPTION TEXT);");
        }

        public void Dispose()
        {
            // CloseDatebaseAccess pumps WPF messages (DBUtils.DoEvents), which cannot run here.
            da.GetSQLiteConnection()?.Dispose();
            // A folder that cannot be removed yet is left behind instead of failing the test.
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        [Fact]
        public void OpensAnExistingFileAndNotAMissingOne()
        {
            Assert.True(da.IsDbOpen());
            var missing = new SQLiteDataAccess(Path.Combine(dir, "none.fvx"), null);
            Assert.False(missing.IsDbOpen());
            // A connection that did not open reports an empty database path.
            Assert.Equal("", missing.GetDbPath());
        }

        [Fact]
        public void InsertRecordThenGetRecordReadsTheRowBack()
        {
            long id = da.InsertRecord(new SYSTEM { FIELD = "DBVERSION", VALUE = "5.4" });

            // InsertRecord returns the new row's key.
            Assert.True(id > 0);
            SYSTEM row = da.GetRecord<SYSTEM>(id);
            Assert.Equal("DBVERSION", row.FIELD);
            Assert.Equal("5.4", row.VALUE);
        }

        [Fact]
        public void UpdateAndDeleteRecordWorkByKey()
        {
            long keep = da.InsertRecord(new SYSTEM { FIELD = "A", VALUE = "1" });
            long gone = da.InsertRecord(new SYSTEM { FIELD = "B", VALUE = "2" });

            da.UpdateRecord(new SYSTEM { ID = keep, FIELD = "A", VALUE = "changed" });
            da.DeleteRecord<SYSTEM>(gone);

            Assert.Equal("changed", da.GetRecord<SYSTEM>(keep).VALUE);
            // Reading a deleted key gives null, not an exception.
            Assert.Null(da.GetRecord<SYSTEM>(gone));
            Assert.Equal(1, da.GetCount<SYSTEM>());
            // With a key and a column name, the count is limited to rows whose ID equals the key.
            Assert.Equal(1, da.GetCount<SYSTEM>(keep, "ID"));
        }

        [Fact]
        public void CloseTransactionCommitsByDefaultAndRollsBackOnFalse()
        {
            da.BeginTransaction();
            da.InsertRecord(new SYSTEM { FIELD = "rolled back" });
            da.CloseTransaction(false);
            Assert.False(da.HasTransaction());
            // Rolling back removes the insert and closes the transaction.
            Assert.Equal(0, da.GetCount<SYSTEM>());

            da.BeginTransaction();
            da.InsertRecord(new SYSTEM { FIELD = "kept" });
            // With no argument CloseTransaction commits.
            da.CloseTransaction();
            Assert.Equal("kept", da.GetAllRecords<SYSTEM>().Single().FIELD);
        }

        [Fact]
        public void ActivityLogIsPostedReadAndCleared()
        {
            var when = new DateTime(2024, 3, 15, 10, 30, 0);
            da.PostActivity(new ActivityItemModel { DateTime = when, RecordType = "Subject", Action = "Added", Description = "Smith" });

            ActivityItemModel item = da.LoadAllActivities().Single();
            // The stored time reads back equal to the posted one at second precision.
            Assert.Equal(when, item.DateTime);
            Assert.Equal("Added", item.Action);

            da.ClearActivities();
            Assert.Empty(da.LoadAllActivities());
        }

        [Fact]
        public void NewUniqueIdIsRegisteredOnTheOpenedConnection()
        {
            // NewUniqueID is a custom SQL function registered when the connection opens; two calls
            // in one statement must give distinct positive values.
            var ids = da.GetSQLiteConnection().Query<long>("SELECT NewUniqueID() UNION ALL SELECT NewUniqueID()").ToList();

            Assert.All(ids, id => Assert.True(id > 0));
            Assert.NotEqual(ids[0], ids[1]);
        }

        [Fact]
        public void ChangeNotificationMarksTheDatabaseModified()
        {
            // The trigger calls the ChangeNotification SQL function, which sets DbModified. The
            // CREATE statements run through ExecuteSQL before it leave the flag false.
            da.ExecuteSQL("CREATE TRIGGER SYSTEM_INS AFTER INSERT ON SYSTEM BEGIN SELECT ChangeNotification(); END;");
            Assert.False(da.DbModified);

            da.InsertRecord(new SYSTEM { FIELD = "X" });

            Assert.True(da.DbModified);
        }

        [Fact]
        public void UpdateSortDatesRunsTheGivenFunctionFromSqlOnlyForThatCommand()
        {
            da.ExecuteSQL("CREATE TABLE DOC (DAY TEXT, MONTH INTEGER, YEAR TEXT, SORTDATE TEXT);" +
                          "INSERT INTO DOC VALUES ('5', 3, '1890', NULL), ('', NULL, '1901', NULL);");

            // GetSortDate exists only while this command runs. The delegate gets day, month and
            // year, and the stored results show that a NULL month arrives as -1 and an empty day
            // as an empty string.
            da.UpdateSortDates("UPDATE DOC SET SORTDATE = GetSortDate(DAY, MONTH, YEAR)", (d, m, y) => y + "|" + m + "|" + d);

            var sorts = da.GetSQLiteConnection().Query<string>("SELECT SORTDATE FROM DOC ORDER BY YEAR").ToList();
            Assert.Equal(new[] { "1890|3|5", "1901|-1|" }, sorts);
            // Once the update is done the function is gone, so SQL that calls it fails.
            Assert.ThrowsAny<Exception>(() => da.ExecuteSQL("SELECT GetSortDate('1', 1, '1900')"));
        }
    }
    /// <summary>
    /// List, lookup and merge jobs through SQLiteDataAccess on a copy of the master database
    /// (Fenvalix5D.dbm, built beside the tests), with a few rows of their own.
    /// </summary>
    [Collection("DataAccess")]
    public class DataAccessMasterDatabaseTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-dm-" + Guid.NewGuid().ToString("N"));
        readonly SQLiteDataAccess da;

        public DataAccessMasterDatabaseTests()
        {
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "test.fvx");
            // Each test edits its own copy of the master database, which is copied from the test
            // output folder.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fenvalix5D.dbm"), file);
            var dialogs = (IFenvalixDialogService)Activator.CreateInstance(typeof(IFenvalixDialogService).Assembly.GetType("Fenvalix.Common.MockDialogService"));
            da = new SQLiteDataAccess(file, dialogs);
            // Group 100 (census class) holds template 200 and subgroup 101 (images class) with
            // template 201; group 102 is a source-analysis group. Documents 10, 11, 12 use them.
            da.ExecuteSQL("INSERT INTO TEMPLATEGROUP (TEMPLATEGROUPCODE, GROUPTITLE, GROUPCLASS, PARENTGROUPCODE) VALUES (100, 'G', 1, 0), (101, 'Sub', 3, 100), (102, 'Other', 4, 0);" +
                          "INSERT INTO TEMPLATE (TEMPLATECODE, SHORTLABEL, TEMPLATEGROUPCODE) VALUES (200, 'Census', 100), (201, 'Map', 101), (202, 'Analysis', 102);" +
                          "INSERT INTO PLACEPART (PLACEPARTID, PLACENAME) VALUES (1, 'Leeds'), (2, 'England');" +
                          "INSERT INTO REPOSITORY (REPOSITORYID, REPOSITORYNAME, CITYID, COUNTRYID) VALUES (1, 'Archive', 1, 2);" +
                          "INSERT INTO SOURCE (SOURCEID, SOURCETITLE, REPOSITORYID) VALUES (1, 'Parish book', 1), (2, 'Copy', 1);" +
                          "INSERT INTO DOCUMENT (DOCUMENTID, TEMPLATECODE, SOURCEID, YEAR, MONTH, DESCRIPTION) VALUES (10, 200, 1, '1890', 3, ''), (11, 201, 1, '1901', NULL, ''), (12, 202, 2, '1911', NULL, '');");
        }

        public void Dispose()
        {
            da.GetSQLiteConnection()?.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        /// <summary>
        /// Sorting the ids makes these checks ignore the order the queries return.
        /// </summary>
        static long[] Ids(IEnumerable<DocListItemModel> docs) => docs.Select(d => d.DOCUMENTID).OrderBy(i => i).ToArray();

        [Fact]
        public void DocumentsListOfAGroupTakesItsSubgroupsAndAllDocumentsTakesTheDocumentClasses()
        {
            // The group's list takes in its subgroup's document 11, but not document 12, which
            // belongs to another group.
            Assert.Equal(new long[] { 10, 11 }, Ids(da.GetDocumentsList(100)));
            // With no group, the second argument picks one template's documents.
            Assert.Equal(new long[] { 11 }, Ids(da.GetDocumentsList(0, 201)));
            // All documents gives 10 and 11 but not 12, so the source-analysis class of group 102
            // is left out.
            Assert.Equal(new long[] { 10, 11 }, Ids(da.GetDocumentsList(Constants.ALL_DOCUMENTS)));
            DocListItemModel doc = da.GetDocumentsList(0, 200).Single();
            Assert.Equal("Parish book", doc.SourceTitle);
            Assert.Equal("Archive", doc.RepositoryName);
            // Month 3 is shown as its short name.
            Assert.Equal("Mar", doc.MonthName);
        }

        [Fact]
        public void FavouritesListTheDocumentsOfEachFavouriteTemplateInOrder()
        {
            var favourites = new Favorites();
            favourites.FavNavItems.Add(new FavNavItem { TemplateCode = 201 });
            favourites.FavNavItems.Add(new FavNavItem { TemplateCode = 200 });
            da.SetFavorites(favourites);

            // The favourites list follows the favourites' order, so it is compared unsorted:
            // template 201's document comes before template 200's.
            Assert.Equal(new long[] { 11, 10 }, da.GetDocumentsList(Constants.FAVORITE_RECS_GROUP).Select(d => d.DOCUMENTID).ToArray());
        }

        [Fact]
        public void PrimaryExternalIdIsStoredAndNonPositiveMeansNone()
        {
            Assert.Null(da.GetPrimaryExternalID());
            da.SetPrimaryExternalID("42");
            // The id is passed as text and read back as a number.
            Assert.Equal(42, da.GetPrimaryExternalID());
            da.SetPrimaryExternalID("0");
            // Setting a non-positive id reads back as none.
            Assert.Null(da.GetPrimaryExternalID());
        }

        [Fact]
        public void SourceAndRepositoryListsCountWhatTheyHold()
        {
            // Repository 0 is the master database's dummy record, which the lists drop.
            ReposListItemModel repos = da.GetRepositoryListModels().Single(r => r.REPOSITORYID > 0);
            Assert.Equal("Archive", repos.REPOSITORYNAME);
            // The repository's child count is the number of its sources, and COLUMN3 joins the
            // city and country names.
            Assert.Equal(2, repos.CHILDCOUNT);
            Assert.Equal("Leeds, England", repos.COLUMN3);

            var sources = da.GetSourceListModels(null).ToDictionary(s => s.SOURCEID);
            // A source's child count is the number of its documents.
            Assert.Equal(2, sources[1].CHILDCOUNT);
            Assert.Equal(1, sources[2].CHILDCOUNT);
        }

        [Fact]
        public void MergingSourcesMovesTheDocumentsToTheKeptSource()
        {
            Assert.True(da.RelinkDocumentSourceLinks(1, 2));

            Assert.Empty(da.GetDocumentListForSourceID(1));
            // After the merge all three documents belong to the kept source, in document order.
            Assert.Equal(new long[] { 10, 11, 12 }, da.GetDocumentListForSourceID(2).Select(d => d.DOCUMENTID).ToArray());
        }

        [Fact]
        public void NameLookupStoresANameOncePerSubjectType()
        {
            // Adding a name returns its lookup id, and adding the same name and subject type again
            // returns that id instead of a new row.
            long? id = da.AddActualToNameLookups("Mary Rose", (int)ESubjectType.Ship, 1);

            Assert.True(id > 0);
            Assert.Equal(id, da.AddActualToNameLookups("Mary Rose", (int)ESubjectType.Ship, 1));
            Assert.Equal(id, da.GetNameIDfromText("Mary Rose", (int)ESubjectType.Ship, 1));
            // The same text under another subject type is not found.
            Assert.Null(da.GetNameIDfromText("Mary Rose", (int)ESubjectType.Person, 1));
        }

        [Fact]
        public void ParentChildRelationshipListHoldsTheUserDefinedTypes()
        {
            // Only row 7 is a parent type that is not standard. Row 8 is standard and row 9 is not
            // a parent, so the list for parents holds one item.
            da.ExecuteSQL("INSERT INTO FAMILYRELATIONSHIPLOOKUP (RELATIIONSHIPCODE, DESCRIPTION, ISPARENT, STANDARD) VALUES (7, 'Step', 1, 0), (8, 'Birth', 1, 1), (9, 'Foster', 0, 0);");

            IndexedNameListItem item = da.GetIndexedParentChildRelationshipList(true).Single();
            Assert.Equal(7, item.ID);
            Assert.Equal("Step", item.Name);
        }

        [Fact]
        public void ClassFieldTypesListTheAutofilledFieldsOfTheClassByLabel()
        {
            da.ExecuteSQL("INSERT INTO INFORMATIONTYPE (INFOTYPECODE, CLASSCODE, LABEL, AUTOFILL, TABLENAMEID, ISSOURCEFIELD, SORTORDER) VALUES " +
                          "(501, 7, 'Occupation', 1, 1, 0, 1), (502, 7, 'Age', 1, 0, 0, 2), (503, 7, 'Role', 1, 3, 0, 3), (504, 7, 'Notes', 0, 0, 0, 4), (505, 8, 'Other', 1, 0, 0, 1);");

            // Only class 7's autofilled fields with TABLENAMEID 0 or 1 are listed; 503 differs
            // from them only by TABLENAMEID 3 and is left out. The list is ordered by label, not
            // by SORTORDER.
            Assert.Equal(new[] { "Age", "Occupation" }, da.GetClassFieldTypes(7).Select(t => t.Text).ToArray());
            Assert.Equal("Occupation", da.GetInformationTypeByCode(501).LABEL);
        }

        [Fact]
        public void SubjectListOfADocumentKeepsALinkWhoseSubjectIsMissing()
        {
            da.ExecuteSQL("INSERT INTO SUBJECT (SUBJECTID, SUBJECTTYPE, ADM0PLACEPARTID) VALUES (5, 1, 2);" +
                          "INSERT INTO SUBJECTDOCUMENTLINK (SUBJECTDOCUMENTID, DOCUMENTID, SUBJECTID, DETAILLINEID) VALUES (1, 10, 5, 1), (2, 10, 99, 2);");

            var subjects = da.GetSubjectListByDocument(new BaseListItemModel { ID = 10 }, null).ToList();

            // A link to subject 99, which has no subject row, is still listed with its own id and
            // a subject type of 0.
            Assert.Equal(new long[] { 5, 99 }, subjects.Select(s => s.SUBJECTID).ToArray());
            Assert.Equal(2, subjects[0].ADM0PLACEPARTID);
            Assert.Equal(0, subjects[1].SUBJECTTYPE);
        }

        [Fact]
        public void ProjectListTakesAProjectSavedWithoutADescription()
        {
            da.InsertRecord(new PROJECT { TITLE = "Smith family" });

            // A project saved with no description reads back with an empty string, not null.
            Assert.Equal("", da.GetProjectListModels().Single(p => p.ProjectTitle == "Smith family").COLUMN2);
        }

        [Fact]
        public void TownshipUpgradeDropsTheOldRowWhereTheNewCodeAlreadyHoldsContent()
        {
            // One subject link holds content under both the old and the new information code.
            da.ExecuteSQL("INSERT INTO SUBJECT (SUBJECTID, SUBJECTTYPE) VALUES (5, 2);" +
                          "INSERT INTO DOCUMENT (DOCUMENTID, TEMPLATECODE) VALUES (20, 50922030588797220);" +
                          "INSERT INTO SUBJECTDOCUMENTLINK (SUBJECTDOCUMENTID, DOCUMENTID, SUBJECTID) VALUES (1, 20, 5);" +
                          "INSERT INTO DOCUMENTDETAILSCONTENT (CONTENTID, INFODESCCODE, SUBJECTDOCUMENTID, VALUE) VALUES (1, 50923311275717266, 1, 'old'), (2, 205735319889079464, 1, 'new');");

            da.UpdateDeedTownshipIDs();

            // After the upgrade only the row already under the new code remains.
            Assert.Equal(new[] { "new" }, da.GetSQLiteConnection().Query<string>("SELECT VALUE FROM DOCUMENTDETAILSCONTENT WHERE SUBJECTDOCUMENTID = 1").ToArray());
        }

        [Fact]
        public void InfoSubjectListKeepsALinkWhoseSubjectIsMissing()
        {
            da.ExecuteSQL("INSERT INTO SUBJECT (SUBJECTID, SUBJECTTYPE) VALUES (5, 1);" +
                          "INSERT INTO SUBJECTDOCUMENTLINK (SUBJECTDOCUMENTID, DOCUMENTID, SUBJECTID, DETAILLINEID) VALUES (1, 10, 5, 1), (2, 10, 99, 2);");

            var rows = da.GetInfoSubjListModels().ToList();

            // Here a missing subject gives a subject id of 0, where the document's subject list
            // above gives the link's id.
            Assert.Equal(new long[] { 5, 0 }, rows.Select(r => r.SubjectID).ToArray());
            Assert.Equal(new[] { (int)ESubjectType.Person, 0 }, rows.Select(r => r.SubjectTypeID).ToArray());
        }

        [Fact]
        public void LatestMasterDateOfATableWithOnlyUserRowsIsNow()
        {
            // Marking every row as user-made leaves no master row to date.
            da.ExecuteSQL("UPDATE ROLELOOKUP SET STANDARD = 0;");
            DateTime before = DateTime.Now;

            Assert.InRange(da.GetLatestRecord<ROLELOOKUP>(), before, DateTime.Now);
        }

        [Fact]
        public void DocumentsOfATaskAreListedOncePerDocumentWithTheirOwnSubjectCounts()
        {
            da.ExecuteSQL("INSERT INTO SEARCHRESULTLINK (SEARCHRESULTID, DOCUMENTID, TASKID) VALUES (1, 10, 7), (2, 11, 7);" +
                          "INSERT INTO SUBJECTDOCUMENTLINK (SUBJECTDOCUMENTID, DOCUMENTID, SUBJECTID) VALUES (1, 10, 5), (2, 10, 6), (3, 11, 5);");

            var docs = da.GetDocumentsBySearchResult(new PlanningListItemModel { TASKID = 7, Level = 1 });

            Assert.Equal(new long[] { 10, 11 }, Ids(docs));
            // Each document's child count is its own number of subject links, 2 for document 10
            // and 1 for document 11.
            Assert.Equal(new long[] { 2, 1 }, docs.OrderBy(d => d.DOCUMENTID).Select(d => (long)d.CHILDCOUNT).ToArray());
        }

        [Fact]
        public void InfoRecordsOfASourceInAProjectAreTheDocumentsItsTasksFound()
        {
            da.ExecuteSQL("INSERT INTO PROJECT (PROJECTID, TITLE) VALUES (1, 'Smith');" +
                          "INSERT INTO RESEARCHOBJECTIVE (RESEARCHOBJECTIVEID, PROJECTID) VALUES (3, 1);" +
                          "INSERT INTO RESEARCHTASK (TASKID, RESEARCHOBJECTIVEID, SOURCEID) VALUES (7, 3, 1), (8, 3, 1);" +
                          "INSERT INTO SEARCHRESULTLINK (SEARCHRESULTID, DOCUMENTID, TASKID) VALUES (1, 10, 7), (2, 10, 8), (3, 11, 8);");

            // Document 10 is found by both tasks but is listed once.
            Assert.Equal(new long[] { 10, 11 }, da.GetInfoRecIDsForSource(1, 1).OrderBy(i => i).ToArray());
        }

        [Fact]
        public void SubjectAnalysisRowsKnowTheRepositoryOfTheirInfoRecord()
        {
            da.ExecuteSQL("UPDATE DOCUMENT SET REPOSITORYID = 1 WHERE DOCUMENTID = 10;" +
                          "INSERT INTO SUBJECT (SUBJECTID, SUBJECTTYPE) VALUES (5, 1);" +
                          "INSERT INTO SUBJECTDOCUMENTLINK (SUBJECTDOCUMENTID, DOCUMENTID, SUBJECTID) VALUES (1, 10, 5);");

            // The repository is read from the document's own REPOSITORYID.
            Assert.Equal(1, da.GetSubjectDocModelData().Single().REPOSITORYID);
        }

        [Fact]
        public void SubjectAnalysisKeepsALinkWhoseSubjectWasDeleted()
        {
            da.ExecuteSQL("INSERT INTO SUBJECT (SUBJECTID, SUBJECTTYPE) VALUES (5, 1);" +
                          "INSERT INTO SUBJECTDOCUMENTLINK (SUBJECTDOCUMENTID, DOCUMENTID, SUBJECTID) VALUES (1, 10, 5), (2, 10, 99);");

            // Rows are ordered by their link key, so the row for the missing subject comes second
            // with a subject type of 0.
            Assert.Equal(new long[] { 1, 0 }, da.GetSubjectDocModelData().OrderBy(r => r.SubjInfoRecID).Select(r => r.SUBJECTTYPE).ToArray());
        }
    }
}
