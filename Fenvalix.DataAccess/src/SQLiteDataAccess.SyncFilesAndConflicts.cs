/*
 * Looks up external sync file rows by path and finds pairs of sync records in the same file whose
 * external identifiers disagree. Path lookups go through _ClzConnection.GetList with a where
 * clause. The six conflict queries share one self-join over EXTERNALSYNC: both sides must have the
 * same SYNCFILEID and record type, and the result is narrowed to one ordered pair of IDs. The file
 * path is then left-joined onto each row. The conflict queries differ only in the identifier
 * column they compare, so a change to the join shape has to be made in each of them.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using Dapper;
using Devart.Data.SQLite;

using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// This class provides all the data access infrastructure for the "SQLite" database provider.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        #region private methods
        //
        //	Support methodologies...
        //
        private string InterfaceTypeName(long iType)
        {
            // The cast does not check that iType matches a defined EFileInterfaceType member; any
            // long is accepted.
            EFileInterfaceType fType = (EFileInterfaceType)iType;
            return fType.GetLabel();
        }
        #endregion
        //--------------------
        //	Meta Operations
        //	-------------------
        public long LookupSyncFileIDByName(string filePath)
        {
            // If several rows share the path, only the first one GetList returns is used.
            EXTERNALSYNCFILE sFile = _ClzConnection.GetList<EXTERNALSYNCFILE>("where SYNCFILEPATH = @filepath", new { filepath = filePath }).FirstOrDefault<EXTERNALSYNCFILE>();
            // The ?? applies to SYNCFILEID inside the true branch, so the method returns -1 both
            // when no row matches and when the matching row has a null SYNCFILEID.
            return sFile != null ? sFile.SYNCFILEID ?? -1 : -1; ;
        }

        public EXTERNALSYNCFILE GetSyncFileByName(string filePath)
        {
            // Returns null when no row has this path; the where clause gives no ordering, so with
            // duplicate paths it is not defined which row comes back.
            return _ClzConnection.GetList<EXTERNALSYNCFILE>("where SYNCFILEPATH = @filepath", new { filepath = filePath }).FirstOrDefault<EXTERNALSYNCFILE>();
        }

        /// <summary>
        /// Returns the rows that share the path but have a different ID, which gives the duplicates
        /// left over once one row is kept. If syncID is -1 (the lookup's not-found value), it
        /// returns any row with that path whose ID is not -1.
        /// </summary>
        public List<EXTERNALSYNCFILE> GetObsoleteSyncFiles(string filePath, long syncID)
        {
            return _ClzConnection.GetList<EXTERNALSYNCFILE>("where SYNCFILEPATH = @filepath AND SYNCFILEID != @syncid", new { filepath = filePath, syncid = syncID }).ToList<EXTERNALSYNCFILE>();
        }
        private IEnumerable<dynamic> GetUniqueSyncConflicts(int syncType, long fenvalixID1, long fenvalixID2)
        {
            // Yields rows only when both records exist in the same sync file with this record
            // type, both SYNCUNIQUEID values are non-empty, and they differ. If fenvalixID1 is not
            // less than fenvalixID2 the CLOOZID ordering test rejects every pair, so callers must
            // pass the smaller ID first. An empty sequence means no conflict.
            string cmd = $"SELECT  ext1.CLOOZID as clz1, ext2.CLOOZID as clz2, ext1.SYNCUNIQUEID as sync1, ext1.UIDLIST as uid, ext2.SYNCUNIQUEID as sync2, extsfile.SYNCFILEPATH as filepath FROM (" +
                $"(SELECT * FROM EXTERNALSYNC) ext1 " +
                $"INNER JOIN" +
                $"(SELECT * FROM EXTERNALSYNC) ext2 " +
                $"ON" +
                $"(ext1.SYNCFILEID = ext2.SYNCFILEID AND ext1.CLOOZRECTYPE = ext2.CLOOZRECTYPE)) " +
                $"LEFT JOIN EXTERNALSYNCFILE extsfile ON ext1.SYNCFILEID = extsfile.SYNCFILEID " +
                $"WHERE ext1.CLOOZID < ext2.CLOOZID AND ext1.CLOOZRECTYPE = @CRT " +
                $"AND NOT ext1.SYNCUNIQUEID = '' " +
                $"AND NOT ext2.SYNCUNIQUEID = '' " +
                $"AND NOT ext1.SYNCUNIQUEID = ext2.SYNCUNIQUEID " +
                $"AND ext1.CLOOZID = @CID1 " +
                $"AND ext2.CLOOZID = @CID2; ";
            // sync1 and sync2 hold the two SYNCUNIQUEID values, and uid holds only the first
            // record's UIDLIST. filepath is null when no EXTERNALSYNCFILE row matches, because of
            // the LEFT JOIN.
            return this._ClzConnection.Query(cmd, new { CID1 = fenvalixID1, CID2 = fenvalixID2, CRT = syncType }); ;

        }
        /// <summary>
        /// Same pair test as GetUniqueSyncConflicts, comparing SYNCID1 instead, with no uid column
        /// in the result.
        /// </summary>
        private IEnumerable<dynamic> GetSync1Conflicts(int syncType, long fenvalixID1, long fenvalixID2)
        {
            // A NULL SYNCID1 also drops the row: in SQL, NOT NULL = '' evaluates to NULL, which
            // the WHERE clause treats as false.
            string cmd = $"SELECT  ext1.CLOOZID as clz1, ext2.CLOOZID as clz2, ext1.SYNCID1 as sync1, ext2.SYNCID1 as sync2, extsfile.SYNCFILEPATH as filepath FROM (" +
                $"(SELECT * FROM EXTERNALSYNC) ext1 " +
                $"INNER JOIN" +
                $"(SELECT * FROM EXTERNALSYNC) ext2 " +
                $"ON" +
                $"(ext1.SYNCFILEID = ext2.SYNCFILEID AND ext1.CLOOZRECTYPE = ext2.CLOOZRECTYPE)) " +
                $"LEFT JOIN EXTERNALSYNCFILE extsfile ON ext1.SYNCFILEID = extsfile.SYNCFILEID " +
                $"WHERE ext1.CLOOZID < ext2.CLOOZID AND ext1.CLOOZRECTYPE = @CRT " +
                $"AND NOT ext1.SYNCID1 = '' " +
                $"AND NOT ext2.SYNCID1 = '' " +
                $"AND NOT ext1.SYNCID1 = ext2.SYNCID1 " +
                $"AND ext1.CLOOZID = @CID1 " +
                $"AND ext2.CLOOZID = @CID2; ";
            // Example: records 5 and 9 in one file with SYNCID1 values 'A' and 'B' give one row
            // (clz1=5, clz2=9, sync1='A', sync2='B'). Passing (9, 5) gives no rows.
            return this._ClzConnection.Query(cmd, new { CID1 = fenvalixID1, CID2 = fenvalixID2, CRT = syncType }); ;

        }
        /// <summary>
        /// Same pair test, comparing SYNCID2; the same argument ordering and NULL handling apply.
        /// </summary>
        private IEnumerable<dynamic> GetSync2Conflicts(int syncType, long fenvalixID1, long fenvalixID2)
        {
            string cmd = $"SELECT  ext1.CLOOZID as clz1, ext2.CLOOZID as clz2, ext1.SYNCID2 as sync1, ext2.SYNCID2 as sync2, extsfile.SYNCFILEPATH as filepath FROM (" +
                $"(SELECT * FROM EXTERNALSYNC) ext1 " +
                $"INNER JOIN" +
                $"(SELECT * FROM EXTERNALSYNC) ext2 " +
                $"ON" +
                $"(ext1.SYNCFILEID = ext2.SYNCFILEID AND ext1.CLOOZRECTYPE = ext2.CLOOZRECTYPE)) " +
                $"LEFT JOIN EXTERNALSYNCFILE extsfile ON ext1.SYNCFILEID = extsfile.SYNCFILEID " + 
                $"WHERE ext1.CLOOZID < ext2.CLOOZID AND ext1.CLOOZRECTYPE = @CRT " +
                $"AND NOT ext1.SYNCID2 = '' " +
                $"AND NOT ext2.SYNCID2 = '' " +
                $"AND NOT ext1.SYNCID2 = ext2.SYNCID2 " +
                $"AND ext1.CLOOZID = @CID1 " +
                $"AND ext2.CLOOZID = @CID2; ";
            return this._ClzConnection.Query(cmd, new { CID1 = fenvalixID1, CID2 = fenvalixID2, CRT = syncType }); ;

        }
        /// <summary>
        /// Same pair test, comparing SYNCID3.
        /// </summary>
        private IEnumerable<dynamic> GetSync3Conflicts(int syncType, long fenvalixID1, long fenvalixID2)
        {
            string cmd = $"SELECT  ext1.CLOOZID as clz1, ext2.CLOOZID as clz2, ext1.SYNCID3 as sync1, ext2.SYNCID3 as sync2, extsfile.SYNCFILEPATH as filepath FROM (" +
                $"(SELECT * FROM EXTERNALSYNC) ext1 " +
                $"INNER JOIN" +
                $"(SELECT * FROM EXTERNALSYNC) ext2 " +
                $"ON" +
                $"(ext1.SYNCFILEID = ext2.SYNCFILEID AND ext1.CLOOZRECTYPE = ext2.CLOOZRECTYPE)) " +
                $"LEFT JOIN EXTERNALSYNCFILE extsfile ON ext1.SYNCFILEID = extsfile.SYNCFILEID " +
                $"WHERE ext1.CLOOZID < ext2.CLOOZID AND ext1.CLOOZRECTYPE = @CRT " +
                $"AND NOT ext1.SYNCID3 = '' " +
                $"AND NOT ext2.SYNCID3 = '' " +
                $"AND NOT ext1.SYNCID3 = ext2.SYNCID3 " +
                $"AND ext1.CLOOZID = @CID1 " +
                $"AND ext2.CLOOZID = @CID2; ";
            return this._ClzConnection.Query(cmd, new { CID1 = fenvalixID1, CID2 = fenvalixID2, CRT = syncType }); ;

        }
        /// <summary>
        /// Same pair test, comparing SYNCID4.
        /// </summary>
        private IEnumerable<dynamic> GetSync4Conflicts(int syncType, long fenvalixID1, long fenvalixID2)
        {
            string cmd = $"SELECT  ext1.CLOOZID as clz1, ext2.CLOOZID as clz2, ext1.SYNCID4 as sync1, ext2.SYNCID4 as sync2, extsfile.SYNCFILEPATH as filepath FROM (" +
                $"(SELECT * FROM EXTERNALSYNC) ext1 " +
                $"INNER JOIN" +
                $"(SELECT * FROM EXTERNALSYNC) ext2 " +
                $"ON" +
                $"(ext1.SYNCFILEID = ext2.SYNCFILEID AND ext1.CLOOZRECTYPE = ext2.CLOOZRECTYPE)) " +
                $"LEFT JOIN EXTERNALSYNCFILE extsfile ON ext1.SYNCFILEID = extsfile.SYNCFILEID " +
                $"WHERE ext1.CLOOZID < ext2.CLOOZID AND ext1.CLOOZRECTYPE = @CRT " +
                $"AND NOT ext1.SYNCID4 = '' " +
                $"AND NOT ext2.SYNCID4 = '' " +
                $"AND NOT ext1.SYNCID4 = ext2.SYNCID4 " +
                $"AND ext1.CLOOZID = @CID1 " +
                $"AND ext2.CLOOZID = @CID2; ";
            return this._ClzConnection.Query(cmd, new { CID1 = fenvalixID1, CID2 = fenvalixID2, CRT = syncType }); ;

        }
        /// <summary>
        /// UIDLIST is compared as one whole string, so two lists holding the same entries in a
        /// different order or with different spacing count as a conflict.
        /// </summary>
        private IEnumerable<dynamic> GetUidConflicts(int syncType, long fenvalixID1, long fenvalixID2)
        {
            string cmd = $"SELECT  ext1.CLOOZID as clz1, ext2.CLOOZID as clz2, ext1.UIDLIST as sync1, ext2.UIDLIST as sync2, extsfile.SYNCFILEPATH as filepath FROM (" +
                $"(SELECT * FROM EXTERNALSYNC) ext1 " +
                $"INNER JOIN" +
                $"(SELECT * FROM EXTERNALSYNC) ext2 " +
                $"ON" +
                $"(ext1.SYNCFILEID = ext2.SYNCFILEID AND ext1.CLOOZRECTYPE = ext2.CLOOZRECTYPE)) " +
                $"LEFT JOIN EXTERNALSYNCFILE extsfile ON ext1.SYNCFILEID = extsfile.SYNCFILEID " +
                $"WHERE ext1.CLOOZID < ext2.CLOOZID AND ext1.CLOOZRECTYPE = @CRT " +
                $"AND NOT ext1.UIDLIST = '' " +
                $"AND NOT ext2.UIDLIST = '' " +
                $"AND NOT ext1.UIDLIST = ext2.UIDLIST " +
                $"AND ext1.CLOOZID = @CID1 " +
                $"AND ext2.CLOOZID = @CID2; ";
            // As in the other queries, an empty result means no conflict, and filepath is null for
            // a row whose sync file record is absent.
            return this._ClzConnection.Query(cmd, new { CID1 = fenvalixID1, CID2 = fenvalixID2, CRT = syncType }); ;

        }
    }
}
