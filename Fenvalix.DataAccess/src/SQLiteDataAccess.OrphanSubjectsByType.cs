/*
 * Lists subjects of one type that no document link references, with their four name texts. The
 * type picks one of two SQL queries that drop every subject whose ID appears in a derived set of
 * linked IDs. Dapper reads the rows as dynamic objects, and a LINQ projection turns each into a
 * list-item model. For persons, EXTERNALSYNC IDs with CLOOZRECTYPE 1 also count as linked.
 */
using System.Linq;
using System.Collections.Generic;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Security.Cryptography;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public IEnumerable<SubjListItemModel> GetOrphanSubjects(int subjectType)
        {
            string strSelect;

            // LEFT JOIN plus USDL.SUBJECTID IS NULL keeps only subjects with no matching linked
            // ID. UNION also removes duplicate IDs from that set.
            if (subjectType == (int)ESubjectType.Person)
                strSelect = "SELECT SUBJ.SUBJECTID AS SUBJECTID, SUBJ.SUBJECTTYPE AS SUBJECTTYPE, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N1.NAMEID AS NAMEID1, " +
                            "N2.NAMEID AS NAMEID2, N3.NAMETEXT As Name3, N4.NAMETEXT As Name4, SUBJ.NAMEID1, SUBJ.NAMEID2, SUBJ.NAMEID3, SUBJ.NAMEID4 FROM SUBJECT SUBJ " +
                            "LEFT JOIN NAME1LOOKUP N1 ON SUBJ.NAMEID1 = N1.NAMEID LEFT JOIN NAME2LOOKUP N2 ON SUBJ.NAMEID2 = N2.NAMEID LEFT JOIN NAME3LOOKUP N3 ON SUBJ.NAMEID3 = N3.NAMEID " +
                            "LEFT JOIN NAME4LOOKUP N4 ON SUBJ.NAMEID4 = N4.NAMEID LEFT JOIN (SELECT SUBJECTDOCUMENTLINK.SUBJECTID AS SUBJECTID " +
                            "FROM SUBJECTDOCUMENTLINK UNION SELECT EXTERNALSYNC.CLOOZID AS SUBJECTID FROM EXTERNALSYNC WHERE EXTERNALSYNC.CLOOZRECTYPE = 1 ) AS USDL ON SUBJ.SUBJECTID = USDL.SUBJECTID " +
                            "WHERE USDL.SUBJECTID IS NULL AND SUBJ.SUBJECTTYPE = @SUBJTYPE; ";
            else
                strSelect = "SELECT SUBJ.SUBJECTID AS SUBJECTID, SUBJ.SUBJECTTYPE, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT As Name3, N4.NAMETEXT As Name4, SUBJ.NAMEID1, SUBJ.NAMEID2, " +
                            "SUBJ.NAMEID3, SUBJ.NAMEID4 FROM SUBJECT SUBJ LEFT JOIN NAME1LOOKUP N1 ON SUBJ.NAMEID1 = N1.NAMEID LEFT JOIN NAME2LOOKUP N2 ON SUBJ.NAMEID2 = N2.NAMEID " +
                            "LEFT JOIN NAME3LOOKUP N3 ON SUBJ.NAMEID3 = N3.NAMEID LEFT JOIN NAME4LOOKUP N4 ON SUBJ.NAMEID4 = N4.NAMEID " +
                            "LEFT JOIN (SELECT SUBJECTDOCUMENTLINK.SUBJECTID AS SUBJECTID FROM SUBJECTDOCUMENTLINK) as USDL ON SUBJ.SUBJECTID = USDL.SUBJECTID WHERE USDL.SUBJECTID IS NULL " +
                            "AND SUBJ.SUBJECTTYPE = @SUBJTYPE; ";

            // Bound as @SUBJTYPE, so only rows with exactly this SUBJECTTYPE come back.
            var subjTypeParam = new { SUBJTYPE = subjectType };

            // The projection is deferred, so new models are built each time the result is
            // enumerated.
            var retVal =
                from subj in SqlMapper.Query(_ClzConnection, strSelect, subjTypeParam)
                select new SubjListItemModel
                {
                    // ID keeps the raw column value, while SUBJECTID turns null into 0.
                    ID = subj.SUBJECTID,
                    SUBJECTID = (subj.SUBJECTID) ?? 0,
                    SUBJECTTYPE = subj.SUBJECTTYPE,
                    Name1 = (subj.NAMEID1 != null) ? subj.Name1 : "",
                    Name2 = (subj.NAMEID2 != null) ? subj.Name2 : "",
                    Name3 = (subj.NAMEID3 != null) ? subj.Name3 : "",
                    Name4 = (subj.NAMEID4 != null) ? subj.Name4 : ""
                };

            return retVal;
        }
    }
}
