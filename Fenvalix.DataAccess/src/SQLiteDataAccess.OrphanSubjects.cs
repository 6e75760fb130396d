/*
 * Lists the subjects that appear in no subject-document link, with their four names read from
 * separate lookup tables and mapped into list-item models.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;               
using System.Runtime.CompilerServices;
using System.Windows;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public IEnumerable<SubjListItemModel> GetOrphanSubjects()
        {
            // The left join to the link subquery, filtered on a null link ID, keeps only subjects
            // with no link row. The name joins are also left joins, so a subject with unset or
            // unmatched name IDs is still returned.
            string query = "SELECT SUBJ.SUBJECTID, SUBJ.SUBJECTTYPE, N1.NAMETEXT AS Name1, " +
                "N2.NAMETEXT AS Name2, N3.NAMETEXT As Name3, N4.NAMETEXT As Name4, " +
                "SUBJ.NAMEID1, SUBJ.NAMEID2, SUBJ.NAMEID3, SUBJ.NAMEID4 " +
                "FROM SUBJECT SUBJ " +
                "LEFT JOIN NAME1LOOKUP N1 ON SUBJ.NAMEID1 = N1.NAMEID " +
                "LEFT JOIN NAME2LOOKUP N2 ON SUBJ.NAMEID2 = N2.NAMEID " +
                "LEFT JOIN NAME3LOOKUP N3 ON SUBJ.NAMEID3 = N3.NAMEID " +
                "LEFT JOIN NAME4LOOKUP N4 ON SUBJ.NAMEID4 = N4.NAMEID " +
                "LEFT JOIN (SELECT SUBJECTDOCUMENTLINK.SUBJECTID AS SUBJECTID " +
                "FROM SUBJECTDOCUMENTLINK) as USDL ON SUBJ.SUBJECTID = USDL.SUBJECTID " +
                "WHERE USDL.SUBJECTID IS NULL; ";


            // A null name ID gives an empty string. A set ID with no lookup row leaves that name
            // null. A null SUBJECTID gives 0 in SUBJECTID, while ID keeps the raw value.
            return _ClzConnection.Query(query).Select(subj => new SubjListItemModel
            {
                ID = subj.SUBJECTID,
                SUBJECTID = subj.SUBJECTID ?? 0,
                SUBJECTTYPE = subj.SUBJECTTYPE,
                Name1 = subj.NAMEID1 != null ? subj.Name1 : "",
                Name2 = subj.NAMEID2 != null ? subj.Name2 : "",
                Name3 = subj.NAMEID3 != null ? subj.Name3 : "",
                Name4 = subj.NAMEID4 != null ? subj.Name4 : "",
            });
        }
        
    }
}
