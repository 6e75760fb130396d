/*
 * Loads the research tasks attached to one source and turns each into a planning-list item. A null
 * source ID returns an empty list without touching the database. Otherwise one SQL query joins
 * each task to its source, repository, objective and project, and counts its linked search
 * results. Dapper returns dynamic rows over the partial class's shared _ClzConnection, and each
 * row is projected into a list item with nulls replaced by defaults.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Microsoft.Win32;
using System.Linq;
using Dapper;
using Devart.Data.SQLite;
using System.ComponentModel.DataAnnotations.Schema;
using System.ComponentModel.DataAnnotations;
using Fenvalix.Models;
using Fenvalix.Common;
using System.Windows.Controls;
using System.Windows;
using System.IO.Packaging;


namespace Fenvalix.DataAccess
{
    /// <summary>
    /// This class exposes data to the app
    /// </summary>
    public partial class SQLiteDataAccess
    {

        /// <summary>
        /// Returns one item per task whose SOURCEID matches. Each item is marked as a task at level
        /// 5, and its CHILDCOUNT is that task's number of search-result links.
        /// </summary>
        public List<Fenvalix.Common.PlanningListItemModel> GetTaskListForSourceID( Nullable<long> sourceID)
        {
            string q = string.Empty;

            // With no ID there is nothing to filter on, so the query is skipped.
            if(!sourceID.HasValue)
            {
                return new List<Fenvalix.Common.PlanningListItemModel>();
            } else
            {
                // LEFT JOINs keep tasks that lack a source, objective, project or search results,
                // leaving those title columns null. COUNT counts only non-null SEARCHRESULTIDs, so
                // a task with no links gets 0, not 1. GROUP BY t.TASKID folds the join rows back
                // to one per task: a task with 3 links yields 3 joined rows, then one row with
                // SRCount 3.
                q = "SELECT t.*, COUNT(sr.SEARCHRESULTID) as SRCount, proj.TITLE as ProjTitle, " +
                      " proj.PROJECTID as ProjID, robj.TITLE as RObjTitle, repos.REPOSITORYNAME as RepositoryName, src.SOURCETITLE as SourceTitle, src.SOURCELABEL as SourceName " +
                         " FROM RESEARCHTASK t " +
                         "LEFT JOIN SOURCE src ON t.SOURCEID = src.SOURCEID " +
                         "LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID " +
                         "LEFT JOIN RESEARCHOBJECTIVE robj ON t.RESEARCHOBJECTIVEID = robj.RESEARCHOBJECTIVEID " +
                         "LEFT JOIN PROJECT proj ON robj.PROJECTID = proj.PROJECTID " +
                         "LEFT JOIN SEARCHRESULTLINK sr ON t.TASKID = sr.TASKID " +
                         "WHERE t.SOURCEID = @SRCid " +
                         "GROUP BY t.TASKID;";
            }

            // The sourceID is passed as the @SRCid parameter. Buffered is true, so all rows are
            // read before mapping begins.
            var r = _ClzConnection.Query(q, new { SRCid = sourceID },null,true, null, null);
            // COLUMN0 formats the task ID with no decimals in invariant culture, so 42 becomes
            // "42". COMPLETED is true for any stored value above 0.
            return r.Select(t => new Fenvalix.Common.PlanningListItemModel()
            {
                ID = t.TASKID ?? 0,
                Parent = null,
                Level = 5,
                ModelType = (long)EListModelType.task,
                DESCRIPTION = t.DESCRIPTION ?? "",
                ALTERNATEID = t.ALTERNATEID ?? "",
                RIN = "",
                USERID = "",
                AFN = "",
                FSFT = "",
                USERRATING = (long?)t.USERRATING,
                CHILDCOUNT = t.SRCount ?? 0,
                FILENAME = "",
                TaskTypeStr = ((EResearchTaskType)t.TASKTYPE).ToString(),
                TASKTYPE = t.TASKTYPE,
                URL = t.URL ?? string.Empty,
                PROJECTID = t.ProjID ?? 0,
                RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID,
                ObjectiveTitle = t.RObjTitle ?? string.Empty,
                ProjectTitle = t.ProjTitle ?? string.Empty,
                TASKID = t.TASKID ?? 0,
                TaskTitle = t.TITLE ?? string.Empty,
                PRIORITYRATING = t.PRIORITY ?? 0,
                COMPLETED = (short)(t.COMPLETED ?? 0) > 0,
                HIDDEN = (short)t.HIDDEN > 0,
                COMMENTS = t.COMMENTS ?? "",
                STATUSNOTE = t.STATUSNOTE ?? "",
                RESULTS = t.RESULTS ?? "",
                RepositoryName = t.RepositoryName ?? "",
                SourceTitle = t.SourceTitle ?? "",
                SourceName = t.SourceName ?? "",
                StartDateStr = DateTimeUtils.DateStringFromLong( t.STARTDATE ),
                CompletionDateStr = DateTimeUtils.DateStringFromLong( t.COMPLETIONDATE ),
                COMPLETIONDATE = t.COMPLETIONDATE,
                COLUMN0 = t.TASKID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                COLUMN1 = t.TITLE ?? string.Empty,
                COLUMN2 = (t.DESCRIPTION ?? "").ToString(),
                COLUMN3 = "",

            }).ToList();
        }
    }
}
