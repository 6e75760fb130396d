/*
 * Reads autofill information types for one class through the SQLite connection and maps each row
 * to a ListEditorTreeModel. One overload filters by table id; the other goes through one
 * template's visible descriptors. The Select projections are deferred, so ConvertTableNameID runs
 * for each row only when the caller enumerates the result, and again on every enumeration.
 */
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        public IEnumerable<ListEditorTreeModel> GetClassFieldTypes(long classCode, int tablenameID)
        {
            var sql = @"SELECT INFOTYPECODE, LABEL, VALUETYPE, AUTOFILL, TABLENAMEID, CLASSCODE, ISPLACETYPE, ISSOURCEFIELD, ISSOURCEDETAIL, ISPUBLIC FROM INFORMATIONTYPE WHERE (AUTOFILL = 1 AND (TABLENAMEID = @tableID) AND INFORMATIONTYPE.CLASSCODE = @CCode) ORDER BY LABEL;";
            // Dapper buffers all rows before returning. The -1 stands where the template overload
            // passes the descriptor's ISDETAIL, because this query reads no descriptor.
            var r = _ClzConnection.Query(sql, new { tableID = tablenameID, CCode = classCode }, buffered: true).Select(t => new ListEditorTreeModel
            {
                InfoTypeCode = t.INFOTYPECODE,
                Text = t.LABEL,
                ListTableType = ConvertTableNameID((long)t.INFOTYPECODE, (long)t.TABLENAMEID, (int)t.ISSOURCEFIELD, -1),
                ClassTypeCode = t.CLASSCODE,
            });
            return r;
        }

        public IEnumerable<ListEditorTreeModel> GetClassFieldTypes(long classCode, long? templateCode)
        {
            // A null template returns an empty list without querying the database.
            if (templateCode == null)
            {
                return new List<ListEditorTreeModel>();
            }
            // Rows pass only when the descriptor is visible and TABLENAMEID is below 3, for
            // example 0, 1 or 2.
            var sql = @"SELECT it.LABEL, it.TABLENAMEID, it.INFOTYPECODE, t.TEMPLATECODE, d.ISDETAIL, it.ISPLACETYPE, it.ISSOURCEFIELD, it.ISSOURCEDETAIL, d.SUBJECTTYPE, it.ISPUBLIC, it.CLASSCODE, d.ISVISIBLE FROM INFORMATIONTYPE AS it INNER JOIN INFORMATIONDESCRIPTOR AS d ON it.INFOTYPECODE = d.INFOTYPECODE INNER JOIN TEMPLATE AS t ON t.TEMPLATECODE = d.TEMPLATECODE WHERE it.AUTOFILL = 1 AND it.TABLENAMEID < 3 AND t.TEMPLATECODE = @TmplCode AND it.CLASSCODE = @CCode AND d.ISVISIBLE = 1 ORDER BY d.ISDETAIL, d.YPOSITION, d.XPOSITION; ";
            var r = _ClzConnection.Query(sql, new { TmplCode = templateCode, CCode = classCode }, buffered: true).Select(t => new ListEditorTreeModel
            {
                InfoTypeCode = t.INFOTYPECODE,
                Text = t.LABEL,
                ListTableType = ConvertTableNameID((long)t.INFOTYPECODE, (long)t.TABLENAMEID,
                            (int)t.ISSOURCEFIELD, (int)t.ISDETAIL),
                ClassTypeCode = t.CLASSCODE,
            });
            return r;
        }


    }

}
