/*
 * Loads every external sync file record with its creator's and updater's names and a count of its
 * linked sync records, and maps each row to a list item model. One SQL query produces dynamic
 * rows, and a projection derives the display fields.
 */
using System.Collections.Generic;
using System.Windows;
using Fenvalix.Models;
using System.Data;
using Dapper;
using System.Dynamic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using Devart.Data.SQLite;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

       public List<ExtFileListItemModel> GetExternalLinksList()
        {
            // The LEFT JOINs keep files that have no sync records or no matching researcher. COUNT
            // skips nulls, so a file with no links counts 0, not 1.
            string query = "SELECT EXTERNALSYNCFILE.*, rschr1.NAME AS CrName, rschr2.NAME As UpdName, Count(EXTERNALSYNC.CLOOZRECTYPE) AS NumRecords FROM EXTERNALSYNCFILE LEFT JOIN EXTERNALSYNC ON EXTERNALSYNC.SYNCFILEID = EXTERNALSYNCFILE.SYNCFILEID LEFT JOIN RESEARCHER rschr1 ON EXTERNALSYNCFILE.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON EXTERNALSYNCFILE.UPDATEDBYID = rschr2.RESEARCHERID GROUP BY EXTERNALSYNCFILE.SYNCFILEID, EXTERNALSYNCFILE.SYNCFILEPATH, EXTERNALSYNCFILE.SYNCFILETYPE, EXTERNALSYNCFILE.UPDATEDDATE, EXTERNALSYNCFILE.CREATEDDATE, EXTERNALSYNCFILE.CREATEDBYID, EXTERNALSYNCFILE.UPDATEDBYID ORDER BY EXTERNALSYNCFILE.SYNCFILEID;";
            // The aliases CrName, UpdName and NumRecords become members of each dynamic row.
            IEnumerable<dynamic> extLinks = _ClzConnection.Query(query);
            // A null SYNCFILETYPE becomes 0 in the numeric field, but the raw value goes to
            // InterfaceTypeName.
            var sz = extLinks.Select(z => new ExtFileListItemModel
            {
                SYNCFILEID = z.SYNCFILEID,
                CREATEDBYID = z.CREATEDBYID,
                CreatedBy = z.CrName ?? "",
                CREATEDDATE = z.CREATEDDATE,
                UPDATEDBYID = (long)z.UPDATEDBYID,
                UpdatedBy = z.UpdName ?? "",
                UPDATEDDATE = z.UPDATEDDATE,
                CreatedDateStr = DateTimeUtils.DateTimeString(z.CREATEDDATE),
                UpdatedDateStr = DateTimeUtils.DateTimeString(z.UPDATEDDATE),
                SYNCFILEPATH = z.SYNCFILEPATH,
                SYNCFILENAME = string.IsNullOrEmpty(z.SYNCFILEPATH) ? "" : System.IO.Path.GetFileName(z.SYNCFILEPATH),
                SYNCFILETYPE = (long)(z.SYNCFILETYPE ?? 0),
                SyncFileTypeName = InterfaceTypeName(z.SYNCFILETYPE),
                NumberRecordLinks = (int)z.NumRecords,
                IsPrimary = false,
            });

            // The projection is lazy and runs once here.
            return sz.ToList();
        }
    }
}
