/*
 * Reads source-related data through the SQLite connection in _ClzConnection and maps Dapper
 * dynamic rows into list and tree models. The objective and information-record lookups filter
 * research tasks by source and project. The list functions build value lists with usage counts for
 * one information type. The search matches field values of autofill types. List items copy the
 * type's label and reporting fields, fetched once per call through GetInformationTypeByCode.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess {
	public partial class SQLiteDataAccess {
		#region Source functions
		/// <summary>
		/// Tasks whose objective or project is missing drop out, because the WHERE test on
		/// proj.PROJECTID fails for the NULLs the LEFT JOINs produce.
		/// </summary>
		public List<long> GetObjectiveIDsForSource(long sourceID, long projectID) {
			string query = "SELECT DISTINCT ro.RESEARCHOBJECTIVEID as roID"
				+ " FROM RESEARCHTASK task"
				+ " LEFT JOIN RESEARCHOBJECTIVE ro ON task.RESEARCHOBJECTIVEID = ro.RESEARCHOBJECTIVEID"
				+ " LEFT JOIN PROJECT proj ON ro.PROJECTID = proj.PROJECTID"
				+ " WHERE task.SOURCEID = @srcID and proj.PROJECTID = @projID;";
			return _ClzConnection.Query(query, new { srcID = sourceID, projID = projectID }).Select(t => (long)t.roID).ToList();
		}
		/// <summary>
		/// Only tasks with at least one search result link contribute, because of the inner join.
		/// </summary>
		public List<long> GetInfoRecIDsForSource(long sourceID, long projectID) {
			string query = "SELECT DISTINCT sr.DOCUMENTID as docID"
				+ " FROM RESEARCHTASK task"
				+ " INNER JOIN SEARCHRESULTLINK sr ON task.TASKID = sr.TASKID"
				+ " LEFT JOIN RESEARCHOBJECTIVE ro ON task.RESEARCHOBJECTIVEID = ro.RESEARCHOBJECTIVEID"
				+ " LEFT JOIN PROJECT proj ON ro.PROJECTID = proj.PROJECTID"
				+ " WHERE task.SOURCEID = @srcID and proj.PROJECTID = @projID;";
			// DISTINCT lists each information record once, even when several tasks found it.
			return _ClzConnection.Query(query, new { srcID = sourceID, projID = projectID }).Select(t => (long)t.docID).ToList();
		}
		/// <summary>
		/// Only types flagged as source field or source detail with TABLENAMEID 1 are returned,
		/// sorted by label.
		/// </summary>
		public IEnumerable<ListEditorTreeModel> GetSourceFieldTypes() {
			string query = "SELECT INFOTYPECODE, LABEL FROM INFORMATIONTYPE WHERE ((ISSOURCEFIELD = 1 OR ISSOURCEDETAIL = 1) AND TABLENAMEID = 1) ORDER BY LABEL;";
			IEnumerable<ListEditorTreeModel> retval = _ClzConnection.Query(query).Select(t => new ListEditorTreeModel {
				InfoTypeCode = t.INFOTYPECODE,
				Text = t.LABEL,
				ListTableType = EContentListTable.NONE,
			});
			return retval;
		}
		#endregion

		#region Source List functions
		public IEnumerable<ListItemContentModel> GetSourceContentList(long infoTypeCode) {
			INFORMATIONTYPE InfoType;
			// Codes of zero or below return null rather than an empty list, so callers must check
			// for null.
			if (infoTypeCode > 0) {
				string query;
				switch (infoTypeCode) {
					case Constants.SOURCE_TITLE_INFOTYPECODE:
						// Grouping by VALUE merges sources that share a title: three sources with
						// the same title give one row with UseCount 3, and SOURCEID comes from one
						// of those rows as SQLite picks it.
						query = "SELECT s.SOURCEID as SOURCEID, s.SOURCETITLE as VALUE, IFNULL(Count(*), 0) AS UseCount   FROM SOURCE s GROUP BY VALUE ORDER By VALUE;";
						break;
					case Constants.SOURCE_LABEL_INFOTYPECODE:
						query = "SELECT s.SOURCEID as SOURCEID, s.SOURCELABEL as VALUE, IFNULL(Count(*), 0) AS UseCount   FROM SOURCE s GROUP BY VALUE ORDER By VALUE;";
						break;
					// Any other code yields an empty list, and no information type lookup is made.
					default:
						return new List<ListItemContentModel>();
				}
				// The type is fetched once here and captured by the projection below, so every
				// item carries the same label and reporting fields.
				InfoType = GetInformationTypeByCode(infoTypeCode);
				IEnumerable<ListItemContentModel> retval = _ClzConnection.Query(query, new { IType = infoTypeCode }).Select(t => new ListItemContentModel {
					LookupID = -99L,
					Text = t.VALUE,
					ParentID = t.SOURCEID,
					ParentType = EUsageTableType.SOURCE,
					InfoTypeCode = infoTypeCode,
					InfoTypeLabel = InfoType.LABEL,
					ReportingLabel = InfoType.REPORTINGLABEL,
					ReportingPriority = InfoType.REPORTINGPRIORITY,
					IsLookupTableType = false,
					TableType = EContentListTable.SOURCE,
					UseCount = t.UseCount
				});
				return retval;
			}
			return null;
		}
		public IEnumerable<ListItemContentModel> GetSourceFieldList(long infoTypeCode) {
			INFORMATIONTYPE InfoType;
			if (infoTypeCode > 0) {
				InfoType = GetInformationTypeByCode(infoTypeCode);
				// Identical field values collapse into one row whose UseCount counts them, and
				// whose SOURCEID and VALUEID come from one row of the group.
				string query = "SELECT sfc.FIELDID AS VALUEID, sfc.FIELDVALUE AS VALUE, sfc.SOURCEID AS SOURCEID, IFNULL(Count(*), 0) AS UseCount FROM SOURCEFIELDCONTENT sfc WHERE INFOTYPECODE = @IType GROUP BY VALUE ORDER By VALUE;";
				IEnumerable<ListItemContentModel> retval = _ClzConnection.Query(query, new { IType = infoTypeCode }).Select(t => new ListItemContentModel {
					LookupID = -99L,
					Text = t.VALUE,
					ParentID = t.SOURCEID,
					ParentType = EUsageTableType.SOURCE,
					InfoTypeCode = infoTypeCode,
					InfoTypeLabel = InfoType.LABEL,
					ReportingLabel = InfoType.REPORTINGLABEL,
					ReportingPriority = InfoType.REPORTINGPRIORITY,
					IsLookupTableType = false,
					TableType = EContentListTable.SOURCE,
					UseCount = t.UseCount
				});
				return retval;
			}
			return null;
		}
		/// <summary>
		/// searchText goes straight to LIKE, so callers supply any % wildcards; without them, only
		/// whole values match.
		/// </summary>
		public List<ListItemContentModel> SearchSourceContent(string searchText) {
			// Grouping by type and value lists a value once per information type, so the same text
			// under two types gives two items.
			string query = "SELECT s.FIELDID as VALUEID, s.FIELDVALUE as VALUE, s.INFOTYPECODE, it.LABEL FROM SOURCEFIELDCONTENT s INNER JOIN INFORMATIONTYPE it ON s.INFOTYPECODE = it.INFOTYPECODE WHERE it.AUTOFILL = 1 AND it.TABLENAMEID = 0 AND s.FIELDVALUE LIKE @stxt GROUP BY s.INFOTYPECODE, VALUE;";
			List<ListItemContentModel> retval = _ClzConnection.Query(query, new
			{
				stxt = searchText
			})
				.Select(t => new ListItemContentModel {
					LookupID = -99L,
					Text = t.VALUE,
					InfoTypeCode = t.INFOTYPECODE ?? 0,
					InfoTypeLabel = t.LABEL ?? "",
					IsLookupTableType = false,
					TableType = EContentListTable.SOURCE,
					UseCount = null
				}).ToList();
			return retval;
		}
		#endregion
	}
}
