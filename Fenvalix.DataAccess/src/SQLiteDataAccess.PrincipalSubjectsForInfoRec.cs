/*
 * Reads every subject-to-document link row together with its subject, document and name lookup
 * rows, and turns each into a list item model. Dapper returns the rows as dynamic objects, and a
 * LINQ Select maps each one to a model carrying IDs, alternate and user fields, the principal flag
 * and two name strings built by the string helpers.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Linq;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region public queries
        public IEnumerable<Fenvalix.Common.BaseListItemModel> GetPrincipalSubjectsForInfoRec()
        {
            // For subject type 1, the ACTUALNAME1 and ACTUALNAME2 values on the link row are used
            // directly. For other types, those values are treated as name IDs and looked up
            // through NP1 and NP2, falling back to an empty string. Unlike N1 to N4, the NP joins
            // do not match on subject type. Every join is a LEFT JOIN, so a link row is kept even
            // when its subject, document or name lookups are missing.
            string strSQL = "SELECT SD.DOCUMENTID, SD.SUBJECTID, SD.ISPRINCIPALSUBJECT, " +
                "(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1, " +
                "(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2, " +
                "SD.ACTUALNAME3 as ACTUALNAME3, " +
                "SD.ACTUALNAME4 as ACTUALNAME4, " +
                "doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2, " +
                "s.ALTERNATEID, s.ALTFIELD1, s.ALTFIELD2, S.NAMEID1, S.NAMEID2, S.NAMEID3, S.NAMEID4, S.SUBJECTTYPE as SubjType, " +
                "N1.NAMETEXT AS Name1, " +
                "N2.NAMETEXT AS Name2, " +
                "N3.NAMETEXT AS Name3, " +
                "N4.NAMETEXT AS Name4 " +
                "FROM SUBJECTDOCUMENTLINK SD LEFT JOIN SUBJECT S on SD.SUBJECTID = S.SUBJECTID " +
                "LEFT JOIN DOCUMENT doc on SD.DOCUMENTID = doc.DOCUMENTID " +
                "LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) " +
                "LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) " +
                "LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) " +
                "LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) " +
                "LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID " +
                "LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID;";

            // Columns from the left-joined tables can come back null, so each one is given a
            // fallback of 0 or an empty string.
            var result = _ClzConnection.Query(strSQL).Select(subj => new Fenvalix.Common.BaseListItemModel
            {
                ID = subj.SUBJECTID ?? 0,
                DocID = subj.DOCUMENTID ?? 0,
                ALTFIELD1 = subj.ALTFIELD1 ?? "",
                ALTFIELD2 = subj.ALTFIELD2 ?? "",
                ALTERNATEID = subj.ALTERNATEID ?? "",
                USERFILEID = subj.USERFILEID ?? "",
                USERFIELD1 = subj.USERFIELD1 ?? "",
                USERFIELD2 = subj.USERFIELD2 ?? "",
                Parent = null,
                IsPrincipalSubj = !(subj.ISPRINCIPALSUBJECT == 0),
                DISPLAYNAME = Common.StringBuilderHelpers.BuildActualNameStr(subj.ACTUALNAME1, subj.ACTUALNAME2, subj.ACTUALNAME3, subj.ACTUALNAME4, "", ""),
                TempStr = Common.StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SubjType ?? 0)
            }
        );
            // The Select runs lazily, so the models are rebuilt each time the caller enumerates
            // the result.
            return result;
        }
        #endregion
    }
}
