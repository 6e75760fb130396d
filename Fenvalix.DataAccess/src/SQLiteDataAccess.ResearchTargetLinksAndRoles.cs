/*
 * Reads and updates two groups of SQLite tables through the shared _ClzConnection: links between
 * research objectives and targets, along with the hidden flags of tasks and objectives, and the
 * role and family-relationship lookup tables. Most methods pass their values as named query
 * parameters. The two hidden-flag updates instead build a statement string and hand it to
 * ExecuteSQL. Lookup results are either returned as entities or reshaped into IndexedNameListItem
 * or ListItemContentModel rows for lists.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Research

        public IEnumerable<RESEARCHTARGETLINK> GetResearchTargetLinksByObj(long objectiveID)
        {
            return _ClzConnection.GetList<RESEARCHTARGETLINK>("where RESEARCHOBJECTIVEID = @ObjId", new { ObjId = objectiveID });
        }

        public IEnumerable<dynamic> GetResearchTargetLinksByTarget(long targetID, EResearchTargetType targetType)
        {
            // The task join matches on the link's objective, so a link yields one row per task of
            // that objective, or one row with null task columns if it has none. The ordering keeps
            // each project's objectives, and each objective's tasks, next to each other. The
            // aliases become the property names of the dynamic rows.
            string sql = "SELECT rtl.*, task.TASKID as taskID, task.TITLE as taskName, task.TASKTYPE as taskType, task.COMPLETED as taskCompl, task.HIDDEN as taskHidden, task.USERRATING as taskUsrRating, task.PRIORITY as taskPriority, " +
                            "task.DESCRIPTION as taskDesc, task.ALTERNATEID as taskAltID, proj.ALTERNATEID as projAltID, ro.ALTERNATEID as roAltID, task.STATUSNOTE as taskStatus, proj.STATUSNOTE as projStatus, ro.STATUSNOTE as roStatus, task.URL as taskURL, " +
                            "task.COMMENTS as taskComments, proj.COMMENTS as projComments, ro.COMMENTS as roComments, " +
                            "ro.TITLE as roName, ro.RESEARCHOBJECTIVEID as roID, ro.COMPLETED as roCompl, ro.OBJECTIVE as roDesc, ro.URL as roURL, ro.HIDDEN as roHidden, ro.USERRATING as roUsrRating, ro.PRIORITY as roPriority, " +
                            "proj.TITLE as projName, proj.PROJECTID as projID, proj.COMPLETED as projCompl, proj.DESCRIPTION as projDesc, proj.URL as projURL, proj.HIDDEN as projHidden, proj.USERRATING as projUsrRating, proj.PRIORITY as projPriority " +
                            "FROM RESEARCHTARGETLINK rtl " +
                            "LEFT JOIN RESEARCHOBJECTIVE ro ON rtl.RESEARCHOBJECTIVEID = ro.RESEARCHOBJECTIVEID " +
                            "LEFT JOIN PROJECT proj ON ro.PROJECTID = proj.PROJECTID " +
                            "LEFT JOIN RESEARCHTASK task ON rtl.RESEARCHOBJECTIVEID = task.RESEARCHOBJECTIVEID " +
                            "WHERE rtl.TARGETID = @targetId " +
                            "AND rtl.TARGETTYPE = @TargetType " +
                            "ORDER BY proj.PROJECTID, ro.RESEARCHOBJECTIVEID, task.TASKID;";

            // The enum is cast to long to match the stored integer. DefaultIfEmpty makes an empty
            // result a sequence holding one null, so callers must expect a null row rather than no
            // rows.
            return _ClzConnection.Query(sql, new { targetId = targetID, TargetType = (long)targetType }).DefaultIfEmpty();
        }

        public void DeleteResearchLinksToTarget(long targetID, long targetType)
        {
            // Removes every link for this target id and type pair. Unlike the query above, this
            // method takes the type as a raw long.
            _ClzConnection.DeleteList<RESEARCHTARGETLINK>("where TARGETID = @TargetId and TARGETTYPE = @TargetType", new { TargetId = targetID, TargetType = targetType });
        }

        public void UpdateHiddenForObjectiveTargets(long objectiveID, bool hidden)
        {
            string newHiddenValue = hidden ? "1" : "0";
            // Both values are inlined as text: the flag is "1" or "0" and the id is the long's
            // digits. Every task under the objective gets the same flag.
            string sql = string.Format("UPDATE RESEARCHTASK SET HIDDEN = {0} WHERE RESEARCHOBJECTIVEID = {1}; ", newHiddenValue, objectiveID.ToString());

            ExecuteSQL(sql);
        }

        public void UpdateHiddenForProjectObjectives(long projectID, bool hidden)
        {
            string newHiddenValue = hidden ? "1" : "0";
            // Only objectives are changed. The HIDDEN flag of tasks under those objectives is left
            // as it was.
            string sql = string.Format("UPDATE RESEARCHOBJECTIVE SET HIDDEN = {0} WHERE PROJECTID = {1}; ", newHiddenValue, projectID.ToString());

            ExecuteSQL(sql);
        }

        #endregion

        #region Relationships

        public ROLELOOKUP GetRoleByCode(long roleCode)
        {
            // First throws InvalidOperationException when no row has this code.
            return _ClzConnection.GetList<ROLELOOKUP>("where ROLECODE = @RCode", new { RCode = roleCode }).First();
        }

        public void DeleteRoleByCode(long roleCode)
        {
            _ClzConnection.DeleteList<ROLELOOKUP>("where ROLECODE = @RCode", new { RCode = roleCode });
        }

        public ROLELOOKUP GetRoleByDescCodes(string roleDesc, long infotypecode)
        {
            // Returns null when nothing matches. If several rows share the descriptor and info
            // type, the one returned depends on row order.
            return _ClzConnection.GetList<ROLELOOKUP>("where ROLEDESCRIPTOR = @RoleDesc and (INFOTYPECODE = @ITCode)", new { RoleDesc = roleDesc, ITCode = infotypecode }).FirstOrDefault();
        }

        public ROLELOOKUP GetRoleByDescCodes(string roleDesc)
        {
            // This overload ignores info type and only considers non-standard roles.
            return _ClzConnection.GetList<ROLELOOKUP>("where ROLEDESCRIPTOR = @RoleDesc AND STANDARD = 0", new { RoleDesc = roleDesc }).FirstOrDefault();
        }

        public IEnumerable<ROLELOOKUP> GetRoleByInfoCode(long infotypecode)
        {
            return _ClzConnection.GetList<ROLELOOKUP>("where INFOTYPECODE = @ITCode ORDER BY ROLEDESCRIPTOR", new { ITCode = infotypecode });
        }

        public IEnumerable<IndexedNameListItem> GetIndexedListRoles(long infotypecode)
        {
            // Grouping merges duplicate descriptors into one item carrying the smallest code. For
            // example, codes 7 and 3 both named "Witness" give a single item with ID 3. UPPER
            // makes the sort ignore case.
            string sql = "SELECT MIN(ROLECODE) as RCode, ROLEDESCRIPTOR FROM ROLELOOKUP WHERE INFOTYPECODE = @ITCode and STANDARD = @STD GROUP BY ROLEDESCRIPTOR ORDER By UPPER(ROLEDESCRIPTOR);";

            return _ClzConnection.Query(sql, new { ITCode = infotypecode, STD = 0 }).Select(t => new IndexedNameListItem() { ID = t.RCode, Name = t.ROLEDESCRIPTOR });
        }

        public IList<ListItemContentModel> GetRolesFromText(string value, long infotypecode, bool standard)
        {
            // The information type is read once, and its labels are copied into every returned
            // item.
            INFORMATIONTYPE InfoType = GetInformationTypeByCode(infotypecode);

            // Matches the descriptor exactly, not as a prefix or substring.
            string sql = "SELECT r.ROLECODE AS VALUEID, r.ROLEDESCRIPTOR AS VALUE FROM ROLELOOKUP r WHERE r.STANDARD = @STD AND r.INFOTYPECODE = @infoType AND ROLEDESCRIPTOR = @rDesc;";

            // The bool becomes 1 or 0 for STANDARD. ToList runs the query before returning, and
            // UseCount is left null for lookup rows.
            return _ClzConnection.Query(sql, new { infoType = infotypecode, rDesc = value, STD = standard ? 1 : 0 }).Select(t => new ListItemContentModel()
            {
                LookupID = t.VALUEID,
                Text = t.VALUE,
                InfoTypeCode = infotypecode,
                InfoTypeLabel = InfoType.LABEL ?? "",
                ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                ReportingPriority = InfoType.REPORTINGPRIORITY,
                IsLookupTableType = true,
                TableType = EContentListTable.Roles,
                UseCount = null
            }).ToList();
        }

        public IEnumerable<IndexedNameListItem> GetIndexedListStdRoles()
        {
            // Covers standard roles across all info types, deduplicated by descriptor. This sort
            // has no UPPER, so under SQLite's default collation uppercase names come before
            // lowercase ones.
            string sql = "SELECT MIN(ROLECODE) as RCode, ROLEDESCRIPTOR FROM ROLELOOKUP WHERE STANDARD = @STD GROUP BY ROLEDESCRIPTOR ORDER By ROLEDESCRIPTOR;";

            return _ClzConnection.Query(sql, new { STD = 1 }).Select(t => new IndexedNameListItem() { ID = t.RCode, Name = t.ROLEDESCRIPTOR });
        }

        public IEnumerable<IndexedNameListItem> GetIndexedParentChildRelationshipList(bool isParent)
        {
            long parentVal = isParent ? 1 : 0;
            // ISPARENT is compared with 1 or 0 from isParent, and only non-standard relationships
            // are listed.
            string sql = "SELECT RELATIIONSHIPCODE as RCode, DESCRIPTION FROM FAMILYRELATIONSHIPLOOKUP WHERE ISPARENT = @IsParent and STANDARD = 0 ORDER By DESCRIPTION;";
            return _ClzConnection.Query(sql, new { IsParent = parentVal }).Select(t => new IndexedNameListItem() { ID = t.RCode, Name = t.DESCRIPTION });
        }
        #endregion

    }
}
