// ============================================================
// Program:     Fenvalix.DataAccess
// File:        SQLiteDataAccess.cs
// Purpose:     SQLite database access methods
// ============================================================

using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using Dapper;
using Devart.Data.SQLite;

using Fenvalix.Common;
using Fenvalix.Models;


namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        // ----------------------------------------------------------

        public IEnumerable<ListItemContentModel> GetListValueList(long infoTypeCode)
        {
            // Assigned only in the positive-code branch, where the projection below captures it to
            // copy the type's labels and priority onto every returned item.
            INFORMATIONTYPE InfoType;

            // Zero or negative codes return null rather than an empty sequence, so callers must
            // check for null before enumerating.
            if (infoTypeCode > 0)
            {
                // Looked up once per call, so all items in the result share the same label,
                // reporting label and reporting priority.
                InfoType = this.GetInformationTypeByCode(infoTypeCode);
                // UseCount adds fifteen per-value counts, each from a grouped subquery over a
                // column that can reference a list value; IFNULL turns a missing match into 0. For
                // example, a value that is publisher of 2 sources and author of 1 source, with no
                // other references, gets 0+...+2+1+...=3. The three content-table subqueries are
                // filtered by @IType. The SUBEVENTID join applies only when the list's type is one
                // fixed code. The four SUBJECTDOCUMENTLINK joins count only for the type codes in
                // their IN lists. Document ID columns are cast to TEXT before being compared with
                // LISTVALUEID. Rows come back sorted by VALUE.
                string sql = "SELECT l.LISTVALUEID as VALUEID, l.VALUE, l.INFOTYPECODE, " +
                " (IFNULL(s0c.s0Count, 0) + IFNULL(s1c.s1Count, 0) + IFNULL(s2c.s2Count, 0) + " +
                " IFNULL(s3c.s3Count, 0) + IFNULL(dcc.d0Count, 0) + IFNULL(ddc.d1Count, 0) + " +
                " IFNULL(sfc.s4Count, 0) + IFNULL(docc.d2Count, 0) + IFNULL(docV1.dV1Count, 0) + " +
                " IFNULL(docV2.dV2Count, 0) + IFNULL(suc.suCount, 0) + IFNULL(sdl1c.ac1Count, 0) + " +
                " IFNULL(sdl2c.ac2Count, 0) + IFNULL(sdl3c.ac3Count, 0) + IFNULL(sdl4c.ac4Count, 0)) AS UseCount " +
                " FROM LISTVALUELOOKUP l " +
                " LEFT JOIN(SELECT COUNT(*) AS s0Count, s0.PUBLISHERID AS ID0 FROM SOURCE s0 GROUP BY s0.PUBLISHERID) s0c ON l.LISTVALUEID = s0c.ID0 " +
                " LEFT JOIN(SELECT COUNT(*) AS s1Count, s1.SOURCEAUTHORID AS ID1 FROM SOURCE s1 GROUP BY s1.SOURCEAUTHORID) s1c ON l.LISTVALUEID = s1c.ID1 " +
                " LEFT JOIN(SELECT COUNT(*) AS s2Count, s2.WEBSITEOWNERID AS ID2 FROM SOURCE s2 GROUP BY s2.WEBSITEOWNERID) s2c ON l.LISTVALUEID = s2c.ID2 " +
                " LEFT JOIN(SELECT COUNT(*) AS s3Count, s3.MEDIATYPEID AS ID3 FROM SOURCE s3 GROUP BY s3.MEDIATYPEID) s3c ON l.LISTVALUEID = s3c.ID3 " +
                " LEFT JOIN(SELECT COUNT(*) AS d0Count, dc.VALUE as VALUE, dc.INFOTYPECODE FROM DOCUMENTCOMMONCONTENT dc WHERE dc.INFOTYPECODE = @IType GROUP BY dc.VALUE ) dcc ON l.INFOTYPECODE = dcc.INFOTYPECODE AND l.LISTVALUEID = dcc.VALUE " +
                " LEFT JOIN(SELECT COUNT(*) AS d1Count, dd.VALUE as VALUE, dd.INFOTYPECODE FROM DOCUMENTDETAILSCONTENT dd WHERE dd.INFOTYPECODE = @IType GROUP BY dd.VALUE ) ddc ON l.INFOTYPECODE = ddc.INFOTYPECODE AND l.LISTVALUEID = ddc.VALUE " +
                " LEFT JOIN(SELECT COUNT(*) AS s4Count, sc.FIELDVALUE as VALUE, sc.INFOTYPECODE FROM SOURCEFIELDCONTENT sc WHERE sc.INFOTYPECODE = @IType GROUP BY sc.FIELDVALUE ) sfc ON l.INFOTYPECODE = sfc.INFOTYPECODE AND l.LISTVALUEID = sfc.VALUE " +
                " LEFT JOIN(SELECT COUNT(*) AS d2Count, CAST(doc.SUBEVENTID AS TEXT) as VALUE FROM DOCUMENT doc GROUP BY doc.SUBEVENTID ) docc ON l.INFOTYPECODE = 110946717861716070 AND l.LISTVALUEID = docc.VALUE " +
                " LEFT JOIN(SELECT COUNT(*) AS dV1Count, CAST(doc.VENUENAME1ID AS TEXT) as IDVALUE FROM DOCUMENT doc GROUP BY doc.VENUENAME1ID ) docV1 ON l.LISTVALUEID = docV1.IDVALUE " +
                "LEFT JOIN(SELECT COUNT(*) AS dV2Count, CAST(doc.VENUENAME2ID AS TEXT) as IDVALUE FROM DOCUMENT doc GROUP BY doc.VENUENAME2ID ) docV2 ON l.LISTVALUEID = docV2.IDVALUE " +
                " LEFT JOIN(SELECT COUNT(*) AS suCount, su.ENTITYTYPEID as ID2 FROM SUBJECT su GROUP BY su.ENTITYTYPEID ) suc ON l.LISTVALUEID = suc.ID2 " +
                " LEFT JOIN(SELECT COUNT(*) AS ac1Count, sdl1.ACTUALNAME1 FROM SUBJECTDOCUMENTLINK sdl1 GROUP BY sdl1.ACTUALNAME1 ) sdl1c ON l.LISTVALUEID = sdl1c.ACTUALNAME1 " +
                " AND l.INFOTYPECODE IN (50922524721245718, 50922524721169605, 256397323669853457, 200583198874438432, 79695149254341597)  " +
                " LEFT JOIN(SELECT COUNT(*) AS ac2Count, sdl2.ACTUALNAME2 FROM SUBJECTDOCUMENTLINK sdl2 GROUP BY sdl2.ACTUALNAME2 ) sdl2c ON l.LISTVALUEID = sdl2c.ACTUALNAME2 " +
                " AND l.INFOTYPECODE IN (50922524721797043, 200732512290985530, 200732604127353960)  " +
                " LEFT JOIN(SELECT COUNT(*) AS ac3Count, sdl3.ACTUALNAME3 FROM SUBJECTDOCUMENTLINK sdl3 GROUP BY sdl3.ACTUALNAME3 ) sdl3c ON l.LISTVALUEID = sdl3c.ACTUALNAME3 " +
                " AND l.INFOTYPECODE IN (50922524721245718, 50922524721169605, 200732625134553461, 50922524714161339) " +
                " LEFT JOIN(SELECT COUNT(*) AS ac4Count, sdl4.ACTUALNAME4 FROM SUBJECTDOCUMENTLINK sdl4 GROUP BY sdl4.ACTUALNAME4 ) sdl4c ON l.LISTVALUEID = sdl4c.ACTUALNAME4 " +
                " AND l.INFOTYPECODE IN (79695149254341597, 204042399644568900, 200732657043759779) " +
                " WHERE l.INFOTYPECODE = @IType ORDER By l.VALUE; ";
                // The single @IType parameter feeds the outer WHERE and the three filtered content
                // subqueries; rows come back as dynamic objects keyed by the SELECT aliases.
                var lst = _ClzConnection.Query(sql, new { IType = infoTypeCode });

                // The Select is deferred, so items are built when the caller enumerates.
                // InfoTypeCode comes from the argument, not the row. Null labels fall back to
                // empty strings, and every item is marked as a LISTVALUELOOKUP entry.
                return lst.Select((t) => new ListItemContentModel()
                {
                    LookupID = t.VALUEID,
                    Text = t.VALUE,
                    InfoTypeCode = infoTypeCode,
                    InfoTypeLabel = InfoType.LABEL ?? "",
                    ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                    ReportingPriority = InfoType.REPORTINGPRIORITY,
                    IsLookupTableType = true,
                    TableType = EContentListTable.LISTVALUELOOKUP,
                    UseCount = t.UseCount,
                });
            }
            else
            {
                // Reached for any infoTypeCode of 0 or below, without touching the database.
                return null;
            }
        }

        // ----------------------------------------------------------

        public List<ListItemContentModel> SearchListValueContent(string searchText)
        {
            // The INNER JOIN leaves out list values whose INFOTYPECODE has no INFORMATIONTYPE row.
            // searchText is passed to LIKE unchanged, so partial matches happen only if the caller
            // includes % or _ wildcards.
            string sql = "SELECT l.LISTVALUEID as VALUEID, l.VALUE, l.INFOTYPECODE, it.LABEL FROM LISTVALUELOOKUP l INNER JOIN INFORMATIONTYPE it ON l.INFOTYPECODE = it.INFOTYPECODE WHERE l.VALUE LIKE @stxt;";
            // UseCount is null here because this query computes no usage counts. ToList runs the
            // projection at once, unlike the deferred result of GetListValueList.
            return _ClzConnection.Query(sql, new { stxt = searchText }).Select((t) => new ListItemContentModel()
            {
                LookupID = t.VALUEID,
                Text = t.VALUE,
                InfoTypeCode = t.INFOTYPECODE,
                InfoTypeLabel = t.LABEL,
                IsLookupTableType = true,
                TableType = EContentListTable.LISTVALUELOOKUP,
                UseCount = null,
            }).ToList();
        }

        // --------------------------------------------------
        public IEnumerable<dynamic> GetDocumentMedia(long mediaID)
        {
            // Returns documents whose PRIMARYMEDIAID is the given media, restricted to templates
            // in one fixed template group. The inner joins drop documents whose template is
            // outside that group. The LEFT JOIN keeps documents with no event type, leaving
            // EVENTTYPECODE and EVENTTYPENAME null.
            string sql = "SELECT DOCUMENT.DOCUMENTID, DOCUMENT.DESCRIPTION, DOCUMENT.YEAR, DOCUMENT.MONTH, DOCUMENT.DAY, " +
            "EVENTTYPELOOKUP.EVENTTYPECODE, EVENTTYPELOOKUP.EVENTTYPENAME, " +
            "DOCUMENT.SUBJECT, DOCUMENT.USERFILEID, TEMPLATE.TITLE " +
            "FROM TEMPLATEGROUP INNER JOIN TEMPLATE ON TEMPLATEGROUP.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE " +
            "INNER JOIN DOCUMENT ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE " +
            "LEFT JOIN EVENTTYPELOOKUP ON EVENTTYPELOOKUP.EVENTTYPECODE = DOCUMENT.EVENTTYPECODE " +
            "WHERE TEMPLATEGROUP.TEMPLATEGROUPCODE = 50919782746216930 " +
            "AND DOCUMENT.PRIMARYMEDIAID = @MediaID;";
            // Returns dynamic rows whose property names match the selected column names, such as
            // DOCUMENTID and TITLE.
            return _ClzConnection.Query(sql, new { MediaID = mediaID });
        }
        // --------------------------------------------------
        public IEnumerable<dynamic> GetMediaDocLinks(long mediaID)
        {
            // Follows OWNERMEDIALINK rows with ATTACHTYPE 1, whose ATTACHID holds a DOCUMENTID, to
            // list the documents linked to a media item. Rows are ordered by SEQUENCENO.
            // EVENTTYPENAME is null for documents without a matching event type.
            string sql = "SELECT DOCUMENT.DOCUMENTID, DOCUMENT.DESCRIPTION, DOCUMENT.YEAR, DOCUMENT.PLACESUMMARY, " +
            "DOCUMENT.SUBJECT, "+
            "DOCUMENT.USERFILEID, TEMPLATE.SHORTLABEL, TEMPLATE.TEMPLATECODE, " +
            "EVENTTYPELOOKUP.EVENTTYPENAME " +
            "FROM OWNERMEDIALINK " +
            "INNER JOIN DOCUMENT ON OWNERMEDIALINK.ATTACHID = DOCUMENT.DOCUMENTID " +
            "INNER JOIN TEMPLATE ON DOCUMENT.TEMPLATECODE = TEMPLATE.TEMPLATECODE " +
            "LEFT JOIN EVENTTYPELOOKUP ON EVENTTYPELOOKUP.EVENTTYPECODE = DOCUMENT.EVENTTYPECODE " +
            "WHERE OWNERMEDIALINK.ATTACHTYPE = 1 " +
            "AND OWNERMEDIALINK.MEDIAID = @MediaID " +
            "ORDER BY OWNERMEDIALINK.SEQUENCENO;";
            // Returns an empty sequence when the media has no document links.
            return _ClzConnection.Query(sql, new { MediaID = mediaID });
        }
        // --------------------------------------------------
        public IEnumerable<dynamic> GetMediaSrcLinks(long mediaID)
        {
            // Uses the same link table as GetMediaDocLinks, with ATTACHTYPE 2 marking source
            // links. AUTHOR is read from LISTVALUELOOKUP through SOURCEAUTHORID and is null when
            // the source has no matching author value. A source is dropped if its
            // SOURCETEMPLATECODE has no SOURCETEMPLATE row.
            string sql =  "SELECT SOURCE.SOURCEID, SOURCE.SOURCELABEL, SOURCE.SOURCETITLE, " +
            "SOURCETEMPLATE.SOURCETEMPLATENAME, LISTVALUELOOKUP.VALUE AS AUTHOR " +
            "FROM OWNERMEDIALINK INNER JOIN SOURCE ON OWNERMEDIALINK.ATTACHID = SOURCE.SOURCEID " +
            "INNER JOIN SOURCETEMPLATE ON SOURCE.SOURCETEMPLATECODE = SOURCETEMPLATE.SOURCETEMPLATECODE " +
            "LEFT JOIN LISTVALUELOOKUP ON SOURCE.SOURCEAUTHORID = LISTVALUELOOKUP.LISTVALUEID " +
            "WHERE OWNERMEDIALINK.ATTACHTYPE = 2 " +
            "AND OWNERMEDIALINK.MEDIAID = @MediaID " +
            "ORDER BY OWNERMEDIALINK.SEQUENCENO;";
            // Rows keep the link order given by SEQUENCENO.
            return _ClzConnection.Query(sql, new { MediaID = mediaID });
        }
        // --------------------------------------------------
        public IEnumerable<dynamic> GetMediaReposLinks(long mediaID)
        {
            // ATTACHTYPE 3 links point at REPOSITORY rows. Only the repository name is selected,
            // in SEQUENCENO order.
            string sql = "SELECT REPOSITORY.REPOSITORYNAME " +
            "FROM OWNERMEDIALINK INNER JOIN REPOSITORY ON OWNERMEDIALINK.ATTACHID = REPOSITORY.REPOSITORYID " +
            "WHERE OWNERMEDIALINK.ATTACHTYPE = 3 " +
            "AND OWNERMEDIALINK.MEDIAID = @MediaID " +
            "ORDER BY OWNERMEDIALINK.SEQUENCENO;";
            // Each returned dynamic row has a single REPOSITORYNAME property.
            return _ClzConnection.Query(sql, new { MediaID = mediaID });
        }
    }
}
