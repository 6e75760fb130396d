using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Events/Documents
        /// <summary>
        /// retrieves List of principal subjects
        /// </summary>
        public string GetPrincipalSubjectsForEvent(BaseListItemModel evt, bool showActual, long exclSubjID)
        {
            //
            // NOTE:  If there are multiple principal subjects of the same type, the order by cannot exepect SequenceNo
            //
            string queryString = "SELECT eva.DOCUMENTID, eva.SUBJECTTYPE as SubjTypeCode,  eva.SUBJECTID, eva.ISPRINCIPAL,  "
                + " (CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1, "
                + " (CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2, "
                + " doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2, s.ALTERNATEID, s.ALTFIELD1, s.ALTFIELD2, "
                + "     SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, "
                + "     S.NAMEID1, S.NAMEID2, S.NAMEID3, S.NAMEID4, S.SUBJECTTYPE as SubjType, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4 "
                + "FROM EVENTASSERTION eva "
                + "    INNER JOIN EVENT evt ON evt.EVENTID = eva.EVENTID "
                + "    LEFT JOIN SUBJECT S on eva.SUBJECTID = S.SUBJECTID "
                + "    LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) "
                + "    LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) "
                + "    LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) "
                + "    LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) "
                + "    LEFT JOIN DOCUMENT doc ON eva.DOCUMENTID = doc.DOCUMENTID AND evt.DOCUMENTID = doc.DOCUMENTID "
                + "    LEFT JOIN SUBJECTDOCUMENTLINK SD ON eva.DOCUMENTID = SD.DOCUMENTID AND eva.SUBJECTID = SD.SUBJECTID "
                + "    LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID "
                + "    LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID "
                + "    LEFT JOIN TEMPLATE ON doc.TEMPLATECODE = TEMPLATE.TEMPLATECODE "
                + "WHERE eva.EVENTID = @EventId "
                + "ORDER BY eva.SEQUENCENO;";  

            // Dapper returns dynamic rows, so each column is read by name and may be null; the ??
            // fallbacks turn a missing SUBJECT, DOCUMENT or link row from the LEFT JOINs into 0 or
            // an empty string. ISPRINCIPAL is read by its exact column name, and any
            // nonzero value counts as principal. The DOCUMENT join requires the assertion's
            // document to be the event's own, so assertions from other documents get empty
            // USERFILEID fields. Rows keep SEQUENCENO order, and Select is deferred, so the query
            // runs only when the result is enumerated.
            var subjects = _ClzConnection.Query(queryString, new { @EventId = evt.ID })
                                .Select(subj => new BaseListItemModel
                                {
                                    ID = subj.SUBJECTID ?? 0,
                                    Parent = evt,
                                    IsPrincipalSubj = (subj.ISPRINCIPAL == 0 ? false : true),
                                    ALTERNATEID = subj.ALTERNATEID ?? string.Empty,
                                    ALTFIELD1 = subj.ALTFIELD1 ?? string.Empty,
                                    ALTFIELD2 = subj.ALTFIELD2 ?? string.Empty,
                                    USERFILEID = subj.USERFILEID ?? string.Empty,
                                    USERFIELD1 = subj.USERFIELD1 ?? string.Empty,
                                    USERFIELD2 = subj.USERFIELD2 ?? string.Empty,
                                    DISPLAYNAME = StringBuilderHelpers.BuildActualNameStr(subj.ACTUALNAME1, subj.ACTUALNAME2, subj.ACTUALNAME3, subj.ACTUALNAME4, "", ""),
                                    TempStr = StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SubjType ?? 0)
                                }
                );

            // Filtering by showActual and exclSubjID happens in GetPrincipalSubjects, not in SQL,
            // so every assertion row for the event is fetched. DISPLAYNAME carries the names as
            // recorded in the document, and TempStr carries the subject's standard names, letting
            // the caller choose either. A subject with no document link gets null actual names for
            // types 1 and empty strings otherwise.
            return GetPrincipalSubjects(subjects, showActual, exclSubjID);
        }
        #endregion
    }
}
