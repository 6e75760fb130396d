/*
 * Runs queries through the shared _ClzConnection for document titles, event types and related
 * records. It finds documents whose stored answer for one fixed info code pair is "1" or "-1", and
 * builds a one-line display title from document fields. It also deletes alternate-target links and
 * event types, and looks up the last source used for a template and event types by code or name.
 * Raw SQL goes through Dapper's Query, which returns dynamic rows, while the GetList and
 * DeleteList calls take a where clause with an anonymous parameter object.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Collects the linked DOCUMENTID of each answer row for the fixed description and type
        /// codes. A document appears once per matching linked row, so the list is not
        /// de-duplicated.
        /// </summary>
        public List<long> Has1910CensusCivilWarIssue()
        {
            string sql = "SELECT ddc.VALUE AS VALUE, sdl.DOCUMENTID AS DOCUMENTID " +
            "FROM DOCUMENTDETAILSCONTENT ddc " +
                "LEFT JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = ddc.SUBJECTDOCUMENTID " +
            "WHERE  ddc.INFODESCCODE = 50923311172932259 AND ddc.INFOTYPECODE = 50922524720220668; ";
            // The LEFT JOIN keeps answers with no subject link, where DOCUMENTID comes back null;
            // such rows are skipped below.
            var dt = _ClzConnection.Query(sql);

            var docList = new List<long>();

            foreach (var row in dt)
            {
                // VALUE is compared as text, so a stored number or string both match. Only "1" and
                // "-1" count, and "0" or any other value is skipped.
                if (row.DOCUMENTID != null && (row.VALUE.ToString() == "-1" || row.VALUE.ToString() == "1"))
                {
                    docList.Add((long)row.DOCUMENTID);
                }
            }

            return docList;
        }

        /// <summary>
        /// Traced example: docID "12", userFileID "A7", year "1910", no templateTitle, evtType
        /// "Birth", subEvtType "Home" and plSum "Ohio" give "[12/A7] - 1910 Birth (Generic): Home;
        /// Ohio ". A trailing space or "; " is kept.
        /// </summary>
        public string GetDocumentTitle(string docID, string userFileID, string year, string templateTitle, string evtType, string subEvtType, string plSum)
        {
            var docTitle = new StringBuilder();

            if (string.IsNullOrEmpty(userFileID))
                docTitle.Append(string.Format("[{0}] - ", docID));
            else
                docTitle.Append(string.Format("[{0}/{1}] - ", docID, userFileID));

            if (!string.IsNullOrEmpty(year))
            {
                docTitle.Append(year);
                docTitle.Append(" ");
            }

            if (!string.IsNullOrEmpty(templateTitle))
            {
                // A template title wins over the bare event type. It is passed with the event and
                // sub-event types, nulls turned into empty strings, to TextUtils.UpdateEventDesc
                // and then trimmed.
                docTitle.Append(TextUtils.UpdateEventDesc(evtType ?? string.Empty, templateTitle, subEvtType ?? string.Empty).Trim());
                docTitle.Append("; ");
            }
            else if (!string.IsNullOrEmpty(evtType) && evtType != "None")
            {
                docTitle.Append(evtType);
                docTitle.Append(" (Generic)");
                if (!string.IsNullOrEmpty(subEvtType))
                {
                    docTitle.Append(": ");
                    docTitle.Append(subEvtType);
                }
                docTitle.Append("; ");
            }
            else
            {
                docTitle.Append("Unspecified main event; ");
            }

            if (!string.IsNullOrEmpty(plSum))
            {
                docTitle.Append(plSum);
                docTitle.Append(" ");
            }

            return docTitle.ToString();
        }
        /// <summary>
        /// Removes every link row matching both the target ID and the target type. If no row
        /// matches, nothing changes.
        /// </summary>
        public void DeleteAlternateTargetLinksToTarget(long targetID, long targetType)
        {
            _ClzConnection.DeleteList<ALTERNATETARGETLINK>(
                "where TARGETID = @TargetId and TARGETTYPE = @TargetType",
                new
                {
                    TargetId = targetID,
                    TargetType = targetType,
                });
        }
        /// <summary>
        /// Returns null when the template has no stored row; otherwise only TEMPLATECODE and
        /// SOURCEID are filled in.
        /// </summary>
        public LASTSOURCEUSED GetLastSourceForTemplate(long templateCode)
        {
            string sql = "SELECT SOURCEID as srcID FROM LASTSOURCEUSED WHERE TEMPLATECODE = @tcode;";

            // The code is bound as its string form, and only the first row is used if several
            // exist.
            var dt = _ClzConnection.Query(sql, new { tcode = templateCode.ToString() }).FirstOrDefault();

            LASTSOURCEUSED lastSourceRecord = new LASTSOURCEUSED();
            lastSourceRecord.TEMPLATECODE = templateCode;

            if (dt != null)
            {
                lastSourceRecord.SOURCEID = dt.srcID;
            }
            else
            {
                return null;
            }

            return lastSourceRecord;
        }
        /// <summary>
        /// Returns null when no row has this code, or the first row when several do.
        /// </summary>
        public EVENTTYPELOOKUP GetEventTypeByCode(long eventTypeCode)
        {
            var et = _ClzConnection.GetList<EVENTTYPELOOKUP>(
                "where EVENTTYPECODE = @ETCode",
                new
                {
                    ETCode = eventTypeCode
                }
            ).FirstOrDefault();

            return et;
        }

        /// <summary>
        /// Match is on the exact name; null comes back when nothing matches.
        /// </summary>
        public EVENTTYPELOOKUP GetEventTypeByName(string eventTypeName)
        {
            var et = _ClzConnection.GetList<EVENTTYPELOOKUP>(
                "where EVENTTYPENAME = @ETName",
                new
                {
                    ETName = eventTypeName
                }
            ).FirstOrDefault();

            return et;
        }

        public void DeleteEventTypeByCode(long eventTypeCode)
        {
            _ClzConnection.DeleteList<EVENTTYPELOOKUP>(
                "where EVENTTYPECODE = @ETypeCode",
                new
                {
                    ETypeCode = eventTypeCode
                });
        }

        /// <summary>
        /// Rows must match the name exactly and both flag values. No match gives an empty list, and
        /// each item is tagged as an event-type lookup with InfoTypeCode 0.
        /// </summary>
        public IList<ListItemContentModel> GetEventTypesFromText(string value, int userDefined, int hidden)
        {
            string query = "SELECT evt.EVENTTYPECODE as VALUEID, evt.EVENTTYPENAME as VALUE " +
                "FROM EVENTTYPELOOKUP evt " +
                "WHERE USERDEFINED = @Udef AND HIDDEN = @Hidden and evt.EVENTTYPENAME = @eName;";

            return _ClzConnection.Query(query, new { Udef = userDefined, Hidden = hidden, eName = value}).Select(t => new ListItemContentModel
            {
                LookupID = t.VALUEID,
                Text = t.VALUE,
                InfoTypeCode = 0,
                InfoTypeLabel = "Event Type",
                IsLookupTableType = true,
                TableType = EContentListTable.EVENTTYPELOOKUP,
                UseCount = null
                
            }).ToList();
        }
    }

}
