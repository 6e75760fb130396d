/*
 * Fetches the subject heads linked to one document and shapes each into an EarlyCensusObject for
 * display. A single SQL query joins the link rows to their subject, document and name-lookup rows.
 * The rows are then mapped to objects that carry a display name, extended subject info, location
 * and census year. If the document has no usable year, the user is alerted and no subjects are
 * returned.
 */
namespace Fenvalix.DataAccess
{
    using Fenvalix.Common;
    using Fenvalix.Models;
    using Dapper;
    using Devart.Data.SQLite;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// GetEarlyCensusSubjectHeads - Get Subject heads for HOH and Indexed-Record Census record types using infodocid
        /// </summary>
        /// <param name="InfoRecID">Information DOCID of the document the Subjects are due to</param>
        public IEnumerable<EarlyCensusObject> GetEarlyCensusSubjectHeads(long InfoRecID)
        {
            // For SUBJECTTYPE 1 the link's stored ACTUALNAME1/2 text is used as is. For other
            // types that value is treated as a NAMEID, replaced by the lookup text, or by '' when
            // it has no match. LEFT JOINs keep links that lack a subject or document row, so
            // subject columns such as SUBJECTID can come back null.
            string q = @"SELECT  SD.DOCUMENTID as DOCUMENTID, SD.SUBJECTID, SD.SUBJECTDOCUMENTID as subjDocID, " +
            @"(CASE S.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1, " +
            @"(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2, " +
            @"SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, " +
            @"N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, " +
            @"S.ALTERNATEID, S.SUBJECTTYPE, d.YEAR as docYear, d.TEMPLATECODE, " +
            @"S.EVENT1DATE as EVENT1DATE, S.EVENT1LOCATION as EVENT1LOCATION, S.EVENT1SORTDATE as EVENT1SORTDATE, S.SEX as SEX, " +
            @"S.EVENT2DATE as EVENT2DATE, S.EVENT2LOCATION as EVENT2LOCATION, S.EVENT2SORTDATE as EVENT2SORTDATE, " +
            @"S.NICKNAME as NICKNAME, S.EVENT3DATE as EVENT3DATE, S.EVENT3LOCATION as EVENT3LOCATION, " +
            @"S.EVENT3SORTDATE as EVENT3SORTDATE, " +
            @"SD.LINE, SD.PAGE, d.PLACESUMMARY " + 
            @"FROM SUBJECTDOCUMENTLINK SD " +
            @"LEFT JOIN SUBJECT S on SD.SUBJECTID = S.SUBJECTID " +
            @"LEFT JOIN DOCUMENT d on SD.DOCUMENTID = d.DOCUMENTID " +
            @"LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) " +
            @"LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) " +
            @"LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) " +
            @"LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) " +
            @"LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID " +
            @"LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID " +
            @"WHERE SD.DOCUMENTID = @docID;";

            // Name falls back to the looked-up Name1..Name4 only when both ACTUALNAME1 and
            // ACTUALNAME2 are blank. For example, "" and " " use the lookups, while "Ann" and ""
            // use the actual names. The Select is lazy, so Count, First and each later enumeration
            // by the caller rerun this projection, including GetCensusYear.
            var result = _ClzConnection.Query(q, new { docID = InfoRecID }).Select(head => new EarlyCensusObject
            {
                Name = string.IsNullOrWhiteSpace(head.ACTUALNAME1) && string.IsNullOrWhiteSpace(head.ACTUALNAME2)
                    ? StringBuilderHelpers.BuildActualNameStr(head.Name1,
                        head.Name2,
                        head.Name3,
                        head.Name4, "", "")
                    : StringBuilderHelpers.BuildActualNameStr(head.ACTUALNAME1,
                        head.ACTUALNAME2,
                        head.ACTUALNAME3,
                        head.ACTUALNAME4, "", ""),
                SubjInfo = StringBuilderHelpers.BuildExtdNameStr(head.Name1,
                    head.Name2,
                    head.Name3,
                    head.Name4,
                    head.EVENT1SORTDATE,
                    head.EVENT2SORTDATE,
                    head.EVENT3SORTDATE,
                    head.SUBJECTID ?? 0, head.SUBJECTTYPE),
                Location = head.PLACESUMMARY ?? string.Empty,
                SubjDocID = head.subjDocID,
                SubjectID = head.SUBJECTID,
                TemplateID = head.TEMPLATECODE,
                InfoRecID = head.DOCUMENTID,
                Year = GetCensusYear(head.docYear, head.TEMPLATECODE),
                ID = head.subjDocID,
                Level = 2,
                ChildCount = 0,
            });

            // Every row shares the one DOCUMENTID, and so the same docYear and TEMPLATECODE
            // inputs. That is why only the first row's Year is checked.
            if (result != null && result.Count() > 0)
            {
                // if the year is -1 - this will need to be fixed. Return without any subject records. The user will have to fix the Year and refresh the View.
                var firstResult = result.First();
                if (firstResult.Year == -1)
                {
                    // The alert names the document by InfoRecID and is owned by the application's
                    // main window.
                    _DialogService.ShowAlertMessage($"Generic Head of Household record {firstResult.InfoRecID} is missing a Year designation.", "Information Record Skipped", System.Windows.Application.Current.MainWindow);
                    // Callers get null here, not an empty sequence, so they must test for null
                    // before enumerating.
                    return null;
                }
            }
            // When the document has no links, this is an empty sequence and no alert is shown.
            return result;
        }
    }
}
