/*
 * Loads the research tasks whose RESEARCHOBJECTIVEID matches one objective's ID and turns them
 * into planning-list rows. One SQL query left-joins the names of the task's creator, updater and
 * researcher, its source and that source's repository, and its objective and that objective's
 * project, and also counts linked search results per task. Dapper returns dynamic rows, and each
 * row is mapped into a PlanningListItemModel placed one level below the given objective. Null text
 * columns become empty strings, and most null numbers become zero.
 */
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// parentObjective supplies the ID that filters the query, and each returned item uses it
        /// as Parent, with a Level one greater than its own.
        /// </summary>
        public List<PlanningListItemModel> GetTasksByObjective(BaseListItemModel parentObjective)
        {
            string sqlCmd = string.Empty;

            var ROParentId = parentObjective.ID;

            sqlCmd = "SELECT t.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, rschr3.NAME as Researcher, COUNT(sr.SEARCHRESULTID) as SRCount, " +
                "proj.TITLE as ProjTitle,  proj.PROJECTID as ProjID, " +
                "robj.TITLE as RObjTitle, repos.REPOSITORYNAME as RepositoryName, src.SOURCETITLE as SourceTitle, " +
                "src.SOURCELABEL as SourceName " +
                "FROM RESEARCHTASK t " +
                $"LEFT JOIN RESEARCHER rschr1 ON t.CREATEDBYID = rschr1.RESEARCHERID " +
                $"LEFT JOIN RESEARCHER rschr2 ON t.UPDATEDBYID = rschr2.RESEARCHERID " +
                $"LEFT JOIN RESEARCHER rschr3 ON t.RESEARCHERID = rschr3.RESEARCHERID " +
                $"LEFT JOIN SOURCE src ON t.SOURCEID = src.SOURCEID " +
                $"LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID " +                
                $"LEFT JOIN RESEARCHOBJECTIVE robj ON t.RESEARCHOBJECTIVEID = robj.RESEARCHOBJECTIVEID " +
                $"LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID "; 
                // The search-result join yields one row per link, so GROUP BY t.TASKID folds these
                // back into one row per task and COUNT gives the link total. For example, a task
                // with three links gives three joined rows but one output row with SRCount 3. A
                // task with no links counts 0, because COUNT skips the null SEARCHRESULTID.
                sqlCmd += $"LEFT JOIN SEARCHRESULTLINK sr ON t.TASKID = sr.TASKID "
                + $"WHERE t.RESEARCHOBJECTIVEID = @ROid GROUP BY t.TASKID;";

                // The mapping in Select is deferred and runs only when ToList enumerates it at the
                // end of the method.
                var results = _ClzConnection.Query(sqlCmd, new { ROid = ROParentId }).Select(t =>
                {
                    var taskItem = new PlanningListItemModel();

                    taskItem.ID = t.TASKID ?? 0;
                    taskItem.Parent = parentObjective;
                    taskItem.Level = parentObjective.Level + 1;

                    taskItem.ModelType = (long)EListModelType.task;

                    taskItem.DESCRIPTION = t.DESCRIPTION ?? "";

                    taskItem.ALTERNATEID = t.ALTERNATEID ?? "";

                    taskItem.RIN = "";

                    taskItem.USERID = "";

                    taskItem.AFN = "";
                    taskItem.FSFT = "";
                    taskItem.USERRATING = (long?)t.USERRATING;

                    taskItem.CreatedBy = t.CrByName ?? string.Empty;

                    taskItem.CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE);

                    taskItem.UpdatedBy = t.UpdByName ?? string.Empty;

                    taskItem.UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE);

                    taskItem.CREATEDDATE = t.CREATEDDATE;

                    taskItem.UPDATEDDATE = t.UPDATEDDATE;

                    taskItem.CHILDCOUNT = t.SRCount ?? 0;

                    taskItem.FILENAME = "";

                    // The stored TASKTYPE number is cast to EResearchTaskType to get its name. A
                    // value with no matching enum member prints as the plain number.
                    taskItem.TaskTypeStr = ((EResearchTaskType)t.TASKTYPE).ToString();
                    taskItem.TASKTYPE = t.TASKTYPE;

                    taskItem.URL = t.URL ?? string.Empty;

                    taskItem.PROJECTID = t.ProjID ?? 0;

                    taskItem.RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID;

                    taskItem.ObjectiveTitle = t.RObjTitle ?? string.Empty;

                    taskItem.ProjectTitle = t.ProjTitle ?? string.Empty;

                    taskItem.TASKID = t.TASKID ?? 0;

                    taskItem.TaskTitle = t.TITLE ?? string.Empty;

                    taskItem.PRIORITYRATING = t.PRIORITY ?? 0;

                    // A null COMPLETED counts as not completed, and any positive value counts as
                    // completed.
                    taskItem.COMPLETED = (short)(t.COMPLETED ?? 0) > 0;

                    // Any positive HIDDEN value marks the task as hidden.
                    taskItem.HIDDEN = (short)t.HIDDEN > 0;

                    taskItem.COMMENTS = t.COMMENTS ?? "";

                    taskItem.STATUSNOTE = t.STATUSNOTE ?? "";

                    taskItem.RESULTS = t.RESULTS ?? "";

                    taskItem.RepositoryName = t.RepositoryName ?? "";

                    taskItem.SourceTitle = t.SourceTitle ?? "";

                    taskItem.SourceName = t.SourceName ?? "";

                    // STARTDATE and COMPLETIONDATE are turned into text through
                    // DateStringFromLong, while CREATEDDATE and UPDATEDDATE go through
                    // DateTimeString.
                    taskItem.StartDateStr = DateTimeUtils.DateStringFromLong(t.STARTDATE);

                    taskItem.CompletionDateStr = DateTimeUtils.DateStringFromLong(t.COMPLETIONDATE);

                    taskItem.COMPLETIONDATE = t.COMPLETIONDATE;

                    taskItem.ResearcherName = t.Researcher ?? string.Empty;

                    // The ID is formatted with "F0" in the invariant culture, so it has no
                    // decimals or group separators; for example, 1234 becomes "1234".
                    taskItem.COLUMN0 = t.TASKID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture);

                    taskItem.COLUMN1 = t.TITLE ?? string.Empty;

                    taskItem.COLUMN2 = (t.DESCRIPTION ?? "").ToString();

                    taskItem.COLUMN3 = "";
                    return taskItem;
                });

            // The result is an empty list when the objective has no tasks.
            return results.ToList();
        }
    }
}
