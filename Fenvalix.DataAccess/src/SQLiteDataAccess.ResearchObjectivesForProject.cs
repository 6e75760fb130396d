/*
 * Loads every research objective of one project and turns each row into a model object, adding the
 * names of the researchers who created and last updated it. Dapper returns untyped rows, and the
 * projection fills the model from them. The Tasks and ResearchTargets lists are left empty.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using static Dapper.SqlMapper;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.ComponentModel.DataAnnotations;
using System.Security.Cryptography;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        public List<Fenvalix.Models.RESEARCHOBJECTIVE> GetResearchObjectivesForProject(long projectID)
        {
            var sqlRObj = string.Empty;

            // The LEFT JOINs keep an objective whose creator or updater has no RESEARCHER row.
            // That name then comes back null and becomes an empty string below.
            sqlRObj = $"SELECT robj.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName " +
                $"FROM RESEARCHOBJECTIVE robj LEFT JOIN RESEARCHER rschr1 ON robj.CREATEDBYID = rschr1.RESEARCHERID " +
                $"LEFT JOIN RESEARCHER rschr2 ON robj.UPDATEDBYID = rschr2.RESEARCHERID " +
                $"WHERE robj.PROJECTID = @ProjID;";


            // Query returns dynamic rows, so each column is resolved by name at run time. PRIORITY
            // feeds PRIORITYRATING. COMPLETED and HIDDEN are true only when the stored value
            // equals 1, so 0 and 2 both read false. A project with no rows yields an empty list.
            return _ClzConnection.Query(sqlRObj, new { ProjID = projectID })
                .Select(t => new Fenvalix.Models.RESEARCHOBJECTIVE
                {
                    RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID ?? 0,
                    PROJECTID = t.PROJECTID,
                    ALTERNATEID = t.ALTERNATEID,
                    TITLE = t.TITLE,
                    OBJECTIVE = t.OBJECTIVE,
                    KNOWNINFORMATION = t.KNOWNINFORMATION,
                    HYPOTHESIS = t.HYPOTHESIS,
                    CONCLUSION = t.CONCLUSION,
                    PRIORITYRATING = t.PRIORITY,
                    USERRATING = t.USERRATING,
                    COMMENTS = t.COMMENTS,
                    STATUSNOTE = t.STATUSNOTE ?? "",
                    COMPLETED = (bool)(t.COMPLETED == 1),
                    HIDDEN = (bool)(t.HIDDEN == 1),
                    CREATEDBYID = t.CREATEDBYID,
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDBYID = t.UPDATEDBYID,
                    UPDATEDDATE = t.UPDATEDDATE,
                    URL = t.URL ?? string.Empty,
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = Fenvalix.Common.DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    Tasks = new List<Fenvalix.Models.RESEARCHTASK>(),
                    ResearchTargets = new List<Fenvalix.Models.RESEARCHTARGETLINK>()
                }).ToList();
        }

    }
}
