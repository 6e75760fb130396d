/*
 * Builds the rows shown in a task panel for one record, choosing the data source by editor
 * context. Document, source and repository contexts load research tasks; a research-target context
 * loads objective links for the given target type. Each loaded row becomes a TaskPanelRecord, with
 * missing text columns turned into empty strings.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Returns null for an unhandled editor context, but an empty list when a handled context
        /// yields no rows, so callers must check for both.
        /// </summary>
        public List<TaskPanelRecord> GetTaskPanelData(long recordID, EEditorContext editorContext, EResearchTargetType targetType = EResearchTargetType.Unspecified)
        {
            List<TaskPanelRecord> rRecords = new List<TaskPanelRecord>();

            // At most one of these is filled by the switch below, which decides which of the two
            // loops runs.
            IEnumerable<dynamic> lTasks = null;
            IEnumerable<dynamic> lLinks = null;
            switch (editorContext)
            {
                case EEditorContext.Document:
                    lTasks = GetDataAccess().GetTasksForDocument(recordID);
                    break;
                case EEditorContext.Source:
                    lTasks = GetDataAccess().GetTasksForSource(recordID);
                    break;
                case EEditorContext.Repository:
                    lTasks = GetDataAccess().GetTasksForRepository(recordID);
                    break;
                case EEditorContext.ResearchTarget:
                    lLinks = GetDataAccess().GetResearchTargetLinksByTarget(recordID, targetType);
                    break;
                default:
                    return null;
            }

            // The links branch is reached only when no tasks were loaded, which is always the case
            // for the research-target context.
            if (lTasks != null && lTasks.Count() > 0)
            {
                foreach (dynamic rTask in lTasks)
                {
                    // Reading stops at the first null row, so any rows after it are not processed.
                    if (rTask == null)
                        break;

                    // Rows whose taskID is null, zero or negative are skipped.
                    if (rTask.taskID != null && rTask.taskID > 0)
                    {
                        TaskPanelRecord rRecord = new TaskPanelRecord();
                        rRecord.ID = (long)rTask.taskID;
                        rRecord.TITLE = rTask.taskName.ToString();
                        rRecord.ProjectTitle = rTask.projName.ToString();
                        rRecord.ObjectiveTitle = rTask.roName.ToString();
                        rRecord.ProjectID = rTask.projID;
                        rRecord.ObjectiveID = rTask.roID;
                        rRecord.LevelType = ETemplateLevelType.ResearchTask;
                        // The flag is true only when the stored value is exactly 1; any other
                        // value, including null, gives false.
                        rRecord.COMPLETED = rTask.taskCompl == 1 ? true : false;
                        rRecord.HIDDEN = rTask.taskHidden == 1 ? true : false;
                        rRecord.USERRATING = (long?)rTask.taskUsrRating;
                        rRecord.PRIORITYRATING = (long)rTask.taskPriority;
                        // Empty text columns become empty strings here, so panel fields are never
                        // null.
                        rRecord.DescStr = rTask.taskDesc == null ? "" : rTask.taskDesc.ToString();
                        rRecord.ALTERNATEID = rTask.taskAltID == null ? "" : rTask.taskAltID.ToString();
                        rRecord.STATUSNOTE = rTask.taskStatus == null ? "" : rTask.taskStatus.ToString();
                        rRecord.COMMENTS = rTask.taskComments == null ? "" : rTask.taskComments.ToString();
                        rRecord.URL = rTask.taskURL == null ? "" : rTask.taskURL.ToString();
                        // The stored number is cast to the task-type enum and its name is used as
                        // the display type.
                        rRecord.TypeStr = ((EResearchTaskType)rTask.taskType).ToString();
                        rRecord.Objective = GetResearchObjective(null, -1);
                        rRecords.Add(rRecord);
                    }
                }
            }
            else if (lLinks != null)
            {
                // Starts at -1 so the first link is kept whenever its roID differs from -1.
                long lastROID = -1;
                foreach (dynamic rLink in lLinks)
                {
                    if (rLink == null)
                        break;
                    // Only consecutive rows with the same roID are merged, so the input must be
                    // grouped by objective. For example, roIDs 5, 5, 7, 5 produce records for 5, 7
                    // and 5.
                    if (rLink.roID != null && (long)rLink.roID != lastROID)
                    {
                        TaskPanelRecord rRecord = new TaskPanelRecord();

                        rRecord.TITLE = rLink.roName.ToString();
                        rRecord.ProjectTitle = rLink.projName;
                        rRecord.ID = rLink.roID;
                        rRecord.TypeStr = "Objective";
                        rRecord.ProjectID = (long?)rLink.projID;
                        rRecord.ObjectiveID = (long?)rLink.roID;
                        rRecord.LevelType = ETemplateLevelType.ObjectReference;
                        rRecord.COMPLETED = rLink.roCompl == 1 ? true : false;
                        rRecord.HIDDEN = rLink.roHidden == 1 ? true : false;
                        rRecord.USERRATING = (long?)rLink.roUsrRating;
                        rRecord.PRIORITYRATING = (long)rLink.roPriority;
                        rRecord.DescStr = rLink.roDesc == null ? "" : rLink.roDesc.ToString();
                        rRecord.ALTERNATEID = rLink.roAltID == null ? "" : rLink.roAltID.ToString();
                        rRecord.STATUSNOTE = rLink.roStatus == null ? "" : rLink.roStatus.ToString();
                        rRecord.COMMENTS = rLink.roComments == null ? "" : rLink.roComments.ToString();
                        rRecord.URL = rLink.roURL == null ? "" : rLink.roURL.ToString();
                        // Unlike task rows, each objective row passes its own project and
                        // objective IDs to GetResearchObjective.
                        rRecord.Objective = GetResearchObjective((long?)rLink.projID, (long?)rLink.roID);
                        rRecords.Add(rRecord);
                        // Recorded only when a record is added, so later rows are compared against
                        // the last objective kept.
                        lastROID = rLink.roID;
                    }
                }
            }
            return rRecords;
        }
    }
}
