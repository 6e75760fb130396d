/*
 * Fetches one stored text value for a subject document and information type, joining detail
 * content to its descriptor and keeping only rows whose descriptor has no role code.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataAccess
{
    #region SQLiteDataAccess

    /// <summary>
    /// Contains all methods to access the database.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        public string GetDetailContentItem(long infoTypeCode, long subjectDocID)
        {
            string sql = "SELECT ddc.VALUE as VALUE " +
                                                "FROM DOCUMENTDETAILSCONTENT ddc INNER JOIN INFORMATIONDESCRIPTOR " +
                                                "ON INFORMATIONDESCRIPTOR.INFODESCCODE = ddc.INFODESCCODE " +
                                                "WHERE ddc.SUBJECTDOCUMENTID = @SDID AND INFORMATIONDESCRIPTOR.ROLECODE IS NULL AND ddc.INFOTYPECODE = @ITCODE;";

            // FirstOrDefault yields null when no row matches; with several matches, the query has
            // no ordering, so which row comes first is not fixed.
            var value = _ClzConnection.Query(sql, new { SDID = subjectDocID, ITCODE = infoTypeCode }).FirstOrDefault();
            // An empty string is returned when nothing matches.
            dynamic ret = "";
            if (value != null)
            {
                ret = value.VALUE;
            }
            return ret;


        }

    }
    #endregion
}
