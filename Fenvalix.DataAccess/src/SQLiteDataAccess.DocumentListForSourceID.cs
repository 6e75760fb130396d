/*
 * Lists every document row for one source as list items. The SQL adds the template title, event
 * type, sub-event, two venue names, six place-part names and an export date taken from the primary
 * sync file. Each Dapper dynamic row then becomes a top-level DocListItemModel. Missing lookup
 * values become empty strings or zero. The export-date join relies on GetPrimaryExternalID, which
 * is read before the query runs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns one item per DOCUMENT row whose SOURCEID equals sourceID, in DOCUMENTID order,
        /// or an empty list when none match.
        /// </summary>
        public List<DocListItemModel> GetDocumentListForSourceID(long sourceID)
        {
            string qs = string.Empty;
            // GetValueOrDefault turns a missing primary ID into 0. The sync join then only matches
            // EXTERNALSYNC rows with SYNCFILEID 0, and because that join is a left join, other
            // documents still come back with a null ExpDate.
            long PrimekeyForQS = GetPrimaryExternalID().GetValueOrDefault();
            // Every join is a LEFT JOIN, so a document with no template, lookup value or place
            // part is still listed, with nulls in those columns. THUMBNAIL is selected as the
            // literal NULL, so the mapped thumbnail is always null here. {0} is filled by
            // string.Format, while @PRIMEID is bound by Dapper. Any other brace added to this text
            // would make string.Format throw a FormatException.
            string q = "SELECT TEMPLATE.[TITLE], DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, SY.UPDATEDDATE as ExpDate, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, NULL AS THUMBNAIL, lvl.VALUE AS SubEventName, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, TEMPLATE.SHORTLABEL AS SHORTLABEL " +
                       "FROM DOCUMENT LEFT JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE " +
                       "LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID " +
                       "LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID " +
                       "LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID " +
                       "LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID " +
                       "LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID " +
                       "LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID " +
                       "LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID " +
                       "LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID " +
                       "LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID " +
                       "LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +
                       "WHERE DOCUMENT.SOURCEID = {0} ORDER BY DOCUMENT.DOCUMENTID; ";
            long s = sourceID;
            // The source ID is a long, so formatting it puts only digits and, for negatives, a
            // minus sign into the SQL.
            qs = string.Format(q,s.ToString());

            // ID and DOCUMENTID both hold the document ID, and Level 1 with a null Parent marks a
            // top-level entry. TEMPLATETITLE is the trimmed template title when SubEventName is
            // empty; otherwise TextUtils.UpdateEventDesc builds it from the event type, short
            // label and sub-event. MonthName is filled only when MONTH is above zero. A DBNull
            // thumbnail becomes null before the byte-array cast. ToList runs the query and builds
            // every item before the method returns.
            return _ClzConnection.Query(qs, new { PRIMEID = PrimekeyForQS }).Select(t => new DocListItemModel()
            {
                ID = t.DOCUMENTID,
                DOCUMENTID = t.DOCUMENTID,
                Parent = null,
                Level = 1,
                ModelType = (long)EListModelType.document,
                TEMPLATECODE = t.TEMPLATECODE ?? 0,
                TEMPLATETITLE = string.IsNullOrEmpty(t.SubEventName)
                    ? (t.TITLE ?? "").Trim()
                    : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.SHORTLABEL ?? "", t.SubEventName ?? ""),
                SOURCEID = t.SOURCEID ?? 0,
                REPOSITORYID = t.REPOSITORYID,
                DESCRIPTION = TrimtoFirstLine((string)t.DESCRIPTION),
                YEAR = t.YEAR,
                DAY = t.DAY,
                MonthName = (t.MONTH != null && t.MONTH > 0) ? ClzDateResources.GetMonthAbbr(t.MONTH, EDateLanguage.dlEnglish) : string.Empty,
                DocumentDate =  TextUtils.BuildDateStr(t.YEAR, t.MONTH, t.DAY),
                SORTDATE = t.SORTDATE,
                EventType = t.EVENTTYPENAME ?? string.Empty,
                SubEventType = t.SubEventName ?? string.Empty,
                Country = t.PName0 ?? string.Empty,
                AdminDiv1 = t.PName1 ?? string.Empty,
                AdminDiv2 = t.PName2 ?? string.Empty,
                AdminDiv3 = t.PName3 ?? string.Empty,
                AdminDiv4 = t.PName4 ?? string.Empty,
                AdminDiv5 = t.PName5 ?? string.Empty,
                Adm0ID = (long)(t.ADM0PLACEPARTID ?? 0),
                Adm1ID = (long)(t.ADM1PLACEPARTID ?? 0),
                Adm2ID = (long)(t.ADM2PLACEPARTID ?? 0),
                Adm3ID = (long)(t.ADM3PLACEPARTID ?? 0),
                Adm4ID = (long)(t.ADM4PLACEPARTID ?? 0),
                Adm5ID = (long)(t.ADM5PLACEPARTID ?? 0),
                VenueName1 = t.VenueName1 ?? string.Empty,
                VenueName2 = t.VenueName2 ?? string.Empty,
                USERFIELD1 = t.USERFIELD1,
                USERFIELD2 = t.USERFIELD2,
                SUBJECT = t.SUBJECT,
                INFORMANT = t.INFORMANT,
                RECIPIENT = t.RECIPIENT,
                FILEPATH = t.FILEPATH,
                ALTERNATEID = t.USERFILEID,
                AUTHORED = t.AUTHORED,
                ORIGINALITY = t.ORIGINALITY,
                DISPLAYNAME =
                    GetDocumentTitle(t.DOCUMENTID.ToString(), (t.USERFILEID ?? "").ToString(),
                        (t.YEAR ?? "").ToString(), (t.TITLE ?? "").ToString().Trim(), (t.EVENTTYPENAME ?? "").ToString(),
                        (t.SubEventName ?? "").ToString(), (t.PLACESUMMARY ?? "").ToString()),
                AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                ExportDate = t.ExpDate,
                ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                THUMBNAIL = (byte[])((System.Convert.IsDBNull((t.THUMBNAIL))) ? null : t.THUMBNAIL),
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                ACCESSDATE = t.ACCESSDATE,
                SHORTLABEL = t.SHORTLABEL,
                URL = t.URL ?? string.Empty,
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE
            }).ToList();
        }
    }
}
