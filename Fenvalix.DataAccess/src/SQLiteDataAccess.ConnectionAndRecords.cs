/*
 * Manages the SQLite connections for a Fenvalix database file and wraps generic record access over
 * them with Dapper and SimpleCRUD. The constructor opens the main read/write connection when the
 * file exists. Opening retries on lock-type errors and, after ten failures, asks the user whether
 * to keep trying. A successful open registers two custom SQL functions on that connection.
 * Alongside it sit a read-only second connection, a read-only master connection, and the option of
 * attaching the master file to the main connection. The write helpers pass the current transaction
 * whenever BeginTransaction has created one, so an open transaction shapes every later insert,
 * update and delete until CloseTransaction or closing ends it.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Rewrites every SOURCEFIELDCONTENT row of the given info type whose FIELDVALUE equals
        /// oldValue, setting both the new text and its sort value, and returns Dapper's
        /// affected-row count. For example, three rows holding "A" under type 5 give 3, and no
        /// match gives 0. No transaction is passed to Execute.
        /// </summary>
        public int UpdateSourceContentText(string oldValue, string newValue, long infotypecode, string sortValue)
        {
            var sql = "UPDATE SOURCEFIELDCONTENT " +
                              "SET FIELDVALUE = @NewValue, SORTVALUE = @sortval " +
                              " WHERE INFOTYPECODE = @IType AND FIELDVALUE = @OldValue";
            return SqlMapper.Execute(_ClzConnection,
                         sql,
                         new
                         {
                             NewValue = newValue,
                             OldValue = oldValue,
                             IType = infotypecode,
                             sortval = sortValue
                         });
        }

        /// <summary>
        /// Backed by _dbModified. OpenDirectConnection resets it to false on each successful open
        /// and hands this instance to the DBModificationMonitor it registers as that monitor's
        /// Monitor.
        /// </summary>
        public bool DbModified
        {
            get { return this._dbModified; }
            set { this._dbModified = value; }
        }

        /// <summary>
        /// Holds the entity type name only while InsertRecord, GetRecord, UpdateRecord or
        /// DeleteRecord runs its SimpleCRUD call. If that call throws, the reset line is skipped,
        /// so the name remains for the code that catches the exception.
        /// </summary>
        public string LastRecordType { get; set; } = "";

        private Dictionary<long, string> deletesDict = new Dictionary<long, string>();

        /// <summary>
        /// A missing file leaves _DbPath empty and opens nothing, so IsDbOpen returns false. The
        /// result of OpenConnection is not returned, so callers learn of a failed open through
        /// IsDbOpen.
        /// </summary>
        public SQLiteDataAccess(string filePath, IFenvalixDialogService dialogService)
        {
            _ClzConnection = null;
            _ClzConnectionAsync = null;
            _DialogService = dialogService;

            LogUtil.Log("DataAccess: SQLiteDataAccess creation for ", filePath, ELogPriority.Information);

            // The SQLite dialect is set before any SimpleCRUD call so the SQL SimpleCRUD generates
            // suits SQLite.
            SimpleCRUD.SetDialect(SimpleCRUD.Dialect.SQLite);

            _DbPath = filePath;
            if (File.Exists(filePath))
            {
                OpenConnection();
            }
            else
            {
                LogUtil.Log("DataAccess: File does not exist.", ELogPriority.Error);
                _DbPath = "";
            }
        }
        public string GetDbPath()
        {
            return _DbPath;
        }

        public bool IsDbOpen()
        {
            // Null is checked first so a never-opened or closed instance returns false instead of
            // throwing.
            return (_ClzConnection != null && _ClzConnection.State == ConnectionState.Open);
        }

        public bool IsAsyncOpen()
        {
            return (_ClzConnectionAsync != null && _ClzConnectionAsync.State == ConnectionState.Open);
        }

        public SQLiteConnection GetAsyncSQLiteConnection()
        {
            // Returns the shared field itself, which is null before the read-only connection opens
            // and after it closes.
            return this._ClzConnectionAsync;
        }

        public SQLiteConnection GetSQLiteConnection()
        {
            // Returns the shared field itself, which is null before opening and after a successful
            // close.
            return this._ClzConnection;
        }

        public string GetClzConnectionString(string dbPath, bool bReadOnly = false)
        {
            // Pooling is off, so Close releases the underlying handle instead of returning it to a
            // pool. Foreign keys are enforced, DateTime values are stored as ticks, and a busy
            // database is waited on for up to 30000 ms. OpenDirectConnection compares the
            // resulting string with the open connection's, so any change here causes a reopen.
            SQLiteConnectionStringBuilder str = new SQLiteConnectionStringBuilder
            {
                DataSource = dbPath,
                UTF16 = false,
                Locking = LockingMode.Normal,
                ForeignKeyConstraints = SQLiteForeignKeyConstraints.Enable,
                DateTimeFormat = SQLiteDateFormats.Ticks,
                PageSize = 4096,
                BinaryGUID = true,
                ReadOnlyDatabase = bReadOnly,
                Pooling = false,
                ConnectionTimeout = 30,
                BusyTimeout = 30000
            };
            return str.ConnectionString;
        }

        public string GetReportCacheConnectionString(string dbPath, bool bReadOnly = false)
        {
            // Same settings as the main string except that PageSize, BinaryGUID and Pooling are
            // left at the library defaults.
            SQLiteConnectionStringBuilder str = new SQLiteConnectionStringBuilder
            {
                DataSource = dbPath,
                UTF16 = false,
                Locking = LockingMode.Normal,
                ForeignKeyConstraints = SQLiteForeignKeyConstraints.Enable,
                DateTimeFormat = SQLiteDateFormats.Ticks,
                ReadOnlyDatabase = bReadOnly,
                ConnectionTimeout = 30,
                BusyTimeout = 30000
            };
            return str.ConnectionString;
        }

        /// <summary>
        /// Loops until an attempt succeeds or the loop is stopped. For example, Locked on attempts
        /// 1 to 10 retries at once. Attempt 11 and every later failure show a Yes/No prompt, and
        /// Yes tries again. Any other error code ends the loop. Returns true only when the last
        /// status is OK.
        /// </summary>
        private bool OpenConnection()
        {
            bool bRetry = true;
            int nRetryAttempt = 0;
            // The initial Locked value is always overwritten, because the loop body runs at least
            // once.
            SQLiteErrorCode nStatus = SQLiteErrorCode.Locked;

            string sDBName = Path.GetFileName(_DbPath);
            while (bRetry)
            {
                nStatus = OpenDirectConnection();
                switch (nStatus)
                {
                    case SQLiteErrorCode.OK:
                        bRetry = false;
                        break;

                    case SQLiteErrorCode.Locked:
                    case SQLiteErrorCode.Busy:
                    case SQLiteErrorCode.CantOpen:
                        {
                            nRetryAttempt++;

                            // The counter is never reset, so once it passes ten, every further
                            // lock-type failure brings up the prompt again.
                            if (nRetryAttempt > 10)
                            {
                                // Give the user the option to try a few more times
                                bRetry = _DialogService.ShowYesNoMessage(string.Format("The Fenvalix database ({0}) appears to be in use by another program or backup process." + Environment.NewLine + Environment.NewLine + "Try to open again?", 
                                                                         sDBName), "Fenvalix Database Opening Issue", MessageBoxButtonDefault.Yes, null);
                                LogUtil.Log(string.Format("The Fenvalix database ({0}) could not be opened.  Error Code: {1}", sDBName, nStatus.ToString()), ELogPriority.Error);
                            }
                            else
                            {
                                bRetry = true;
                                DBUtils.DoEvents();
                            }
                        }
                        break;

                    // Non-retryable codes end here. For codes outside the lock group,
                    // OpenDirectConnection has already shown an exception dialog, so the user sees
                    // that dialog and then this one.
                    default:
                        _DialogService.ShowErrorMessage(string.Format("The Fenvalix database ({0}) could not be opened.{1}Error Code: {2}", sDBName, Environment.NewLine, nStatus.ToString()), "Fenvalix Database Opening Error", null);
                        LogUtil.Log(string.Format("Error opening Fenvalix database ({0}).    Error Code: {1}", sDBName, nStatus.ToString()), ELogPriority.Error);
                        bRetry = false;
                        break;
                }
                // Logged after every attempt, successful ones included.
                LogUtil.Log(string.Format("SQLiteDataAccess: OpenConnection - RetryAttempt: {0}    Status: {1}", nRetryAttempt.ToString(), nStatus.ToString()), ELogPriority.Information);
            }
            return (nStatus == SQLiteErrorCode.OK);
        }


        /// <summary>
        /// One opening attempt. It rebuilds the read/write connection string and returns OK without
        /// reopening when the current connection is already open with that exact string, so
        /// repeated calls are harmless. Lock-type SQLite errors are returned silently for
        /// OpenConnection to retry. Other failures show an exception dialog and then return their
        /// code, with Error used for non-SQLite exceptions.
        /// </summary>
        private SQLiteErrorCode OpenDirectConnection()
        {
            try
            {
                _ConnString = this.GetClzConnectionString(this._DbPath);

                if ((_ClzConnection != null) && (_ClzConnection.State == ConnectionState.Open))
                {
                    if (_ClzConnection.ConnectionString == _ConnString)
                        return SQLiteErrorCode.OK;
                }

                _ClzConnection = new SQLiteConnection(_ConnString);
                _ClzConnection.Open();

                // Functions are registered per connection, so each newly created connection
                // registers its own UniqueIDFunction and DBModificationMonitor here.
                if (_ClzConnection.State == ConnectionState.Open)
                {
                    // Any function(s) that need to be defined for a connection should be added here
                    _UniqueIdFunction = new UniqueIDFunction();
                    _ClzConnection.RegisterFunction(_UniqueIdFunction);

                    // The flag is cleared before the monitor is attached, so DbModified starts
                    // from false for this connection.
                    DbModified = false;
                    _dbMonitorFunction = new DBModificationMonitor();
                    _dbMonitorFunction.Monitor = this;
                    _ClzConnection.RegisterFunction(_dbMonitorFunction);
                }

                // A connection that opened without throwing but is not Open reports IOErr, which
                // OpenConnection treats as non-retryable.
                return (_ClzConnection.State == ConnectionState.Open) ? SQLiteErrorCode.OK : SQLiteErrorCode.IOErr;

            }
            catch (SQLiteException e)
            {
                switch (e.ErrorCode)
                {
                    case SQLiteErrorCode.Locked:
                    case SQLiteErrorCode.Busy:
                    case SQLiteErrorCode.CantOpen:
                        LogUtil.LogException(e);
                        return e.ErrorCode;
                    default:
                        LogUtil.LogException(e);
                        _DialogService.ShowExceptionMessage("Unable to open a direct connection to the database.", "Contact Fenvalix support.", e, true, null);
                        return e.ErrorCode;
                }
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to open a direct connection to the database.", "Contact Fenvalix support.", e, true, null);
                return SQLiteErrorCode.Error;
            }
        }
        /// <summary>
        /// Opens the second connection read-only, with the same reuse check as the main one. It
        /// overwrites _ConnString, so that field holds whichever string was built last. Every
        /// failure shows a dialog and returns false, with no retry loop.
        /// </summary>
        private bool OpenDirectAsyncConnection()
        {
            try
            {

                _ConnString = this.GetClzConnectionString(this._DbPath, true);

                if (_ClzConnectionAsync != null && _ClzConnectionAsync.State == ConnectionState.Open)
                {
                    if (_ClzConnectionAsync.ConnectionString == _ConnString)
                        return true;
                }
                _ClzConnectionAsync = new SQLiteConnection(_ConnString);
                _ClzConnectionAsync.Open();

                return (_ClzConnectionAsync.State == ConnectionState.Open);

            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to open a direct connection to the database.", "Contact Fenvalix support.", e, true, null);
                return false;
            }
        }

        /// <summary>
        /// Clears the path once the connection is closed, so GetDbPath returns an empty string after closing.
        /// </summary>
        public void CloseDatebaseAccess()
        {
            // If all four closure attempts fail, _ClzConnection can still be non-null, and in that
            // case the path is kept.
            CloseDirectConnection();
            if (_ClzConnection == null)
                this._DbPath = "";
        }
        private void CloseDirectAsyncConnection()
        {
            // The field is set to null only after Close and Dispose succeed. If either throws, the
            // old instance stays in the field and a dialog is shown.
            try
            {
                if ((_ClzConnectionAsync != null) && (_ClzConnectionAsync.State != ConnectionState.Closed))
                {
                    _ClzConnectionAsync.Close();
                }
                if (_ClzConnectionAsync != null)
                    _ClzConnectionAsync.Dispose();
                _ClzConnectionAsync = null;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to close the direct connection to the database.", "Contact Fenvalix support.", e, true, null);
            }

        }

        /// <summary>
        /// One closing attempt for the main connection. It returns false on any exception and only
        /// logs it, leaving dialogs to CloseDirectConnection.
        /// </summary>
        private bool ExecuteClosure()
        {
            bool bStatus = false;
            try
            {
                LogUtil.Log("SQLiteDataAccess.CloseDirectConnection   Closing Fenvalix DB", ELogPriority.Information);
                if ((_ClzConnection != null) && (_ClzConnection.State != ConnectionState.Closed))
                {
                    // A pending transaction is committed, not rolled back, because
                    // CloseTransaction defaults canCommit to true.
                    if (HasTransaction())
                        this.CloseTransaction();

                    if (this._UniqueIdFunction != null)
                    {
                        // Functions are unregistered while the connection is still open, before
                        // Close.
                        this._ClzConnection.UnRegisterFunction(this._UniqueIdFunction);
                        this._UniqueIdFunction.Dispose();
                        this._UniqueIdFunction = null;
                    }

                    if (this._dbMonitorFunction != null)
                    {
                        this._ClzConnection.UnRegisterFunction(this._dbMonitorFunction);
                        // Clears the monitor's back-reference to this instance before the monitor
                        // is dropped.
                        this._dbMonitorFunction.Monitor = null;
                        this._dbMonitorFunction = null;
                    }

                    _ClzConnection.Close();
                }

                // Dispose and reset also run when the connection was already closed, so a closed
                // but undisposed instance is still released.
                if (_ClzConnection != null)
                    _ClzConnection.Dispose();
                _ClzConnection = null;

                bStatus = true;

            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
            }
            return bStatus;
        }


        /// <summary>
        /// Tries ExecuteClosure up to four times. Success sets nTry to 99 as a sentinel that ends
        /// the loop and skips the error dialog. For example, failing on the first attempt and
        /// succeeding on the second ends with 99, while four failures end with 4 and show the
        /// dialog.
        /// </summary>
        private void CloseDirectConnection()
        {
            int nTry = 0;
            while (nTry < 4)
            {
                if (ExecuteClosure())
                {
                    nTry = 99;
                }
                else
                {
                    nTry++;
                }
                // Runs after every attempt, including the successful one.
                DBUtils.DoEvents();
            }
            if (nTry != 99)
                _DialogService.ShowErrorMessage("Unable to close the direct connection to the database.", "Fenvalix Database Closing Error", null);
        }

        /// <summary>
        /// Only one transaction exists at a time, and a second call is logged rather than thrown.
        /// _ClzConnection must be non-null here, because its State is read without a null check.
        /// </summary>
        public void BeginTransaction()
        {
            if ((_ClzTransaction == null) && (_ClzConnection.State == ConnectionState.Open))
            {
                _ClzTransaction = _ClzConnection.BeginTransaction();
            }
            else
            {
                LogUtil.Log("Attempted to begin transaction while existing transaction still active or file not open.", ELogPriority.Information);
            }
        }

        public bool HasTransaction()
        {
            return (_ClzTransaction != null);
        }

        /// <summary>
        /// Commits or rolls back only when the connection is open and a transaction exists. The
        /// transaction is still disposed and nulled afterward, so HasTransaction returns false even
        /// after the logged case.
        /// </summary>
        public void CloseTransaction(bool canCommit = true)
        {
            if ((_ClzConnection.State == ConnectionState.Open) && (_ClzTransaction != null))
            {
                if (canCommit)
                {
                    _ClzTransaction.Commit();
                }
                else
                {
                    _ClzTransaction.Rollback();
                }
            }
            else
            {
                LogUtil.Log("Attempt to close transaction without open file and existing transaction.", ELogPriority.Information);
            }
            if (_ClzTransaction != null)
                _ClzTransaction.Dispose();
            _ClzTransaction = null;
        }



        public void SetMasterDbPath(string dbPath)
        {
            // Must be set before OpenMasterConnection or AttachMaster. With the default empty
            // value, the combined path is the program folder itself, for which File.Exists returns
            // false, so both methods return false.
            this._MasterDBPath = dbPath;
        }

        private string _MasterDBPath = "";
        /// <summary>
        /// The master path is relative to the program folder (BaseDirectory, which may or may not
        /// end with a separator). The connection is opened read-only.
        /// </summary>
        public bool OpenMasterConnection()
        {
            // A missing file returns false without a dialog. An already open master connection
            // with the same string is reused, and _MasterConnString is kept separate from the main
            // string.
            string sName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _MasterDBPath);
            if (File.Exists(sName))
            {
                try
                {
                    this._MasterConnString = this.GetClzConnectionString(sName, true);

                    if (_MasterConnection != null && _MasterConnection.State == ConnectionState.Open)
                    {
                        if (_MasterConnection.ConnectionString == _MasterConnString)
                            return true;
                    }
                    _MasterConnection = new SQLiteConnection(_MasterConnString);
                    _MasterConnection.Open();

                    return (_MasterConnection.State == ConnectionState.Open);
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    _DialogService.ShowExceptionMessage("Unable to open a direct connection to the master database.", "Contact Fenvalix support.", e, true, null);
                    return false;
                }
            }
            else
            {
                return false;
            }

        }

        public void CloseMasterConnection()
        {
            // The closing message is logged only when Close and Dispose did not throw. Otherwise
            // the field keeps its instance and a dialog is shown.
            try
            {
                if ((_MasterConnection != null) && (_MasterConnection.State != ConnectionState.Closed))
                {
                    _MasterConnection.Close();
                }
                if (_MasterConnection != null)
                    _MasterConnection.Dispose();
                _MasterConnection = null;

                LogUtil.Log("Master connection closed.", ELogPriority.Information);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to close the connection to the master database.", "Contact Fenvalix support.", e, true, null);
            }
        }


        /// <summary>
        /// Attaches the master file to the main connection under the alias MasterDB, so SQL on
        /// _ClzConnection can name MasterDB tables. The file path is bound as a parameter. A
        /// missing file returns false silently, and SQLite rejects attaching a second database
        /// under an alias already in use, which shows the dialog and returns false.
        /// </summary>
        public bool AttachMaster()
        {
            string sName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, this._MasterDBPath);
            if (File.Exists(sName))
            {
                try
                {
                    string sConnStr = "ATTACH @dbFile as MasterDB;";
                    SqlMapper.Execute(_ClzConnection, sConnStr, new { dbFile = sName });
                    return true;
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    _DialogService.ShowExceptionMessage("Unable to open a direct connection to the master database.", "Contact Fenvalix support.", e, true, null);
                    return false;
                }
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// Detaching when nothing is attached as MasterDB raises a SQLite error, which is shown in
        /// a dialog rather than thrown.
        /// </summary>
        public void DetachMaster()
        {
            try
            {
                string sConnStr = "DETACH MasterDB;";
                SqlMapper.Execute(_ClzConnection, sConnStr);
                LogUtil.Log("Master database detached.", ELogPriority.Information);
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Unable to close the connection to the master database.", "Contact Fenvalix support.", e, true, null);
            }
        }

        /// <summary>
        /// Returns the new key produced by SimpleCRUD, with null mapped to 0. The active
        /// transaction, if any, is passed so the insert joins it.
        /// </summary>
        public long InsertRecord<T>(T entitytoinsert)
        {
            this.LastRecordType = typeof(T).ToString(); // Provide if there is an SQLException

            long? returnVal = HasTransaction() ? SimpleCRUD.Insert<long, T>(_ClzConnection, entitytoinsert, _ClzTransaction) : SimpleCRUD.Insert<long, T>(_ClzConnection, entitytoinsert);
            this.LastRecordType = "";

            return (returnVal == null) ? 0 : (long)returnVal;

        }

        /// <summary>
        /// Does nothing when no connection exists. No transaction is passed to Execute.
        /// </summary>
        public void ExecuteSQL(string sql)
        {
            if (_ClzConnection != null)
                SqlMapper.Execute(this._ClzConnection, sql);
        }

        public T GetRecord<T>(long recId)
        {
            LastRecordType = typeof(T).ToString(); // Provide if there is an SQLException

            // Looks the record up by its key through SimpleCRUD on the main connection, without
            // passing the transaction.
            T record = SimpleCRUD.Get<T>(this._ClzConnection, recId);

            this.LastRecordType = "";
            return record;
        }

        public IEnumerable<T> GetAllRecords<T>()
        {
            // None of the read helpers below pass _ClzTransaction to SimpleCRUD or Dapper.
            return _ClzConnection.GetList<T>();
        }

        public IEnumerable<T> GetAllRecordsPaged<T>(int pageNumber, int rowsPerPage)
        {
            // Page and size go straight to SimpleCRUD, with no conditions and no explicit order.
            return _ClzConnection.GetListPaged<T>(pageNumber, rowsPerPage, null, null);
        }

        public IEnumerable<T> GetRecordList<T>(string conditions, object parameters = null)
        {
            // conditions is a raw SQL fragment such as "where Name = @n", and its placeholders are
            // bound from parameters.
            return _ClzConnection.GetList<T>(conditions, parameters);
        }

        public void UpdateRecord<T>(T entity)
        {
            // Joins the active transaction when there is one, otherwise it runs directly on the
            // connection.
            this.LastRecordType = typeof(T).ToString(); // Provide if there is an SQLException

            if (HasTransaction())
                SimpleCRUD.Update<T>(this._ClzConnection, entity, this._ClzTransaction);
            else
                SimpleCRUD.Update<T>(this._ClzConnection, entity);
            this.LastRecordType = "";
        }

        public void DeleteRecord<T>(long recId)
        {
            this.LastRecordType = typeof(T).ToString(); // Provide if there is an SQLException

            // The logged count is 0 when no row had that key.
            int nCount = HasTransaction() ? SimpleCRUD.Delete<T>(this._ClzConnection, recId, this._ClzTransaction) : SimpleCRUD.Delete<T>(this._ClzConnection, recId);
            LogUtil.Log(string.Format("Deleted {0} rows from {1}", nCount, typeof(T).Name), ELogPriority.Information);
            this.LastRecordType = "";
        }

        public void DeleteRecords<T>(string whereCondition, object parameters = null)
        {
            // whereCondition is inserted as SQL text. Unlike the single-record helpers, this one
            // does not set LastRecordType.
            int nCount = HasTransaction() ? _ClzConnection.DeleteList<T>(whereCondition, parameters, this._ClzTransaction) : _ClzConnection.DeleteList<T>(whereCondition, parameters);
            LogUtil.Log(string.Format("Deleted {0} rows from {1}", nCount, typeof(T).Name), ELogPriority.Information);
        }

        /// <summary>
        /// Behaves like DeleteRecords with no parameters, so whereCondition must contain no
        /// placeholders. It also returns the deleted count to the caller.
        /// </summary>
        public int InvalidRecordCleanup<T>(string whereCondition)
        {
            int nCount = 0;
            object parameters = null;

            nCount = HasTransaction() ? _ClzConnection.DeleteList<T>(whereCondition, parameters, this._ClzTransaction) : _ClzConnection.DeleteList<T>(whereCondition, parameters);
            LogUtil.Log(string.Format("Deleted {0} rows from {1}", nCount, typeof(T).Name), ELogPriority.Information);
            return nCount;
        }

        public void DeleteAll<T>()
        {
            // Removes every row of T's table, inside the active transaction when there is one.
            int nCount = HasTransaction() ? SimpleCRUD.DeleteAll<T>(this._ClzConnection, this._ClzTransaction) : SimpleCRUD.DeleteAll<T>(this._ClzConnection);
            LogUtil.Log(string.Format("Deleted {0} rows from {1}", nCount, typeof(T).Name), ELogPriority.Information);
        }

        public void DeleteListByField<T>(long id, string fieldName)
        {
            if (HasTransaction())
                SimpleCRUD.DeleteList<T>(this._ClzConnection, string.Format("where {0} = @searchID", fieldName), new { searchID = id }, this._ClzTransaction);
            else
                SimpleCRUD.DeleteList<T>(this._ClzConnection, string.Format("where {0} = @searchID", fieldName), new { searchID = id });
        }

        /// <summary>
        /// Both field names become SQL text joined by "and", and both ids are bound as parameters.
        /// </summary>
        public void DeleteListByField<T>(long id1, string fieldName1, long id2, string fieldName2)
        {
            if (HasTransaction())
                SimpleCRUD.DeleteList<T>(this._ClzConnection, string.Format("where {0} = @searchID1 and {1} = @searchID2", fieldName1, fieldName2), 
                                   new { searchID1 = id1, searchID2 = id2 }, this._ClzTransaction);
            else
                SimpleCRUD.DeleteList<T>(this._ClzConnection, string.Format("where {0} = @searchID1 and {1} = @searchID2", fieldName1, fieldName2), 
                                   new { searchID1 = id1, searchID2 = id2 });
        }

        public IEnumerable<Common.IndexedNameListItem> GetLookupList(string sql)
        {
            // The query must return columns named ID and Name, since each dynamic row is read by
            // those names. Rows are buffered by Query before the projection runs.
            return  _ClzConnection.Query(sql, null, null, true, null, null).Select(t => new IndexedNameListItem { ID = t.ID, Name = t.Name });
        }

        public IEnumerable<T> GetFilteredRecords<T>(long ID, string fieldName)
        {
            // fieldName is placed into the where clause as text, and ID is bound as @searchID.
            return this._ClzConnection.GetList<T>(string.Format("where {0} = @searchID", fieldName), new { searchID = ID });
        }

        public IEnumerable<T> GetFilteredRecords<T>(long id1, string fieldName1, long id2, string fieldName2)
        {
            // Matches rows where both named columns equal their ids.
            return this._ClzConnection.GetList<T>(string.Format("where {0} = @searchID1 and {1} = @searchID2", fieldName1, fieldName2), 
                                                 new { searchID1 = id1, searchID2 = id2 });
        }

        public IEnumerable<T> GetFilteredRecords<T>(string value, string fieldName)
        {
            // String version of the single-field filter, which binds value as @searchValue.
            return this._ClzConnection.GetList<T>(string.Format("where {0} = @searchValue", fieldName), new { searchValue = value });
        }

        public int GetCount<T>(long ID, string colName)
        {
            // For example, "TypeID" and 3 count rows where TypeID = 3.
            return _ClzConnection.RecordCount<T>(string.Format("Where {0} = @IDVALUE", colName), new { IDVALUE = ID });
        }

        public int GetCount<T>()
        {
            // An empty condition counts every row of T's table.
            return _ClzConnection.RecordCount<T>("");
        }

        public int GetCount<T>(string condition)
        {
            // condition is passed to RecordCount as raw SQL, unparameterised.
            return _ClzConnection.RecordCount<T>(condition);
        }
    }
}
