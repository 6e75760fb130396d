/*
 * Keeps a SQLite database on _ClzConnection in step with a second database on _MasterConnection,
 * and maintains its tables and file. ReplaceTable rebuilds a table by creating a new one under an
 * alias, copying rows, dropping the old table and renaming the new one; ShrinkDB reopens the
 * connection to run ANALYZE and VACUUM. UpdateByRowID appends master rows past the local maximum
 * rowid, and UpdateDatedTable inserts or updates rows whose UPDATEDDATE is newer than the local
 * latest. DeleteDatedRecords removes local rows whose unique keys no longer exist in the master.
 * The generic methods use the type name as the table name and find key columns by reflection,
 * through GetUniqueIDProperties and GetIDProperties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Reflection;
using System.Data;
using Devart.Data.SQLite;
using Dapper;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// newTableSQL must create the table named aliasName. columnListToCopy names the source
        /// columns, and columnDestList, when given, names the destination columns in the same
        /// order. indexDefs runs only after the rename, so its statements see the rebuilt table
        /// under the original tableName.
        /// </summary>
        public void ReplaceTable(string tableName, string aliasName, string newTableSQL, string indexDefs,
            bool keysUsed, string columnListToCopy, string columnDestList = "")
        {
            // hasTrx records that a caller's transaction was open. That transaction is closed with
            // true before the rebuild and a new one is begun at the end, so the caller still has
            // an open transaction afterwards.
            bool hasTrx = false;
            if (HasTransaction())
            {
                CloseTransaction(true);  // Transaction started outside this method.  Cannot start second transaction.
                hasTrx = true;
            }
            if (keysUsed)
            {
                string fkOffSql = "PRAGMA foreign_keys=off;";
                _ClzConnection.Execute(fkOffSql);
            }
            BeginTransaction();
            CreateTable(newTableSQL);
            // INSERT INTO linksNEW (UniqueA, UpdDate, RoleID)SELECT UniqueA, UpdDate, RoleID FROM roles;
            string cpySQL;
            // Example: with columnListToCopy "A, B" and no dest list this builds "INSERT INTO
            // alias (A, B) SELECT A, B FROM table;". With columnDestList "X, Y" it builds "INSERT
            // INTO alias (X, Y) SELECT A, B FROM table;".
            if (string.IsNullOrEmpty(columnDestList))
            {
                cpySQL = string.Format("INSERT INTO {0} ({1}) SELECT {1} FROM {2};", aliasName, columnListToCopy,
                    tableName);
            }
            else
            {
                cpySQL = string.Format("INSERT INTO {0} ({1}) SELECT {2} FROM {3};", aliasName, columnDestList,
                    columnListToCopy, tableName);
            }
            // Execute returns the affected row count, which for this INSERT ... SELECT is the
            // number of rows copied.
            int copied = _ClzConnection.Execute(cpySQL);
            LogUtil.Log(string.Format("Copied {0} records from {1} to {2}", copied.ToString(), tableName, aliasName));
            // The drop must come before the rename, because the rename needs tableName to be free.
            DropTable(tableName);
            RenameTable(aliasName, tableName);
            if (!string.IsNullOrEmpty(indexDefs))
            {
                _ClzConnection.Execute(indexDefs);
            }
            CloseTransaction(true);
            if (keysUsed)
            {
                string fkOnSql = "PRAGMA foreign_keys=on;";
                _ClzConnection.Execute(fkOnSql);
            }

            if (hasTrx)
            {
                BeginTransaction();
            }

        }

        /// <summary>
        /// A non-empty dbPath replaces _DbPath before the reopen and stays set afterwards, so later
        /// direct connections use that file. When both steps succeed, the connection is left closed
        /// on return, even if it was open on entry.
        /// </summary>
        public void ShrinkDB(string dbPath = "")
        {
            try
            {
                LogUtil.Log("DataAccess: ShinkDB being attempted.");
                if (_ClzConnection.State == ConnectionState.Open)
                {
                    CloseDirectConnection();
                }
                if (!string.IsNullOrEmpty(dbPath))
                {
                    _DbPath = dbPath;
                }
                if (OpenDirectConnection() == SQLiteErrorCode.Ok)
                {
                    _ClzConnection.Execute("ANALYZE");
                    CloseDirectConnection();
                }
                // Clearing all pools between the two steps drops pooled connections to the file
                // before VACUUM rewrites it.
                SQLiteConnection.ClearAllPools();
                if (OpenDirectConnection() == SQLiteErrorCode.Ok)
                {
                    _ClzConnection.Execute("VACUUM");
                    CloseDirectConnection();
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and shown to the user but are not rethrown, so callers
                // cannot tell whether the shrink succeeded.
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error while compressing the database", "Report this to Fenvalix support.", ex, true);
            }
        }

        /// <summary>
        /// Returns the name of the first unique-ID property of T. It throws ArgumentException when
        /// T has none, and indexing the first ID property also throws when T has no ID property.
        /// </summary>
        private string GetUniqueIDName<T>()
        {
            var t = typeof(T);
            var uniqPropInfo = GetUniqueIDProperties(t).ToList();
            if (!uniqPropInfo.Any())
                throw new ArgumentException("UpdateDatedTable<T> only supports an entity with a [UniqueID] or [Key] or Id property");
            PropertyInfo uniqueNamePropInfo = uniqPropInfo[0];
            uniqPropInfo.Clear();
            PropertyInfo idPropInfo = GetIDProperties(t).ToList()[0];
            return uniqueNamePropInfo.Name;
        }

        /// <summary>
        /// Example: MAX(rowid) on an empty table yields NULL, which the nullable cast and
        /// GetValueOrDefault turn into 0.
        /// </summary>
        public long GetLastRowID<T>()
        {
            string tableName = typeof(T).Name;
            string sql = "Select MAX(rowid) as LastRowID FROM " + tableName;
            var result = _ClzConnection.Query(sql).FirstOrDefault();
            return ((long?)result.LastRowID).GetValueOrDefault();
        }

        /// <summary>
        /// Grouping by UPDATEDDATE and ordering descending puts the newest date in the first row,
        /// which FirstOrDefault takes. For the named lookup tables, only standard or
        /// non-user-defined rows count, so user rows do not move the returned date.
        /// </summary>
        public DateTime GetLatestRecord<T>()
        {
            string tableName = typeof(T).Name;
            string sql = "Select MAX(UPDATEDDATE) as MaxDate, UPDATEDDATE FROM " + tableName + " GROUP BY UPDATEDDATE ORDER BY UPDATEDDATE DESC";

            if (tableName == "ROLELOOKUP")
            {
                // get latest date from a standard record
                sql = "Select MAX(UPDATEDDATE) as MaxDate, UPDATEDDATE FROM " + tableName + " WHERE STANDARD = 1 GROUP BY UPDATEDDATE ORDER BY UPDATEDDATE DESC";
            }
            else if (tableName == "EVENTTYPELOOKUP" || tableName == "TEMPLATE" || tableName == "TEMPLATEGROUP")
            {
                // get latest date from a non-user-defined record
                sql = "Select MAX(UPDATEDDATE) as MaxDate, UPDATEDDATE FROM " + tableName + " WHERE USERDEFINED = 0 GROUP BY UPDATEDDATE ORDER BY UPDATEDDATE DESC";
            }

            var result = _ClzConnection.Query(sql).FirstOrDefault();
            DateTime? maxDate = (DateTime?)result?.UPDATEDDATE;
            // With no matching row the current time is returned. UpdateDatedTable then fetches
            // only master rows dated after now.
            if (maxDate == null)
            {
                return DateTime.Now;
            } else
			{
                return maxDate.GetValueOrDefault();
			}
        }

        /// <summary>
        /// The function object wraps sortdateFunction and is registered only around this one
        /// ExecuteNonQuery, so command must be SQL that calls the function UpdateSQLiteFunctionSD
        /// defines.
        /// </summary>
        public void UpdateSortDates(string command, UpdateSortDateFunction sortdateFunction)
        {
            UpdateSQLiteFunctionSD s = new UpdateSQLiteFunctionSD();
            s.sortFunc = sortdateFunction;
            SQLiteCommand cmd = new SQLiteCommand(command, _ClzConnection);
            _ClzConnection.RegisterFunction(s);
            cmd.ExecuteNonQuery();
            _ClzConnection.UnRegisterFunction(s);
        }


        /// <summary>
        /// Appends master rows whose rowid exceeds the local maximum rowid, reading them in rowid
        /// order. When both tables are empty it does nothing, and when only the local table is
        /// empty every master row is fetched from rowid 0.
        /// </summary>
        public void UpdateByRowID<T>()
        {
            int msTotalRecs = _MasterConnection.RecordCount<T>();
            int curTotalRecs = _ClzConnection.RecordCount<T>();
            if (msTotalRecs == 0 && curTotalRecs == 0)
            {
                return;
            }
            long lastRowID = 0;
            if (curTotalRecs > 0)
            {
                lastRowID = GetLastRowID<T>();
            }
            IEnumerable<T> ieRecs = _MasterConnection.GetList<T>("WHERE rowid > @RowID ORDER BY rowid", new { RowID = lastRowID });
            int added = 0;
            var t = typeof(T);
            var uniqPropInfo = GetUniqueIDProperties(t).ToList();
            if (!uniqPropInfo.Any())
                throw new ArgumentException("UpdateByRowID<T> only supports an entity with a [UniqueID] or [Key] or Id property");
            PropertyInfo uniqueNamePropInfo = uniqPropInfo[0];
            uniqPropInfo.Clear();
            PropertyInfo idPropInfo = GetIDProperties(t).ToList()[0];
            foreach (T oRec in ieRecs)
            {
                // The first unique-ID property must hold a long, and each value may exceed the
                // local rowid count by at most one per row added. Example: lastRowID 10 lets the
                // first row carry 11; with added = 1 the next may carry 12, but 13 throws.
                if (((long)uniqueNamePropInfo.GetValue(oRec)) > (lastRowID + added + 1))
                {
                    throw new ArgumentException("UpdateByRowID<T> only supports adding records in consequtive order");
                }
                // The ID is set to 0 so the master's ID value is not reused as the local key.
                idPropInfo.SetValue(oRec, 0L);
                _ClzConnection.Insert(oRec, _ClzTransaction);
                added += 1;
            }
            LogUtil.Log(string.Format("{0} Information Descriptors were inserted.", added.ToString()));
        }

        /// <summary>
        /// Pulls master rows changed since the local latest UPDATEDDATE, matches each to a local
        /// row by one or two unique keys, and updates it if found or inserts it if not.
        /// </summary>
        public void UpdateDatedTable<T>()
        {
            int msTotalRecs = _MasterConnection.RecordCount<T>();
            int curTotalRecs = _ClzConnection.RecordCount<T>();
            if (msTotalRecs == 0 && curTotalRecs == 0)
            {
                return;
            }
            // When the local table is empty, this fixed early UTC date lets every dated master row
            // through the filter.
            DateTime lastDate = new DateTime(2012, 1, 1, 1, 1, 1, DateTimeKind.Utc);
            if (curTotalRecs > 0)
            {
                lastDate = GetLatestRecord<T>();
            }
            // The date goes in as a parameter, so the connection writes it as it stores dates
            // (ticks) and the compare against UPDATEDDATE follows date order.
            IEnumerable<T> ieRolesRecs = _MasterConnection.GetList<T>("WHERE UPDATEDDATE > @UpdDate ORDER BY UPDATEDDATE DESC", new { UpdDate = lastDate });
            int added = 0, updated = 0;
            #region Find Unique a and optional Unique B fields
            var t = typeof(T);
            var uniqPropInfo = GetUniqueIDProperties(t).ToList();
            if (!uniqPropInfo.Any())
                throw new ArgumentException("UpdateDatedTable<T> only supports an entity with a [UniqueID] or [Key] or Id property");
            // The first unique property is key A, and a second one, if present, is key B. Any
            // further unique properties are not used in matching.
            PropertyInfo uniqueAPropInfo = uniqPropInfo[0];
            PropertyInfo uniqueBPropInfo = null;
            if (uniqPropInfo.Count > 1)
            {
                uniqueBPropInfo = uniqPropInfo[1];
            }
            uniqPropInfo.Clear();
            uniqPropInfo = GetIDProperties(t).ToList();
            PropertyInfo idPropInfo = uniqPropInfo[0];
            #endregion

            #region SQLAssign where clause string
            // Example: unique properties Code and Lang give "WHERE Code = @UniqueCodeA AND Lang =
            // @UniqueCodeB".
            string sqlWhereClause = string.Format("WHERE {0} = @UniqueCodeA", uniqueAPropInfo.Name);
            if (uniqueBPropInfo != null)
            {
                sqlWhereClause = string.Format("WHERE {0} = @UniqueCodeA AND {1} = @UniqueCodeB", uniqueAPropInfo.Name, uniqueBPropInfo.Name);
            }
            #endregion

            foreach (T oRec in ieRolesRecs)
            {
                object uniqueAValue = uniqueAPropInfo.GetValue(oRec);
                if (uniqueBPropInfo != null)
                {
                    object uniqueBValue = uniqueBPropInfo.GetValue(oRec);
                    T linksRec = _ClzConnection.GetList<T>(sqlWhereClause, new { UniqueCodeA = uniqueAValue, UniqueCodeB = uniqueBValue }, _ClzTransaction).FirstOrDefault();

                    if (linksRec == null)
                    {
                        // Insert a new entry into target table
                        idPropInfo.SetValue(oRec, 0L);
                        _ClzConnection.Insert(oRec, _ClzTransaction);
                        added += 1;
                    }
                    else
                    {
                        // The local row's ID is copied onto the master record, so Update
                        // overwrites that existing local row with the master's other values
                        // instead of adding a row.
                        long tID = (long)idPropInfo.GetValue(linksRec);
                        idPropInfo.SetValue(oRec, tID);
                        _ClzConnection.Update(oRec, _ClzTransaction);
                        updated += 1;
                    }
                }
                else
                {
                    T linksRec = _ClzConnection.GetList<T>(sqlWhereClause, new { UniqueCodeA = uniqueAValue }, _ClzTransaction).FirstOrDefault();

                    if (linksRec == null)
                    {
                        // Insert a new entry into target table
                        idPropInfo.SetValue(oRec, 0L);
                        _ClzConnection.Insert(oRec, _ClzTransaction);
                        added += 1;
                    }
                    else
                    {
                        long tID = (long)idPropInfo.GetValue(linksRec);
                        idPropInfo.SetValue(oRec, tID);
                        _ClzConnection.Update(oRec, _ClzTransaction);
                        updated += 1;
                    }
                }
            }
            LogUtil.Log(string.Format("{0} {1}s were added and {2} updated.", added, t.ToString(), updated));

        }

        /// <summary>
        /// Deletes local rows whose unique keys are not found in the master, then compares row
        /// counts. filterStr must be a WHERE clause, because ORDER BY is appended to it.
        /// </summary>
        public void DeleteDatedRecords<T>(string filterStr = "")
        {
            int deleted = 0;
            var t = typeof(T);
            bool filtered = false;
            if (!string.IsNullOrEmpty(filterStr))
            {
                filtered = true;
            }
            int msTotalRecs = _MasterConnection.RecordCount<T>();
            int curTotalRecs = _ClzConnection.RecordCount<T>();
            // The key-by-key check runs only when the local table has more rows than the master.
            // With equal or fewer rows, only the count comparison below happens.
            if (msTotalRecs < curTotalRecs)
            {
                var uniqPropInfo = GetUniqueIDProperties(t).ToList();
                if (!uniqPropInfo.Any())
                    throw new ArgumentException("UpdateDatedTable<T> only supports an entity with a [UniqueID] or [Key] or Id property");
                PropertyInfo uniqueAPropInfo = uniqPropInfo[0];
                PropertyInfo uniqueBPropInfo = null;
                if (uniqPropInfo.Count > 1)
                {
                    uniqueBPropInfo = uniqPropInfo[1];
                }
                uniqPropInfo.Clear();
                uniqPropInfo = GetIDProperties(t).ToList();
                PropertyInfo idPropInfo = uniqPropInfo[0];

                #region SQLAssign where clause string
                string sqlWhereClause = string.Format("WHERE {0} = @UniqueCodeA", uniqueAPropInfo.Name);
                if (uniqueBPropInfo != null)
                {
                    sqlWhereClause = string.Format("WHERE {0} = @UniqueCodeA AND {1} = @UniqueCodeB", uniqueAPropInfo.Name, uniqueBPropInfo.Name);
                }
                #endregion

                IEnumerable<T> ieRolesRecs;
                if (filtered)
                {
                    ieRolesRecs = _ClzConnection.GetList<T>(filterStr + " ORDER BY UPDATEDDATE DESC", null, _ClzTransaction);
                }
                else
                {
                    ieRolesRecs = _ClzConnection.GetList<T>("ORDER BY UPDATEDDATE DESC", null, _ClzTransaction);
                }

                foreach (T oRec in ieRolesRecs)
                {
                    object uniqueA = uniqueAPropInfo.GetValue(oRec);

                    if (uniqueBPropInfo != null)
                    {
                        object uniqueB = uniqueBPropInfo.GetValue(oRec);
                        // The master lookup runs outside _ClzTransaction, and only the local
                        // delete joins that transaction.
                        if (_MasterConnection.GetList<T>(sqlWhereClause, new { UniqueCodeA = uniqueA, UniqueCodeB = uniqueB }).FirstOrDefault() == null)
                        {
                            int del = _ClzConnection.DeleteList<T>(sqlWhereClause, new { UniqueCodeA = uniqueA, UniqueCodeB = uniqueB }, _ClzTransaction);
                            // DeleteList can remove several local rows sharing one key, so the
                            // count drops by the rows actually deleted, not by one.
                            curTotalRecs -= del;
                            deleted += del;
                            if (del == 0)
                            {
                                LogUtil.Log(string.Format("{0}/{1} was NOT deleted.", uniqueA.ToString(), uniqueB.ToString()));
                            }
                            else
                            {
                                LogUtil.Log(string.Format("{0}/{1} was deleted.", uniqueA.ToString(), uniqueB.ToString()));
                            }
                        }
                    }
                    else
                    {
                        if (_MasterConnection.GetList<T>(sqlWhereClause, new { UniqueCodeA = uniqueA }).FirstOrDefault() == null)
                        {
                            int del = _ClzConnection.DeleteList<T>(sqlWhereClause, new { UniqueCodeA = uniqueA }, _ClzTransaction);
                            curTotalRecs -= del;
                            deleted += del;
                            if (del == 0)
                            {
                                LogUtil.Log(string.Format("{0} was NOT deleted.", uniqueA.ToString()));
                            }
                            else
                            {
                                LogUtil.Log(string.Format("{0} was deleted.", uniqueA.ToString()));
                            }
                        }
                    }
                }
            }
            // A filtered pass checks only some local rows, so a leftover count difference is not
            // reported then. Example: master 100 and local 103 with 3 deleted gives 100 = 100, and
            // the log reads "3 Records out of 100".
            if (msTotalRecs != curTotalRecs && (!filtered))
            {
                string err = string.Format("Table {0} Record Count mismatch:  Master={1}  Current={2}", t.ToString(), msTotalRecs, curTotalRecs);
                LogUtil.Log(err);
                _DialogService.ShowWarningMessage(err + " - Contact Fenvalix Support", "Irregular Database Situation");
            } else
			{
                LogUtil.Log(string.Format("{0} Records out of {1} in {2} deleted.", deleted, curTotalRecs, t.ToString()));
            }
        }



    }


}
