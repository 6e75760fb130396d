/*
 * Builds the planning list's task rows from SQLite through Dapper. One query joins each research
 * task to the names of its creator, updater and assigned researcher, its source and repository,
 * its objective and that objective's project, and counts its linked search results. Each row comes
 * back dynamic and becomes a top-level PlanningListItemModel with no parent, where missing text
 * becomes an empty string and missing ids become zero. The shared _ClzConnection must already be
 * open.
 */
using Fenvalix.Common;
using Dapper;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        /// <summary>
        /// Runs a fresh query on each call and returns a new collection; by default hidden tasks
        /// are included.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> GetTaskListModel(bool inclHidden = true)
        {

            string sql = string.Empty;
            // The two statements differ only in the WHERE t.HIDDEN=0 clause placed before GROUP
            // BY.
            if (inclHidden)
            {
                // The final LEFT JOIN yields one row per linked search result, so GROUP BY
                // t.TASKID folds them back to one row per task. COUNT(sr.SEARCHRESULTID) skips the
                // null id of an unmatched join, so a task with no links counts 0, not 1. The
                // aliases such as CrByName and SRCount must match the member names read in the
                // mapping below.
                sql = "SELECT t.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, rschr3.NAME as Researcher, proj.PROJECTID as ProjID, COUNT(sr.SEARCHRESULTID) as SRCount, proj.TITLE as ProjTitle,  robj.TITLE as RObjTitle, src.REPOSITORYID as ReposID, repos.REPOSITORYNAME as RepositoryName, src.SOURCETITLE as SourceTitle, src.SOURCELABEL as SourceName FROM RESEARCHTASK t LEFT JOIN RESEARCHER rschr1 ON t.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON t.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN RESEARCHER rschr3 ON t.RESEARCHERID = rschr3.RESEARCHERID LEFT JOIN SOURCE src ON t.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID LEFT JOIN RESEARCHOBJECTIVE robj ON t.RESEARCHOBJECTIVEID = robj.RESEARCHOBJECTIVEID LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID LEFT JOIN SEARCHRESULTLINK sr ON t.TASKID = sr.TASKID GROUP BY t.TASKID;";
            }
            else
            {
                sql = "SELECT t.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, rschr3.NAME as Researcher, proj.PROJECTID as ProjID, COUNT(sr.SEARCHRESULTID) as SRCount, proj.TITLE as ProjTitle,  robj.TITLE as RObjTitle, src.REPOSITORYID as ReposID, repos.REPOSITORYNAME as RepositoryName, src.SOURCETITLE as SourceTitle, src.SOURCELABEL as SourceName FROM RESEARCHTASK t LEFT JOIN RESEARCHER rschr1 ON t.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON t.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN RESEARCHER rschr3 ON t.RESEARCHERID = rschr3.RESEARCHERID LEFT JOIN SOURCE src ON t.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID LEFT JOIN RESEARCHOBJECTIVE robj ON t.RESEARCHOBJECTIVEID = robj.RESEARCHOBJECTIVEID LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID LEFT JOIN SEARCHRESULTLINK sr ON t.TASKID = sr.TASKID WHERE t.HIDDEN=0 GROUP BY t.TASKID;";
            }

            // The non-generic Query yields dynamic rows, so columns are bound by name only when
            // each member is read.
            var data = _ClzConnection.Query(sql);

            // COLUMN0 formats ids with "F0" and the invariant culture. For example, task 12 with
            // no objective in project 3 gives "12 [Obj: 0; Proj: 3]". CHILDCOUNT carries the
            // search-result count. COMPLETED and HIDDEN are true for any value above zero.
            // TaskTypeStr shows the enum member name, or the bare number when TASKTYPE matches no
            // member.
            return new ObservableCollection<PlanningListItemModel>(data.ToList().Select(t => new PlanningListItemModel
            {
                ID = t.TASKID ?? 0,
                Parent = null,
                Level = 1,
                ModelType = (int)EListModelType.task,
                DESCRIPTION = (string)(t.DESCRIPTION ?? ""),
                ALTERNATEID = (string)(t.ALTERNATEID ?? ""),
                RIN = "",
                USERID = "",
                AFN = "",
                FSFT = "",
                USERRATING = (long?)t.USERRATING,
                CreatedBy = t.CrByName ?? string.Empty,
                CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                UpdatedBy = t.UpdByName ?? string.Empty,
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE,
                CHILDCOUNT = t.SRCount ?? 0,
                FILENAME = "",
                TaskTypeStr = ((EResearchTaskType)t.TASKTYPE).ToString(),
                TASKTYPE = t.TASKTYPE,
                URL = t.URL ?? string.Empty,
                PROJECTID = t.ProjID ?? 0,
                RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID ?? 0,
                TASKID = t.TASKID,
                SOURCEID = t.SOURCEID ?? 0,
                REPOSITORYID = t.ReposID,
                TaskTitle = t.TITLE ?? string.Empty,
                ObjectiveTitle = t.RObjTitle ?? string.Empty,
                ProjectTitle = t.ProjTitle ?? string.Empty,
                PRIORITYRATING = t.PRIORITY ?? 0,
                COMPLETED = ((short)t.COMPLETED) > 0,
                HIDDEN = ((short)t.HIDDEN) > 0,
                COMMENTS = t.COMMENTS ?? "",
                RESULTS = t.RESULTS ?? "",
                RepositoryName = t.RepositoryName ?? "",
                SourceTitle = t.SourceTitle ?? "",
                SourceName = t.SourceName ?? "",
                STATUSNOTE = t.STATUSNOTE ?? "",
                StartDateStr = DateTimeUtils.DateStringFromLong(t.STARTDATE),
                CompletionDateStr = DateTimeUtils.DateStringFromLong(t.COMPLETIONDATE),
                STARTDATE = t.STARTDATE,
                COMPLETIONDATE = t.COMPLETIONDATE,
                ResearcherName = t.Researcher ?? string.Empty,
                COLUMN0 = string.Format("{0} [Obj: {1}; Proj: {2}]",
                    t.TASKID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    (t.RESEARCHOBJECTIVEID ?? 0).ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    (t.ProjID ?? 0).ToString("F0", System.Globalization.CultureInfo.InvariantCulture)),
                COLUMN1 = t.TITLE ?? string.Empty,
                COLUMN2 = (t.DESCRIPTION ?? "").ToString(),
                COLUMN3 = ""
            }));

        }

    }
}
