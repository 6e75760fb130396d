/*
 * Lists the documents attached to one task's search results, as child rows of that task. A single
 * SQL statement starts from the SEARCHRESULTLINK rows carrying the task's TASKID. It left-joins
 * each document's template, event type, list values, place parts, subject links and its sync
 * record for the primary external file, then groups by document. Each dynamic row is mapped into a
 * DocListItemModel; GetDocumentTitle builds DISPLAYNAME, and the text and date helpers build the
 * event description and the date strings. The result is materialized with ToList, so the mapping
 * runs once per call. TASKID must have a value, because reading .Value on an empty nullable throws
 * InvalidOperationException before the query is sent.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Controls;
using System.IO;
using System.Windows;
using Dapper;
using Devart.Data.SQLite;
using System.Data.SqlClient;
using System.Globalization;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Builds one list row per document linked to the task's saved search results; each row is
        /// placed one level below the task it belongs to.
        /// </summary>
        public List<DocListItemModel> GetDocumentsBySearchResult(PlanningListItemModel activity)
        {
            // Assigned the full SQL text two statements below; the empty value is never sent to
            // the database.
            string query = string.Empty;

            // GetValueOrDefault turns a missing primary external ID into 0. The value is bound as
            // @PRIMEID, so ExpDate is the UPDATEDDATE of the EXTERNALSYNC row with this document,
            // record type 3 and that sync file. With 0, only sync rows whose SYNCFILEID is 0 can
            // match, and every other document maps to a null ExportDate and the matching empty
            // date string.
            long primId = GetPrimaryExternalID().GetValueOrDefault();
            // Grouping is by DOCUMENTID, so each document of the task gives one row and SDCount
            // counts that document's subject links. A task with no links yields no rows.
            query = "SELECT TEMPLATE.[TITLE], DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, SY.UPDATEDDATE as ExpDate, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, NULL AS THUMBNAIL, lvl.VALUE AS SubEventName, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, TEMPLATE.SHORTLABEL AS SHORTLABEL, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM SEARCHRESULTLINK LEFT JOIN DOCUMENT ON DOCUMENT.DOCUMENTID = SEARCHRESULTLINK.DOCUMENTID LEFT JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) WHERE SEARCHRESULTLINK.TASKID = @TASKID GROUP BY DOCUMENT.DOCUMENTID; ";
            // The rows are dynamic, so each null check below runs at run time; a column missing
            // from the result reads as null instead of failing to compile.
            return _ClzConnection.Query(query, new { @PRIMEID = primId, @TASKID = activity.TASKID.Value }).Select((t) =>
            {
                // ModelType 3 matches the record type used in the sync join.
                var dl = new DocListItemModel()
                {
                    ID = t.DOCUMENTID,
                    DOCUMENTID = t.DOCUMENTID,
                    Parent = activity,
                    Level = activity.Level + 1,
                    ModelType = (long)EListModelType.document,
                    TEMPLATECODE = t.TEMPLATECODE ?? 0,
                    TEMPLATETITLE = string.IsNullOrEmpty(t.SubEventName) ?
                                    (t.TITLE ?? "").Trim()
                                    : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.SHORTLABEL ?? "", t.SubEventName ?? ""),
                    SOURCEID = t.SOURCEID ?? 0,
                    REPOSITORYID = t.REPOSITORYID,
                    DESCRIPTION = TrimtoFirstLine(t.DESCRIPTION),
                    YEAR = t.YEAR,
                    DAY =  t.DAY,
                    MonthName = t.MONTH != null && t.MONTH > 0 ? ClzDateResources.GetMonthAbbr(t.MONTH, EDateLanguage.dlEnglish) : "",
                    DocumentDate = TextUtils.BuildDateStr(t.YEAR , t.MONTH, t.DAY),
                    SORTDATE = t.SORTDATE,
                    EventType = t.EVENTTYPENAME ?? string.Empty,
                    SubEventType = t.SubEventName ?? string.Empty,
                    Country = t.PName0 ?? string.Empty,
                    AdminDiv1 = t.PName1 ?? string.Empty,
                    AdminDiv2 = t.PName2 ?? string.Empty,
                    AdminDiv3 = t.PName3 ?? string.Empty,
                    AdminDiv4 = t.PName4 ?? string.Empty,
                    AdminDiv5 = t.PName5 ?? string.Empty,
                    Adm0ID = t.ADM0PLACEPARTID ?? 0,
                    Adm1ID = t.ADM1PLACEPARTID ?? 0,
                    Adm2ID = t.ADM2PLACEPARTID ?? 0,
                    Adm3ID = t.ADM3PLACEPARTID ?? 0,
                    Adm4ID = t.ADM4PLACEPARTID ?? 0,
                    Adm5ID = t.ADM5PLACEPARTID ?? 0,
                    VenueName1 = t.VenueName1 ?? string.Empty,
                    VenueName2=t.VenueName2 ?? string.Empty,
                    USERFIELD1 = t.USERFIELD1,
                    USERFIELD2 = t.USERFIELD2,
                    SUBJECT = t.SUBJECT,
                    INFORMANT = t.INFORMANT,
                    RECIPIENT = t.RECIPIENT,
                    FILEPATH = t.FILEPATH,
                    USERFILEID = t.USERFILEID,
                    USERRATING = t.USERRATING ?? 0,
                    AUTHORED = t.AUTHORED,
                    ORIGINALITY = t.ORIGINALITY,
                    DISPLAYNAME = GetDocumentTitle(t.DOCUMENTID.ToString(), (t.USERFILEID ?? "").ToString(), (t.YEAR ?? "").ToString(), (t.TITLE ?? "").ToString().Trim(),
                    (t.EVENTTYPENAME ?? "").ToString(), (t.SubEventName ?? "").ToString(), (t.PLACESUMMARY ?? "").ToString()),
                    AccessDateStr = Fenvalix.Common.DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                    ACCESSDATE = t.ACCESSDATE,
                    SHORTLABEL = t.SHORTLABEL,
                    THUMBNAIL = (!Convert.IsDBNull(t.THUMBNAIL) ? t.THUMBNAIL : null),
                    ExportDate = t.ExpDate,
                    ExportDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(t.ExpDate),
                    URL = t.URL ?? string.Empty,
                    CreatedDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    CHILDCOUNT = t.SDCount ?? 0,
                    COLUMN0 = t.DOCUMENTID.ToString("F0", CultureInfo.InvariantCulture),
                    COLUMN1 = StringBuilderHelpers.UpdateEventDesc(t.YEAR, t.EVENTTYPENAME ?? string.Empty, string.IsNullOrEmpty(t.SHORTLABEL) ? t.EVENTTYPENAME + " (Generic)" : t.SHORTLABEL, t.TEMPLATECODE ?? 0, t.SUBJECT, t.SubEventName),
                    COLUMN2 = t.DESCRIPTION,
                    COLUMN3 = t.PLACESUMMARY,
                };
                // Only the file name is kept for display, so "C:\docs\scan.jpg" gives "scan.jpg";
                // a null FILEPATH gives null.
                dl.FILENAME = System.IO.Path.GetFileName(t.FILEPATH);
                // THUMBNAIL is selected as SQL NULL, which Dapper's dynamic rows hold as null
                // rather than DBNull. The IsDBNull test is therefore false and THUMBNAIL ends up
                // null either way. DESCRIPTION is cut to its first line by TrimtoFirstLine, while
                // COLUMN2 keeps the whole DESCRIPTION text. COLUMN1 holds the event description,
                // built from the year, event type, short label or its " (Generic)" fallback,
                // template code, subject and sub-event.
                return dl;
            }).ToList();
        }
    }
}
