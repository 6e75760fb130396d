/*
 * Reads every research task belonging to one research objective and turns each database row into a
 * RESEARCHTASK ready for display. The query adds the names of the creating and updating
 * researchers, the source's title and label, and the repository name. The mapping then replaces
 * missing text with empty strings and adds formatted date and type strings.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using static Fenvalix.Common.Constants;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns an empty list when no task has the given objective ID.
        /// </summary>
        public List<Fenvalix.Models.RESEARCHTASK> GetTasksForResearchObjective(long rschObjID)
        {
            string sql = string.Empty;
            // LEFT JOINs keep tasks that have no creator, updater or source. The repository is
            // reached through the source's REPOSITORYID rather than the task's own, so a task
            // without a source gets an empty RepositoryName. The column aliases are the member
            // names read from each row below.
            sql = "SELECT task.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, repos.REPOSITORYNAME as RepositoryName, " +
                    "src.SOURCETITLE as SourceTitle, src.SOURCELABEL as SourceName FROM RESEARCHTASK task " +
                    "LEFT JOIN RESEARCHER rschr1 ON task.CREATEDBYID = rschr1.RESEARCHERID " +
                    "LEFT JOIN RESEARCHER rschr2 ON task.UPDATEDBYID = rschr2.RESEARCHERID " +
                    "LEFT JOIN SOURCE src ON task.SOURCEID = src.SOURCEID " +
                    "LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID " +
                    "WHERE task.RESEARCHOBJECTIVEID = @rObjID;";

            // Dapper returns dynamic rows here. COMPLETED and HIDDEN are stored as integers, and
            // only 1 maps to true, so 0 or null gives false. The PRIORITY column fills
            // PRIORITYRATING. For TaskTypeStr, a number that is not defined in EResearchTaskType
            // gives the number itself as text, for example "7".
            return _ClzConnection.Query(sql, new { rObjID = rschObjID })
             .Select(t =>
             new Fenvalix.Models.RESEARCHTASK
             {
                 TASKID = t.TASKID ?? 0,
                 ALTERNATEID = t.ALTERNATEID,
                 RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID,
                 TITLE = t.TITLE ?? "",
                 RESEARCHERID = t.RESEARCHERID,
                 TASKTYPE = t.TASKTYPE,
                 SOURCEID = t.SOURCEID,
                 STARTDATE = t.STARTDATE,
                 COMPLETIONDATE = t.COMPLETIONDATE,
                 REPOSITORYID = t.REPOSITORYID,
                 DESCRIPTION = t.DESCRIPTION ?? "",
                 RESULTS = t.RESULTS ?? "",
                 STATUSNOTE = t.STATUSNOTE ?? "",
                 SEARCHPARAMETERS = t.SEARCHPARAMETERS ?? "",
                 PRIORITYRATING = t.PRIORITY,
                 COMMENTS = t.COMMENTS ?? "",
                 USERRATING = t.USERRATING,
                 COMPLETED = (bool)(t.COMPLETED == 1),
                 HIDDEN = (bool)(t.HIDDEN == 1),

                 CREATEDBYID = t.CREATEDBYID,
                 CREATEDDATE = t.CREATEDDATE,
                 UPDATEDBYID = t.UPDATEDBYID,
                 UPDATEDDATE = t.UPDATEDDATE,
                 URL = t.URL ?? string.Empty,
                 CreatedBy = (t.CrByName ?? string.Empty),
                 CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                 UpdatedBy = (t.UpdByName ?? string.Empty),
                 UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                 StartDateStr = DateTimeUtils.DateStringFromLong((long?)t.STARTDATE, abbrv: true),
                 CompletionDateStr = DateTimeUtils.DateStringFromLong((long?)t.COMPLETIONDATE, abbrv: true),
                 TaskTypeStr = ((EResearchTaskType)(t.TASKTYPE)).ToString(),
                 RepositoryName = (t.RepositoryName ?? ""),
                 SourceName = (t.SourceName ?? ""),
                 SourceTitle = (t.SourceTitle ?? "")
             }
             ).ToList();
        }

    }
}
