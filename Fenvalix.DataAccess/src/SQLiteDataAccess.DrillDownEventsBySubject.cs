/*
 * Fetches the events asserted for one subject and turns each row into a list item that sits one
 * level below that subject in a drill-down tree. The SQL text is built first, and a document
 * filter is added only when the caller does not ask for all documents. Dapper runs the query and
 * returns dynamic rows, which a LINQ projection maps onto BaseListItemModel.
 */
using Fenvalix.Common;
using Dapper;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Each returned item gets subj as its Parent, so the caller must pass a subject whose ID,
        /// DocID and Level are already set.
        /// </summary>
        public IEnumerable<BaseListItemModel> GetDrillDownEventsBySubject(BaseListItemModel subj, bool useAll)
        {
            // The DOCUMENT join matches both the assertion's and the event's document, so a row
            // appears only when both point to the same document. The LEFT JOINs keep events that
            // have no SUBJECT or ROLELOOKUP match.
            string query = "SELECT evt.EVENTID, evt.TITLE, evt.DATE, evt.SORTDATE, evt.PLACESUMMARY, evt.PLACEDETAIL, " +
                "TEMPLATE.TITLE as DocTitle, evt.DESCRIPTION as EDesc, eva.SUBJECTID, el.EVENTTYPENAME, " +
                "ROLELOOKUP.ROLEDESCRIPTOR as ROLEDESC, evt.RATIONALE, evt.INFORMANT, evt.INFORATING, " +
                "evt.EVIDENCEASSESSMENT, doc.USERRATING, doc.TEMPLATECODE, s.SUBJECTTYPE, doc.USERFILEID, " +
                "doc.USERFIELD1, doc.USERFIELD2, s.ALTERNATEID, s.ALTFIELD1, s.ALTFIELD2 " +
                "FROM EVENTASSERTION eva INNER JOIN EVENT evt ON evt.EVENTID = eva.EVENTID " +
                "INNER JOIN EVENTTYPELOOKUP el ON el.EVENTTYPECODE = evt.EVENTTYPECODE " +
                "INNER JOIN DOCUMENT doc ON doc.DOCUMENTID = eva.DOCUMENTID AND doc.DOCUMENTID = evt.DOCUMENTID " +
                "INNER JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = doc.TEMPLATECODE " +
                "LEFT JOIN SUBJECT s on eva.SUBJECTID = s.SUBJECTID " +
                "LEFT JOIN ROLELOOKUP ON eva.ROLECODE = ROLELOOKUP.ROLECODE " +
                "WHERE eva.SUBJECTID = @SubjId";
            // When useAll is false, results are limited to the subject's own DocID. When it is
            // true, events from every document are returned.
            if (!useAll)
            {
                query += " AND eva.DOCUMENTID = @DocId;";
            }
            else
            {
                query += ";";
            }

            // The aliases DocTitle, EDesc and ROLEDESC in the SQL must match the dynamic member
            // names read below.
            var query1 = _ClzConnection.Query(query, new { SubjId = subj.ID, DocId = subj.DocID });

            var results = (from e in query1
                           select new BaseListItemModel
                           {
                               // Nullable numeric and text columns fall back to 0 or an empty
                               // string.
                               ID = e.EVENTID ?? 0,
                               COLUMN0 = e.TITLE,
                               COLUMN1 = e.DATE,
                               VitalDatesSort = StringBuilderHelpers.BuildEventsSortDate(e.SORTDATE.ToString()),
                               COLUMN3 = StringBuilderHelpers.BuildFullEventLocation(e.PLACEDETAIL, e.PLACESUMMARY),
                               COLUMN2 = string.IsNullOrEmpty(e.EDesc) ? e.DocTitle ?? string.Empty : string.Format("{0}, {1}", e.DocTitle, e.EDesc),
                               Parent = subj,
                               Level = subj.Level + 1,
                               SUBJECTID = subj.ID,
                               ROLEDESC = e.ROLEDESC,
                               RATIONALE = e.RATIONALE,
                               INFORMANT = e.INFORMANT,
                               ItemInfoRating = e.INFORATING ?? 0,
                               EVIDENCEASSESSMENT = e.EVIDENCEASSESSMENT,
                               USERRATING = e.USERRATING ?? 0,
                               DocID = subj.DocID,
                               SOURCEID = -1,
                               TEMPLATECODE = e.TEMPLATECODE ?? 0,
                               ModelType = (long)EListModelType.analysisEvent,
                               SUBJECTTYPE = e.SUBJECTTYPE,
                               CHILDCOUNT = 0,
                               CHILDNODES = new ObservableCollection<BaseListItemModel>(),
                               USERFILEID = e.USERFILEID ?? "",
                               ALTERNATEID = e.ALTERNATEID ?? "",
                               USERFIELD1 = e.USERFIELD1 ?? "",
                               USERFIELD2 = e.USERFIELD2 ?? "",
                               ALTFIELD1 = e.ALTFIELD1 ?? "",
                               ALTFIELD2 = e.ALTFIELD2 ?? ""
                           });
            // ToList runs the projection once and returns a list that can be enumerated more than
            // once.
            return results.ToList();
        }
    }
}
