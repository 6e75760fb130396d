/*
 * Loads the documents that belong to one source as list items for a tree or list view. One SQL
 * query joins each document to its template, event type, lookup values and place names. It also
 * counts the document's subject links and reads the export time from the sync table for the
 * primary external file. Dapper returns each row as a dynamic object, and the projection turns
 * nulls into empty strings or zeros and builds the display and date text. Each item gets the given
 * source as its parent and sits one level below it.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix.Models;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// The source is read without a null check, so it must not be null. Its ID selects rows by
        /// DOCUMENT.SOURCEID, and its Level sets the depth of the items. When no documents match,
        /// the result is an empty list.
        /// </summary>
        public List<DocListItemModel> GetDocumentListForSource(BaseListItemModel source)
        {

            string sSQL = string.Empty;

            // When GetPrimaryExternalID gives no value, GetValueOrDefault yields 0, so the sync
            // join only matches rows whose SYNCFILEID is 0.
            long PRIMARYFILEID = GetPrimaryExternalID().GetValueOrDefault();

            // Every join is a LEFT JOIN, so a document with no template, no lookup value or no
            // place part is still returned, with NULL in those columns. Joining
            // SUBJECTDOCUMENTLINK gives one row per link, and GROUP BY DOCUMENTID folds them back
            // into one row. For example, a document with three links becomes three joined rows,
            // grouped into one with SDCount 3. COUNT of the link column skips NULLs, so a document
            // with no links gets 0. THUMBNAIL is selected as a literal NULL, so no image data is
            // read. The EXTERNALSYNC join only matches rows with record type 3 for the primary
            // file ID.
            sSQL = "SELECT " +
                    "TEMPLATE.[TITLE], " +
                    "DOCUMENT.*, " +
                    "pp0.PLACENAME     AS PName0, " +
                    "pp1.PLACENAME     AS PName1, " +
                    "pp2.PLACENAME    as PName2, " +
                    "pp3.PLACENAME     AS PName3, " +
                    "pp4.PLACENAME     AS PName4, " +
                    "NULL              AS THUMBNAIL, " +
                    "lvl.VALUE         AS SubEventName, " +
                    "lvl1.VALUE        as VenueName1, " +
                    "lvl2.VALUE        as VenueName2, " +
                    "SY.UPDATEDDATE    as ExpDate, " +
                    "pp5.PLACENAME     as PName5, " +
                    "etl.EVENTTYPENAME, " +
                    "TEMPLATE.SHORTLABEL AS SHORTLABEL, " +
                    "COUNT(sd.SUBJECTDOCUMENTID) as SDCount " +
                    "FROM DOCUMENT " +
                    "LEFT JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE " +
                    "LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE " +
                    "LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID " +
                    "LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID " +
                    "LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID " +
                    "LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID " +
                    "LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID " +
                    "LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID " +
                    "LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID " +
                    "LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID " +
                    "LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID " +
                    "LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID " +
                    "LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +
                    "WHERE DOCUMENT.SOURCEID = @SOURCEID " +
                    "GROUP BY DOCUMENT.DOCUMENTID "+
                    "ORDER BY DOCUMENT.DOCUMENTID; ";

           

            // The anonymous object binds @PRIMEID and @SOURCEID as parameters. TEMPLATETITLE uses
            // the trimmed template title when there is no sub-event; otherwise it combines the
            // event type, short label and sub-event. MonthName stays empty unless MONTH is above
            // zero. COLUMN0 formats the ID with "F0" and the invariant culture, so it has no group
            // separators. COLUMN1 uses the event type name followed by " (Generic)" when
            // SHORTLABEL is empty. THUMBNAIL is always null here, because the query selects NULL
            // for it.
            return _ClzConnection.Query(sSQL, new { PRIMEID = PRIMARYFILEID, SOURCEID = source.ID }).Select(t => new DocListItemModel
            {
                ID = t.DOCUMENTID,
                DOCUMENTID = t.DOCUMENTID,
                Parent = source,
                Level = source.Level + 1,
                ModelType = (long)EListModelType.document,
                TEMPLATECODE = t.TEMPLATECODE ?? 0,
                TEMPLATETITLE = string.IsNullOrEmpty(t.SubEventName) ? (t.TITLE ?? "").Trim() : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.SHORTLABEL ?? "", t.SubEventName ?? ""),
                SOURCEID = t.SOURCEID ?? 0,
                REPOSITORYID = t.REPOSITORYID,
                DESCRIPTION = TrimtoFirstLine((string)t.DESCRIPTION),
                YEAR = t.YEAR,
                DAY = t.DAY,
                MonthName = t.MONTH != null && t.MONTH > 0 ? ClzDateResources.GetMonthAbbr(t.MONTH, EDateLanguage.dlEnglish) : string.Empty,
                DocumentDate = TextUtils.BuildDateStr(t.YEAR, t.MONTH, t.DAY),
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
                USERFILEID = t.USERFILEID,
                USERRATING = t.USERRATING ?? 0,
                AUTHORED = t.AUTHORED,
                ORIGINALITY = t.ORIGINALITY,
                DISPLAYNAME = GetDocumentTitle(t.DOCUMENTID.ToString(), (t.USERFILEID ?? "").ToString(), (t.YEAR ?? "").ToString(), (t.TITLE ?? "").ToString().Trim(), (t.EVENTTYPENAME ?? "").ToString(), (t.SubEventName ?? "").ToString(), (t.PLACESUMMARY ?? "").ToString()),
                ExportDate = t.ExpDate,
                ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                ACCESSDATE = t.ACCESSDATE,
                SHORTLABEL = t.SHORTLABEL,
                THUMBNAIL = Convert.IsDBNull(t.THUMBNAIL) ? null : (byte[])t.THUMBNAIL,
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE,
                CHILDCOUNT = t.SDCount ?? 0,
                URL = t.URL ?? string.Empty,
                COLUMN0 = t.DOCUMENTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                COLUMN1 = StringBuilderHelpers.UpdateEventDesc(t.YEAR, t.EVENTTYPENAME ?? string.Empty, string.IsNullOrEmpty(t.SHORTLABEL) ? t.EVENTTYPENAME + " (Generic)" : t.SHORTLABEL, t.TEMPLATECODE ?? 0, t.SUBJECT, t.SubEventName),
                COLUMN2 = t.DESCRIPTION,
                COLUMN3 = t.PLACESUMMARY,
                FILENAME = Path.GetFileName (t.FILEPATH)
            }).ToList();

        }
    }
}
