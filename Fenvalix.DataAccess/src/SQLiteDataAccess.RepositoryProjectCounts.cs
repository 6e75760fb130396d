/*
 * Builds tree-map items counting sources per repository and research objectives per project, each
 * from one SQL query on the shared _ClzConnection, with Dapper's dynamic rows mapped to
 * TreeMapInfoModel, largest count first.
 */
using Fenvalix.Common;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Contains all the data access logic to get data
    /// from an SQLite DB.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        public List<TreeMapInfoModel> ReposCountData(int maxItems)
        {
            // LEFT JOIN keeps repositories with no sources, where COUNT over the null SOURCEID
            // gives 0; repositories with an ID of 0 or below are left out.
            string sql =
                              "SELECT R.REPOSITORYID, " +
                              "       R.REPOSITORYNAME AS RTEXT, " +
                              "       'Repositories' AS RGROUP, " +
                              "       COUNT(SRC.SOURCEID) AS RCOUNT " +
                              "FROM REPOSITORY R LEFT JOIN SOURCE SRC ON R.REPOSITORYID = SRC.REPOSITORYID " +
                              "WHERE R.REPOSITORYID > 0 " +
                              "GROUP BY R.REPOSITORYID " +
                              "ORDER BY RCOUNT DESC ; ";

            // Take trims only after every row is read, so with 50 repositories and maxItems 10 the
            // ten largest counts remain; zero or negative maxItems gives an empty list.
            return _ClzConnection.Query(sql).Select(c => new TreeMapInfoModel
            {
                TClass = c.RGROUP,
                Text = c.RTEXT,
                Count = c.RCOUNT
            }).Take(maxItems).ToList() ?? new List<TreeMapInfoModel>(); ;
        }

        public List<TreeMapInfoModel> ProjectCountData(int maxItems)
        {
            // The inner JOIN drops projects without research objectives, so no project appears
            // with a count of 0.
            string sql =
                "SELECT P.PROJECTID, " +
                "       P.TITLE AS RTEXT, " +
                "       'Projects' AS RGROUP, " +
                "       COUNT(RO.RESEARCHOBJECTIVEID) AS RCOUNT " +
                "FROM PROJECT P JOIN RESEARCHOBJECTIVE RO ON P.PROJECTID = RO.PROJECTID " +
                "GROUP BY P.PROJECTID " +
                "ORDER BY RCOUNT DESC; ";

            return _ClzConnection.Query(sql).Select(c => new TreeMapInfoModel
            {
                TClass = c.RGROUP,
                Text = c.RTEXT,
                Count = c.RCOUNT
            }).Take(maxItems).ToList() ?? new List<TreeMapInfoModel>(); ;
        }
    }
}
