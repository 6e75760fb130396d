/*
 * Reads event type lookup entries, and the events and families attached to documents, through the
 * shared connection held in _ClzConnection. The two event type methods map rows to
 * ListItemContentModel items tagged as EVENTTYPELOOKUP entries, which are read-only when
 * userDefined is 0. The other four methods return Dapper dynamic rows whose property names come
 * from the SQL column aliases, so callers depend on those aliases staying the same. None of the
 * methods writes to the database, and they can be called in any order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        /// <summary>
        /// Returns a lazy Select over the Dapper result, so the mapping to models runs each time
        /// the sequence is enumerated and each enumeration builds new model objects.
        /// </summary>
        public IEnumerable<ListItemContentModel> GetEventTypeContentList(int userDefined, int hidden)
        {
            // Document and event counts are grouped per code in subqueries before the join. A code
            // used by 3 documents and 2 events therefore gets UseCount 3 + 2 = 5, not the 6 rows
            // that joining both tables directly would produce. IFNULL turns a code with no uses
            // into 0.
            string sqlString = "SELECT evt.EVENTTYPECODE as VALUEID, evt.EVENTTYPENAME as VALUE, (IFNULL(dc.dCount, 0) + IFNULL(ec.eCount, 0)) AS UseCount " +
                " FROM EVENTTYPELOOKUP evt" +
                " LEFT JOIN (SELECT COUNT(*) AS dCount, d.EVENTTYPECODE AS ETCd FROM DOCUMENT d GROUP BY d.EVENTTYPECODE) dc ON evt.EVENTTYPECODE = dc.ETCd" +
                " LEFT JOIN (SELECT COUNT(*) AS eCount, e.EVENTTYPECODE AS ETCe FROM EVENT e GROUP BY e.EVENTTYPECODE) ec ON evt.EVENTTYPECODE = ec.ETCe" +
                " WHERE (evt.USERDEFINED = @Udef AND evt.HIDDEN = @Hidden) ORDER By VALUE;";

            // A userDefined of 0 gives the "[Fixed]" label and IsReadOnly true. Any other value
            // gives an editable entry with the plain label.
            var output = _ClzConnection.Query(sqlString, new { Udef = userDefined, Hidden = hidden }).Select(t => new ListItemContentModel
            {
                LookupID = t.VALUEID,
                Text = t.VALUE,
                InfoTypeCode = Constants.DOC_EVENTTYPE_INFOTYPECODE,
                InfoTypeLabel = userDefined == 0 ? "Event Type [Fixed]" : "Event Type",
                UseCount = t.UseCount,
                IsLookupTableType = true,
                TableType = EContentListTable.EVENTTYPELOOKUP,
                IsReadOnly = (userDefined == 0)
            });

            return output;
        }

        /// <summary>
        /// searchText is bound to LIKE unchanged, so the caller must add any % or _ wildcards.
        /// Without them, only names equal to the text match.
        /// </summary>
        public List<ListItemContentModel> SearchEventTypeContent(string searchText, int userDefined, int hidden)
        {
            // The query has no ORDER BY, unlike GetEventTypeContentList, so the result order is
            // left to SQLite.
            string sqlString =
              @"SELECT evt.EVENTTYPECODE as VALUEID, evt.EVENTTYPENAME as VALUE
                FROM EVENTTYPELOOKUP evt
                WHERE (USERDEFINED = @Udef AND HIDDEN = @Hidden AND evt.EVENTTYPENAME LIKE @stxt);";

            var output = _ClzConnection.Query(sqlString,
                                new { Udef = userDefined, Hidden = hidden, stxt = searchText }
                                ).Select(t => new ListItemContentModel
                                {
                                    LookupID = t.VALUEID,
                                    Text = t.VALUE,
                                    InfoTypeCode = Constants.DOC_EVENTTYPE_INFOTYPECODE,
                                    InfoTypeLabel = userDefined == 0 ? "Event Type [Fixed]" : "Event Type",
                                    UseCount = null, // use count was not in the sql search query
                                    IsLookupTableType = true,
                                    TableType = EContentListTable.EVENTTYPELOOKUP,
                                    IsReadOnly = (userDefined == 0)
                                });

            // ToList runs the projection once here, so the caller gets fixed objects instead of a
            // deferred sequence.
            return output.ToList();
        }

        // Get list of events assoc with a subject in the current (active) document
        public IEnumerable<dynamic> GetEventsForSubjDoc(long subjectID, long documentID)
        {
            // LEFT JOIN keeps an assertion row even when its event, type or role is not found, and
            // leaves those columns null. SORTDATE gives date order, and EVENTID breaks ties
            // between equal dates.
            string sqlString =
                @"SELECT ea.EVENTID as EVENTID, ea.SUBJECTID AS SUBJECTID, evt.TITLE as EVENTTITLE, evt.DATE as EVENTDATE, evt.SUBJECTTITLE as SUBJECTTITLE,
                   evt.TITLELOCKED as TLOCKED, evt.PLACESUMMARY as PLSUMMARY, evt.PLACEDETAIL as PLDETAIL, evt.DESCRIPTION as EVENTDESC, 
                   elup.EVENTTYPENAME as EVENTTYPENAME, rl.ROLEDESCRIPTOR as ROLENAME
               FROM EVENTASSERTION ea       
               LEFT JOIN EVENT evt ON ea.EVENTID = evt.EVENTID
               LEFT JOIN EVENTTYPELOOKUP elup on evt.EVENTTYPECODE = elup.EVENTTYPECODE
               LEFT JOIN DOCUMENT doc ON ea.DOCUMENTID = doc.DOCUMENTID
               LEFT JOIN ROLELOOKUP rl ON ea.ROLECODE = rl.ROLECODE
               WHERE ea.DOCUMENTID = @DocId AND ea.SUBJECTID = @SubjId
               ORDER BY evt.SORTDATE, evt.EVENTID; ";

            // Each dynamic row exposes the aliased names above, such as EVENTTITLE, TLOCKED and
            // ROLENAME, as its members.
            return _ClzConnection.Query<dynamic>(sqlString, new { DocId = documentID, SubjId = subjectID });
        }

        public IEnumerable<dynamic> GetEventsForDoc(long documentID)
        {
            // Returns one row per event assertion in the document, across all subjects. Name
            // lookups match on both subject type and name id, so the same NAMEID under different
            // subject types resolves to different texts. A name that is not found comes back as
            // null. Sorting by subject first keeps each subject's events together, in date order.
            string sqlString =
                @"SELECT ea.EVENTID as EVENTID, ea.SUBJECTID AS SUBJECTID, evt.TITLE as EVENTTITLE, evt.DATE as EVENTDATE, evt.PLACESUMMARY as PLSUMMARY,
                    evt.PLACEDETAIL as PLDETAIL, evt.SUBJECTTITLE as SUBJECTTITLE, evt.TITLELOCKED as TLOCKED, elup.EVENTTYPENAME as EVENTTYPENAME, 
                    rl.ROLEDESCRIPTOR as ROLENAME, S.EVENT1DATE as E1Date, S.EVENT2DATE as E2Date, S.EVENT3DATE as E3Date, S.SUBJECTTYPE as SUBJECTTYPE, evt.DESCRIPTION AS EVENTDESC,
                    N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4
                FROM EVENTASSERTION ea
                LEFT JOIN EVENT evt ON ea.EVENTID = evt.EVENTID
                LEFT JOIN EVENTTYPELOOKUP elup on evt.EVENTTYPECODE = elup.EVENTTYPECODE
                LEFT JOIN DOCUMENT doc ON ea.DOCUMENTID = doc.DOCUMENTID     
                LEFT JOIN SUBJECT S ON ea.SUBJECTID = S.SUBJECTID
                LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID)
                LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID)
                LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID)
                LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID)
                LEFT JOIN ROLELOOKUP rl ON ea.ROLECODE = rl.ROLECODE
                WHERE ea.DOCUMENTID = @DocId 
                ORDER BY S.SUBJECTID, evt.SORTDATE, evt.EVENTID; ";

            return _ClzConnection.Query<dynamic>(sqlString, new { DocId = documentID });
        }

        // Get list of families assoc with a subject in the current (active) document
        public IEnumerable<dynamic> GetFamiliesForSubjDoc(long subjectID, long documentID)
        {
            // Rows are sorted by PARENTCHILD descending, so the subject's assertions with the
            // larger PARENTCHILD value come first.
            string sqlString =
                @"SELECT fa.FAMILYGROUPID as FAMILYID, fa.SUBJECTID AS SUBJECTID, fg.TITLE as FAMILYTITLE, fg.TITLELOCKED as TLOCKED, fa.PARENTCHILD as PARENTCHILD
               FROM FAMILYASSERTION fa       
               LEFT JOIN FAMILYGROUP fg ON fa.FAMILYGROUPID = fg.FAMILYGROUPID
               WHERE fa.DOCUMENTID = @DocId AND fa.SUBJECTID = @SubjId
               ORDER BY fa.PARENTCHILD DESC; ";

            return _ClzConnection.Query<dynamic>(sqlString, new { DocId = documentID, SubjId = subjectID });
        }

        // Get the list of families for an entire document (all subjects combined)
        public IEnumerable<dynamic> GetFamiliesForDoc(long documentID)
        {
            // Resolves names the same way as GetEventsForDoc, but for family assertions. Only
            // SUBJECTID is sorted, so the order of one subject's families among themselves is left
            // to SQLite.
            string sqlString =
                @"SELECT fa.FAMILYGROUPID as FAMILYID, fa.SUBJECTID AS SUBJECTID, fg.TITLE as FAMILYTITLE, fg.TITLELOCKED as TLOCKED, fa.PARENTCHILD as PARENTCHILD, S.EVENT1DATE as E1Date, S.EVENT2DATE as E2Date, S.EVENT3DATE as E3Date, S.SUBJECTTYPE as SUBJECTTYPE,
                    N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4
                FROM FAMILYASSERTION fa
                LEFT JOIN FAMILYGROUP fg ON fa.FAMILYGROUPID = fg.FAMILYGROUPID
                LEFT JOIN SUBJECT S ON fa.SUBJECTID = S.SUBJECTID
                LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID)
                LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID)
                LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID)
                LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID)
                WHERE fa.DOCUMENTID = @DocId 
                ORDER BY S.SUBJECTID; ";

            return _ClzConnection.Query<dynamic>(sqlString, new { DocId = documentID });
        }
    }
}
