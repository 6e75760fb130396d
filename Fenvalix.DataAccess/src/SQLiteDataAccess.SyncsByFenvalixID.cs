/*
 * Loads the external sync records tied to one record id and sync type, each joined to its sync
 * file's path and type. Dapper runs the query on the shared _ClzConnection and returns dynamic
 * rows, which are copied field by field into EXTERNALSYNC models, with the created and updated
 * dates also stored as formatted strings.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Windows;
using System.Runtime;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// The sync type is matched by its integer value against CLOOZRECTYPE, and an empty list
        /// comes back when no row matches.
        /// </summary>
        public List<Fenvalix.Models.EXTERNALSYNC> GetSyncsByFenvalixID(ESyncType syncType, long fenvalixID)
        {
            // The LEFT JOIN keeps syncs that have no matching file row, leaving SYNCFILEPATH and
            // SYNCFILETYPE null for them.
            var sql = "SELECT EXTERNALSYNC.*, EXTERNALSYNCFILE.SYNCFILEPATH, EXTERNALSYNCFILE.SYNCFILETYPE " +
                     "FROM EXTERNALSYNC LEFT JOIN EXTERNALSYNCFILE ON EXTERNALSYNC.SYNCFILEID = EXTERNALSYNCFILE.SYNCFILEID " +
                     "WHERE EXTERNALSYNC.CLOOZID = @CID and EXTERNALSYNC.CLOOZRECTYPE = @CRT";
            var rows = _ClzConnection.Query(sql, new { CID = fenvalixID, CRT = (int)syncType });
            // A null SYNCID becomes 0, while the other columns are copied through casts or
            // directly.
            return rows.Select(L => new Fenvalix.Models.EXTERNALSYNC
            {
                SYNCID = L.SYNCID ?? 0,
                SYNCFILEID = L.SYNCFILEID,
                SYNCUNIQUEID = (string)L.SYNCUNIQUEID,
                SYNCID1 = (string)L.SYNCID1,
                SYNCID2 = (string)L.SYNCID2,
                SYNCID3 = (string)L.SYNCID3,
                SYNCID4 = (string)L.SYNCID4,
                UIDLIST = (string)L.UIDLIST,
                CLOOZID = (long)L.CLOOZID,
                CLOOZRECTYPE = L.CLOOZRECTYPE,
                CREATEDBYID = L.CREATEDBYID,
                CREATEDDATE = L.CREATEDDATE,
                CreatedDate = Fenvalix.Common.DateTimeUtils.DateTimeString(L.CREATEDDATE),
                UPDATEDBYID = L.UPDATEDBYID,
                UPDATEDDATE = L.UPDATEDDATE,
                UpdatedDate = Fenvalix.Common.DateTimeUtils.DateTimeString(L.UPDATEDDATE),
                SYNCFILEPATH = L.SYNCFILEPATH,
                SYNCFILETYPE = L.SYNCFILETYPE
            }).ToList();
        }
    }
}
