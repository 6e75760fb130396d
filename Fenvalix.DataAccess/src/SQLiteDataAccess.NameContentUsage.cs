/*
 * Finds every subject record that refers to a given name in one of its four name slots and turns
 * each match into a usage entry. The subject's four name texts are joined in, then passed with its
 * event dates and type to helpers that build the year and description.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Class for data access layer connections to SQLite database.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        public List<ContentUsageModel> GetNameContentUsage(long nameID, int tableNum)
        {
            // A zero or negative ID skips the query, so the caller gets null rather than an empty
            // list.
            if (nameID > 0)
            {
                // tableNum is spliced into the column name, so 3 filters on s.NAMEID3; LEFT JOINs
                // keep subjects whose other name slots lack a lookup row, leaving those NAMETEXT
                // values null.
                string sqlSelectString = string.Format("SELECT s.SUBJECTID, s.SUBJECTTYPE, s.ALTERNATEID, s.EVENT1DATE, s.EVENT2DATE, s.EVENT3DATE, s.OTHERSURNAMES, s.EVENT1SORTDATE, n1.NAMETEXT AS NAMETEXT1, n2.NAMETEXT AS NAMETEXT2, n3.NAMETEXT AS NAMETEXT3, n4.NAMETEXT AS NAMETEXT4 FROM SUBJECT s LEFT JOIN NAME1LOOKUP n1 ON n1.NAMEID = s.NAMEID1 LEFT JOIN NAME2LOOKUP n2 ON n2.NAMEID = s.NAMEID2 LEFT JOIN NAME3LOOKUP n3 ON n3.NAMEID = s.NAMEID3 LEFT JOIN NAME4LOOKUP n4 ON n4.NAMEID = s.NAMEID4 WHERE s.NAMEID{0} = @nameid; ", tableNum.ToString());

                // Dapper's untyped Query yields dynamic rows whose members are the selected column
                // aliases.
                var ret = _ClzConnection.Query(sqlSelectString, new { nameid = nameID });

                return (from t in ret
                        select new ContentUsageModel
                        {
                            RecType = EUsageTableType.SUBJECT,
                            ID = t.SUBJECTID,
                            UserLabel = t.ALTERNATEID,
                            Type = ((ESubjectType)t.SUBJECTTYPE).MemberName(),
                            Year = this.BuildSubjectYear(t.EVENT1SORTDATE),
                            Desc = BuildSubjectDesc(t.NAMETEXT1, t.NAMETEXT2, t.NAMETEXT3, t.NAMETEXT4, t.EVENT1DATE, t.EVENT2DATE, t.EVENT3DATE, (ESubjectType)t.SUBJECTTYPE, t.OTHERSURNAMES)
                        }).ToList();
            }
            return null;
        }
    }
}
