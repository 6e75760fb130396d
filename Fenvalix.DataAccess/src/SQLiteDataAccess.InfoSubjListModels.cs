/*
 * Reads subject–document links together with their subject, document, template, name, role, event
 * type, place and source lookups, and turns each row into an InfoSubjListModel. One SQL statement
 * gathers every column, Dapper returns the rows as dynamic objects, and a LINQ Select maps each
 * one. The mapping replaces nulls from the outer joins with empty strings or zero, and builds
 * display text with the TextUtils and StringBuilderHelpers helpers.
 */
using Fenvalix.Common;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Windows;
using Dapper;
using static Fenvalix.Common.TextUtils;
using static Fenvalix.Common.StringBuilderHelpers;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns one model per link row. The rows are sorted by DocID and then LineNo, so all
        /// links of a document sit together in line order.
        /// </summary>
        public IEnumerable<InfoSubjListModel> GetInfoSubjListModels()
        {
            string sql = string.Empty;
            IEnumerable<InfoSubjListModel> results = null;

            // Every lookup is a LEFT JOIN, except TEMPLATE, which is an INNER JOIN. A link whose
            // document has no matching TEMPLATECODE is therefore dropped rather than returned with
            // null template fields.
            sql = "SELECT d.DOCUMENTID AS DocID, d.YEAR AS Year, d.USERFILEID AS PFNo, d.SUBJECT as Subject, t.TITLE AS TemplateType, t.SHORTLABEL AS ShortType, t.TEMPLATECODE as TemplateCode," +
            " s.SUBJECTID AS SubjectID, s.ALTERNATEID AS AltID, s.ALTFIELD1 AS UserID1, s.ALTFIELD2 AS UserID2, s.SUBJECTTYPE AS SubjectType, nl1.NAMETEXT AS SubjectSurname, nl2.NAMETEXT AS SubjectGivenNames, " +
            " nl3.NAMETEXT AS SubjectPrefix, nl4.NAMETEXT AS SubjectSuffix, etl.EVENTTYPENAME AS EventType, etl.NUMPRINCIPALS AS NumPrincipals, rl.ROLEDESCRIPTOR AS Role, lvl.VALUE AS SubEventType, sdl.ISPRINCIPALSUBJECT AS IsPrincipal, " +
            " sdl.ACTUALNAME1 AS ActualSurname, sdl.ACTUALNAME2 AS ActualGivenNames, sdl.ACTUALNAME3 AS ActualPrefix, sdl.ACTUALNAME4 AS ActualSuffix, sdl.DETAILLINEID AS LineNo, " +
            " pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, d.PLACESUMMARY as PLACESUMMARY," +
            " src.SOURCELABEL AS SourceLabel, src.SOURCETITLE AS SourceTitle " +
            " FROM SUBJECTDOCUMENTLINK sdl LEFT JOIN SUBJECT s ON s.SUBJECTID = sdl.SUBJECTID LEFT JOIN DOCUMENT d ON d.DOCUMENTID = sdl.DOCUMENTID" +
            " INNER JOIN TEMPLATE t ON t.TEMPLATECODE = d.TEMPLATECODE LEFT JOIN NAME1LOOKUP nl1 ON nl1.NAMEID = s.NAMEID1 LEFT JOIN NAME2LOOKUP nl2 ON nl2.NAMEID = s.NAMEID2" +
            " LEFT JOIN NAME3LOOKUP nl3 ON nl3.NAMEID = s.NAMEID3 LEFT JOIN NAME4LOOKUP nl4 ON nl4.NAMEID = s.NAMEID4 LEFT JOIN ROLELOOKUP rl ON rl.ROLECODE = sdl.ROLECODE LEFT JOIN EVENTTYPELOOKUP etl ON etl.EVENTTYPECODE = d.EVENTTYPECODE" +
            " LEFT JOIN LISTVALUELOOKUP lvl ON lvl.LISTVALUEID = d.SUBEVENTID LEFT JOIN PLACEPART pp0 ON d.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON d.ADM1PLACEPARTID = pp1.PLACEPARTID" +
            " LEFT JOIN PLACEPART pp2 ON d.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON d.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON d.ADM4PLACEPARTID = pp4.PLACEPARTID" +
            " LEFT JOIN PLACEPART pp5 ON d.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN SOURCE src ON src.SOURCEID = d.SOURCEID" +
            " ORDER BY DocID, LineNo; ";

            // Dapper's commandTimeout is in seconds. The Select is deferred, so the mapping below
            // runs when the caller enumerates the result, and runs again on each further
            // enumeration.
            results = _ClzConnection.Query(sql, commandTimeout: 60)
                .Select(t =>
                {
                    var resultModel = new InfoSubjListModel();

                    resultModel.DocumentID = t.DocID;
                    resultModel.TemplateType = t.TemplateType;
                    // Null lookup values are passed as empty strings, and the helper's result is
                    // trimmed.
                    resultModel.ShortTemplateTitle = TextUtils.UpdateShortEventDesc(t.EventType ?? "", t.ShortType ?? "", t.SubEventType ?? "").Trim();
                    // When the template has no short label, the event type with " (Generic)"
                    // appended is used instead. For example, EventType "Birth" with a null
                    // ShortType passes "Birth (Generic)". A missing TemplateCode is passed as 0.
                    resultModel.DocumentTitle = StringBuilderHelpers.UpdateEventDesc(t.Year, t.EventType ?? string.Empty,
                        string.IsNullOrEmpty(t.ShortType) ? t.EventType + " (Generic)" : t.ShortType.Trim(),
                        t.TemplateCode ?? 0, t.Subject, t.SubEventType);
                    resultModel.SourceTitle = t.SourceTitle;
                    resultModel.SourceLabel = t.SourceLabel;
                    resultModel.Year = t.Year;
                    resultModel.EventType = t.EventType;
                    resultModel.SubEventType = t.SubEventType;

                    // Only country and the first three administrative divisions are kept as
                    // separate fields, but all six place parts feed PlaceSummaryRev below.
                    resultModel.Country = (t.PName0 ?? string.Empty);

                    resultModel.AdminDiv1 = (t.PName1 ?? string.Empty);
                    resultModel.AdminDiv2 = (t.PName2 ?? string.Empty);
                    resultModel.AdminDiv3 = (t.PName3 ?? string.Empty);
                    resultModel.PlaceSummary = (t.PLACESUMMARY ?? string.Empty);
                    // PlaceSummaryRev is built from the joined place parts, unlike PlaceSummary,
                    // which is the text stored on the document.
                    resultModel.PlaceSummaryRev = TextUtils.BuildPlaceName(t.PName0 ?? string.Empty, t.PName1 ?? string.Empty, t.PName2 ?? string.Empty, t.PName3 ?? string.Empty, t.PName4 ?? string.Empty, t.PName5 ?? string.Empty);

                    resultModel.PersonalFileNum = (t.PFNo ?? string.Empty);

                    resultModel.SubjectID = t.SubjectID ?? 0;
                    resultModel.AlternateID = t.AltID ?? string.Empty;
                    resultModel.USERFIELD1 = t.UserID1 ?? string.Empty;
                    resultModel.USERFIELD2 = t.UserID2 ?? string.Empty;
                    // SubjectID and SubjectType come from a LEFT JOIN, so a link with no matching
                    // subject yields null here, which is taken as 0.
                    resultModel.SubjectType = ((Fenvalix.Common.ESubjectType)(t.SubjectType ?? 0)).MemberName();
                    // The same coalesced value supplies both the enum name above and this numeric
                    // ID, so the two always agree.
                    resultModel.SubjectTypeID = (int)(t.SubjectType ?? 0);
                    resultModel.SubjectSurname = (t.SubjectSurname ?? string.Empty);
                    resultModel.SubjectGivenNames = (t.SubjectGivenNames ?? string.Empty);
                    resultModel.SubjectPrefix = (t.SubjectPrefix ?? string.Empty);
                    resultModel.SubjectSuffix = (t.SubjectSuffix ?? string.Empty);
                    // The display name is built from the subject's looked-up name parts, formatted
                    // according to the subject type.
                    resultModel.SubjectName = TextUtils.BuildLastFirstName(t.SubjectSurname ?? string.Empty, t.SubjectGivenNames ?? string.Empty, t.SubjectPrefix ?? string.Empty, t.SubjectSuffix ?? string.Empty,
                        (Fenvalix.Common.ESubjectType)(t.SubjectType ?? 0));
                    // A link counts as principal when the event type declares zero principals, or
                    // when the link's flag is present and nonzero. For example, NumPrincipals 2
                    // with a null flag gives false, and NumPrincipals 0 gives true whatever the
                    // flag holds.
                    resultModel.IsPrincipal = (t.NumPrincipals == 0) || !((t.IsPrincipal == null) || (t.IsPrincipal == 0));

                    resultModel.Role = t.Role ?? string.Empty;
                    resultModel.ActualSurname = t.ActualSurname ?? string.Empty;
                    resultModel.ActualGivenNames = t.ActualGivenNames ?? string.Empty;
                    resultModel.ActualPrefix = t.ActualPrefix ?? string.Empty;
                    resultModel.ActualSuffix = t.ActualSuffix ?? string.Empty;
                    // The name as written on the document is formatted with the subject's type
                    // from SUBJECT, not with any value from the link row.
                    resultModel.ActualName = TextUtils.BuildLastFirstName(t.ActualSurname ?? string.Empty, t.ActualGivenNames ?? string.Empty, t.ActualPrefix ?? string.Empty, t.ActualSuffix ?? string.Empty,
                        (Fenvalix.Common.ESubjectType)(t.SubjectType ?? 0));

                    return resultModel;
                });

            if (results == null)
            {
                // An empty list is returned in place of null, so callers can enumerate the result
                // without a null check.
                results = new List<InfoSubjListModel>();
            }

            return results;
        }
    }
}
