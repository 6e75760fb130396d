/*
 * Manages the search-result links on a research task. It can create a new result for a task and
 * make it current, build a standalone link for a document, or reload the current task's results. A
 * reload fetches the task's records by ID and wraps each one. It then replaces the contents of
 * ResultInfoRecs, filling in document info for each record, and calls AcceptChanges on that
 * collection. AddSearchResult and the reload both depend on _currentResearchTask.
 */
using Fenvalix.DataAccess;
using Fenvalix.Models;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using SEARCHRESULTLINK = Fenvalix.Models.SEARCHRESULTLINK;

namespace Fenvalix.DataService
{
 public partial class DataContentLib
    {
        /// <summary>
        /// Add Search result from the POC search result and save to the data store
        /// </summary>
        /// <param name="researchTask"></param>
        /// <returns></returns>
        public SEARCHRESULTLINKVM AddSearchResult(RESEARCHTASKVM researchTask = null)
        {
            // With no argument, the method falls back to _currentResearchTask. If that is also
            // null, nothing is created and null is returned.
            if (researchTask == null)
            {
                researchTask = _currentResearchTask;
                if (researchTask == null)
                {
                    return null;
                }
            }
            // The new result becomes _currentSearchResult and is added to the task's
            // ResultInfoRecs, with ParentTask pointing back to that task.
            this._currentSearchResult = new SEARCHRESULTLINKVM(this.NewSearchResult(researchTask.TASKID));
            researchTask.ResultInfoRecs.Add(this._currentSearchResult);
            this._currentSearchResult.ParentTask = researchTask;
            return this._currentSearchResult;
        }

        /// <summary>
        /// Build a new Search result
        /// </summary>
        /// <param name="documentID"></param>
        /// <param name="taskID"></param>
        /// <returns></returns>
        public SEARCHRESULTLINKVM BuildSearchResultLinkWithDoc(long? documentID, long? taskID)
        {
            // Only the link object is built here. It is not added to any task and does not become
            // the current result.
            SEARCHRESULTLINKVM searchResult =new SEARCHRESULTLINKVM(new SEARCHRESULTLINK() { TASKID = taskID, DOCUMENTID = documentID, SEARCHRESULTID = -1L });
            // Document info is filled in only when a document ID is given, so a null ID gives a
            // bare link.
            if (documentID.HasValue)
            {
                FillResultInfoForDocument(searchResult);
            }
            return searchResult;
        }

        #region Update Objects
        /// <summary>
        /// used by ReLoadCurrentResearchTaskResults
        /// Updates the target _currentResearchTask.ResultInfoRecs SEARCHRESULTLINK items with the given newResults SEARCHRESULTLINK items
        /// </summary>
        private void UpdateSearchResults(ChangeTrackingCollection<SEARCHRESULTLINKVM> origResults, ChangeTrackingCollection<SEARCHRESULTLINKVM> newResults)
        {
            // The target is cleared first, so a null or empty newResults leaves it empty rather
            // than unchanged.
            origResults.Clear();
            if (newResults == null || newResults.Count == 0)
            {
                return;
            }
            foreach (var result in newResults)
            {
                FillResultInfoForDocument(result);
                origResults.Add(result);
            }
        }
        #endregion
        public void ReLoadCurrentResearchTaskResults()
        {
            // _currentResearchTask must be set before this call, because it is read here without a
            // null check.
            long taskID = _currentResearchTask.TASKID;
            UpdateSearchResults(_currentResearchTask.ResultInfoRecs,
                        new ChangeTrackingCollection<SEARCHRESULTLINKVM>(GetSearchResultsByTask(taskID).Select<SEARCHRESULTLINK, SEARCHRESULTLINKVM>(r =>
                            {
                               return new SEARCHRESULTLINKVM(r);
                         })));
            
            _currentResearchTask.ResultInfoRecs.AcceptChanges();
        }
    }
}
