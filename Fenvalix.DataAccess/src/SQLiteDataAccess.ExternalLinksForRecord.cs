/*
 * Loads the external files linked to one record and turns each database row into a list item.
 * Dapper runs one joined query over the shared connection and returns dynamic rows, which a LINQ
 * projection maps and this method then materializes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows;
using System.Data;
using Devart.Data.SQLite;
using Fenvalix;

using Dapper;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns the files linked to one record (fenvalixID plus record type), one item per
        /// EXTERNALSYNC row that matches, ordered by SYNCFILEID. If no row matches, the list is
        /// empty.
        /// </summary>
        public List<ExtFileListItemModel> GetExternalLinksList(long fenvalixID, long clzRecType) {

            // The inner join keeps only files with an EXTERNALSYNC link and yields one row per
            // matching link. The left joins keep files whose creator or updater has no RESEARCHER
            // row, leaving CrName or UpdName null.
            string sql = "SELECT EXTERNALSYNCFILE.*, rschr1.NAME AS CrName, rschr2.NAME As UpdName " +
                "FROM EXTERNALSYNCFILE JOIN EXTERNALSYNC ON EXTERNALSYNC.SYNCFILEID = EXTERNALSYNCFILE.SYNCFILEID " +
                "LEFT JOIN RESEARCHER rschr1 ON EXTERNALSYNCFILE.CREATEDBYID = rschr1.RESEARCHERID " +
                "LEFT JOIN RESEARCHER rschr2 ON EXTERNALSYNCFILE.UPDATEDBYID = rschr2.RESEARCHERID " +
                "WHERE EXTERNALSYNC.CLOOZID = @CID AND " +
                "  EXTERNALSYNC.CLOOZRECTYPE = @CRT " +
                "ORDER BY EXTERNALSYNCFILE.SYNCFILEID;";

            // Dynamic rows are read by column name or alias. Missing names become "", a null
            // SYNCFILETYPE becomes 0, and a path such as C:\docs\a.pdf gives the name a.pdf.
            // IsPrimary is always false here.
            var lst = _ClzConnection.Query(sql, new { CID = fenvalixID, CRT = clzRecType }).Select(L => new ExtFileListItemModel {

                SYNCFILEID = L.SYNCFILEID,
                CREATEDBYID = L.CREATEDBYID,
                CreatedBy = String.IsNullOrEmpty(L.CrName) ? "" : L.CrName,
                CREATEDDATE = L.CREATEDDATE,
                UPDATEDBYID = (long)L.UPDATEDBYID,
                UpdatedBy = String.IsNullOrEmpty(L.UpdName) ? "" : L.UpdName,
                UPDATEDDATE = L.UPDATEDDATE,
                CreatedDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(L.CREATEDDATE),
                UpdatedDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(L.UPDATEDDATE),
                SYNCFILEPATH = L.SYNCFILEPATH,
                SYNCFILENAME = String.IsNullOrEmpty(L.SYNCFILEPATH) ? "" : Path.GetFileName(L.SYNCFILEPATH),
                SYNCFILETYPE = (long)(L.SYNCFILETYPE ?? 0),
                SyncFileTypeName = InterfaceTypeName(L.SYNCFILETYPE),
                IsPrimary = false
            });

            // The deferred Select projection runs here, once per row.
            return lst.ToList();
        }
    }
}
