/*
 * Lists the research objectives of one project as planning list items. One SQL query joins each
 * objective to the names of its creator and last updater, to its project title and to its tasks,
 * and returns one row per objective with a task count. Each row is then mapped into a
 * PlanningListItemModel placed one level below the given project.
 */
using Fenvalix.Common;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Dapper;
using System.Data;
using System.Data.Common;
using System.Windows.Controls;
using System.Globalization;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Database access. Contains methods to read, update, delete records in Fenvalix database.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// The parentProject argument must not be null, since both its ID and its Level are read.
        /// For example, a project at Level 1 yields objectives at Level 2.
        /// </summary>
        public List<Common.PlanningListItemModel> GetObjectivesByProject(BaseListItemModel parentProject)
        {
            string sql = string.Empty;
            // The local variable must be named Pid, because Dapper matches the anonymous object's
            // property name to the @Pid parameter in the SQL.
            var Pid = parentProject.ID;
                // LEFT JOINs keep objectives that have no tasks or no recorded researchers.
                // COUNT(t.TASKID) counts only non-null task IDs, so an objective with no tasks
                // gets 0 rather than 1. GROUP BY collapses the one-row-per-task join back to one
                // row per objective.
                sql = "SELECT robj.*, rschr1.NAME as CrByName, " +
                    "rschr2.NAME as UpdByName, COUNT(t.TASKID) as ACount, " +
                    "proj.TITLE as ProjTitle FROM RESEARCHOBJECTIVE robj " +
                    "LEFT JOIN RESEARCHER rschr1 ON robj.CREATEDBYID = rschr1.RESEARCHERID " +
                    "LEFT JOIN RESEARCHER rschr2 ON robj.UPDATEDBYID = rschr2.RESEARCHERID " +
                    "LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID " +
                    "LEFT JOIN RESEARCHTASK t ON robj.RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID " +
                    "WHERE robj.PROJECTID = @Pid GROUP BY robj.RESEARCHOBJECTIVEID;";
            
            // COLUMN0 formats the ID without decimals using the invariant culture, so 42 becomes
            // "42". ProjectTitle appends the project ID in brackets, as in "Survey [7]".
            var result = _ClzConnection.Query(sql, new { Pid }).Select(t => new PlanningListItemModel
            {
                ID = t.RESEARCHOBJECTIVEID ?? 0,
                Parent = parentProject,
                Level = parentProject.Level + 1,
                ModelType = (long)EListModelType.researchobj,
                DESCRIPTION = "",
                ALTERNATEID = t.ALTERNATEID ?? "",
                RIN = "",
                USERID = "",
                AFN = "",
                FSFT = "",
                USERRATING = t.USERRATING,
                CreatedBy = t.CrByName ?? string.Empty,
                CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                UpdatedBy = t.UpdByName ?? string.Empty,
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE,
                CHILDCOUNT = t.ACount ?? 0,
                FILENAME = "",
                URL = t.URL ?? string.Empty,
                PROJECTID = t.PROJECTID,
                RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID,
                TASKID = null,
                ObjectiveTitle = t.TITLE,
                ProjectTitle = string.Format("{0} [{1}]", t.ProjTitle ?? "", t.PROJECTID),
                PRIORITYRATING = t.PRIORITY,
                STATUSNOTE = t.STATUSNOTE ?? "",
                OBJECTIVE = t.OBJECTIVE ?? "",
                KNOWNINFORMATION = t.KNOWNINFORMATION ?? "",
                HYPOTHESIS = t.HYPOTHESIS ?? "",
                CONCLUSION = t.CONCLUSION ?? "",
                COMMENTS = t.COMMENTS ?? "",
                COMPLETED = (short)t.COMPLETED > 0,
                HIDDEN = (short)t.HIDDEN > 0,
                COLUMN0 = t.RESEARCHOBJECTIVEID.ToString("F0", CultureInfo.InvariantCulture),
                COLUMN1 = t.TITLE ?? string.Empty,
                COLUMN2 = (t.OBJECTIVE ?? string.Empty).ToString(),
                COLUMN3 = ""
            });
            // The Select projection is lazy, so ToList runs it here and returns a fixed list.
            return result.ToList();
        }

    }
}
