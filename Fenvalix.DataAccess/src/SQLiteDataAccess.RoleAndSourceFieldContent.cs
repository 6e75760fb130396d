/*
 * Reads role lookup entries and source field values from SQLite through Dapper and maps each row
 * to a list model. The role list for one information type carries a usage count summed from five
 * referencing tables. Role search spans every information type and leaves the count unset. Source
 * field content is deduplicated by value.
 */
using System.Data;
using System.Linq;
using Dapper;
using Fenvalix.Models;
using Fenvalix.Common;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public IEnumerable<ListItemContentModel> GetRoleContentList(long infoTypeCode)
        {
            // Fetched once, so every row gets the same labels and priority; a null label or
            // reporting label becomes an empty string.
            INFORMATIONTYPE InfoType = GetInformationTypeByCode(infoTypeCode);
            // Each LEFT JOIN counts references per role code, and IFNull turns a missing count
            // into 0. A role used twice as ROLECODE and once as ROLECODE2 in SUBJECTDOCUMENTLINK
            // and once in EVENTASSERTION gets 2+1+1+0+0=4. DOCUMENTDETAILSCONTENT rows count only
            // for the same information type. Only non-standard roles (STANDARD = 0) are listed,
            // sorted by descriptor ignoring case.
            string sql = "SELECT r.ROLECODE AS VALUEID, r.ROLEDESCRIPTOR AS VALUE, " +
              "(IFNull(sdlc.sdlCount,0) +  " +
              "IFNull(sdlc2.sdl2Count,0) + " +
              "IFNull(eac.eaCount,0) +  " +
              "IFNull(sgac.sgaCount,0) + " +
              "IFNULL(ddcc.ddcCount,0) " +
              " ) AS UseCount " +
              "FROM ROLELOOKUP r " +
              "LEFT JOIN (SELECT COUNT(*) AS sdlCount, sdl.ROLECODE AS ROLECODE FROM SUBJECTDOCUMENTLINK sdl GROUP BY sdl.ROLECODE) sdlc ON r.ROLECODE = sdlc.ROLECODE " +
              "LEFT JOIN (SELECT COUNT(*) AS sdl2Count, sdl2.ROLECODE2 AS ROLECODE FROM SUBJECTDOCUMENTLINK sdl2 GROUP BY sdl2.ROLECODE2) sdlc2 ON r.ROLECODE = sdlc2.ROLECODE " +
              "LEFT JOIN (SELECT COUNT(*) AS eaCount, ea.ROLECODE AS ROLECODE FROM EVENTASSERTION ea GROUP BY ea.ROLECODE) eac ON r.ROLECODE = eac.ROLECODE " +
              "LEFT JOIN (SELECT COUNT(*) AS sgaCount, sga.ROLECODE AS ROLECODE FROM SUBJECTGROUPASSERTION sga GROUP BY sga.ROLECODE) sgac ON r.ROLECODE = sgac.ROLECODE " +
              "LEFT JOIN (SELECT COUNT(*) AS ddcCount, ddc.VALUE AS ROLECODE FROM DOCUMENTDETAILSCONTENT ddc WHERE ddc.INFOTYPECODE = @infoType GROUP BY ddc.VALUE) ddcc ON r.ROLECODE = ddcc.ROLECODE " +
              "WHERE r.STANDARD = 0 AND r.INFOTYPECODE = @infoType ORDER BY upper(VALUE);";


            // Unlike the other methods there is no ToList, so the projection reruns each time the
            // result is enumerated.
            return _ClzConnection.Query(sql, new { infoType = infoTypeCode }).Select((t) => new ListItemContentModel
            {
                LookupID = t.VALUEID,
                Text = t.VALUE,
                InfoTypeCode = infoTypeCode,
                InfoTypeLabel = InfoType.LABEL ?? "",
                ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                ReportingPriority = InfoType.REPORTINGPRIORITY,
                IsLookupTableType = true,
                TableType = EContentListTable.Role,
                UseCount = t.UseCount

            });

        }

        public List<ListItemContentModel> SearchRoleContent(string searchText)
        {
            // VALUE is the alias of ROLEDESCRIPTOR. searchText goes to LIKE unchanged, so the
            // caller supplies any % wildcards.
            string searchContentSQL = "SELECT r.ROLECODE AS VALUEID, r.ROLEDESCRIPTOR AS VALUE, r.INFOTYPECODE, it.LABEL " +
              "FROM ROLELOOKUP r " +
              "INNER JOIN INFORMATIONTYPE it " +
              "ON r.INFOTYPECODE = it.INFOTYPECODE " +
              "WHERE r.STANDARD = 0 AND VALUE LIKE @stxt;";

            // A null UseCount marks these rows as uncounted search results.
            return _ClzConnection.Query(searchContentSQL, new { stxt = searchText }).Select((t) => new ListItemContentModel
            {
                LookupID = t.VALUEID,
                Text = t.VALUE,
                InfoTypeCode = t.INFOTYPECODE,
                InfoTypeLabel = t.LABEL,
                IsLookupTableType = true,
                TableType = EContentListTable.Role,
                UseCount = null
            }).ToList();

        }


        public IEnumerable<IndexedNameListItem> GetIndexedSourceFieldContent(long infotypecode)
        {
            // Grouping by FIELDVALUE collapses duplicates into one entry. FIELDID is not
            // aggregated, so SQLite takes it from one row of the group.
            string fieldNameSQL = "SELECT cn.FIELDID, cn.FIELDVALUE FROM SOURCEFIELDCONTENT cn WHERE cn.INFOTYPECODE = @ITC GROUP BY cn.FIELDVALUE ORDER BY cn.FIELDVALUE";

            return _ClzConnection.Query(fieldNameSQL, new { ITC = infotypecode }).Select((t) => new IndexedNameListItem
            {
                ID = t.FIELDID,
                Name = t.FIELDVALUE
            }).ToList();
        }
    }

}
