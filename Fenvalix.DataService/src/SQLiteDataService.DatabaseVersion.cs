using Fenvalix.Common;
using Fenvalix.DataAccess;
using System;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.DataService.Wrappers;
using Dapper;
using System.Windows;
using System.Windows.Documents;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        #region DataContentInitialization
        /// <summary>
        /// Brings a database file from CurrentVersion up to MASTER_CLOOZDBVERSION by running each
        /// step whose threshold is above the current revision, in ascending order. Each step sets
        /// CurrentVersion to its own target, so later steps see the revision just reached. For
        /// example, a file at 30 runs the &lt;31 step, then the &lt;=34 step, and so on. Any
        /// exception ends the run and returns -1, and the caller treats that as a signal to restore
        /// the original file. A file already at or above the master revision comes back unchanged.
        /// </summary>
        private int UpdateDatabaseVersion(int CurrentVersion)
        {

            // Revisions below 24 are rejected outright, before anything is written. The result is
            // -1, the same value a failed step returns.
            if (CurrentVersion < 24)
            {
                // An input of 23, or of any negative value, ends here with no change to the file.
                // The lowest accepted revisions are 24 and 25, and both fall through to the <26
                // step below.
                CurrentVersion = -1;
                _dialogService.ShowInfoMessage(
                    "This development level database can not be updated.  Create a new database or reupgrade your Fenvalix version 3 database.",
                    "Database Version Unsupported");
                return CurrentVersion;
            }

            // Thresholds rise through the method in a fixed order, so the steps always run oldest
            // first. A file opened at 24 or 25 runs this step and leaves it at 26. A file already
            // at 26 skips it and is next tested against 29.
            if (CurrentVersion < 26)
            {
                try
                {
                    // No ColumnExists test guards this call, unlike most later steps, so this step
                    // counts on a revision below 26 meaning that SOURCE does not yet have
                    // ACCESSDATE. The new column is a nullable INTEGER with no default, so
                    // existing SOURCE rows hold NULL in it.
                    _SQLiteDataAccess.AddColumn("SOURCE", "ACCESSDATE INTEGER");
                    CurrentVersion = 26;
                    // Every successful step writes this Information entry with the revision it
                    // reached. A file opened at 25 therefore leaves a trail of 26, 29, 30, 31, 34,
                    // 36 and onward in the log, which shows exactly which steps ran and where a
                    // failed run stopped.
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    // Each step's catch follows this pattern. Work the step did before the
                    // exception is not undone here and stays in the file. The early return stops
                    // all later steps, so the caller receives only -1 and learns nothing of how
                    // far the failing step got.
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }

            // Files at 26, 27 or 28 enter here, along with files lifted to 26 by the step above.
            // There are no separate steps for 27 or 28, so all of them end at 29 after the same
            // two changes.
            if (CurrentVersion < 29)
            {
                try
                {
                    // Every USAGECATEGORY value is reset to 0 before the new column is added.
                    // Existing rows take part in this reset, not just new ones.
                    string sql = "UPDATE INFORMATIONTYPE SET USAGECATEGORY = 0;";
                    // The reset comes before the AddColumn call below. If that call throws, every
                    // USAGECATEGORY value has already been set to 0 by the time the catch returns
                    // -1, so the reset does not depend on the column addition succeeding.
                    _SQLiteDataAccess.ExecuteSQL(sql);
                    // Existing INFORMATIONTYPE rows take the declared default of 0 for the new
                    // CONTENTTYPE column. This meets the NOT NULL rule without a separate UPDATE
                    // over the table.
                    _SQLiteDataAccess.AddColumn("INFORMATIONTYPE", "CONTENTTYPE INTEGER NOT NULL DEFAULT 0");
                    CurrentVersion = 29;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 30)
            {
                try
                {
                    // Nine SUBJECT columns are added in a row with no ColumnExists test. They are
                    // the six nullable place part ids ADM0 to ADM5, then latitude, longitude and
                    // ALIAS. If any one call throws, the columns added before it stay in SUBJECT
                    // and the step returns -1.
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ADM0PLACEPARTID INTEGER");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ADM1PLACEPARTID INTEGER");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ADM2PLACEPARTID INTEGER");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ADM3PLACEPARTID INTEGER");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ADM4PLACEPARTID INTEGER");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ADM5PLACEPARTID INTEGER");
                    // Latitude and longitude are stored as text. An empty string rather than NULL
                    // stands for a subject that has no coordinates, and the same applies to ALIAS
                    // below.
                    _SQLiteDataAccess.AddColumn("SUBJECT", "PLACELATITUDE TEXT NOT NULL DEFAULT ''");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "PLACELONGITUDE TEXT NOT NULL DEFAULT ''");
                    _SQLiteDataAccess.AddColumn("SUBJECT", "ALIAS TEXT NOT NULL DEFAULT ''");
                    CurrentVersion = 30;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            // Only a file at exactly 30 reaches this step. It either opened at 30 or came through
            // the earlier steps, since every lower accepted start has been lifted to 30 by this
            // point.
            if (CurrentVersion < 31)
            {
                try
                {
                    // Each column is guarded by ColumnExists because AddColumn on a column that
                    // already exists throws. That throw would fail the whole step and cause the
                    // original file to be restored.
                    if (!_SQLiteDataAccess.ColumnExists("PROJECT", "ALTERNATEID")) _SQLiteDataAccess.AddColumn("PROJECT", "ALTERNATEID TEXT NOT NULL DEFAULT ''");
                    if (!_SQLiteDataAccess.ColumnExists("PROJECT", "PURPOSE")) _SQLiteDataAccess.AddColumn("PROJECT", "PURPOSE TEXT NOT NULL DEFAULT ''");
                    if (!_SQLiteDataAccess.ColumnExists("PROJECT", "STATUSNOTE")) _SQLiteDataAccess.AddColumn("PROJECT", "STATUSNOTE TEXT NOT NULL DEFAULT ''");
                    if (!_SQLiteDataAccess.ColumnExists("PROJECT", "HIDDEN")) _SQLiteDataAccess.AddColumn("PROJECT", "HIDDEN SMALLINT NOT NULL DEFAULT 0");
                    // PROJECT.USERRATING is added as a nullable integer, so existing projects hold
                    // NULL. The RESEARCHOBJECTIVE column of the same name below is NOT NULL with a
                    // default of 0, so existing objectives read 0 instead.
                    if (!_SQLiteDataAccess.ColumnExists("PROJECT", "USERRATING")) _SQLiteDataAccess.AddColumn("PROJECT", "USERRATING INTEGER");

                    // RESEARCHOBJECTIVE gets the same guard on each column, one at a time. For
                    // example, a table that already has ALTERNATEID and HIDDEN gains only the four
                    // columns that are missing, and no AddColumn call meets an existing name.
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "ALTERNATEID")) _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "ALTERNATEID TEXT NOT NULL DEFAULT ''");
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "USERRATING")) _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "USERRATING INTEGER NOT NULL DEFAULT 0");
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "STATUSNOTE")) _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "STATUSNOTE TEXT NOT NULL DEFAULT ''");
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "COMMENTS")) _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "COMMENTS TEXT NOT NULL DEFAULT ''");
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "COMPLETED")) _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "COMPLETED SMALLINT NOT NULL DEFAULT 0");
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "HIDDEN")) _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "HIDDEN SMALLINT NOT NULL DEFAULT 0");

                    // NEWACT is the staging layout for the ACTIVITY rebuild below. Its references
                    // cascade deletes from RESEARCHOBJECTIVE, set SOURCEID and REPOSITORYID to
                    // NULL when the referenced row is removed, and refuse to delete a RESEARCHER
                    // that an activity still names. String.Format with no placeholders returns the
                    // joined text unchanged.
                    String createNewActivitySQL =
                        String.Format("CREATE TABLE [NEWACT](" +
                                    " [ACTIVITYID] INTEGER PRIMARY KEY," +
                                    " [TITLE] TEXT NOT NULL DEFAULT ''," +
                                    " [ACTIVITYTYPE] INTEGER NOT NULL DEFAULT 0," +
                                    " [RESEARCHOBJECTIVEID] INTEGER REFERENCES [RESEARCHOBJECTIVE] ([RESEARCHOBJECTIVEID]) ON DELETE CASCADE ON UPDATE CASCADE," +
                                    " [SOURCEID] INTEGER REFERENCES [SOURCE] ([SOURCEID]) ON DELETE SET NULL ON UPDATE CASCADE," +
                                    " [REPOSITORYID] INTEGER REFERENCES [REPOSITORY] ([REPOSITORYID]) ON DELETE SET NULL ON UPDATE CASCADE," +
                                    " [RESEARCHERID] INTEGER " +
                                            " REFERENCES [RESEARCHER]([RESEARCHERID]) ON DELETE RESTRICT ON UPDATE CASCADE," +
                                    " [STARTDATE] INTEGER , [COMPLETIONDATE] INTEGER ," +
                                    " [DESCRIPTION] TEXT NOT NULL DEFAULT '' , [SEARCHPARAMETERS] TEXT NOT NULL DEFAULT ''" +
                                    " , [RESULTS] TEXT NOT NULL DEFAULT '' , [PRIORITY] INTEGER NOT NULL DEFAULT 0" +
                                    " , [COMMENTS] TEXT NOT NULL DEFAULT '' , [USERRATING] INTEGER" +
                                    " , [STATUSNOTE] TEXT NOT NULL DEFAULT '' , [COMPLETED] SMALLINT NOT NULL DEFAULT 0" +
                                    " , [HIDDEN] SMALLINT NOT NULL DEFAULT 0" +
                                    " , [CREATEDBYID] INTEGER , [CREATEDDATE] DATETIME , [UPDATEDBYID] INTEGER , [UPDATEDDATE] DATETIME)");

                    // The empty select string means ReplaceTable builds the copy from the column
                    // list alone.
                    String createActivitySelect = String.Format("");
                    // ACTIVITYID is the marker for an ACTIVITY table in the activity layout. When
                    // it is absent, the rebuild and the ALTERNATEID addition are both skipped, and
                    // the step carries on with the search result and target link tables.
                    if (_SQLiteDataAccess.ColumnExists("ACTIVITY", "ACTIVITYID"))
                    {
                        // Fourteen names are copied from the old ACTIVITY table. SOURCEID,
                        // STARTDATE and COMPLETIONDATE are not among them and declare no default
                        // in NEWACT, so every rebuilt activity starts with NULL in all three.
                        String columns = String.Format("ACTIVITYID, TITLE, ACTIVITYTYPE, RESEARCHOBJECTIVEID, REPOSITORYID, RESEARCHERID, DESCRIPTION, RESULTS, PRIORITY, " +
                                 "COMPLETED, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                        // The column list leaves out every column that NEWACT adds, so those
                        // columns start with their declared defaults.
                        _SQLiteDataAccess.ReplaceTable("ACTIVITY", "NEWACT", createNewActivitySQL, createActivitySelect, true, columns);

                        // NEWACT has no ALTERNATEID column, so it is added after the rebuild, not
                        // included in the CREATE statement.
                        _SQLiteDataAccess.AddColumn("ACTIVITY", "[ALTERNATEID] TEXT NOT NULL DEFAULT '' ");
                    }
                    // An existing SEARCHRESULT table is dropped along with its data.
                    // SEARCHRESULTLINK is created in its place only if missing.
                    if (_SQLiteDataAccess.TableExists("SEARCHRESULT")) _SQLiteDataAccess.DropTable("SEARCHRESULT");
                    // SEARCHRESULTLINK ties an activity to a document. Both of its references
                    // cascade on delete and on update, so removing either the activity or the
                    // document also removes the link row.
                    if (!_SQLiteDataAccess.TableExists("SEARCHRESULTLINK"))
                    {
                        String createSearchResultLinkSQL =
                        String.Format("CREATE TABLE [SEARCHRESULTLINK](" +
                                    " [SEARCHRESULTID] INTEGER PRIMARY KEY, [ACTIVITYID] INTEGER REFERENCES [ACTIVITY] ([ACTIVITYID]) ON DELETE CASCADE ON UPDATE CASCADE," +
                                    " [DOCUMENTID] INTEGER REFERENCES [DOCUMENT] ([DOCUMENTID]) ON DELETE CASCADE ON UPDATE CASCADE);");
                        _SQLiteDataAccess.CreateTable(createSearchResultLinkSQL);
                    }
                    // TARGETID carries no REFERENCES clause, so SQLite does not check it against
                    // any table. TARGETTYPE, which defaults to 0, is stored beside it. Only
                    // RESEARCHOBJECTIVEID cascades, so deleting an objective removes its target
                    // links.
                    if (!_SQLiteDataAccess.TableExists("RESEARCHTARGETLINK"))
                    {
                        String createResearchTargetLinkSQL =
                        String.Format("CREATE TABLE [RESEARCHTARGETLINK](" +
                                        " [RESEARCHTARGETID] INTEGER PRIMARY KEY, [RESEARCHOBJECTIVEID] INTEGER REFERENCES [RESEARCHOBJECTIVE] ([RESEARCHOBJECTIVEID]) ON DELETE CASCADE ON UPDATE CASCADE," +
                                        " [TARGETID] INTEGER, [TARGETTYPE] INTEGER NOT NULL DEFAULT 0);");
                        _SQLiteDataAccess.CreateTable(createResearchTargetLinkSQL);
                    }

                    // Ids 6, 7 and 8 are inserted as a group. The presence of row 8 is taken to
                    // mean all three already exist, and the inserts are skipped.
                    var obj = _SQLiteDataAccess.GetRecord<TABLENAMELOOKUP>(8);
                    // Absence of row 8 is tested in both ways that GetRecord may report it, as
                    // null or as a record whose ID is -1. Either one leads to the three inserts.
                    if (obj == null || obj.ID == -1)
                    {
                        TABLENAMELOOKUP tableName = new TABLENAMELOOKUP() { ID = 6, TABLENAME = "FAMILY_RELATIONSHIP_LOOKUP" };
                        _SQLiteDataAccess.InsertRecord(tableName);
                        tableName = new TABLENAMELOOKUP() { ID = 7, TABLENAME = "RESEARCHER" };
                        _SQLiteDataAccess.InsertRecord(tableName);
                        tableName = new TABLENAMELOOKUP() { ID = 8, TABLENAME = "ACTIVITY_TYPES" };
                        _SQLiteDataAccess.InsertRecord(tableName);
                    }

                    // Reaching this line means all of the step's work succeeded. The file is now
                    // at 31, and the <=34 test that follows is always true for it.
                    CurrentVersion = 31;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    // An exception from any part of the <31 step lands here, the TABLENAMELOOKUP
                    // inserts included. By then the PROJECT and RESEARCHOBJECTIVE columns, the
                    // ACTIVITY rebuild and the SEARCHRESULT drop may already have taken effect in
                    // the file.
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            // This test uses <= 34 rather than < 34, so a file already at 34 runs this rebuild
            // again. Every branch below is guarded by existence checks or rebuilds whole tables,
            // so running it a second time leaves the same schema.
            if (CurrentVersion <= 34)
            {
                //need to drop and recreate all of these tables
                try
                {
                    // EXTRA2 is renamed to ENTITYTYPE only when ENTITYTYPE is absent. On a rerun
                    // the rename is skipped instead of failing on a missing EXTRA2.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "ENTITYTYPE"))
                    {
                        // The rename has to come before the SUBJECT rebuild further down, because
                        // columns5 names ENTITYTYPE and the copy reads that name from the old
                        // SUBJECT table.
                        _SQLiteDataAccess.RenameColumn("SUBJECT", "EXTRA2", "ENTITYTYPE");
                    }
                    // Each column list below names the columns copied from the old table into the
                    // rebuilt one. Every name must exist in both tables, or the copy fails.
                    String columns = String.Format("ACTIVITYID, TITLE, ALTERNATEID, ACTIVITYTYPE, RESEARCHOBJECTIVEID, " +
                    "SOURCEID, REPOSITORYID, RESEARCHERID, STARTDATE, COMPLETIONDATE, SEARCHPARAMETERS, COMMENTS, USERRATING, " +
                    "STATUSNOTE, HIDDEN, DESCRIPTION, RESULTS, PRIORITY, COMPLETED, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // Thirty-seven DOCUMENT columns are copied. Compared with the list the <85
                    // step uses for its own DOCUMENT rebuild, this one has no SUBEVENTID,
                    // INFORMANT, RECIPIENT, VENUENAME1ID or VENUENAME2ID.
                    String columns2 = String.Format("DOCUMENTID, TEMPLATECODE, REPOSITORYID, SOURCEID, DESCRIPTION, USERFILEID, YEAR, MONTH, DAY, " +
                        "SORTDATE, EVENTTYPECODE, ADM0PLACEPARTID, ADM1PLACEPARTID, ADM2PLACEPARTID, ADM3PLACEPARTID, ADM4PLACEPARTID, ADM5PLACEPARTID, " +
                        "PRIMARYMEDIAID, DISPLAYONEDIT, ACCESSDATE, REMARKS, USERRATING, AUTHORED, ORIGINALITY, USERFIELD1, USERFIELD2, " +
                        "SUBJECT, PLACESUMMARY, PLACESUMMARYLOCKED, PLACELATITUDE, PLACELONGITUDE, " +
                        "FILEPATH, CUSTOMCOLUMNS, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // Sixteen SOURCE columns are copied. ACCESSDATE, which the <26 step adds, is
                    // among them, so this copy depends on that column being present in SOURCE.
                    String columns3 = String.Format("SOURCEID, SOURCELABEL, SOURCETITLE, SOURCETEMPLATECODE, PUBLISHERID, SOURCEAUTHORID, REPOSITORYID, " +
                        "BULKCAPTURE, ACCESSDATE, USERRATING, REMARKS, DISPLAYONEDIT, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // The names ALTERNATEID, USERRATING, COMMENTS, STATUSNOTE, COMPLETED and
                    // HIDDEN are exactly the six RESEARCHOBJECTIVE columns that the <31 step
                    // ensures. A file coming from 31 therefore has every name this list reads.
                    String columns4 = String.Format("RESEARCHOBJECTIVEID, PROJECTID, ALTERNATEID, TITLE, OBJECTIVE, KNOWNINFORMATION, HYPOTHESIS, CONCLUSION, " +
                        "PRIORITY, USERRATING, COMMENTS, STATUSNOTE, COMPLETED, HIDDEN, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // ADM0PLACEPARTID to ADM5PLACEPARTID, PLACELATITUDE, PLACELONGITUDE and ALIAS
                    // come from the <30 step, and ENTITYTYPE comes from the rename above. NEWSUBJ
                    // also declares NICKNAME, SEX, ISLIVING, DESCRIPTION, UIDLIST, FSFTID, EXTRA2
                    // and EXTRA3, none of which is in this list, so those start empty or at 0 for
                    // every subject.
                    String columns5 = String.Format("SUBJECTID, SUBJECTTYPE, ISCOMPOSITE, NAMEID1, NAMEID2, NAMEID3, NAMEID4, ALTERNATEID, ALIAS, ALTFIELD1, ALTFIELD2, " +
                        "EVENT1DATE, EVENT1LOCATION, EVENT1SORTDATE, EVENT2DATE, EVENT2LOCATION, EVENT2SORTDATE, EVENT3DATE, EVENT3LOCATION, EVENT3SORTDATE, " +
                        "ADM0PLACEPARTID, ADM1PLACEPARTID, ADM2PLACEPARTID, ADM3PLACEPARTID, ADM4PLACEPARTID, ADM5PLACEPARTID, PLACELATITUDE, PLACELONGITUDE, " +
                        "OTHERSURNAMES, MARRIEDNAMES, REMARKS, EXTRA1, ENTITYTYPE, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // Fourteen FAMILYGROUP columns are copied. Any further column that
                    // createFamilyGroupSQL declares starts at its default for every family group.
                    String columns6 = String.Format("FAMILYGROUPID, HIGHERFAMILYID, DOCUMENTID, TITLE, REMARKS, RATIONALE, INFORMANT, INFORATING, EVIDENCEASSESSMENT, TIP, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // NEWSUBJ is written out in full here, while the other five rebuilds in this
                    // step pass named statements such as createDocumentSQL. NAMEID1 to NAMEID4
                    // default to 0 and block deletion of a referenced name lookup row, and the six
                    // place part ids block deletion of a referenced PLACEPART row. EXTRA2 is
                    // declared again as an empty column after the rename has moved its old
                    // contents to ENTITYTYPE.
                    String createSubject =
                        String.Format("CREATE TABLE [NEWSUBJ](" +
                                " [SUBJECTID] INTEGER PRIMARY KEY, " +
                                "[SUBJECTTYPE] INTEGER NOT NULL DEFAULT 0, " +
                                "[ISCOMPOSITE] SMALLINT NOT NULL DEFAULT 0 , " +
                                "[NAMEID1] INTEGER DEFAULT 0 REFERENCES [NAME1LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[NAMEID2] INTEGER DEFAULT 0 REFERENCES [NAME2LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[NAMEID3] INTEGER DEFAULT 0 REFERENCES [NAME3LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[NAMEID4] INTEGER DEFAULT 0 REFERENCES [NAME4LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ALTERNATEID] TEXT NOT NULL DEFAULT '', " +
                                "[ALIAS] TEXT NOT NULL DEFAULT '', [NICKNAME] TEXT NOT NULL DEFAULT '', " +
                                "[ALTFIELD1] TEXT NOT NULL DEFAULT '', " +
                                "[ALTFIELD2] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT1DATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT1LOCATION] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT1SORTDATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT2DATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT2LOCATION] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT2SORTDATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT3DATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT3LOCATION] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT3SORTDATE] TEXT NOT NULL DEFAULT '', " +
                                "[ADM0PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM1PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM2PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM3PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM4PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM5PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[PLACELATITUDE] TEXT NOT NULL DEFAULT '', " +
                                "[PLACELONGITUDE] TEXT NOT NULL DEFAULT '', " +
                                "[OTHERSURNAMES] TEXT NOT NULL DEFAULT '', " +
                                "[MARRIEDNAMES] TEXT NOT NULL DEFAULT '', " +
                                "[SEX] TEXT NOT NULL DEFAULT '', " +
                                "[ISLIVING] SMALLINT NOT NULL DEFAULT 0 , " +
                                "[ENTITYTYPE] TEXT NOT NULL DEFAULT ''" +
                                ", [DESCRIPTION] TEXT NOT NULL DEFAULT '', " +
                                "[REMARKS] TEXT NOT NULL DEFAULT '', " +
                                "[UIDLIST] TEXT NOT NULL DEFAULT '', " +
                                "[FSFTID] TEXT NOT NULL DEFAULT '', " +
                                "[EXTRA1] TEXT NOT NULL DEFAULT '', " +
                                "[EXTRA2] TEXT NOT NULL DEFAULT '', " +
                                "[EXTRA3] TEXT NOT NULL DEFAULT ''," +
                                " [CREATEDBYID] INTEGER , [CREATEDDATE] DATETIME , [UPDATEDBYID] INTEGER , [UPDATEDDATE] DATETIME)");

                    // ReplaceTable is given the new table's name, its CREATE statement and the
                    // list of columns to copy, and ends with the original table name holding the
                    // new layout.
                    _SQLiteDataAccess.ReplaceTable("RESEARCHOBJECTIVE", "NEWOBJ", createResearchObjectiveSQL, "", true, columns4);

                    // The ACTIVITY rebuild runs only if that table still has ACTIVITYID. After the
                    // later rename to RESEARCHTASK, the name ACTIVITY no longer refers to this
                    // table.
                    if (_SQLiteDataAccess.ColumnExists("ACTIVITY", "ACTIVITYID")) _SQLiteDataAccess.ReplaceTable("ACTIVITY", "NEWACT", createActivitySQL, "", true, columns);

                    // Each rebuild is a separate call. If the DOCUMENT copy throws,
                    // RESEARCHOBJECTIVE and ACTIVITY have already been replaced when the catch
                    // returns -1, while SOURCE, SUBJECT and FAMILYGROUP keep their old layouts.
                    _SQLiteDataAccess.ReplaceTable("DOCUMENT", "NEWDOC", createDocumentSQL, "", true, columns2);

                    _SQLiteDataAccess.ReplaceTable("SOURCE", "NEWSRC", createSourceSQL, "", true, columns3);

                    _SQLiteDataAccess.ReplaceTable("SUBJECT", "NEWSUBJ", createSubject, "", true, columns5);

                    _SQLiteDataAccess.ReplaceTable("FAMILYGROUP", "NEWFAMILY", createFamilyGroupSQL, "", true, columns6);

                    // The step ends at 34, not 36. The <36 step that follows therefore sees 34 and
                    // takes its else branch, not the branch for files that start at 35.
                    CurrentVersion = 34;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    // A throw from any of the six rebuilds reaches this catch after the EXTRA2
                    // rename has already been applied.
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            // Only 34 and 35 can arrive here. Every lower start was lifted to 34 by the step
            // above, and a start of 36 or more skips this step.
            if (CurrentVersion < 36)
            {
                try
                {
                    // This ACTIVITY list is the same text as in the <=34 step. In the else branch
                    // it names the old columns read from the table that has just been renamed to
                    // RESEARCHTASK.
                    String columns = String.Format("ACTIVITYID, TITLE, ALTERNATEID, ACTIVITYTYPE, RESEARCHOBJECTIVEID, " +
                    "SOURCEID, REPOSITORYID, RESEARCHERID, STARTDATE, COMPLETIONDATE, SEARCHPARAMETERS, COMMENTS, USERRATING, " +
                    "STATUSNOTE, HIDDEN, DESCRIPTION, RESULTS, PRIORITY, COMPLETED, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // colsResearchTask has the same 23 entries in the same order as columns. Only
                    // the first and fourth differ, ACTIVITYID becoming TASKID and ACTIVITYTYPE
                    // becoming TASKTYPE, and this is what lets the two lists pair up by position.
                    String colsResearchTask =
                        String.Format("TASKID, TITLE, ALTERNATEID, TASKTYPE, RESEARCHOBJECTIVEID, " +
                    "SOURCEID, REPOSITORYID, RESEARCHERID, STARTDATE, COMPLETIONDATE, SEARCHPARAMETERS, COMMENTS, USERRATING, " +
                    "STATUSNOTE, HIDDEN, DESCRIPTION, RESULTS, PRIORITY, COMPLETED, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    // columns2 to columns6 and createSubject repeat the <=34 step's values
                    // exactly. They are declared again because the earlier ones were locals of
                    // that step's try block and are out of scope here.
                    String columns2 = String.Format("DOCUMENTID, TEMPLATECODE, REPOSITORYID, SOURCEID, DESCRIPTION, USERFILEID, YEAR, MONTH, DAY, " +
                        "SORTDATE, EVENTTYPECODE, ADM0PLACEPARTID, ADM1PLACEPARTID, ADM2PLACEPARTID, ADM3PLACEPARTID, ADM4PLACEPARTID, ADM5PLACEPARTID, " +
                        "PRIMARYMEDIAID, DISPLAYONEDIT, ACCESSDATE, REMARKS, USERRATING, AUTHORED, ORIGINALITY, USERFIELD1, USERFIELD2, " +
                        "SUBJECT, PLACESUMMARY, PLACESUMMARYLOCKED, PLACELATITUDE, PLACELONGITUDE, " +
                        "FILEPATH, CUSTOMCOLUMNS, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    String columns3 = String.Format("SOURCEID, SOURCELABEL, SOURCETITLE, SOURCETEMPLATECODE, PUBLISHERID, SOURCEAUTHORID, REPOSITORYID, " +
                        "BULKCAPTURE, ACCESSDATE, USERRATING, REMARKS, DISPLAYONEDIT, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    String columns4 = String.Format("RESEARCHOBJECTIVEID, PROJECTID, ALTERNATEID, TITLE, OBJECTIVE, KNOWNINFORMATION, HYPOTHESIS, CONCLUSION, " +
                        "PRIORITY, USERRATING, COMMENTS, STATUSNOTE, COMPLETED, HIDDEN, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    String columns5 = String.Format("SUBJECTID, SUBJECTTYPE, ISCOMPOSITE, NAMEID1, NAMEID2, NAMEID3, NAMEID4, ALTERNATEID, ALIAS, ALTFIELD1, ALTFIELD2, " +
                        "EVENT1DATE, EVENT1LOCATION, EVENT1SORTDATE, EVENT2DATE, EVENT2LOCATION, EVENT2SORTDATE, EVENT3DATE, EVENT3LOCATION, EVENT3SORTDATE, " +
                        "ADM0PLACEPARTID, ADM1PLACEPARTID, ADM2PLACEPARTID, ADM3PLACEPARTID, ADM4PLACEPARTID, ADM5PLACEPARTID, PLACELATITUDE, PLACELONGITUDE, " +
                        "OTHERSURNAMES, MARRIEDNAMES, REMARKS, EXTRA1, ENTITYTYPE, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    String columns6 = String.Format("FAMILYGROUPID, HIGHERFAMILYID, DOCUMENTID, TITLE, REMARKS, RATIONALE, INFORMANT, INFORATING, EVIDENCEASSESSMENT, TIP, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE");

                    String createSubject =
                        String.Format("CREATE TABLE [NEWSUBJ](" +
                                " [SUBJECTID] INTEGER PRIMARY KEY, " +
                                "[SUBJECTTYPE] INTEGER NOT NULL DEFAULT 0, " +
                                "[ISCOMPOSITE] SMALLINT NOT NULL DEFAULT 0 , " +
                                "[NAMEID1] INTEGER DEFAULT 0 REFERENCES [NAME1LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[NAMEID2] INTEGER DEFAULT 0 REFERENCES [NAME2LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[NAMEID3] INTEGER DEFAULT 0 REFERENCES [NAME3LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[NAMEID4] INTEGER DEFAULT 0 REFERENCES [NAME4LOOKUP]([NAMEID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ALTERNATEID] TEXT NOT NULL DEFAULT '', " +
                                "[ALIAS] TEXT NOT NULL DEFAULT '', [NICKNAME] TEXT NOT NULL DEFAULT '', " +
                                "[ALTFIELD1] TEXT NOT NULL DEFAULT '', " +
                                "[ALTFIELD2] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT1DATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT1LOCATION] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT1SORTDATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT2DATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT2LOCATION] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT2SORTDATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT3DATE] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT3LOCATION] TEXT NOT NULL DEFAULT '', " +
                                "[EVENT3SORTDATE] TEXT NOT NULL DEFAULT '', " +
                                "[ADM0PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM1PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM2PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM3PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM4PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[ADM5PLACEPARTID] INTEGER REFERENCES [PLACEPART]([PLACEPARTID]) ON DELETE RESTRICT ON UPDATE CASCADE, " +
                                "[PLACELATITUDE] TEXT NOT NULL DEFAULT '', " +
                                "[PLACELONGITUDE] TEXT NOT NULL DEFAULT '', " +
                                "[OTHERSURNAMES] TEXT NOT NULL DEFAULT '', " +
                                "[MARRIEDNAMES] TEXT NOT NULL DEFAULT '', " +
                                "[SEX] TEXT NOT NULL DEFAULT '', " +
                                "[ISLIVING] SMALLINT NOT NULL DEFAULT 0 , " +
                                "[ENTITYTYPE] TEXT NOT NULL DEFAULT ''," +
                                " [DESCRIPTION] TEXT NOT NULL DEFAULT '', " +
                                "[REMARKS] TEXT NOT NULL DEFAULT '', " +
                                "[UIDLIST] TEXT NOT NULL DEFAULT '', " +
                                "[FSFTID] TEXT NOT NULL DEFAULT '', " +
                                "[EXTRA1] TEXT NOT NULL DEFAULT '', " +
                                "[EXTRA2] TEXT NOT NULL DEFAULT '', " +
                                "[EXTRA3] TEXT NOT NULL DEFAULT ''," +
                                " [CREATEDBYID] INTEGER , [CREATEDDATE] DATETIME , [UPDATEDBYID] INTEGER , [UPDATEDDATE] DATETIME)");


                    // Only files that entered this method at exactly 35 reach this branch. Files
                    // coming from the <=34 step arrive at 34 and take the else path, which renames
                    // ACTIVITY to RESEARCHTASK.
                    if (CurrentVersion == 35)
                    {
                        // A file that opened at 35 never ran the <=34 step, so the EXTRA2 rename
                        // is done here instead. It must come before the SUBJECT rebuild below,
                        // whose copy list columns5 reads ENTITYTYPE.
                        if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "ENTITYTYPE"))
                        {
                            _SQLiteDataAccess.RenameColumn("SUBJECT", "EXTRA2", "ENTITYTYPE");
                        }
                        // SOURCE.ALTERNATEID, DOCUMENT.URL and DOCUMENT.SUBEVENTID are ensured
                        // only on this branch. Files on the other branch gain them later from
                        // steps that test for the same columns, such as <76 for URL and SUBEVENTID
                        // and <96 for SOURCE.ALTERNATEID.
                        if (!_SQLiteDataAccess.ColumnExists("SOURCE", "ALTERNATEID"))
                        {
                            _SQLiteDataAccess.AddColumn("SOURCE", "ALTERNATEID TEXT NOT NULL DEFAULT ''");
                        }
                        if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                        {
                            _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                        }
                        if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "SUBEVENTID"))
                        {
                            _SQLiteDataAccess.AddColumn("DOCUMENT", "SUBEVENTID INTEGER");
                            // Sub-event ids are filled in only when the column was just created,
                            // so values already present in an existing column are not recomputed.
                            _SQLiteDataAccess.UpdateSubEventID();
                        }

                        _SQLiteDataAccess.ReplaceTable("RESEARCHOBJECTIVE", "NEWOBJ", createResearchObjectiveSQL, "", true, columns4);

                        // This is the only rebuild here that passes false where the others pass
                        // true.
                        _SQLiteDataAccess.ReplaceTable("RESEARCHTASK", "NEWTASK", createResearchTaskSQL, "", false, colsResearchTask);

                        _SQLiteDataAccess.ReplaceTable("DOCUMENT", "NEWDOC", createDocumentSQL, "", true, columns2);

                        _SQLiteDataAccess.ReplaceTable("SOURCE", "NEWSRC", createSourceSQL, "", true, columns3);

                        _SQLiteDataAccess.ReplaceTable("SUBJECT", "NEWSUBJ", createSubject, "", true, columns5);

                        _SQLiteDataAccess.ReplaceTable("FAMILYGROUP", "NEWFAMILY", createFamilyGroupSQL, "", true, columns6);

                    }
                    else
                    {
                        // Foreign keys are switched off while tables are renamed and rebuilt. This
                        // keeps references into RESEARCHTASK and SEARCHRESULTLINK from being
                        // checked or cascaded while the old and new copies both exist. Line 434
                        // switches them back on.
                        String pragma = String.Format("PRAGMA foreign_keys=off;");

                        // SQLite ignores a change to foreign_keys made while a transaction is
                        // open. This statement takes effect only if no transaction is open on the
                        // connection at this point.
                        _SQLiteDataAccess.ExecuteSQL(pragma);

                        if (_SQLiteDataAccess.ColumnExists("ACTIVITY", "ACTIVITYID"))
                        {
                            // The old ACTIVITY table becomes RESEARCHTASK here. That frees the
                            // ACTIVITY name, which the <52 step reuses for a new table.
                            _SQLiteDataAccess.RenameTable("ACTIVITY", "RESEARCHTASK");
                        }
                        // This test reads the table under its new name. It is true right after the
                        // rename above and false once the rebuild below has replaced ACTIVITYID
                        // with TASKID, so the rebuild is not repeated.
                        if (_SQLiteDataAccess.ColumnExists("RESEARCHTASK", "ACTIVITYID"))
                        {
                            // Two column lists are passed: the old names, using ACTIVITYID and
                            // ACTIVITYTYPE, and the new names, using TASKID and TASKTYPE. Columns
                            // are matched by their position in each list, so both lists must keep
                            // the same order and length.
                            _SQLiteDataAccess.ReplaceTable("RESEARCHTASK", "NEWTASK", createResearchTaskSQL, "", false, columns, colsResearchTask);
                        }
                        // colsSearchResult0 and colsSearchResult play the same old-name and
                        // new-name roles for SEARCHRESULTLINK that columns and colsResearchTask
                        // play for RESEARCHTASK.
                        if (_SQLiteDataAccess.ColumnExists("SEARCHRESULTLINK", "ACTIVITYID"))
                        {
                            // SEARCHRESULTLINK is rebuilt only while it still carries ACTIVITYID,
                            // which makes the step harmless on a second run.
                            _SQLiteDataAccess.ReplaceTable("SEARCHRESULTLINK", "NEWSEARCHRESULT", createSearchResultLinkSQL, "", false, colsSearchResult0, colsSearchResult);
                        }

                        pragma = String.Format("PRAGMA foreign_keys=on;");

                        _SQLiteDataAccess.ExecuteSQL(pragma);
                    }

                    // This copy runs on both branches and overwrites every SYNCUNIQUEID with
                    // SYNCID1.
                    String updateExternalSyncId = String.Format("UPDATE EXTERNALSYNC SET SYNCUNIQUEID = SYNCID1;");
                    // This runs after either branch has finished and before the revision is
                    // raised. An exception here still ends the step with -1, even though all the
                    // table work above has been done.
                    _SQLiteDataAccess.ExecuteSQL(updateExternalSyncId);

                    CurrentVersion = 36;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            // Files at 36 run this step. It makes one data change and no schema change.
            if (CurrentVersion < 37)
            {
                try
                {
                    // Every SOURCEFIELDCONTENT row whose FIELDDESCCODE is the first value is
                    // rewritten to the second. Rows already holding the second value are not
                    // matched, so running the statement again changes nothing.
                    String sql = String.Format("UPDATE SOURCEFIELDCONTENT SET FIELDDESCCODE = 125999760831642513 WHERE FIELDDESCCODE = 78074951334374438;");
                    _SQLiteDataAccess.ExecuteSQL(sql);

                    CurrentVersion = 37;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 38)
            {
                // sex and living column additions were not initially done
                try
                {
                    // SEX stands for both columns. When SEX exists, ISLIVING is not checked. When
                    // SEX is missing, both are added in that order, and existing subjects get an
                    // empty SEX and an ISLIVING of 0.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "SEX"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "SEX TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.AddColumn("SUBJECT", "ISLIVING SMALLINT NOT NULL DEFAULT 0");
                    }

                    CurrentVersion = 38;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            // No step exists for 39, so a file at 38 or 39 runs only this delete and ends at 40.
            if (CurrentVersion < 40)
            {
                // remove CLOOZRECTYPE = 4, can't use enumeration because it may change
                // remove unused code from the EXTERNALSYNC import table
                try
                {
                    // The record type is compared with the literal 4 instead of an enum member, so
                    // this step keeps deleting the same rows even if the enumeration is later
                    // renumbered.
                    _SQLiteDataAccess.DeleteRecords<EXTERNALSYNC>($"Where {nameof(EXTERNALSYNC.CLOOZRECTYPE)} = @CRT", new { CRT = 4 });

                    CurrentVersion = 40;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 41)
            {
                // researchtargetlink columns were not altered correctly in initial update, no column addition for detailnotes
                try
                {
                    // DETAILNOTES goes onto RESEARCHTARGETLINK, the table the <31 step creates,
                    // and starts as an empty string for every existing link row. A file at 40 runs
                    // only this one-column step to reach 41.
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHTARGETLINK", "DETAILNOTES"))
                    {
                        _SQLiteDataAccess.AddColumn("RESEARCHTARGETLINK", "DETAILNOTES TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 41;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            // Files at 41 to 44 all take this single step, since there are no separate steps for
            // 42, 43 or 44. BANDHEADERS is the only change between 41 and 45.
            if (CurrentVersion < 45)
            {
                // create column for new column header creation xml.
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("TEMPLATE", "BANDHEADERS"))
                    {
                        _SQLiteDataAccess.AddColumn("TEMPLATE", "BANDHEADERS TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 45;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 46)
            {
                // create column for subject imported fieldid's and data file name
                // add to export table for subsequent imports
                try
                {
                    // UIDLIST stands for both SUBJECT columns, so FSFTID is added only when
                    // UIDLIST is missing. The EXTERNALSYNC UIDLIST has its own guard and is added
                    // independently of the SUBJECT pair.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "UIDLIST"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "UIDLIST TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.AddColumn("SUBJECT", "FSFTID TEXT NOT NULL DEFAULT ''");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("EXTERNALSYNC", "UIDLIST"))
                    {
                        _SQLiteDataAccess.AddColumn("EXTERNALSYNC", "UIDLIST TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 46;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }

            // Files at 46 to 50 run this step. There is no schema change between 46 and 51.
            if (CurrentVersion < 51)
            {
                try
                {
                    // Every DOCUMENT row with this TEMPLATECODE gets YEAR 1921, whatever year it
                    // held, and rows of other templates are not touched. Running the statement
                    // twice gives the same result.
                    String sql = "UPDATE DOCUMENT SET YEAR = 1921 WHERE TEMPLATECODE = 183102457633775115;";
                    _SQLiteDataAccess.ExecuteSQL(sql);

                    CurrentVersion = 51;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 52)
            {
                // Need to log utilities
                try
                {
                    // The name ACTIVITY is free here only because the <36 step renamed the old
                    // table to RESEARCHTASK. The table created here has an unrelated layout.
                    if (!_SQLiteDataAccess.TableExists("ACTIVITY"))
                    {
                        String createActivity =
                            String.Format("CREATE TABLE [ACTIVITY](" +
                                        " [DATETIME] DATETIME, [RECORDTYPE] INTEGER, [ACTION] INTEGER, [DESCRIPTION] TEXT NOT NULL DEFAULT '');");
                        // The table created here declares no primary key and no foreign keys. Each
                        // row holds a timestamp, two integer codes and a description that defaults
                        // to an empty string.
                        _SQLiteDataAccess.CreateTable(createActivity);
                    }

                    CurrentVersion = 52;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    // In this step and the ones after it, -1 is assigned just before the return,
                    // so the log and dialog above show the revision the step started from.
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 59)
            {
                // Adding informant and recipients for doc
                try
                {
                    // INFORMANT stands for both columns in this step, so RECIPIENT is added only
                    // alongside it. The <61 step below checks the two separately.
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "INFORMANT"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "INFORMANT TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "RECIPIENT TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 59;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 61)
            {
                // Adding nickname field in subject,   informant and recipients for doc
                try
                {
                    // NICKNAME is also declared in the NEWSUBJ layout used by the <=34 and <36
                    // rebuilds. Files rebuilt there already have it and skip this addition.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "NICKNAME"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "NICKNAME TEXT NOT NULL DEFAULT ''");
                    }
                    // Each DOCUMENT column has its own guard here. For example, a DOCUMENT that
                    // already has INFORMANT but lacks RECIPIENT gets only RECIPIENT added, and no
                    // AddColumn call meets an existing name.
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "INFORMANT"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "INFORMANT TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "RECIPIENT"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "RECIPIENT TEXT NOT NULL DEFAULT ''");
                    }
                    // DOCUMENT.SUBJECT is a text column on DOCUMENT. It is also one of the names
                    // in the DOCUMENT copy lists of the <=34, <36 and <85 steps.
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "SUBJECT"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "SUBJECT TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 61;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            // Files reach this step at 61, or at their opening revision if they opened between 62
            // and 75. That value is what the content refresh below receives.
            if (CurrentVersion < 76)
            {
                try
                {
                    // needDeeds records whether SUBEVENTID was created by this step.
                    // UpdateSubEventID then runs only for a new, empty column and never overwrites
                    // existing values.
                    bool needDeeds = false;
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "SUBEVENTID"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "SUBEVENTID INTEGER");
                        needDeeds = true;
                    }
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "VENUENAME1ID"))
                    {
                        // VENUENAME1ID and VENUENAME2ID reference LISTVALUELOOKUP and are set to
                        // NULL when the list value they name is deleted. Only VENUENAME1ID is
                        // tested, and its absence also gates the content refresh and every venue
                        // update below, so those run in the same pass that adds the columns.
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME1ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME2ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");

                        // UpdateDatabaseContent runs before the venue updates that follow, so
                        // those updates see the refreshed reference content. It receives the
                        // pre-step revision, because CurrentVersion is only raised at the end of
                        // this step.
                        UpdateDatabaseContent(CurrentVersion);

                        // Census Venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524721152629, 100459589787504573);
                        // The same eleven UpdateCommonVenueContent calls, four with three
                        // arguments and seven with two, appear with the same values and in the
                        // same order in the <82, <85 and <92 steps. Whichever of those steps first
                        // adds VENUENAME1ID is the one that runs them.
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 50922030587582698);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 91976872617800188);
                        _SQLiteDataAccess.UpdateCommonVenueContent(80956340184419648, 50922524721152629, Constants.DOC_BURIAL_TEMPLATECODE);
                        // Probate venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459448469458278);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 50922030584369387);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 117840545081691283);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459495434198923);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91976809984853605);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91975861698674214);

                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524714527011, Constants.DOC_BURIAL_TEMPLATECODE);
                    }

                    // This runs after the venue block, so a file that gains SUBEVENTID here has
                    // its sub-event ids filled in regardless of whether the venue columns already
                    // existed.
                    if (needDeeds)
                    {
                        _SQLiteDataAccess.UpdateSubEventID();
                    }

                    // Take a file at 61 that lacked both SUBEVENTID and VENUENAME1ID. By this line
                    // the step has run the content refresh with 61, the eleven venue updates and
                    // then UpdateSubEventID, in that order.
                    CurrentVersion = 76;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 77)
            {
                try
                {
                    // The <=34 and <36 rebuilds recreate SUBJECT from NEWSUBJ, which declares
                    // EXTRA2 and EXTRA3. Files that went through those rebuilds skip these two
                    // additions, and only other layouts gain the columns here.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "EXTRA2"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "EXTRA2 TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "EXTRA3"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "EXTRA3 TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "DESCRIPTION"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "DESCRIPTION TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "ENTITYTYPEID"))
                    {
                        // ENTITYTYPEID is a nullable integer added next to the text ENTITYTYPE
                        // column. The <103 step later treats the presence of ENTITYTYPE as the
                        // sign of the pre-103 SUBJECT layout.
                        _SQLiteDataAccess.AddColumn("SUBJECT", "ENTITYTYPEID INTEGER");
                    }

                    // From GroupSubject  to GroupEntity                     
                    String updateTable = String.Format("UPDATE SUBJECT SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    // The same remap of SUBJECTTYPE 3 to 4 runs over nine tables in ten
                    // statements, with FAMILYASSERTION updated once for SUBJECTTYPE and once for
                    // SUBJECT2TYPE. Each statement is separate, so a throw part way leaves the
                    // earlier tables converted when the catch returns -1. Rows that held 4 before
                    // the step cannot be told apart from converted ones afterwards.
                    updateTable = String.Format("UPDATE SUBJECTGROUPASSERTION SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE FAMILYASSERTION SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE FAMILYASSERTION SET SUBJECT2TYPE = 4 WHERE SUBJECT2TYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE EVENTASSERTION SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE NAME1LOOKUP SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE NAME2LOOKUP SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE NAME3LOOKUP SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE NAME4LOOKUP SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);
                    updateTable = String.Format("UPDATE INFORMATIONDESCRIPTOR SET SUBJECTTYPE = 4 WHERE SUBJECTTYPE = 3;");
                    _SQLiteDataAccess.ExecuteSQL(updateTable);

                    CurrentVersion = 77;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }

            if (CurrentVersion < 82)
            {
                // Extra code needed to get around incomplete documents that don't have subeventid columns added.
                try
                {
                    // CurrentVersion is raised to 82 before the work begins, so the
                    // UpdateDatabaseContent calls below receive 82, not the revision the file
                    // started at.
                    CurrentVersion = 82;

                    // needDeeds plays the same role as in the <76 step. UpdateSubEventID runs
                    // further down only when this step itself created SUBEVENTID.
                    bool needDeeds = false;
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "SUBEVENTID"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "SUBEVENTID INTEGER");
                        needDeeds = true;
                    }
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "VENUENAME1ID"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME1ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME2ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");

                        // This path also remaps INFOTYPECODE in DOCUMENTCOMMONCONTENT, which the
                        // matching block in the <76 step does not do.
                        UpdateDatabaseContent(CurrentVersion);

                        // The two INFOTYPECODE remaps on DOCUMENTCOMMONCONTENT follow the content
                        // refresh directly. The first sets one code where the descriptor is either
                        // of two values. The second sets another code for any of nine descriptor
                        // values.
                        String update = "UPDATE DOCUMENTCOMMONCONTENT SET INFOTYPECODE = 200024817280342722 WHERE (INFODESCCODE = 50923311201528766 OR INFODESCCODE = 50923311217250585);";
                        _SQLiteDataAccess.ExecuteSQL(update);

                        update = "UPDATE DOCUMENTCOMMONCONTENT SET INFOTYPECODE = 200061847283179212 WHERE " +
                            "(INFODESCCODE = 50923311217496642 OR INFODESCCODE = 50923311217552248 OR INFODESCCODE = 50923311220549133 OR INFODESCCODE = 50923311221202635 OR INFODESCCODE = 50923311222633581 OR " +
                            "INFODESCCODE = 50923311223194312 OR INFODESCCODE = 50923311224027394 OR INFODESCCODE = 50923311227373883 OR INFODESCCODE = 183276239563320090);";
                        _SQLiteDataAccess.ExecuteSQL(update);

                        // Census Venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524721152629, 100459589787504573);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 50922030587582698);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 91976872617800188);
                        _SQLiteDataAccess.UpdateCommonVenueContent(80956340184419648, 50922524721152629, Constants.DOC_BURIAL_TEMPLATECODE);
                        // Probate venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459448469458278);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 50922030584369387);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 117840545081691283);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459495434198923);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91976809984853605);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91975861698674214);

                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524714527011, Constants.DOC_BURIAL_TEMPLATECODE);
                    }
                    else
                    {
                        // When the venue columns already exist, reference content is still
                        // refreshed, but the one-time code remaps above are skipped.
                        UpdateDatabaseContent(CurrentVersion);
                    }

                    if (needDeeds)
                    {
                        _SQLiteDataAccess.UpdateSubEventID();
                    }

                    // This runs on both paths, after the content refresh.
                    _SQLiteDataAccess.UpdateDetailsInfoTypeCodeInDescriptor(50923311272877595, Constants.SOURCE_NUMBEROFVOLUMES_INFOTYPECODE, Constants.SUBJ_DOC_OCCUPATION_INFOTYPECODE);

                    // No assignment comes before this log line because the revision was raised to
                    // 82 at the start of the try block. The log therefore reads 82, as it reads
                    // each other step's target.
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 84)
            {
                // No Document Schema change, Update for additional fields and column headers
                try
                {
                    // As in the <82 step, CurrentVersion is set first so that
                    // UpdateDatabaseContent is called with 84.
                    CurrentVersion = 84;

                    // For a file that came through the <82 step, this is the second content
                    // refresh in a row, this time with 84. The two descriptor updates below run
                    // after it.
                    UpdateDatabaseContent(CurrentVersion);

                    _SQLiteDataAccess.UpdateDetailsInfoTypeCodeInDescriptor(200869209262603262, 60483484773791206, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);

                    _SQLiteDataAccess.UpdateDetailsInfoTypeCodeInDescriptor(100459830945197275, 50922524713751600, Constants.SUBJ_DOC_ROLE_INFOTYPECODE);

                    // As in the <82 step, the revision was set before the work, so this logs 84
                    // without a further assignment.
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 85)
            {
                // Extra code needed to get around incomplete documents that don't have subeventid columns added.
                try
                {
                    // This is the third copy of the SUBEVENTID, URL and venue block, and files
                    // reach it at 84. Where the <76 or <82 step already added these columns, all
                    // three guards fail and only the DOCUMENT rebuild below does any work.
                    bool needDeeds = false;
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "SUBEVENTID"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "SUBEVENTID INTEGER");
                        needDeeds = true;
                    }
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "VENUENAME1ID"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME1ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME2ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");

                        // The refresh here receives 84, the value left by the step above, because
                        // this step raises the revision only at its end.
                        UpdateDatabaseContent(CurrentVersion);

                        // Census Venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524721152629, 100459589787504573);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 50922030587582698);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 91976872617800188);
                        _SQLiteDataAccess.UpdateCommonVenueContent(80956340184419648, 50922524721152629, Constants.DOC_BURIAL_TEMPLATECODE);
                        // Probate venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459448469458278);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 50922030584369387);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 117840545081691283);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459495434198923);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91976809984853605);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91975861698674214);

                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524714527011, Constants.DOC_BURIAL_TEMPLATECODE);
                    }

                    if (needDeeds)
                    {
                        _SQLiteDataAccess.UpdateSubEventID();
                    }

                    // SUBEVENTID, INFORMANT, RECIPIENT, VENUENAME1ID and VENUENAME2ID are copied
                    // by name. The additions above must have run first, or the copy would refer to
                    // columns that do not exist.
                    String columnsDocuments = "DOCUMENTID, TEMPLATECODE, REPOSITORYID, SOURCEID, DESCRIPTION, USERFILEID, YEAR, MONTH, DAY, " +
                        "SORTDATE, EVENTTYPECODE, SUBEVENTID, ADM0PLACEPARTID, ADM1PLACEPARTID, ADM2PLACEPARTID, ADM3PLACEPARTID, ADM4PLACEPARTID, ADM5PLACEPARTID, " +
                        "PRIMARYMEDIAID, DISPLAYONEDIT, ACCESSDATE, REMARKS, USERRATING, AUTHORED, ORIGINALITY, USERFIELD1, USERFIELD2, " +
                        "SUBJECT, INFORMANT, RECIPIENT, PLACESUMMARY, PLACESUMMARYLOCKED, PLACELATITUDE, PLACELONGITUDE, " +
                        "FILEPATH, CUSTOMCOLUMNS, VENUENAME1ID, VENUENAME2ID, " +
                        "CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE";
                    
                    // The rebuild comes last, after all the AddColumn calls, so that every listed
                    // column exists in the old DOCUMENT table.
                    _SQLiteDataAccess.ReplaceTable("DOCUMENT", "NEWDOC", createDocumentSQL, "", true, columnsDocuments);

                    CurrentVersion = 85;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 88)
            {
                // Add URL column in Source table
                try
                {
                    // Files at 85 to 87 run this step. The SOURCE copy list in the <96 step names
                    // URL, so this column must be in place before that step runs.
                    if(!_SQLiteDataAccess.ColumnExists("SOURCE","URL"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "URL TEXT NOT NULL DEFAULT ''");
                    }

                    // Called with no argument here and in the <113 and <114 steps.
                    _SQLiteDataAccess.ClearDocumentCustomColumns();

                    CurrentVersion = 88;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 90)
            {
                // Add ReportingPriority column in INFORMATIONTYPE table and add ReportingLabel column in INFORMATIONTYPE table
                try
                {
                    // REPORTINGPRIORITY stands for both columns, so REPORTINGLABEL is added only
                    // together with it. Existing rows get a priority of 0 and an empty label.
                    if (!_SQLiteDataAccess.ColumnExists("INFORMATIONTYPE", "REPORTINGPRIORITY"))
                    {
                        _SQLiteDataAccess.AddColumn("INFORMATIONTYPE", "REPORTINGPRIORITY INTEGER NOT NULL DEFAULT 0");
                        _SQLiteDataAccess.AddColumn("INFORMATIONTYPE", "REPORTINGLABEL TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 90;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 91)
            {
                // Add COLNUMBER column in SUBJECTDOCUMENTLINK table and Clear Document Custom Columns.
                try
                {
                    // COLNUMBER is text, not an integer, and every existing link row starts with
                    // an empty string.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECTDOCUMENTLINK", "COLNUMBER"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECTDOCUMENTLINK", "COLNUMBER TEXT NOT NULL DEFAULT ''");
                    }

                    // Custom columns are cleared only for the two templates named by
                    // DOC_NEWSARTICLE_TEMPLATECODE and DOC_OBITUARY_TEMPLATECODE. Documents of
                    // other templates keep theirs.
                    _SQLiteDataAccess.ClearDocumentCustomColumns(Constants.DOC_NEWSARTICLE_TEMPLATECODE);
                    _SQLiteDataAccess.ClearDocumentCustomColumns(Constants.DOC_OBITUARY_TEMPLATECODE);

                    CurrentVersion = 91;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 92)
            {
                try
                {
                    //AGE INFOTYPE CHANGES
                    if (!_SQLiteDataAccess.ColumnExists("EVENTASSERTION", "AGE"))
                    {
                        // AGE is added to EVENTASSERTION as text, and every existing assertion
                        // starts with an empty string.
                        _SQLiteDataAccess.AddColumn("EVENTASSERTION", "AGE TEXT NOT NULL DEFAULT ''");
                    }

                    // This is one of several steps that make sure DOCUMENT.URL exists before going
                    // on. Each guard does nothing when the column is already present.
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "VENUENAME1ID"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME1ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "VENUENAME2ID INTEGER REFERENCES [LISTVALUELOOKUP]([LISTVALUEID]) ON DELETE SET NULL ON UPDATE CASCADE");

                        // For a file coming from the step above, this refresh runs with 91.
                        UpdateDatabaseContent(CurrentVersion);

                        // Census Venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524721152629, 100459589787504573);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 50922030587582698);
                        _SQLiteDataAccess.UpdateCommonVenueContent(Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE, 50922524714527011, 91976872617800188);
                        _SQLiteDataAccess.UpdateCommonVenueContent(80956340184419648, 50922524721152629, Constants.DOC_BURIAL_TEMPLATECODE);
                        // Probate venue studied changes code
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459448469458278);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 50922030584369387);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 117840545081691283);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 100459495434198923);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91976809984853605);
                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524721152629, 91975861698674214);

                        _SQLiteDataAccess.UpdateCommonVenueContent(50922524714527011, Constants.DOC_BURIAL_TEMPLATECODE);
                    }

                    // The four codes cleared here are values that also appear as the last argument
                    // of venue calls above. They are cleared whether or not the venue block ran.
                    _SQLiteDataAccess.ClearDocumentCustomColumns(50922030584369387);
                    _SQLiteDataAccess.ClearDocumentCustomColumns(91976809984853605);
                    _SQLiteDataAccess.ClearDocumentCustomColumns(91975861698674214);
                    _SQLiteDataAccess.ClearDocumentCustomColumns(50922030587582698);

                    CurrentVersion = 92;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    CurrentVersion = -1;
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 93)
            {
                // EVENT/FAMILYGROUP title changes - add SUBJECTTITLE, TITLELOCKED and TITLE2 to EVENT, add TITLELOCKED to FAMILYGROUP
                try
                {
                    // SUBJECTTITLE stands for all three EVENT columns, so TITLELOCKED and TITLE2
                    // are added only alongside it. TITLE2 is tested again on its own in the <121
                    // and <129 steps.
                    if (!_SQLiteDataAccess.ColumnExists("EVENT", "SUBJECTTITLE"))
                    {
                        _SQLiteDataAccess.AddColumn("EVENT", "SUBJECTTITLE TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.AddColumn("EVENT", "TITLELOCKED SMALLINT NOT NULL DEFAULT 0");
                        _SQLiteDataAccess.AddColumn("EVENT", "TITLE2  TEXT NOT NULL DEFAULT ''");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("FAMILYGROUP", "TITLELOCKED"))
                    {
                        // TITLELOCKED on FAMILYGROUP has its own guard and starts at 0 for every
                        // existing family group.
                        _SQLiteDataAccess.AddColumn("FAMILYGROUP", "TITLELOCKED SMALLINT NOT NULL DEFAULT 0");
                    }

                    CurrentVersion = 93;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 95)
            {
                try
                {
                    // The refresh receives 93 for files coming through the step above, or 94 for a
                    // file that opened at 94. The custom column clear and the descriptor update
                    // then follow it.
                    UpdateDatabaseContent(CurrentVersion);

                    _SQLiteDataAccess.ClearDocumentCustomColumns(50922030587582698);
                    _SQLiteDataAccess.UpdateDetailsInfoTypeCodeInDescriptor(100456181297025219, Constants.SUBJ_DOC_OCCUPATION_INFOTYPECODE, Constants.SUBJ_DOC_GRAVEMARKERTYPE_INFOTYPECODE);

                    CurrentVersion = 95;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 96)
            {
                try
                {
                    // A missing WEBSITEOWNERID is the signal that SOURCE still has the old layout.
                    // The rebuild runs only then, so it happens once.
                    if(!_SQLiteDataAccess.ColumnExists("SOURCE","WEBSITEOWNERID"))
                    {
                        if(!_SQLiteDataAccess.ColumnExists("SOURCE", "ALTERNATEID"))
                        {
                            _SQLiteDataAccess.AddColumn("SOURCE", "ALTERNATEID TEXT NOT NULL DEFAULT ''");
                        }
                        // The INFOTYPECODE remap is tied to the same one-time condition as the
                        // rebuild.
                        _SQLiteDataAccess.ExecuteSQL($"UPDATE SOURCEFIELDCONTENT SET INFOTYPECODE = 77446827613822494 WHERE (FIELDDESCCODE = 111006121693094569);");

                        // Despite its name, this string is the list of columns to copy, not a
                        // CREATE statement. ALTERNATEID is guaranteed to exist only because of the
                        // check just above.
                        String createNewSourceSQL = "SOURCEID, ALTERNATEID, SOURCELABEL, SOURCETITLE, SOURCETEMPLATECODE, PUBLISHERID, SOURCEAUTHORID, REPOSITORYID, " +
                                "URL, BULKCAPTURE, ACCESSDATE, USERRATING, REMARKS, DISPLAYONEDIT, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE";

                        // Foreign keys are switched off only around the SOURCE rebuild. The
                        // ALTERNATEID addition and the SOURCEFIELDCONTENT update above run under
                        // the connection's usual setting.
                        string sql = "PRAGMA foreign_keys=off;";
                        _SQLiteDataAccess.ExecuteSQL(sql);

                        // URL in the copy list comes from the <88 step, which adds SOURCE.URL.
                        // Without that step, this copy would name a column that SOURCE lacks.
                        _SQLiteDataAccess.ReplaceTable("SOURCE", "NEWSRC", createSourceSQL, "", true, createNewSourceSQL);

                        sql = "PRAGMA foreign_keys=on;";
                        _SQLiteDataAccess.ExecuteSQL(sql);
                    }

                    if (!_SQLiteDataAccess.ColumnExists("SOURCE", "QUICKURL"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "[QUICKURL]  TEXT NOT NULL DEFAULT ''");
                        // QUICKURL is seeded from URL only when the column is first created. The
                        // same guarded block appears in the <97, <102 and <106 steps, so whichever
                        // step adds the column does the copy, and no later step overwrites user
                        // edits.
                        _SQLiteDataAccess.ExecuteSQL("UPDATE SOURCE SET QUICKURL = URL;");
                    }
                    // DETAILOVERRIDE is tested again with the same guard in the <149 step.
                    if (!_SQLiteDataAccess.ColumnExists("SOURCE", "DETAILOVERRIDE"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "DETAILOVERRIDE  TEXT NOT NULL DEFAULT ''");
                    }

                    // This runs on every pass through the step, whether or not the rebuild above
                    // happened.
                    _SQLiteDataAccess.UpdateSourceFields96();

                    CurrentVersion = 96;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 97)
            {
                try
                {
                    // This guard covers files that opened at 96 and never passed the <96 step, and
                    // files where that step found WEBSITEOWNERID and skipped its own ALTERNATEID
                    // check.
                    if(!_SQLiteDataAccess.ColumnExists("SOURCE","ALTERNATEID"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "ALTERNATEID TEXT NOT NULL DEFAULT ''");
                    }

                    if(!_SQLiteDataAccess.ColumnExists("SOURCE","QUICKURL"))
                    {
                       _SQLiteDataAccess.AddColumn("SOURCE", "[QUICKURL]  TEXT NOT NULL DEFAULT ''");
                       _SQLiteDataAccess.ExecuteSQL("UPDATE SOURCE SET QUICKURL = URL;");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("REPOSITORY", "ALTERNATEID"))
                    {
                        // REPOSITORY.ALTERNATEID stands for all four columns. CITYID, STATEID and
                        // COUNTRYID are nullable integers added only alongside it, and the same
                        // missing column gates the repository rebuild below.
                        _SQLiteDataAccess.AddColumn("REPOSITORY", "ALTERNATEID TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.AddColumn("REPOSITORY", "[CITYID] INTEGER");
                        _SQLiteDataAccess.AddColumn("REPOSITORY", "[STATEID] INTEGER");
                        _SQLiteDataAccess.AddColumn("REPOSITORY", "[COUNTRYID] INTEGER");

                        // City, state and country ids are filled in while the old columns are
                        // still present. The REPOSITORY rebuild comes after, so the copy through
                        // colsRepository carries the new ids across.
                        UpdateRepositoryCityStateCountry();

                        string sql = "PRAGMA foreign_keys=off;";
                        _SQLiteDataAccess.ExecuteSQL(sql);

                        // colsRepository is the copy list for this rebuild, and foreign keys are
                        // off only for this call.
                        _SQLiteDataAccess.ReplaceTable("REPOSITORY", "NEWREPOS", createRepositorySQL, "", true, colsRepository);

                        sql = "PRAGMA foreign_keys=on;";
                        _SQLiteDataAccess.ExecuteSQL(sql);
                    }

                    CurrentVersion = 97;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 102)
            {
                try
                {
                    // REPORT is always dropped and recreated, so any stored reports are lost.
                    // createReportSQL creates NEWREPORT, which is then renamed to REPORT.
                    if (_SQLiteDataAccess.TableExists("REPORT")) _SQLiteDataAccess.DropTable("REPORT");
                    _SQLiteDataAccess.CreateTable(createReportSQL);
                    _SQLiteDataAccess.RenameTable("NEWREPORT", "REPORT");

                    // REPORTSETTINGS is created under the staging name NEWREPORTSETTINGS and then
                    // renamed, in the same way as REPORT above.
                    if (!_SQLiteDataAccess.TableExists("REPORTSETTINGS"))
                    {
                        _SQLiteDataAccess.CreateTable(createReportSettingsSQL);
                        _SQLiteDataAccess.RenameTable("NEWREPORTSETTINGS", "REPORTSETTINGS");
                    }
                    else
                    {
                        // When REPORTSETTINGS already exists, its rows are emptied instead of the
                        // table being recreated.
                        _SQLiteDataAccess.DeleteAll<REPORTSETTINGS>();
                    }
                   
                    // CITYID stands for all three RESEARCHER location columns. A second pass finds
                    // it and skips both the additions and the RESEARCHER rebuild.
                    if(!_SQLiteDataAccess.ColumnExists("RESEARCHER","CITYID"))
                    {
                        _SQLiteDataAccess.AddColumn("RESEARCHER", "[CITYID] INTEGER");
                        _SQLiteDataAccess.AddColumn("RESEARCHER", "[STATEID] INTEGER");
                        _SQLiteDataAccess.AddColumn("RESEARCHER", "[COUNTRYID] INTEGER");

                        // Only these columns are copied into the rebuilt RESEARCHER table. The
                        // CITYID, STATEID and COUNTRYID columns added just above are not in the
                        // list.
                        String createNewResearcherSQL = "RESEARCHERID, NAME, CREATEDBYID, CREATEDDATE, UPDATEDBYID, UPDATEDDATE";

                        string sql = "PRAGMA foreign_keys=off;";
                        _SQLiteDataAccess.ExecuteSQL(sql);

                        // Foreign keys are switched off only around the RESEARCHER rebuild.
                        _SQLiteDataAccess.ReplaceTable("RESEARCHER", "NEWRESEARCHER", createResearcherSQL, "", true, createNewResearcherSQL);

                        sql = "PRAGMA foreign_keys=on;";
                        _SQLiteDataAccess.ExecuteSQL(sql);
                    }

                    // MEDIATYPEID is the test for both SOURCE columns, so SOURCELOCATION is added
                    // only together with it.
                    if (!_SQLiteDataAccess.ColumnExists("SOURCE", "MEDIATYPEID"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "[SOURCELOCATION]  TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.AddColumn("SOURCE", "[MEDIATYPEID]  INTEGER");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("SOURCE", "QUICKURL"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "[QUICKURL]  TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.ExecuteSQL("UPDATE SOURCE SET QUICKURL = URL;");
                    }

                    // These three calls run on every pass through the step, after the SOURCE
                    // columns they may depend on have been ensured.
                    _SQLiteDataAccess.UpdateSourceFields99();
                    // Custom columns are cleared for documents whose format type is 0. This
                    // happens after UpdateSourceFields99 and before every column set is deleted.
                    _SQLiteDataAccess.ClearDocumentCustomColumnsByFormatType(0);
                    // All custom column sets are removed here, together with the document custom
                    // columns cleared just above.
                    _SQLiteDataAccess.DeleteAll<CUSTOMCOLUMNSET>();

                    // The flag is set only after every statement in this step has succeeded.
                    updateReports = true;

                    CurrentVersion = 102;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 103)
            {
                try
                {
                    // SUBJECT.URL is added before the ENTITYTYPE test, so it exists whether or not
                    // the rebuild below runs.
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT","URL"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    // The presence of ENTITYTYPE marks a SUBJECT table still in the pre-103
                    // layout. After the rebuild it is gone, so this block does not run twice.
                    if (_SQLiteDataAccess.ColumnExists("SUBJECT", "ENTITYTYPE"))
                    {
                        // Everything from the rename to the rebuild happens while foreign keys are
                        // off.
                        string sql = "PRAGMA foreign_keys=off;";
                        _SQLiteDataAccess.ExecuteSQL(sql);

                        // SUBJECT is renamed to SUBJECTBEFORE103 so that UpdateSubjectFields103
                        // works against that name. It is then renamed back so the rebuild can
                        // replace SUBJECT as usual. All of this happens inside the
                        // foreign-keys-off window.
                        _SQLiteDataAccess.RenameTable("SUBJECT", "SUBJECTBEFORE103");

                        _SQLiteDataAccess.UpdateSubjectFields103();

                        _SQLiteDataAccess.RenameTable("SUBJECTBEFORE103", "SUBJECT");
                        _SQLiteDataAccess.ReplaceTable("SUBJECT", "NEWSUBJ", createSubjectSQL, "", true, colsSubject);

                        sql = "PRAGMA foreign_keys=on;";
                        _SQLiteDataAccess.ExecuteSQL(sql);
                    }

                    CurrentVersion = 103;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            // Files at 103 run this step, which makes no schema change.
            if (CurrentVersion < 104)
            {
                try
                {
                    _SQLiteDataAccess.ClearDocumentCustomColumns(Constants.DOC_AUSIE_VOTINGROLLS_TEMPLATECODE);
                    // The column set is deleted together with the matching document custom
                    // columns, so no document keeps columns from a set that no longer exists.
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.DOC_AUSIE_VOTINGROLLS_TEMPLATECODE });

                    CurrentVersion = 104;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 106)
            {
                try
                {
                    // Three column sets are removed by constant. Each goes through its own
                    // DeleteRecords call, with the code bound as a parameter.
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.RESEARCH_OBJECTIVES_GROUP });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.PROJECTS_GROUP });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.RESEARCH_TASKS_GROUP });

                    if (!_SQLiteDataAccess.ColumnExists("SOURCE", "QUICKURL"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "[QUICKURL]  TEXT NOT NULL DEFAULT ''");
                        _SQLiteDataAccess.ExecuteSQL("UPDATE SOURCE SET QUICKURL = URL;");
                    }

                    CurrentVersion = 106;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 107)
            {
                try
                {
                    // The presence of STACKEDHEADERS marks the old TEMPLATE layout. The index is
                    // recreated after the rebuild because the table was replaced.
                    if(_SQLiteDataAccess.ColumnExists("TEMPLATE","STACKEDHEADERS"))
                    {
                        string sql = "PRAGMA foreign_keys=off;";
                        _SQLiteDataAccess.ExecuteSQL(sql);

                        // colsTemplate is the copy list for the TEMPLATE rebuild. Foreign keys
                        // stay off for both the rebuild and the index creation that follows.
                        _SQLiteDataAccess.ReplaceTable("TEMPLATE", "NEWTEMPLATE", createTemplateSQL, "", true, colsTemplate);
                        _SQLiteDataAccess.ExecuteSQL(createTemplateIndex);

                        sql = "PRAGMA foreign_keys=on;";
                        _SQLiteDataAccess.ExecuteSQL(sql);
                    }

                    CurrentVersion = 107;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 109)
            {
                try
                {
                    // Role codes are converted only when ROLECODE2 was just added, so existing
                    // ROLECODE2 values are never recomputed.
                    if(!_SQLiteDataAccess.ColumnExists("SUBJECTDOCUMENTLINK","ROLECODE2"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECTDOCUMENTLINK", "[ROLECODE2]  INTEGER REFERENCES [ROLELOOKUP]([ROLECODE]) ON DELETE SET NULL ON UPDATE CASCADE");
                        _SQLiteDataAccess.UpdateSubjectDocLinkRoleCodes();
                    }

                    // The column set and the document custom columns for the same code are removed
                    // together, the set first, before the content refresh.
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = 50922030587582698 });
                    _SQLiteDataAccess.ClearDocumentCustomColumns(50922030587582698);
                    // The refresh receives 107 for a file coming from the step above, or 108 for
                    // one that opened at 108. The DOCUMENTDETAILSCONTENT remap below runs after
                    // it.
                    UpdateDatabaseContent(CurrentVersion);

                    _SQLiteDataAccess.ExecuteSQL("UPDATE DOCUMENTDETAILSCONTENT SET INFOTYPECODE = 237740637638184532 WHERE INFODESCCODE = 207072287486427393;");

                    CurrentVersion = 109;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 112)
            {
                try
                {
                    // Rows are deleted by table name before being inserted with fixed ids 9 to 12.
                    // This way a name that already sits under another id is not left in place as a
                    // duplicate.
                    _SQLiteDataAccess.DeleteRecords<TABLENAMELOOKUP>($"Where {nameof(TABLENAMELOOKUP.TABLENAME)} = @TBL", new { TBL = "NAME1LOOKUP" });
                    _SQLiteDataAccess.DeleteRecords<TABLENAMELOOKUP>($"Where {nameof(TABLENAMELOOKUP.TABLENAME)} = @TBL", new { TBL = "NAME2LOOKUP" });
                    _SQLiteDataAccess.DeleteRecords<TABLENAMELOOKUP>($"Where {nameof(TABLENAMELOOKUP.TABLENAME)} = @TBL", new { TBL = "NAME3LOOKUP" });
                    _SQLiteDataAccess.DeleteRecords<TABLENAMELOOKUP>($"Where {nameof(TABLENAMELOOKUP.TABLENAME)} = @TBL", new { TBL = "NAME4LOOKUP" });

                    // Ids 9 to 12 are fixed values, so after this step succeeds the four name
                    // lookup tables sit at these ids, whatever ids they held before the deletes.
                    TABLENAMELOOKUP tableName = new TABLENAMELOOKUP() { ID = 9, TABLENAME = "NAME1LOOKUP" };
                    _SQLiteDataAccess.InsertRecord(tableName);
                    tableName = new TABLENAMELOOKUP() { ID = 10, TABLENAME = "NAME2LOOKUP" };
                    _SQLiteDataAccess.InsertRecord(tableName);
                    tableName = new TABLENAMELOOKUP() { ID = 11, TABLENAME = "NAME3LOOKUP" };
                    _SQLiteDataAccess.InsertRecord(tableName);
                    tableName = new TABLENAMELOOKUP() { ID = 12, TABLENAME = "NAME4LOOKUP" };
                    _SQLiteDataAccess.InsertRecord(tableName);

                    // Thirteen column sets are deleted one code at a time. Document custom columns
                    // are then cleared for two of those codes, DOC_NEWSARTICLE_TEMPLATECODE and
                    // DOC_OBITUARY_TEMPLATECODE.
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.ALL_SOURCES });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_BOOK });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_CERTIFICATE });

                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_JOURNAL });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_NEWSPAPER });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_REGISTER });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_DOCUMENT });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_IMAGE });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_WEBSITE });

                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SOURCE_TEMPLATE_COMMUNICATIONS });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.NEWSPAPERS_GROUP });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.DOC_OBITUARY_TEMPLATECODE });
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.DOC_NEWSARTICLE_TEMPLATECODE });

                    _SQLiteDataAccess.ClearDocumentCustomColumns(Constants.DOC_NEWSARTICLE_TEMPLATECODE);
                    _SQLiteDataAccess.ClearDocumentCustomColumns(Constants.DOC_OBITUARY_TEMPLATECODE);

                    // These reference updates run before the SUBJECT and SOURCE rebuilds below, so
                    // the rebuilt tables copy the updated values.
                    _SQLiteDataAccess.UpdateSubjectDocLinkPrincipals();

                    // UpdateSubjectReferences is called four times, with 2, 8, 16 and then 4. The
                    // calls run in that order, each finishing before the next begins.
                    _SQLiteDataAccess.UpdateSubjectReferences(2);
                    _SQLiteDataAccess.UpdateSubjectReferences(8);
                    _SQLiteDataAccess.UpdateSubjectReferences(16);
                    _SQLiteDataAccess.UpdateSubjectReferences(4);

                    _SQLiteDataAccess.UpdateSourceMediaTypeReferences();

                    // Foreign keys are switched off and back on separately around each rebuild.
                    string sql = "PRAGMA foreign_keys=off;";
                    _SQLiteDataAccess.ExecuteSQL(sql);

                    // createSubjectSQL and colsSubject are the same pair that the <103 step uses.
                    // A file rebuilt there is rebuilt again here into the same layout.
                    _SQLiteDataAccess.ReplaceTable("SUBJECT", "NEWSUBJ", createSubjectSQL, "", true, colsSubject);

                    sql = "PRAGMA foreign_keys=on;";
                    _SQLiteDataAccess.ExecuteSQL(sql);

                    sql = "PRAGMA foreign_keys=off;";
                    _SQLiteDataAccess.ExecuteSQL(sql);

                    _SQLiteDataAccess.ReplaceTable("SOURCE", "NEWSRC", createSourceSQL, "", true, colsSource);

                    sql = "PRAGMA foreign_keys=on;";
                    _SQLiteDataAccess.ExecuteSQL(sql);

                    CurrentVersion = 112;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 113)
            {
                try
                {
                    // The sets are removed first, then document custom columns are cleared, so
                    // that stored document columns do not refer to deleted sets.
                    _SQLiteDataAccess.DeleteAll<CUSTOMCOLUMNSET>(); // remove old standard sets
                    _SQLiteDataAccess.ClearDocumentCustomColumns();

                    CurrentVersion = 113;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 114)
            {
                try
                {
                    // For a file that came through the <113 step, the set table is already empty
                    // when this runs. These two calls matter for files that opened at 113.
                    _SQLiteDataAccess.DeleteAll<CUSTOMCOLUMNSET>();  // remove old standard sets
                    _SQLiteDataAccess.ClearDocumentCustomColumns();

                    // Reference content is refreshed before the code remaps and link updates
                    // below, which rely on the new content.
                    UpdateDatabaseContent(CurrentVersion); // update reference content

                    // Both statements follow the content refresh. One remaps INFOTYPECODE for a
                    // single descriptor code in DOCUMENTDETAILSCONTENT, and the other stores the
                    // text '1831' as one descriptor's PRESETVALUE.
                    _SQLiteDataAccess.ExecuteSQL("UPDATE DOCUMENTDETAILSCONTENT SET INFOTYPECODE = 256430139743633605 WHERE INFODESCCODE = 90640914447764973;");
                    _SQLiteDataAccess.ExecuteSQL("UPDATE INFORMATIONDESCRIPTOR SET PRESETVALUE = '1831' WHERE INFODESCCODE = 76670033757344244;"); 
                    _SQLiteDataAccess.UpdateSubjectDocLinkBusinesses();
                    _SQLiteDataAccess.UpdateSubjectDocLinkBuildings();                    
                    _SQLiteDataAccess.UpdateSubjectDocLinkShips();
                    _SQLiteDataAccess.UpdateSubjectDocLinkArtifacts();
                    // UpdateSubjectDocLinkEntityTypes is called once each for Person, Entity,
                    // EntityGroup and Artifact, after the four per-kind link updates above.
                    _SQLiteDataAccess.UpdateSubjectDocLinkEntityTypes(ESubjectType.Person);
                    _SQLiteDataAccess.UpdateSubjectDocLinkEntityTypes(ESubjectType.Entity);
                    _SQLiteDataAccess.UpdateSubjectDocLinkEntityTypes(ESubjectType.EntityGroup);
                    _SQLiteDataAccess.UpdateSubjectDocLinkEntityTypes(ESubjectType.Artifact);

                    // Both tables are created without an existence check.
                    _SQLiteDataAccess.CreateTable(createLastSourceSQL);
                    _SQLiteDataAccess.CreateTable(createAlternateTargetSQL);
                    if (!_SQLiteDataAccess.ColumnExists("MEDIA", "FILINGREF"))
                    {
                        // FILINGREF starts as an empty string on every existing MEDIA row.
                        _SQLiteDataAccess.AddColumn("MEDIA", "FILINGREF  TEXT NOT NULL DEFAULT ''");
                    }

                    CurrentVersion = 114;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 115) // Role lookup update
            {
                try
                {
                    // The descriptor text for role codes 5 and 6 is overwritten, whatever it held
                    // before.
                    _SQLiteDataAccess.ExecuteSQL("UPDATE ROLELOOKUP SET ROLEDESCRIPTOR = 'Step' WHERE ROLECODE = 5;");
                    _SQLiteDataAccess.ExecuteSQL("UPDATE ROLELOOKUP SET ROLEDESCRIPTOR = 'Sealed' WHERE ROLECODE = 6;");
                    // Only the set under SUBJECT_FAMILY_LIST is removed, and every other column
                    // set stays.
                    _SQLiteDataAccess.DeleteRecords<CUSTOMCOLUMNSET>($"Where {nameof(CUSTOMCOLUMNSET.COLUMNSETCODE)} = @CSC", new { CSC = Constants.SUBJECT_FAMILY_LIST }); // remove old standard sets        
                    CurrentVersion = 115;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 116) // deed township ids updated
            {
                try
                {
                    // This step is a single data update with no schema change. Files at 115 run it
                    // to reach 116.
                    _SQLiteDataAccess.UpdateDeedTownshipIDs();
                    CurrentVersion = 116;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 117)
            {
                try
                {
                    _SQLiteDataAccess.ExecuteSQL("UPDATE DOCUMENTDETAILSCONTENT SET INFOTYPECODE = 50922524710717917 WHERE INFODESCCODE = 50923311216497080;");
                    // The remap runs first and the detail line id update runs second.
                    _SQLiteDataAccess.UpdateSubjectDocLinkDetailLineIDs();

                    CurrentVersion = 117;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 118) // Cleared composite properties in custom column sets to allow update tables to remain added in list
            {
                try
                {
                    // Every set's COMPOSITECOLUMNS value is blanked. The same statement runs again
                    // in the <120 step.
                    _SQLiteDataAccess.ExecuteSQL("UPDATE CUSTOMCOLUMNSET SET COMPOSITECOLUMNS = '';");

                    CurrentVersion = 118;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 119) // Convert Type 2 Deeds from DeedType to SubEventID values
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    // The URL guard above precedes the conversion, so DOCUMENT is known to have
                    // URL when the conversion runs.
                    _SQLiteDataAccess.ConvertDeedTypeToSubEventID();

                    CurrentVersion = 119;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 120) // Cleared composite properties in custom column sets to allow update tables to remain added in list
            {
                try
                {
                    // Between this blanking and the one in the <118 step, only the deed conversion
                    // of the <119 step runs. A file at 117 therefore ends with every
                    // COMPOSITECOLUMNS value empty after both.
                    _SQLiteDataAccess.ExecuteSQL("UPDATE CUSTOMCOLUMNSET SET COMPOSITECOLUMNS = '';");

                    CurrentVersion = 120;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 121) // Convert person/entity seqno to column for document ordering and selection.
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("EVENT", "SEQUENCENO"))
                    {
                        // SEQUENCENO is added as a nullable integer on EVENT, FAMILYGROUP and
                        // SUBJECTGROUP. This differs from OWNERMEDIALINK.SEQUENCENO in the <137
                        // step, which is NOT NULL with a default of 0.
                        _SQLiteDataAccess.AddColumn("EVENT", "SEQUENCENO  INTEGER ");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("EVENT", "TITLE2"))
                    {
                        _SQLiteDataAccess.AddColumn("EVENT", "TITLE2  TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("FAMILYGROUP", "SEQUENCENO"))
                    {
                        _SQLiteDataAccess.AddColumn("FAMILYGROUP", "SEQUENCENO  INTEGER ");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECTGROUP", "SEQUENCENO"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECTGROUP", "SEQUENCENO  INTEGER ");
                    }

                    // Sequence numbers are filled in only after all three SEQUENCENO columns are
                    // guaranteed to exist.
                    _SQLiteDataAccess.UpdateSequenceNo();
                    CurrentVersion = 121;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }

            if (CurrentVersion < 123)
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECTDOCUMENTLINK", "EARLYCENSUSID"))
                    {
                        // EARLYCENSUSID is a nullable integer with no REFERENCES clause, so
                        // existing link rows hold NULL. No step exists for 122, so files at 121
                        // and 122 both reach 123 here.
                        _SQLiteDataAccess.AddColumn("SUBJECTDOCUMENTLINK", "EARLYCENSUSID INTEGER");
                    }

                    CurrentVersion = 123;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 129)
            {
                try
                {
                    // TITLE2 is tested here for the third time, after the <93 and <121 steps.
                    if (!_SQLiteDataAccess.ColumnExists("EVENT", "TITLE2"))
                    {
                        _SQLiteDataAccess.AddColumn("EVENT", "TITLE2  TEXT NOT NULL DEFAULT ''");
                    }

                    // TITLE2 is ensured first because this update writes event names into it.
                    _SQLiteDataAccess.UpdateEventSubjNames();

                    CurrentVersion = 129;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 130)
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }

                    // The URL guard above precedes this call, so DOCUMENT is known to have URL
                    // when it runs.
                    UpdateDocSortDates();
                    
                    CurrentVersion = 130;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;      
                }
            }
            if (CurrentVersion < 132)
            {
                try
                {
                    // This step only raises the revision number. The <135 step does the same.
                    CurrentVersion = 132;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 134)
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("PROJECT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("PROJECT", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHOBJECTIVE", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("RESEARCHOBJECTIVE", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    // RESEARCHTASK is the name the <36 step gives to the old ACTIVITY table, so
                    // this guard works on that table and not on the ACTIVITY table created by the
                    // <52 step.
                    if (!_SQLiteDataAccess.ColumnExists("RESEARCHTASK", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("RESEARCHTASK", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("DOCUMENT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("DOCUMENT", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    // The URL columns are ensured on all four tables before the document URL
                    // update.
                    _SQLiteDataAccess.UpdateDocURL();

                    // Add the PIVOTLAYOUT Table
                    if (_SQLiteDataAccess.TableExists("PIVOTLAYOUT")) _SQLiteDataAccess.DropTable("PIVOTLAYOUT");
                    // The table is dropped first, so any saved pivot layouts are discarded and the
                    // table is created from createPivotLayoutSQL on every pass through this step.
                    _SQLiteDataAccess.CreateTable(createPivotLayoutSQL);

                    _SQLiteDataAccess.DeleteAll<CUSTOMCOLUMNSET>(); // Allow default sets to be saved next load.
                    

                    CurrentVersion = 134;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 135)
            {
                try
                {                    
                    CurrentVersion = 135;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 136)
            {
                try
                {
                    // The contexts are collected before the list value conversions below.
                    Dictionary<long, string> contexts = _SQLiteDataAccess.ConvertDetailContents();
                    // converted business details to list values
                    _SQLiteDataAccess.ConvertBusinessDetailsToListValueLU();
                    // converted building details to list values
                    _SQLiteDataAccess.ConvertBuildingDetailsToListValueLU();
                    // converted ship details to list values
                    _SQLiteDataAccess.ConvertShipDetailsToListValueLU();
                    // converted artifact details to list values
                    _SQLiteDataAccess.ConvertArtifactDetailsToListValueLU();

                    // When contexts is null, no place part names are pruned. When it is not null,
                    // only place part names with a use count of zero whose id appears in contexts
                    // are deleted.
                    if (contexts != null)
                    {
                        // Only name slot 1 is examined for place parts.
                        foreach (var item in GetNameContentList(1, ESubjectType.PlacePart, 0L))
                        {
                            // Both conditions must hold. A place part name still in use is kept
                            // even when its id is in contexts, and an unused name whose id is
                            // absent from contexts is kept too.
                            if (item.UseCount == 0 && contexts.ContainsKey(item.LookupID))
                            {
                                DataContentLib.DeleteName(item.LookupID, 1);
                            }
                        }
                    }
                    // Name slots 1 to 4 are pruned for each of Person, Entity, EntityGroup and
                    // Belonging. Only names with a use count of zero are deleted. The slot number
                    // passed to DeleteName must match the slot the list was read from.
                    foreach (var item in GetNameContentList(1, ESubjectType.Person, 0L))
                    {
                        // For example, a slot 1 Person name with a UseCount of 1 is kept, while
                        // one with a UseCount of 0 is removed. Unlike the place part loop, these
                        // sixteen loops do not consult contexts, so they run even when contexts is
                        // null.
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 1);
                    }
                    foreach (var item in GetNameContentList(2, ESubjectType.Person, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 2);
                    }
                    foreach (var item in GetNameContentList(3, ESubjectType.Person, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 3);
                    }
                    foreach (var item in GetNameContentList(4, ESubjectType.Person, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 4);
                    }
                    foreach (var item in GetNameContentList(1, ESubjectType.Entity, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 1);
                    }
                    foreach (var item in GetNameContentList(2, ESubjectType.Entity, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 2);
                    }
                    foreach (var item in GetNameContentList(3, ESubjectType.Entity, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 3);
                    }
                    foreach (var item in GetNameContentList(4, ESubjectType.Entity, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 4);
                    }

                    foreach (var item in GetNameContentList(1, ESubjectType.EntityGroup, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 1);
                    }
                    foreach (var item in GetNameContentList(2, ESubjectType.EntityGroup, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 2);
                    }
                    foreach (var item in GetNameContentList(3, ESubjectType.EntityGroup, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 3);
                    }
                    foreach (var item in GetNameContentList(4, ESubjectType.EntityGroup, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 4);
                    }

                    foreach (var item in GetNameContentList(1, ESubjectType.Artifact, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 1);
                    }
                    foreach (var item in GetNameContentList(2, ESubjectType.Artifact, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 2);
                    }
                    foreach (var item in GetNameContentList(3, ESubjectType.Artifact, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 3);
                    }
                    foreach (var item in GetNameContentList(4, ESubjectType.Artifact, 0L))
                    {
                        if (item.UseCount == 0) DataContentLib.DeleteName(item.LookupID, 4);
                    }

                    CurrentVersion = 136;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 137)
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("OWNERMEDIALINK", "SEQUENCENO"))
                    {
                        // SEQUENCENO on OWNERMEDIALINK is NOT NULL with a default of 0, so every
                        // existing media link starts at 0.
                        _SQLiteDataAccess.AddColumn("OWNERMEDIALINK", "SEQUENCENO INTEGER NOT NULL DEFAULT 0");
                    }
                    
                    CurrentVersion = 137;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 143)
            {
                try
                {
                    // Files at 137 to 142 all run this step. It clears document custom columns for
                    // two codes and changes no schema.
                    _SQLiteDataAccess.ClearDocumentCustomColumns(50922030587446627);
                    _SQLiteDataAccess.ClearDocumentCustomColumns(50922030587892389);
                    CurrentVersion = 143;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 146)   // Avif and HEIC support
            {
                try
                {
                    // The list holds two extensions, written in lower case without a leading dot.
                    // It is handed together with _mediaService to RegenerateMediaThumbnails.
                    List<string> list = new List<string>();
                    list.Add("avif");
                    list.Add("heic");
                    // Thumbnails are regenerated only for media with these extensions.
                    this.GetDataAccess().RegenerateMediaThumbnails(list, _mediaService);

                    CurrentVersion = 146;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            if (CurrentVersion < 149)
            {
                try
                {
                    if (!_SQLiteDataAccess.ColumnExists("SUBJECT", "URL"))
                    {
                        _SQLiteDataAccess.AddColumn("SUBJECT", "URL  TEXT NOT NULL DEFAULT ''");
                    }
                    if (!_SQLiteDataAccess.ColumnExists("SOURCE", "DETAILOVERRIDE"))
                    {
                        _SQLiteDataAccess.AddColumn("SOURCE", "DETAILOVERRIDE  TEXT NOT NULL DEFAULT ''");
                    }
                    // UpdateGraveEventType runs after the two column guards and before every
                    // column set is deleted.
                    _SQLiteDataAccess.UpdateGraveEventType();

                    // As in the <134 step, emptying CUSTOMCOLUMNSET lets the default sets be saved
                    // again at the next load.
                    _SQLiteDataAccess.DeleteAll<CUSTOMCOLUMNSET>(); // Allow default sets to be saved next load.

                    CurrentVersion = 149;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            // This final step raises any remaining gap straight to MASTER_CLOOZDBVERSION. Any new
            // step must go above it so that it runs before the revision reaches the master value.
            if (CurrentVersion < MASTER_CLOOZDBVERSION)   // ((Add new rev above this line))
            {
                try
                {
                    CurrentVersion = MASTER_CLOOZDBVERSION;
                    LogUtil.Log("Schema updated to rev: ", CurrentVersion.ToString(), ELogPriority.Information);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    LogUtil.Log(String.Format("Upgrading from database rev {0}", CurrentVersion.ToString()), ELogPriority.Error);
                    _dialogService.ShowExceptionMessage(
                        String.Format("An error occurred while attempting to update your database file (from rev {0}).", CurrentVersion.ToString()),
                        "Original database will be restored.  Contact Fenvalix Support",
                        ex);
                    CurrentVersion = -1;
                    return CurrentVersion;
                }
            }
            // A successful run ends here with the last revision reached. For example, a file
            // opened at 149, with MASTER_CLOOZDBVERSION above 149, skips every numbered step, runs
            // only the final one and returns the master value.
            return CurrentVersion;
        }
        #endregion

    }
}
