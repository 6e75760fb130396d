/*
 * Upgrades the user's SQLite database file against a master template database, keeps a file-copy
 * backup around that upgrade, installs or removes per-table monitoring triggers, and builds a
 * detail summary for one subject. UpdateDatabaseContent first adds any missing columns to the user
 * file, then opens the master connection and, when the user version is below the master's, pushes
 * the master's dated table contents across before deleting dated records. CreateDBBackup,
 * RestoreDBBackup and DeleteDbBackup share the Current_BackupFilePath field: the first sets it and
 * makes the copy, the other two consume the copy and clear the field. AddTriggers and
 * ClearTriggers act only when the user file already reports MASTER_CLOOZDBVERSION.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;

using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Text;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        #region Database Upgrade

        /// <summary>
        /// Returns MASTER_CLOOZDBVERSION only when the full table sync ran to completion. Every
        /// other path gives -1: the database not ready, the master failing to open, an exception,
        /// or a current version that is not below the master's. For example, current 97 against
        /// master 100 syncs and returns the constant, while current 100 against master 100 skips
        /// the sync and returns -1.
        /// </summary>
        private int UpdateDatabaseContent(int CurrentVersion)
        {
            // Becomes true only after the last sync step and the master connection close. That
            // single flag decides between the new version and -1 at the end.
            bool bIsValid = false;

            if (FenvalixDBReady())
            {
                try
                {
                    // Each column is added only when it is missing, so running this again on a
                    // file that already has the columns changes nothing. SQLite accepts an added
                    // NOT NULL column only when it has a non-null default, which is why every
                    // definition carries one.
                    if (!_SQLiteDataAccess.ColumnExists("INFORMATIONTYPE", "CONTENTTYPE"))
                    {
                        _SQLiteDataAccess.AddColumn("INFORMATIONTYPE", "CONTENTTYPE INTEGER NOT NULL DEFAULT 0");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("TEMPLATE", "BANDHEADERS"))
                    {
                        _SQLiteDataAccess.AddColumn("TEMPLATE", "BANDHEADERS TEXT NOT NULL DEFAULT ''");
                    }

                    // Only REPORTINGPRIORITY is tested, and REPORTINGLABEL is added alongside it,
                    // so the two columns are handled as a pair.
                    if (!_SQLiteDataAccess.ColumnExists("INFORMATIONTYPE", "REPORTINGPRIORITY"))
                    {
                        _SQLiteDataAccess.AddColumn("INFORMATIONTYPE", "REPORTINGPRIORITY INTEGER NOT NULL DEFAULT 0");
                        _SQLiteDataAccess.AddColumn("INFORMATIONTYPE", "REPORTINGLABEL TEXT NOT NULL DEFAULT ''");
                    }

                    if (!_SQLiteDataAccess.ColumnExists("INFORMATIONDESCRIPTOR", "REPORTLABEL"))
                    {
                        _SQLiteDataAccess.AddColumn("INFORMATIONDESCRIPTOR", "REPORTLABEL TEXT NOT NULL DEFAULT ''");
                    }

                    // A failed open goes to the error dialog in the else branch and leaves
                    // bIsValid false, so the caller receives -1.
                    if (_SQLiteDataAccess.OpenMasterConnection())
                    {
                        LogUtil.Log("Performing template update of version: ", CurrentVersion.ToString(),
                            ELogPriority.Error);

                        // Read with the true argument and logged as the master version.
                        // AddTriggers calls GetDBVersion without an argument to read the user
                        // file.
                        int MasterVersion = _SQLiteDataAccess.GetDBVersion(true);

                        LogUtil.Log("Master version: ", MasterVersion.ToString(), ELogPriority.Error);

                        if (CurrentVersion < MasterVersion)
                        {
                            // C3DATAFIELD is synced by row ID and has no matching delete step
                            // below. Every other table here goes through the dated update now and
                            // the dated delete afterwards.
                            _SQLiteDataAccess.UpdateByRowID<DataAccess.C3DATAFIELD>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.TEMPLATEGROUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.PLACEFORMATLOOKUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.INFOCLASSLOOKUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.SOURCETYPELOOKUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.SOURCECATEGORYFORMLOOKUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.SOURCECATEGORYLOOKUP>();

                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.INFORMATIONTYPE>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.SOURCETEMPLATE>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.PLACEFORMATINFOTYPELINK>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.EVENTTYPELOOKUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.ROLELOOKUP>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.TEMPLATE>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.INFORMATIONDESCRIPTOR>();

                            // REPORT rows are synced only for a current version of 99 or higher,
                            // or when updateReports is set. For a version 98 file with the flag
                            // off, REPORT is left out of both the update and the delete passes.
                            if (CurrentVersion >= 99 || updateReports)
                            {
                                _SQLiteDataAccess.UpdateDatedTable<DataAccess.REPORT>();
                            }

                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.SOURCEFIELDDESCRIPTOR>();
                            _SQLiteDataAccess.UpdateDatedTable<DataAccess.TEMPLATEACTION>();

                            // The delete pass walks nearly the same tables as the update pass, in
                            // roughly reverse order. Tables listed later in the updates therefore
                            // lose their dated rows before the earlier ones do.
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.TEMPLATEACTION>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.SOURCEFIELDDESCRIPTOR>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.INFORMATIONDESCRIPTOR>();
                            // The filter limits deletion to templates that are not user-defined,
                            // so USERDEFINED = 1 rows survive the sync.
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.TEMPLATE>("WHERE USERDEFINED = 0");

                            if (CurrentVersion >= 99 || updateReports)
                            {
                                // Only reports flagged STANDARD = 1 are removed. Other report rows
                                // are untouched.
                                _SQLiteDataAccess.DeleteDatedRecords<DataAccess.REPORT>("WHERE STANDARD = 1");
                            }

                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.SOURCETEMPLATE>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.PLACEFORMATINFOTYPELINK>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.INFORMATIONTYPE>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.SOURCECATEGORYLOOKUP>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.SOURCECATEGORYFORMLOOKUP>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.SOURCETYPELOOKUP>();
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.INFOCLASSLOOKUP>();
                            // As with TEMPLATE, the USERDEFINED = 0 filter on these two tables
                            // keeps rows the user created.
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.PLACEFORMATLOOKUP>("WHERE USERDEFINED = 0");
                            _SQLiteDataAccess.DeleteDatedRecords<DataAccess.TEMPLATEGROUP>("WHERE USERDEFINED = 0");

                            // Pivot layouts are updated only on files that have a PIVOTLAYOUT
                            // table, so files without one pass through without error.
                            if (_SQLiteDataAccess.TableExists("PIVOTLAYOUT"))
                            {
                                _SQLiteDataAccess.UpdatePivotLayouts();
                            }

                            // Ensure that it gets set to the new
                            CurrentVersion = SQLiteDataService.MASTER_CLOOZDBVERSION;

                            _SQLiteDataAccess.CloseMasterConnection();

                            bIsValid = true;
                        }
                    }
                    else
                    {
                        _dialogService.ShowErrorMessage("Master database file could not be found.  Contact Fenvalix Support.",
                            "Database Update Failure");
                    }
                }
                catch (Exception exception)
                {
                    // Any failure in the column additions or the sync lands here. It clears the
                    // flag so the method returns -1, closes the master connection, logs the
                    // exception and tells the user.
                    bIsValid = false;
                    _SQLiteDataAccess.CloseMasterConnection();
                    LogUtil.LogException(exception);

                    _dialogService.ShowExceptionMessage("An error occurred while upgrading your Fenvalix database file.",
                        "Contact Fenvalix support.", exception.Message, true);
                }
            }

            if (!bIsValid)
            {
                CurrentVersion = -1;
            }

            return CurrentVersion;
        }

        /// <summary>
        /// The backup path is generated only when the field is empty, so repeated calls within one
        /// upgrade reuse the same file. It is the database path without its extension, followed by
        /// a yyyyMMddHHmmss stamp, the original extension and "bu". For example, family.db becomes
        /// family followed by fourteen digits, then .dbbu.
        /// </summary>
        private bool CreateDBBackup()
        {
            if (string.IsNullOrEmpty(Current_BackupFilePath))
            {
                string ext = System.IO.Path.GetExtension(_DbPath);

                string fileName = _DbPath.Replace(ext, "");
                var strNow = System.DateTime.Now.ToString("yyyyMMddHHmmss");

                fileName += strNow;
                Current_BackupFilePath = fileName + ext + "bu";
            }

            LogUtil.Log("[Version Upgrade] Backing up file: ", _DbPath, ELogPriority.Error);

            // File.Copy is called without overwrite, and only when the target is absent. An
            // existing backup at that path is kept as it is, not refreshed.
            if (!System.IO.File.Exists(Current_BackupFilePath))
            {
                System.IO.File.Copy(_DbPath, Current_BackupFilePath);
            }

            LogUtil.Log("[Version Upgrade] Backup file set: ", Current_BackupFilePath, ELogPriority.Error);

            // Success means a backup file is actually on disk at the recorded path, whether it was
            // copied just now or already existed.
            if (!string.IsNullOrEmpty(Current_BackupFilePath) && System.IO.File.Exists(Current_BackupFilePath))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Replaces the live database with the backup by deleting the live file and moving the
        /// backup into its place. Current_BackupFilePath is cleared on every exit path, so a later
        /// CreateDBBackup starts a new name. Returns true only when the live file exists afterwards
        /// and the backup is gone.
        /// </summary>
        private bool RestoreDBBackup()
        {
            if (!string.IsNullOrEmpty(Current_BackupFilePath) && System.IO.File.Exists(Current_BackupFilePath))
            {
                try
                {
                    // The database is closed before the delete so the live file can be removed.
                    CloseFenvalixDatabase();

                    System.IO.File.Delete(_DbPath);

                    // Pending events are pumped and finalizers are forced to run, so objects that
                    // still reference the database file are released before the move replaces it.
                    DBUtils.DoEvents();

                    System.GC.Collect();
                    System.GC.WaitForPendingFinalizers();

                    DBUtils.DoEvents();

                    // Moving the backup, rather than copying it, removes the backup path. The
                    // success check below depends on that.
                    System.IO.File.Move(Current_BackupFilePath, _DbPath);

                    LogUtil.Log("[Version Upgrade] DB Restored using backup file: ", Current_BackupFilePath,
                        ELogPriority.Error);

                    DBUtils.DoEvents();
                }
                catch (Exception exception)
                {
                    LogUtil.LogException(exception);
                    _dialogService.ShowExceptionMessage(
                       "An error occurred while attempting to restore your database file.",
                        "Backup file should still exist.  Contact Fenvalix Support", exception);

                    // The path is cleared even though the backup file may still be on disk. The
                    // dialog above tells the user it should still exist.
                    Current_BackupFilePath = "";
                    return false;
                }
            }
            else
            {
                // This runs when no backup path was recorded or the recorded file is missing. No
                // file operations are attempted.
                _dialogService.ShowErrorMessage("Backup file not found as expected.  Contact Fenvalix Support", "Missing Backup File");
                Current_BackupFilePath = "";

                return false;
            }

            // Both conditions hold only when the move completed: the live database is present
            // again and the backup name no longer exists.
            if (File.Exists(_DbPath) && !File.Exists(Current_BackupFilePath))
            {
                LogUtil.Log("[Version Upgrade] DB backup file cleared: ", Current_BackupFilePath, ELogPriority.Error);

                Current_BackupFilePath = "";

                return true;
            }

            Current_BackupFilePath = "";

            return false;
        }

        /// <summary>
        /// Deletes the backup file if one is present at the recorded path. It clears the field in
        /// either case, so the next CreateDBBackup builds a new timestamped name.
        /// </summary>
        private void DeleteDbBackup()
        {
            if (!string.IsNullOrEmpty(Current_BackupFilePath) && System.IO.File.Exists(Current_BackupFilePath))
            {
                System.IO.File.Delete(Current_BackupFilePath);
            }

            Current_BackupFilePath = "";
        }
        #endregion

        #region Table Triggers

        /// <summary>
        /// Installs monitoring triggers on 39 tables, but only when the user file already reports
        /// MASTER_CLOOZDBVERSION. A file that has not been upgraded gets none. This table list is
        /// identical to the one in ClearTriggers, and a table added here needs the same entry there
        /// so it can be removed.
        /// </summary>
        protected void AddTriggers()
        {
            if (_SQLiteDataAccess.GetDBVersion() == SQLiteDataService.MASTER_CLOOZDBVERSION)
            {
                _SQLiteDataAccess.SetupTableMonitoringTrigger("CUSTOMCOLUMNSET");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("DOCUMENT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("DOCUMENTCOMMONCONTENT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("DOCUMENTDETAILSCONTENT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("DOCUMENTPLACEPARTLINK");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("EVENT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("EVENTASSERTION");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("EVENTTYPELOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("EXTERNALSYNC");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("EXTERNALSYNCFILE");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("FAMILYASSERTION");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("FAMILYGROUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("FAMILYRELATIONSHIPLOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("GROUPTYPELOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("LISTVALUELOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("MEDIA");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("NAME1LOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("NAME2LOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("NAME3LOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("NAME4LOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("OWNERMEDIALINK");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("PLACE");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("PLACEPART");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("PROJECT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("REPOSITORY");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("RESEARCHER");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("RESEARCHOBJECTIVE");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("RESEARCHTARGETLINK");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("RESEARCHTASK");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("ROLELOOKUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SEARCHRESULTLINK");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SOURCE");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SOURCEFIELDCONTENT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SUBJECT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SUBJECTDOCUMENTLINK");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SUBJECTGROUP");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SUBJECTGROUPASSERTION");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("REPORT");
                _SQLiteDataAccess.SetupTableMonitoringTrigger("SYSTEM");
            }
        }

        /// <summary>
        /// Removes the same 39 table triggers that AddTriggers installs, guarded by the same
        /// version check. A file reporting any other version keeps whatever triggers it has.
        /// </summary>
        protected void ClearTriggers()
        {
            if (_SQLiteDataAccess.GetDBVersion() == SQLiteDataService.MASTER_CLOOZDBVERSION)
            {
                _SQLiteDataAccess.ClearTableMonitoringTrigger("CUSTOMCOLUMNSET");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("DOCUMENT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("DOCUMENTCOMMONCONTENT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("DOCUMENTDETAILSCONTENT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("DOCUMENTPLACEPARTLINK");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("EVENT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("EVENTASSERTION");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("EVENTTYPELOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("EXTERNALSYNC");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("EXTERNALSYNCFILE");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("FAMILYASSERTION");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("FAMILYGROUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("FAMILYRELATIONSHIPLOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("GROUPTYPELOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("LISTVALUELOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("MEDIA");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("NAME1LOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("NAME2LOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("NAME3LOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("NAME4LOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("OWNERMEDIALINK");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("PLACE");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("PLACEPART");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("PROJECT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("REPOSITORY");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("RESEARCHER");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("RESEARCHOBJECTIVE");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("RESEARCHTARGETLINK");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("RESEARCHTASK");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("ROLELOOKUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SEARCHRESULTLINK");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SOURCE");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SOURCEFIELDCONTENT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SUBJECT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SUBJECTDOCUMENTLINK");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SUBJECTGROUP");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SUBJECTGROUPASSERTION");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("REPORT");
                _SQLiteDataAccess.ClearTableMonitoringTrigger("SYSTEM");
            }
        }
        #endregion

        #region Map Activity

        /// <summary>
        /// Looks up the subject and returns summary rows in a fixed order: Birth, one Marriage row
        /// per marriage segment, Death, Other Surnames, Last Updated. When the subject is not
        /// found, the collection is empty and headerText is "".
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetSubjectDetails(long subjectID, out string headerText)
        {
            Fenvalix.Models.SUBJECT subject = DataContentLib.GetSubject(subjectID);

            ObservableCollection<DetailSummaryModel> result = new ObservableCollection<DetailSummaryModel>();

            headerText = "";

            if (subject != null)
            {
                // The header is the subject's full name built from its four name parts and its
                // subject type.
                headerText = this.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, (ESubjectType)subject.SUBJECTTYPE);

                // The location is appended after ", " only when it is non-empty. Date D with
                // location L gives "D, L", date D alone gives "D", and location L with a null or
                // empty date gives ", L".
                string birthValue = subject.EVENT1DATE;
                if (!string.IsNullOrEmpty(subject.EVENT1LOCATION))
                {
                    birthValue += ", " + subject.EVENT1LOCATION;
                }

                // EVENT2DATE and EVENT2LOCATION can each hold several values. They are split below
                // and paired by position.
                string marriageType = subject.EVENT2DATE;
                string marriageLocation = subject.EVENT2LOCATION;
                string marriageSpouse = string.Empty;

                string deathValue = subject.EVENT3DATE;
                if (!string.IsNullOrEmpty(subject.EVENT3LOCATION))
                {
                    deathValue += ", " + subject.EVENT3LOCATION;
                }

                result.Add(new DetailSummaryModel() { FieldName = "Birth", Content = birthValue });

                // Splitting on either '|' or ';' gives one Marriage row per date segment, and
                // locations are matched by index. Dates "D1|D2" with location "L1" produce rows
                // "D1, L1" and "D2". A null or empty date string still yields one segment, and so
                // one Marriage row.
                string[] marriageTypeValue = (marriageType ?? "").Split(new char[] { '|', ';' });
                string[] marriageLocationValue = (marriageLocation ?? "").Split(new char[] { '|', ';' });
                string[] marriageSpouseValue = marriageSpouse.Split(new char[] { '|', ';' });
                for (int i = 0; i < marriageTypeValue.Length; i++)
                {
                    string dateValue = marriageTypeValue[i].Trim();
                    string locationValue = "";
                    string spouseValue = "";

                    // The index checks let the location list be shorter than the date list. Extra
                    // date segments get an empty location, and extra location segments are never
                    // read.
                    if (i < marriageLocationValue.Length) locationValue = marriageLocationValue[i].Trim();
                    if (i < marriageSpouseValue.Length) spouseValue = marriageSpouseValue[i].Trim();

                    StringBuilder marriageString = new StringBuilder();

                    // marriageSpouse is empty, so spouseValue is always empty here and every row
                    // is built by this branch. The result is the date, a date and location, or the
                    // location alone; with both empty, the row has empty content.
                    if (string.IsNullOrEmpty(spouseValue))
                    {
                        if (!string.IsNullOrEmpty(dateValue))
                        {
                            marriageString.Append(dateValue);
                            if (!string.IsNullOrEmpty(locationValue))
                            {
                                marriageString.Append(", " + locationValue);
                            }
                        }
                        else if (!string.IsNullOrEmpty(locationValue))
                        {
                            marriageString.Append(locationValue);
                        }
                    }
                    else
                    {
                        // With a spouse, the row reads "S on D, L", and the date and location
                        // parts are each dropped when empty.
                        marriageString.Append(spouseValue);

                        if (!string.IsNullOrEmpty(dateValue))
                        {
                            marriageString.Append(" on " + dateValue);
                        }

                        if (!string.IsNullOrEmpty(locationValue))
                        {
                            marriageString.Append(", " + locationValue);
                        }
                    }

                    result.Add(new DetailSummaryModel() { FieldName = "Marriage", Content = marriageString.ToString() });
                }

                result.Add(new DetailSummaryModel() { FieldName = "Death", Content = deathValue });
                // A null OTHERSURNAMES becomes "" so the row always has string content. The Last
                // Updated row formats UPDATEDDATE through DateTimeUtils.DateTimeString.
                result.Add(new DetailSummaryModel() { FieldName = "Other Surnames", Content = subject.OTHERSURNAMES ?? "" });
                result.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = Fenvalix.Common.DateTimeUtils.DateTimeString(subject.UPDATEDDATE) });
            }

            return result;
        }

        #endregion
    }
}
