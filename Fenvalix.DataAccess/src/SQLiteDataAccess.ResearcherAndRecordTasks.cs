/*
 * Reads researchers, search-result links and research tasks from the SQLite database through
 * Dapper calls on the shared _ClzConnection. The three task queries start from a search-result
 * link, a source or a repository and walk LEFT JOINs up from task to objective to project. Each
 * returns dynamic rows whose members take the SQL alias names, ordered by project, objective and
 * task so that rows sharing a project or objective come out next to each other.
 */
namespace Fenvalix.DataAccess
{
	#region Using Directives

	using Fenvalix.Common;
	using Fenvalix.Models;
	using Dapper;
	using Devart.Data.SQLite;
	using System.Collections.Generic;
	using System.Data;
	using System.Linq;

	#endregion Using Directives

	public partial class SQLiteDataAccess
	{
		/// <summary>
		/// Returns null when no researcher has that exact name. If several match, the first row
		/// returned wins, and no ORDER BY fixes which one that is.
		/// </summary>
		public RESEARCHER GetResearcherByName(string researcherName)
		{
			return _ClzConnection.GetList<RESEARCHER>("where NAME = @RName", new { RName = researcherName }).FirstOrDefault();
		}

		public List<Fenvalix.Models.SEARCHRESULTLINK> GetSearchResultsForTask(long taskID)
		{
			// Each row is copied into a new Fenvalix.Models.SEARCHRESULTLINK. A null
			// SEARCHRESULTID becomes 0, so callers never see null there.
			return _ClzConnection.GetList<SEARCHRESULTLINK>("where TASKID = @tID", new { tID = taskID })
.Select(t => { return new Fenvalix.Models.SEARCHRESULTLINK() { SEARCHRESULTID = t.SEARCHRESULTID ?? 0, DOCUMENTID = t.DocumentID, TASKID = t.TASKID }; }).ToList();
		}

		public IEnumerable<dynamic> GetTasksForDocument(long documentID)
		{
			// LEFT JOINs keep every link for the document even when its task, objective or project
			// row is missing; those columns come back null. SQLite sorts NULLs first in ascending
			// order, so such rows lead the result. Besides the aliased task, objective and project
			// columns, srch.* brings in all link columns.
			string allLinksForDocSql = @"SELECT srch. *, task.TASKID as taskID, " +
	"task.TITLE as taskName, task.TASKTYPE as taskType, task.COMPLETED as taskCompl, task.HIDDEN as taskHidden, " +
"task.USERRATING as taskUsrRating, task.PRIORITY as taskPriority, task.DESCRIPTION as taskDesc, " +
"task.ALTERNATEID as taskAltID, proj.ALTERNATEID as projAltID, ro.ALTERNATEID as roAltID, " +
"task.URL as taskURL, task.STATUSNOTE as taskStatus, proj.STATUSNOTE as projStatus, " +
"ro.STATUSNOTE as roStatus, task.COMMENTS as taskComments, proj.COMMENTS as projComments, " +
"ro.COMMENTS as roComments, " +
"ro.TITLE as roName, ro.RESEARCHOBJECTIVEID as roID, ro.COMPLETED as roCompl, " +
"ro.OBJECTIVE as roDesc, ro.HIDDEN as roHidden, ro.USERRATING as roUsrRating, " +
"ro.PRIORITY as roPriority, ro.URL as roURL, " +
"proj.TITLE as projName, proj.PROJECTID as projID, proj.COMPLETED as projCompl, proj.DESCRIPTION as projDesc, " +
"proj.HIDDEN as projHidden, proj.USERRATING as projUsrRating, proj.PRIORITY as projPriority, proj.URL as projURL" +
" FROM SEARCHRESULTLINK srch" +
" LEFT JOIN RESEARCHTASK task ON srch.TASKID = task.TASKID" +
" LEFT JOIN RESEARCHOBJECTIVE ro ON task.RESEARCHOBJECTIVEID = ro.RESEARCHOBJECTIVEID" +
" LEFT JOIN PROJECT proj ON ro.PROJECTID = proj.PROJECTID" +
			" WHERE srch.DOCUMENTID = @docID ORDER BY proj.PROJECTID, ro.RESEARCHOBJECTIVEID, task.TASKID;";
			// DefaultIfEmpty turns an empty result into a sequence holding one null row, so
			// callers must check for null rather than for an empty sequence.
			return _ClzConnection.Query(allLinksForDocSql, new { docID = documentID })
				.DefaultIfEmpty();
		}

