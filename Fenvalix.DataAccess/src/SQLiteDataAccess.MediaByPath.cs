/*
 * Looks up MEDIA rows by file path or ID through the shared _ClzConnection, and maps the
 * OWNERMEDIALINK rows that reference a media ID into MediaOwnerListModel objects. Each method runs
 * one parameterized query.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using Fenvalix.Common;
using Fenvalix.Models;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {


        public long GetMediaIDByPath(string filePath)
        {
            // Only the first matching row is used if several rows share the path.
            var rows = _ClzConnection.GetList<MEDIA>("where FILEPATH = @FilePath", new { FilePath = filePath }).FirstOrDefault();

            // Returns 0 both when no row matches and when the matched row's MEDIAID is null.
            return rows == null ? 0 : rows.MEDIAID ?? 0;
        }

        public IEnumerable<MEDIA> GetMediaByName(string filePath, long mediaID)
        {
            // A row is returned if it matches either the path or the ID.
            var rows = _ClzConnection.GetList<MEDIA>("where FILEPATH = @FilePath or MEDIAID = @MediaID", new { FilePath = filePath, MediaID = mediaID });

            return rows;
        }

        public List<MediaOwnerListModel> GetMediaUseByID(long mediaID)
        {
            string sql = @"SELECT * FROM OWNERMEDIALINK WHERE MEDIAID = @MediaID; ";

            // Rows come back dynamic, so each column is cast explicitly. A null DESCRIPTION
            // becomes an empty string and a null USEEXTERNALVIEWER becomes 0. Dates are kept both
            // raw and as formatted strings.
            return _ClzConnection.Query(sql, new { MediaID = mediaID }).Select(t => new MediaOwnerListModel
            {
                LINKID = (long)t.LINKID,
                ATTACHID = (long?)t.ATTACHID,
                ATTACHTYPE = (long)t.ATTACHTYPE,
                SEQUENCENO = (long)t.SEQUENCENO,
                DESCRIPTION = (string)t.DESCRIPTION ?? "",
                USEEXTERNALVIEWER = (short)(t.USEEXTERNALVIEWER ?? 0),
                CREATEDBYID = (long?)t.CREATEDBYID,
                CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                UPDATEDBYID = (long?)t.UPDATEDBYID,
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE
            }).ToList();
        }
    }
}
