/*
 * Loads research objectives from SQLite with Dapper, adding the creator and updater names, the
 * project title and a count of linked tasks, and maps each row into a top-level planning list
 * item. A flag decides whether hidden objectives are filtered out in SQL. The mapped rows are
 * collected into a list and wrapped in an ObservableCollection.
 */
using Dapper;
using System.Linq;
using System.Collections.ObjectModel;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// With inclHidden true every objective is returned; with false only rows whose HIDDEN
        /// column is 0 are kept, filtered before grouping so the task counts stay the same.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> GetObjectiveListModel(bool inclHidden = true)
        {
            string sql = string.Empty;
            // The two queries differ only in the WHERE clause. GROUP BY on the objective id makes
            // COUNT give tasks per objective. LEFT JOIN keeps objectives with no tasks (ACount 0)
            // and those with no matching researcher or project, whose null names are replaced
            // below.
            if (inclHidden)
                sql = "SELECT robj.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(t.TASKID) as ACount, proj.TITLE as ProjTitle "
                        + "FROM RESEARCHOBJECTIVE robj "
                        + "LEFT JOIN RESEARCHER rschr1 ON robj.CREATEDBYID = rschr1.RESEARCHERID "
                        + "LEFT JOIN RESEARCHER rschr2 ON robj.UPDATEDBYID = rschr2.RESEARCHERID "
                        + "LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID "
                        + "LEFT JOIN RESEARCHTASK t ON robj.RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID GROUP BY robj.RESEARCHOBJECTIVEID;";
            else
                sql = "SELECT robj.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(t.TASKID) as ACount, proj.TITLE as ProjTitle "
                        + "FROM RESEARCHOBJECTIVE robj "
                        + "LEFT JOIN RESEARCHER rschr1 ON robj.CREATEDBYID = rschr1.RESEARCHERID "
                        + "LEFT JOIN RESEARCHER rschr2 ON robj.UPDATEDBYID = rschr2.RESEARCHERID "
                        + "LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID "
                        + "LEFT JOIN RESEARCHTASK t ON robj.RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID WHERE robj.HIDDEN=0 GROUP BY robj.RESEARCHOBJECTIVEID;";


            // Rows are dynamic, so a renamed column fails at run time rather than at compile time.
            // For objective 7 in project 3 titled Census, ProjectTitle becomes "Census [3]" and
            // COLUMN0 becomes "7 [Proj: 3]". COMPLETED and HIDDEN read as true only when their
            // value is above zero.
            ObservableCollection<PlanningListItemModel> retVal = new ObservableCollection<PlanningListItemModel>(_ClzConnection.Query(sql).Select(t => new PlanningListItemModel
            {
                ID = t.RESEARCHOBJECTIVEID ?? 0,
                Parent = null,
                Level = 1,
                ModelType = (long)EListModelType.researchobj,
                DESCRIPTION = t.DESCRIPTION,
                ALTERNATEID = t.ALTERNATEID ?? "",
                RIN = "",
                USERID = "", // no user id for objects
                AFN = "",
                FSFT = "",
                URL = t.URL ?? string.Empty,
                USERRATING = t.USERRATING,
                CreatedBy = t.CrByName ?? string.Empty,
                CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                UpdatedBy = t.UpdByName ?? string.Empty,
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),

                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE,
                CHILDCOUNT = t.ACount ?? 0,
                FILENAME = "",
                PROJECTID = t.PROJECTID ?? 0,
                RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID ?? 0,
                TASKID = null,
                ObjectiveTitle = t.TITLE,
                ProjectTitle = string.Format("{0} [{1}]", t.ProjTitle ?? "", t.PROJECTID ?? 0),
                PRIORITYRATING = t.PRIORITY ?? 0,
                STATUSNOTE = t.STATUSNOTE ?? "",
                OBJECTIVE = t.OBJECTIVE ?? "",
                KNOWNINFORMATION = t.KNOWNINFORMATION ?? "",
                HYPOTHESIS = t.HYPOTHESIS ?? "",
                CONCLUSION = t.CONCLUSION ?? "",
                COMMENTS = t.COMMENTS ?? "",
                COMPLETED = (short)t.COMPLETED > 0,
                HIDDEN = (short)t.HIDDEN > 0,
                COLUMN0 = string.Format("{0} [Proj: {1}]", t.RESEARCHOBJECTIVEID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture), (t.PROJECTID ?? 0).ToString("F0", System.Globalization.CultureInfo.InvariantCulture)),
                COLUMN1 = t.TITLE ?? string.Empty,
                COLUMN2 = (t.OBJECTIVE ?? "").ToString(),
                COLUMN3 = "",
            }).ToList());
            // ToList ran the query before the collection was built, so the returned collection
            // holds copies detached from the query.
            return retVal;

        }
    }
}
