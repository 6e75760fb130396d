/*
 * Loads the project list with each project's creator and updater names and its number of research
 * objectives, and turns every row into a top-level item for the planning list. The caller's flag
 * picks one of two otherwise identical queries, differing only in whether hidden projects are
 * filtered out. The query runs through Dapper on the class's shared _ClzConnection. Each dynamic
 * row is then projected into a PlanningListItemModel and wrapped in a new ObservableCollection.
 */
using System.Linq;
using Devart.Data.SQLite;
using Dapper;
using Fenvalix.Common;
using Fenvalix.Models;
using System.Collections.ObjectModel;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// inclHidden defaults to true, so a call with no argument returns hidden projects as well.
        /// Each call builds a fresh collection rather than updating an existing one.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> GetProjectListModels(bool inclHidden = true)
        {
            // The empty starting value is always replaced by one of the two branches below.
            string projSQL = string.Empty;
            if (inclHidden)
            {
                // LEFT JOINs keep a project even when its creator, updater or objectives are
                // missing. COUNT over robj.RESEARCHOBJECTIVEID counts only matched objectives, so
                // a project with none gets 0, not 1. GROUP BY collapses the one-row-per-objective
                // join back to one row per project; SQLite allows the non-aggregated proj.* and
                // name columns here.
                projSQL = "SELECT proj.*, " +
                    "rschr1.NAME as CrByName, " +
                    "rschr2.NAME as UpdByName, " +
                    "COUNT(robj.RESEARCHOBJECTIVEID) as RobjCount " +
                    "FROM PROJECT proj " +
                    "LEFT JOIN RESEARCHER rschr1 " +
                    "ON proj.CREATEDBYID = rschr1.RESEARCHERID " +
                    "LEFT JOIN RESEARCHER rschr2 " +
                    "ON proj.UPDATEDBYID = rschr2.RESEARCHERID " +
                    "LEFT JOIN RESEARCHOBJECTIVE robj " +
                    "ON proj.PROJECTID = robj.PROJECTID " +
                    "GROUP BY proj.PROJECTID;";
            }
            else
            {
                // Same query plus a HIDDEN = 0 filter applied before grouping; a row whose HIDDEN
                // is NULL is dropped too, since NULL = 0 is not true. Column changes must be made
                // in both strings.
                projSQL = "SELECT proj.*, " +
                    "rschr1.NAME as CrByName, " +
                    "rschr2.NAME as UpdByName, " +
                    "COUNT(robj.RESEARCHOBJECTIVEID) as RobjCount " +
                    "FROM PROJECT proj " +
                    "LEFT JOIN RESEARCHER rschr1 " +
                    "ON proj.CREATEDBYID = rschr1.RESEARCHERID " +
                    "LEFT JOIN RESEARCHER rschr2 " +
                    "ON proj.UPDATEDBYID = rschr2.RESEARCHERID " +
                    "LEFT JOIN RESEARCHOBJECTIVE robj " +
                    "ON proj.PROJECTID = robj.PROJECTID " +
                    "WHERE proj.HIDDEN = 0 " +
                    "GROUP BY proj.PROJECTID;";
            }

            // Each row becomes a top-level project node (Level 1, no Parent) with no objective or
            // task ID; ModelType 5 tags it as a project. Dynamic rows mean a missing column or a
            // null in TITLE-free casts such as COMPLETED or HIDDEN fails at run time,
            // not at compile time.
            return new ObservableCollection<PlanningListItemModel>(_ClzConnection.Query<dynamic>(projSQL)
                .Select(t => new PlanningListItemModel()
                {
                    ID = t.PROJECTID ?? 0,
                    Parent = null,
                    Level = 1,
                    ModelType = (long)EListModelType.project,
                    USERRATING = t.USERRATING,
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    CHILDCOUNT = t.RobjCount ?? 0,
                    ProjectTitle = t.TITLE,
                    PROJECTID = t.PROJECTID,
                    RESEARCHOBJECTIVEID = null,
                    TASKID = null,
                    DESCRIPTION = t.DESCRIPTION,
                    PURPOSE = t.PURPOSE ?? "",
                    STATUSNOTE = t.STATUSNOTE ?? "",
                    COMMENTS = t.COMMENTS,
                    PRIORITYRATING = t.PRIORITY,
                    COMPLETED = (short)t.COMPLETED > 0,
                    FILENAME = "",              // N/A
                    ALTERNATEID = t.ALTERNATEID ?? "",
                    URL = t.URL ?? string.Empty,
                    RIN = "",                   // N/A
                    USERID = "",                // N/A
                    AFN = "",                   // N/A
                    FSFT = "",                  // N/A
                    HIDDEN = (short)t.HIDDEN > 0,
                    COLUMN0 = t.PROJECTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    COLUMN1 = t.TITLE ?? string.Empty,
                    COLUMN2 = (t.DESCRIPTION ?? string.Empty).ToString(),
                    COLUMN3 = ""    // N/A
                }).ToList());
        }
    }
}
