/*
 * Loads the documents linked to one subject and turns each joined row into a display item for a
 * list under that subject. A single SQL query joins the subject-document link to the document, its
 * template, event type, list values, six place levels, two role lookups, the subject and the sync
 * record for the primary external file. Dapper returns dynamic rows, and a projection fills one
 * DocListItemModel per row, turning nulls into zero or empty strings and building display text
 * through helper methods. The subject passed in becomes each item's parent and sets its nesting
 * level.
 */
namespace Fenvalix.DataAccess
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Windows;
    using System.Data;
    using System.Data.Common;
    using System.Data.SqlClient;
    using System.Windows.Threading;

    using Microsoft.Win32;

    using System.IO.Compression;
    using Dapper;
    using Fenvalix;
    using Fenvalix.Common;

    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns one item per link row for the subject, ordered by document ID, or an empty list
        /// when the subject has no links; subject must not be null because its ID and Level are
        /// read.
        /// </summary>
        public List<DocListItemModel> GetDocumentListForSubject(BaseListItemModel subject)
        {
            string queryString = string.Empty;
            // With no primary external file this is 0, so the sync join only matches sync rows
            // whose file ID is 0, and ExpDate is otherwise null.
            long primeExternalFile = GetPrimaryExternalID().GetValueOrDefault();

            // GROUP BY SUBJECTDOCUMENTID keeps one row per link even if a join multiplies rows,
            // and COUNT(subj.SUBJECTID) reports how many subject rows joined into that group. IIF
            // takes the descriptor for ROLECODE and falls back to ROLECODE2's when the first is
            // missing. THUMBNAIL is selected as NULL, so no image bytes are read here. The sync
            // join is limited by a fixed record type and by the primary file ID.
            queryString = @"SELECT SD.SUBJECTDOCUMENTID as SUBJECTDOCUMENTID, SD.SUBJECTID as SUBJECTID, lvl.VALUE AS SubEventName, 
                            lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, SY.UPDATEDDATE as ExpDate, SD.ACTUALNAME1 as ACTUALNAME1,
                            SD.ACTUALNAME2 as ACTUALNAME2, SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, tpl.TITLE,
                             DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, DOCUMENT.USERRATING AS USERRATING,
                            pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, NULL AS THUMBNAIL, pp5.PLACENAME as PName5, 
                            etl.EVENTTYPENAME, tpl.SHORTLABEL as SHORTLABEL, IIF(rl.ROLEDESCRIPTOR IS NULL, rrl.ROLEDESCRIPTOR, rl.ROLEDESCRIPTOR) as ROLEDESC, subj.SUBJECTTYPE,
                            LVe.VALUE as ENTITYTYPE, COUNT(subj.SUBJECTID) as SubjCount FROM SUBJECTDOCUMENTLINK SD LEFT JOIN DOCUMENT ON SD.DOCUMENTID = DOCUMENT.DOCUMENTID 
                            LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE 
                            LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID 
                            LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID 
                            LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID 
                            LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID 
                            LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN ROLELOOKUP rl ON SD.ROLECODE = rl.ROLECODE 
                            LEFT JOIN ROLELOOKUP rrl ON SD.ROLECODE2 = rrl.ROLECODE LEFT JOIN SUBJECT subj ON SD.SUBJECTID = subj.SUBJECTID 
                            LEFT JOIN LISTVALUELOOKUP LVe ON(subj.ENTITYTYPEID = LVe.LISTVALUEID)
                            LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID)                            WHERE SD.SUBJECTID = @SUBJECTID GROUP BY SD.SUBJECTDOCUMENTID ORDER BY SD.DOCUMENTID; ";
            // Each row is dynamic, so the member names read below must match the column aliases
            // and the DOCUMENT.* columns exactly, or they fail at run time.
            return _ClzConnection.Query(queryString, new { PRIMEID = primeExternalFile, SUBJECTID = subject.ID }).Select(t =>
            {
                // TEMPLATETITLE is the trimmed template title when there is no sub-event name, and
                // otherwise a description built from event type, short label and sub-event.
                // MonthName is filled only for a month above 0. Non-person subjects have their
                // four name slots resolved through NameByStrID with slot numbers 1 to 4, while
                // person subjects keep the stored text. In COLUMN2 an empty short label becomes
                // the event type name plus " (Generic)", so an event type named Census gives
                // "Census (Generic)". COLUMN0 prints the document ID with no decimals in invariant
                // culture, so 42 becomes "42" whatever the locale.
                DocListItemModel docOut = new DocListItemModel
                {
                    ID = t.DOCUMENTID,
                    DOCUMENTID = t.DOCUMENTID,
                    ModelType = (long)EListModelType.document,
                    Parent = subject,
                    Level = subject.Level + 1,
                    TEMPLATECODE = t.TEMPLATECODE ?? 0,
                    TEMPLATETITLE = string.IsNullOrEmpty(t.SubEventName) ? (t.TITLE ?? "").Trim() : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.SHORTLABEL ?? "", t.SubEventName ?? ""),
                    SOURCEID = t.SOURCEID ?? 0,
                    REPOSITORYID = t.REPOSITORYID,
                    DESCRIPTION = (string)TrimtoFirstLine((string)t.DESCRIPTION),
                    YEAR = t.YEAR,
                    DAY = t.DAY,
                    MonthName = (t.MONTH != null && t.MONTH > 0) ? ClzDateResources.GetMonthAbbr(t.MONTH, EDateLanguage.dlEnglish) : string.Empty,
                    DocumentDate = TextUtils.BuildDateStr(t.YEAR, t.MONTH, t.DAY),
                    SORTDATE = t.SORTDATE,
                    EventType = (t.EVENTTYPENAME ?? string.Empty),
                    SubEventType = (t.SubEventName ?? string.Empty),
                    Country = (t.PName0 ?? string.Empty),
                    AdminDiv1 = (t.PName1 ?? string.Empty),
                    AdminDiv2 = (t.PName2 ?? string.Empty),
                    AdminDiv3 = (t.PName3 ?? string.Empty),
                    AdminDiv4 = (t.PName4 ?? string.Empty),
                    AdminDiv5 = (t.PName5 ?? string.Empty),
                    Adm0ID = (long)(t.ADM0PLACEPARTID ?? 0),
                    Adm1ID = (long)(t.ADM1PLACEPARTID ?? 0),
                    Adm2ID = (long)(t.ADM2PLACEPARTID ?? 0),
                    Adm3ID = (long)(t.ADM3PLACEPARTID ?? 0),
                    Adm4ID = (long)(t.ADM4PLACEPARTID ?? 0),
                    Adm5ID = (long)(t.ADM5PLACEPARTID ?? 0),
                    PLACESUMMARY = t.PLACESUMMARY ?? string.Empty,
                    VenueName1 = t.VenueName1 ?? string.Empty,
                    VenueName2 = t.VenueName2 ?? string.Empty,
                    USERFIELD1 = t.USERFIELD1,
                    USERFIELD2 = t.USERFIELD2,
                    SUBJECT = t.SUBJECT,
                    INFORMANT = t.INFORMANT,
                    RECIPIENT = t.RECIPIENT,
                    FILEPATH = t.FILEPATH,
                    USERFILEID = t.USERFILEID,
                    AUTHORED = t.AUTHORED,
                    ORIGINALITY = t.ORIGINALITY,
                    DISPLAYNAME = GetDocumentTitle(t.DOCUMENTID.ToString(), (t.USERFILEID ?? "").ToString(), (t.YEAR ?? "").ToString(), (t.TITLE ?? "").ToString().Trim(), (t.EVENTTYPENAME ?? "").ToString(), (t.SubEventName ?? "").ToString(), (t.PLACESUMMARY ?? "").ToString()),
                    ExportDate = t.ExpDate,
                    ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                    ACCESSDATE = t.ACCESSDATE,
                    AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                    THUMBNAIL = (byte[])(Convert.IsDBNull(t.THUMBNAIL) ? null : t.THUMBNAIL),
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    URL = t.URL ?? string.Empty,
                    ROLEDESC = t.ROLEDESC,
                    SUBJECTTYPE = t.SUBJECTTYPE ?? 0,
                    ENTITYTYPE = t.ENTITYTYPE ?? string.Empty,
                    ACTUALNAME1 = t.SUBJECTTYPE == (int)ESubjectType.Person ? (t.ACTUALNAME1 ?? "") : NameByStrID(t.ACTUALNAME1 ?? "", 1, (long)t.SUBJECTTYPE),
                    ACTUALNAME2 = t.SUBJECTTYPE == (int)ESubjectType.Person ? (t.ACTUALNAME2 ?? "") : NameByStrID(t.ACTUALNAME2 ?? "", 2, (long)t.SUBJECTTYPE),
                    ACTUALNAME3 = t.SUBJECTTYPE == (int)ESubjectType.Person ? (t.ACTUALNAME3 ?? "") : NameByStrID(t.ACTUALNAME3 ?? "", 3, (long)t.SUBJECTTYPE),
                    ACTUALNAME4 = t.SUBJECTTYPE == (int)ESubjectType.Person ? (t.ACTUALNAME4 ?? "") : NameByStrID(t.ACTUALNAME4 ?? "", 4, (long)t.SUBJECTTYPE),
                    USERRATING = t.USERRATING ?? 0,
                    AGE = "",
                    SUBJECTDOCUMENTID = t.SUBJECTDOCUMENTID,
                    SHORTLABEL = t.SHORTLABEL,
                    CHILDCOUNT = t.SubjCount ?? 0,
                    COLUMN0 = t.DOCUMENTID.ToString("F0", CultureInfo.InvariantCulture),
                    COLUMN1 = t.USERFILEID,
                    COLUMN2 = StringBuilderHelpers.UpdateEventDesc(t.YEAR, t.EVENTTYPENAME ?? string.Empty, string.IsNullOrEmpty(t.SHORTLABEL) ? t.EVENTTYPENAME + " (Generic)" : t.SHORTLABEL, t.TEMPLATECODE ?? 0, t.SUBJECT, t.SubEventName),
                    COLUMN3 = t.PLACESUMMARY,
                    FILENAME = Path.GetFileName(t.FILEPATH)
                };
                return docOut;
            }).ToList();
        }
    }
}
