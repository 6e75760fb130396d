/*
 * Loads the list rows shown for one source's documents and fills in their principal-subject
 * summary. One SQL query joins each document to its template, event type, list values, place parts
 * and export-sync row. Dapper maps each result row to a SourceInfoRecListModel. A second pass then
 * runs one subject query per document to set the principals text and the subject count.
 */
using System.Collections.Generic;
using System.Data;
using System;
using Fenvalix.DataAccess;
using Devart.Data.SQLite;
using Fenvalix.Models;
using Fenvalix.Common;
using System.Linq;
using System.Data.Common;
using Dapper;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        
        /// <summary>
        /// Returns one model per DOCUMENT row whose SOURCEID equals sourceID, ordered by
        /// DOCUMENTID. It returns an empty list when the source has no documents.
        /// </summary>
        public List<SourceInfoRecListModel> GetInfoRecListForSourceID(long sourceID)
        {
            // Every join is LEFT, so a document still appears when its template, lookups, places
            // or sync row are missing, and those columns then come back NULL. THUMBNAIL is
            // selected as a constant NULL, so this list never carries image data. The EXTERNALSYNC
            // join only matches rows with record type 3 for the primary sync file, so each
            // document gets that file's UPDATEDDATE as ExpDate.
            string selectStmt5 = "SELECT TEMPLATE.[TITLE], DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, " +
             "lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, " +
             "SY.UPDATEDDATE as ExpDate, " +
             "pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, NULL AS THUMBNAIL, " +
             "lvl.VALUE AS SubEventName, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, TEMPLATE.SHORTLABEL AS SHORTLABEL FROM DOCUMENT " +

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

             "LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +

             "WHERE DOCUMENT.SOURCEID = {0} ORDER BY DOCUMENT.DOCUMENTID; ";

            // The numeric source ID is formatted into the {0} placeholder, while @PRIMEID stays a
            // named parameter for Dapper to bind.
            string selectStmt4 = string.Format(selectStmt5, (sourceID).ToString());

            // When GetPrimaryExternalID has no value, 0 is bound as PRIMEID.
            var parameters = new { PRIMEID = GetPrimaryExternalID().GetValueOrDefault() };

            // Rows arrive as dynamic objects, so each column is read by name and null text columns
            // become empty strings. TEMPLATETITLE is the trimmed template title unless a sub-event
            // name exists, in which case it is rebuilt from event type, short label and sub-event.
            // MonthName is only looked up for a month above 0, so month 0 or NULL gives an empty
            // string.
            List<SourceInfoRecListModel> objSources = _ClzConnection.Query(selectStmt4, parameters).Select(t => new SourceInfoRecListModel()
            {
                ID = t.DOCUMENTID,
                DOCUMENTID = t.DOCUMENTID,
                TEMPLATECODE = t.TEMPLATECODE,
                TEMPLATETITLE = (string.IsNullOrEmpty(t.SubEventName) ? (t.TITLE ?? "").Trim() : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.SHORTLABEL ?? "", t.SubEventName ?? "")),
                SOURCEID = t.SOURCEID,
                REPOSITORYID = t.REPOSITORYID,
                DESCRIPTION = TrimtoFirstLine((string)t.DESCRIPTION),
                YEAR = t.YEAR,
                DAY = t.DAY,
                MonthName = (t.MONTH != null && t.MONTH > 0)? ClzDateResources.GetMonthAbbr(t.MONTH, EDateLanguage.dlEnglish) : String.Empty,
                DocumentDate = TextUtils.BuildDateStr(t.YEAR, t.MONTH, t.DAY), 
                SORTDATE = t.SORTDATE,
                EventType = t.EVENTTYPENAME ?? String.Empty,
                SubEventType = t.SubEventName ?? String.Empty,
                Country = t.PName0 ?? String.Empty,
                AdminDiv1 = t.PName1 ?? String.Empty,
                AdminDiv2 = t.PName2 ?? String.Empty,
                AdminDiv3 = t.PName3 ?? String.Empty,
                AdminDiv4 = t.PName4 ?? String.Empty,
                AdminDiv5 = t.PName5 ?? String.Empty,
                PLACESUMMARY = t.PLACESUMMARY ?? String.Empty,
                VenueName1 = t.VenueName1 ?? String.Empty,
                VenueName2 = t.VenueName2 ?? String.Empty,
                USERFIELD1 = t.USERFIELD1,
                USERFIELD2 = t.USERFIELD2,
                SUBJECT = t.SUBJECT,
                INFORMANT = t.INFORMANT,
                RECIPIENT = t.RECIPIENT,
                FILEPATH = t.FILEPATH,
                URL = t.URL,
                ALTERNATEID = t.USERFILEID,
                AUTHORED = t.AUTHORED,
                ORIGINALITY = t.ORIGINALITY,
                DISPLAYNAME = GetDocumentTitle(t.DOCUMENTID.ToString(), (t.USERFILEID ?? "").ToString(), (t.YEAR ?? "").ToString(), (t.TITLE ?? "").ToString().Trim(), (t.EVENTTYPENAME ?? "").ToString(), (t.SubEventName ?? "").ToString(), (t.PLACESUMMARY ?? "").ToString()),
                AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                ExportDate = t.ExpDate,
                ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                ACCESSDATE = t.ACCESSDATE,
                THUMBNAIL = (byte[])(Convert.IsDBNull(t.THUMBNAIL) ? null : t.THUMBNAIL),
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE
            }).ToList();

            // This runs one extra subject query for each returned document.
            foreach (SourceInfoRecListModel sourceRecord in objSources)
            {
                var principals = GetSubjectsForDocument(sourceRecord.DOCUMENTID);
                var principalsCount = principals != null ? principals.Count() : 0;
                var primaryPrincipalCount = 0;
                var displayPrincipal = String.Empty;

                // This first pass counts the subjects flagged as principal (ISPRINCIPALSUBJECT =
                // 1). A NULL flag counts as 0.
                foreach (var p in principals)
                {
                    if ((int)(p.ISPRINCIPALSUBJECT ?? 0) == 1)
                        primaryPrincipalCount++;
                }

                // Only principal subjects are named, at most two of them. For example, principals
                // A, B and C give "A" on the first match, "A, B" on the second and "A, B & Others"
                // on the third, and the loop stops there.
                if (principalsCount > 0 && primaryPrincipalCount > 0)
                {
                    var n = 1;
                    foreach (var p in principals)
                    {
                        if ((int)(p.ISPRINCIPALSUBJECT ?? 0) == 1)
                        {
                            // The full name is built from the four name parts according to the
                            // subject's type.
                            var s5 = TextUtils.BuildFullName((string)p.Name1 ?? "", (string)p.Name2 ?? "", (string)p.Name3 ?? "", (string)p.Name4 ?? "", (ESubjectType)p.SUBJECTTYPE);
                            if (n == 1)
                            {
                                displayPrincipal = s5;
                                n++;
                            }
                            else if (n == 2)
                            {
                                displayPrincipal += ", ";
                                displayPrincipal += s5;
                                n++;
                            }
                            else
                            {
                                displayPrincipal += " & Others";
                                break;
                            }
                        }
                    }
                }
                // Principals stays empty when no subject is flagged principal. SubjectCount counts
                // every subject of the document, principal or not.
                sourceRecord.Principals = displayPrincipal;
                sourceRecord.SubjectCount = principalsCount;

            }

            // The models are returned in DOCUMENTID order from the query.
            return objSources;
        }

    }
}
