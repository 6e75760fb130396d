/*
 * Loads one document by its ID, together with display names resolved from related lookup tables,
 * and returns it as a DocListItemModel for showing results. GetDocResultInfo first asks
 * GetPrimaryExternalID for the sync file ID, then runs one parameterised query through Dapper that
 * yields dynamic rows. Each row is projected into the model by way of the TextUtils,
 * DateTimeUtils, ClzDateResources, TrimtoFirstLine and GetDocumentTitle helpers. Nothing is
 * written back, and no state is kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix.Common;
using System.IO;
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
	{
        /// <summary>
        /// Builds the result entry for a single document ID. Because it ends in First(), it throws
        /// InvalidOperationException when no DOCUMENT row matches, so callers must pass an existing
        /// ID.
        /// </summary>
        public DocListItemModel GetDocResultInfo(long documentID)
        {
            var sql = string.Empty;

            // A null primary external ID becomes the default value of its type. The EXTERNALSYNC
            // join then matches only sync rows whose SYNCFILEID equals that default, and
            // ExportDate stays null otherwise.
            var PrimaryExternalID = this.GetPrimaryExternalID().GetValueOrDefault();

            // Every join is a LEFT JOIN, so a document with no template, event type, venue, place
            // part, source or repository still returns its row, with those name columns set to
            // NULL. The repository join goes through the source, so a document without a source
            // has no repository name either. THUMBNAIL is selected as a literal NULL, so image
            // data is never loaded by this query.
            sql = @"SELECT TEMPLATE.[TITLE], DOCUMENT.*, " +
                        "pp0.PLACENAME AS PName0, " +
                        "pp1.PLACENAME AS PName1, " +
                        "lvl1.VALUE as VenueName1, " +
                        "lvl2.VALUE as VenueName2, " +
                        "SY.UPDATEDDATE as ExpDate, " +
                        "pp2.PLACENAME as PName2, " +
                        "pp3.PLACENAME AS PName3, " +
                        "pp4.PLACENAME AS PName4, " +
                        "NULL AS THUMBNAIL, " +
                        "lvl.VALUE AS SubEventName, " +
                        "pp5.PLACENAME as PName5, " +
                        "etl.EVENTTYPENAME, " +
                        "TEMPLATE.SHORTLABEL AS SHORTLABEL, " +
                        "repos.REPOSITORYNAME as ReposName, " +
                        "src.SOURCELABEL as SrcLabel, " +
                        "src.SOURCETITLE as SrcTitle " +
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
                        "LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID " +
                        "LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID " +
                        "LEFT JOIN EXTERNALSYNC SY ON (DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +
                        "WHERE DOCUMENT.DOCUMENTID = @DOCID ; ";

            // When the joins return more than one row, only the first is kept. Missing lookup
            // names map to empty strings and missing place-part IDs map to 0. For example, a row
            // with no ADM3PLACEPARTID gives Adm3ID = 0 and AdminDiv3 = "". TEMPLATETITLE uses the
            // trimmed template title only when there is no sub-event name; otherwise it is built
            // from the event type, short label and sub-event name. MonthName is filled only for a
            // month greater than zero, so a stored 0 or NULL gives an empty string. DISPLAYNAME is
            // built by GetDocumentTitle from the same values, each turned into a string first.
            DocListItemModel dl = _ClzConnection.Query(sql,
                        new { PRIMEID = PrimaryExternalID, DOCID = documentID })
                .Select(t => new DocListItemModel()
                {
                    DOCUMENTID = t.DOCUMENTID,
                    TEMPLATECODE = t.TEMPLATECODE ?? 0,
                    TEMPLATETITLE = string.IsNullOrEmpty(t.SubEventName) ? (t.TITLE ?? "").Trim() : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.SHORTLABEL ?? "", t.SubEventName ?? ""),
                    SourceLabel = t.SrcLabel,
                    SourceTitle = t.SrcTitle,
                    RepositoryName = t.ReposName,
                    DESCRIPTION = TrimtoFirstLine((string)t.DESCRIPTION),
                    YEAR = t.YEAR,
                    DAY = t.DAY,
                    MonthName = (t.MONTH != null && t.MONTH > 0) ? ClzDateResources.GetMonthAbbr(t.MONTH, EDateLanguage.dlEnglish) : string.Empty,
                    DocumentDate = TextUtils.BuildDateStr(t.YEAR, t.MONTH, t.DAY),
                    SORTDATE = t.SORTDATE,
                    REMARKS = t.REMARKS,
                    ALTERNATEID = (t.USERFILEID ?? "").ToString(),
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
                    PLACESUMMARY = t.PLACESUMMARY ?? string.Empty,
                    USERRATING = t.USERRATING ?? 0L,
                    AUTHORED = t.AUTHORED,
                    ORIGINALITY = t.ORIGINALITY,
                    SUBJECT = t.SUBJECT,
                    INFORMANT = t.INFORMANT,
                    RECIPIENT = t.RECIPIENT,
                    FILEPATH = t.FILEPATH,
                    DISPLAYNAME = GetDocumentTitle(
                                t.DOCUMENTID.ToString(),
                                (t.USERFILEID ?? "").ToString(),
                                (t.YEAR ?? "").ToString(),
                                (t.TITLE ?? "").ToString().Trim(),
                                (t.EVENTTYPENAME ?? "").ToString(),
                                (t.SubEventName ?? "").ToString(),
                                (t.PLACESUMMARY ?? "").ToString()),
                    ExportDate = t.ExpDate,
                    ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                    ACCESSDATE = t.ACCESSDATE,
                    URL = t.URL ?? "",
                    THUMBNAIL = (byte[])(Convert.IsDBNull(t.THUMBNAIL) ? null : t.THUMBNAIL),
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    FILENAME = Path.GetFileName(t.FILEPATH)
                }).ToList().First() as DocListItemModel;

            // Returns the fully mapped model, never null, since an empty result has already thrown
            // in First().
            return dl;
        } //Get Result Information 
	}
}