		public IEnumerable<dynamic> GetTasksForSource(long sourceID)
		{
			// Selects the same task, objective and project fields as the other task queries but
			// without the objective and project URL columns, so roURL and projURL do not exist on
			// these rows.
			string allTasksForSourceSql = @"SELECT task.TASKID as taskID, task.TITLE as taskName, task.TASKTYPE as taskType, task.COMPLETED as taskCompl, task.HIDDEN as taskHidden, " +
"task.USERRATING as taskUsrRating, task.PRIORITY as taskPriority, task.DESCRIPTION as taskDesc, " +
"task.ALTERNATEID as taskAltID, " +
"task.URL as taskURL, proj.ALTERNATEID as projAltID, ro.ALTERNATEID as roAltID, task.STATUSNOTE as taskStatus, " +
"proj.STATUSNOTE as projStatus, ro.STATUSNOTE as roStatus, task.COMMENTS as taskComments, " +
"proj.COMMENTS as projComments, ro.COMMENTS as roComments, " +
"ro.TITLE as roName, ro.RESEARCHOBJECTIVEID as roID, ro.COMPLETED as roCompl, " +
"ro.OBJECTIVE as roDesc, ro.HIDDEN as roHidden, ro.USERRATING as roUsrRating, " +
"ro.PRIORITY as roPriority, proj.TITLE as projName, proj.PROJECTID as projID, proj.COMPLETED as projCompl, proj.DESCRIPTION as projDesc, " +
"proj.HIDDEN as projHidden, proj.USERRATING as projUsrRating, proj.PRIORITY as projPriority" +
" FROM RESEARCHTASK task" +
" LEFT JOIN RESEARCHOBJECTIVE ro ON task.RESEARCHOBJECTIVEID = ro.RESEARCHOBJECTIVEID" +
" LEFT JOIN PROJECT proj ON ro.PROJECTID = proj.PROJECTID" +
			" WHERE task.SOURCEID = @srcID ORDER BY proj.PROJECTID, ro.RESEARCHOBJECTIVEID, task.TASKID;";
			// As with the other task queries, no matching task yields a single null element
			// instead of an empty sequence.
			return _ClzConnection.Query(allTasksForSourceSql, new { srcID = sourceID })
				.DefaultIfEmpty();
		}

		public IEnumerable<dynamic> GetTasksForRepository(long repositoryID)
		{
			// Selects the same column set as the document query, including roURL and projURL, but
			// starts from the task table filtered by REPOSITORYID.
			string allTasksForReposSql = @"SELECT task.TASKID as taskID, task.TITLE as taskName, task.TASKTYPE as taskType, task.COMPLETED as taskCompl, task.HIDDEN as taskHidden, " +
"task.USERRATING as taskUsrRating, task.PRIORITY as taskPriority, task.DESCRIPTION as taskDesc, " +
"task.ALTERNATEID as taskAltID, proj.ALTERNATEID as projAltID, ro.ALTERNATEID as roAltID, " +
"task.URL as taskURL, task.STATUSNOTE as taskStatus, proj.STATUSNOTE as projStatus, " +
"ro.STATUSNOTE as roStatus, task.COMMENTS as taskComments, proj.COMMENTS as projComments, " +
"ro.COMMENTS as roComments, " +
"ro.URL as roURL, ro.TITLE as roName, ro.RESEARCHOBJECTIVEID as roID, ro.COMPLETED as roCompl, " +
"ro.OBJECTIVE as roDesc, ro.HIDDEN as roHidden, ro.USERRATING as roUsrRating, " +
"ro.PRIORITY as roPriority, proj.TITLE as projName, proj.PROJECTID as projID, proj.COMPLETED as projCompl, proj.DESCRIPTION as projDesc, " +
"proj.HIDDEN as projHidden, proj.USERRATING as projUsrRating, proj.PRIORITY as projPriority, proj.URL as projURL" +
" FROM RESEARCHTASK task" +
" LEFT JOIN RESEARCHOBJECTIVE ro ON task.RESEARCHOBJECTIVEID = ro.RESEARCHOBJECTIVEID" +
" LEFT JOIN PROJECT proj ON ro.PROJECTID = proj.PROJECTID" +
			" WHERE task.REPOSITORYID = @reposID ORDER BY proj.PROJECTID, ro.RESEARCHOBJECTIVEID, task.TASKID;";
			// An empty match yields one null row rather than an empty sequence.
			return _ClzConnection.Query(allTasksForReposSql, new { reposID = repositoryID })
				.DefaultIfEmpty();
		}
	}
}
