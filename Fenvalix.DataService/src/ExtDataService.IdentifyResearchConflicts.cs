/*
 * Builds field-by-field comparison lists between a research objective or task held by the local
 * data service and a record fetched by a separate ID from the second Fenvalix data service. Each
 * method loads the local record by currentID. When the shared _fileType field is Fenvalix2HEZ, it
 * also loads the external record by extID and adds one Conflict per field in a fixed order.
 * Non-string fields go through ToString, so each row holds two strings.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Common;
using System.Threading.Tasks;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// No values are compared, so the ID and last-updated rows appear even when equal, and the
        /// result always has five rows or none.
        /// </summary>
        private ObservableCollection<Conflict> IdentifyObjectiveConflicts(long extID, long currentID)
        {
            var conflicts = new ObservableCollection<Conflict>();

            var sourceRO = _dataService.GetFenvalixEntity<RESEARCHOBJECTIVE>(currentID);
            var sourceTitle = sourceRO.TITLE;
            var sourceObjective = sourceRO.OBJECTIVE;
            var sourcePriority = sourceRO.PRIORITY;

            // Only the Fenvalix2HEZ import compares fields; for any other file type the result is an
            // empty collection, and the current record has still been loaded.
            if (_fileType == EFileInterfaceType.Fenvalix2HEZ)
            {
                var targetRO = _fenvalix2DataService.GetFenvalixEntity<RESEARCHOBJECTIVE>(extID);
                // In every row, SourceValue comes from the external record loaded by extID and
                // TargetValue from the local record loaded by currentID.
                conflicts.Add(new Conflict { FieldName = "Fenvalix ID", SourceValue = targetRO.RESEARCHOBJECTIVEID.ToString(), TargetValue = sourceRO.RESEARCHOBJECTIVEID.ToString() });
                conflicts.Add(new Conflict { FieldName = "Last Updated", SourceValue = targetRO.UPDATEDDATE.ToString(), TargetValue = sourceRO.UPDATEDDATE.ToString() });
                conflicts.Add(new Conflict { FieldName = "Objective Title", SourceValue = targetRO.TITLE, TargetValue = sourceTitle });
                conflicts.Add(new Conflict { FieldName = "Objective", SourceValue = targetRO.OBJECTIVE, TargetValue = sourceObjective });
                conflicts.Add(new Conflict { FieldName = "Priority", SourceValue = targetRO.PRIORITY.ToString(), TargetValue = sourcePriority.ToString() });
            }

            return conflicts;
        }

        /// <summary>
        /// Follows the same pattern for tasks, giving six rows: ID, last updated, title,
        /// description, search parameters and priority.
        /// </summary>
        private ObservableCollection<Conflict> IdentifyTaskConflicts(long extID, long currentID)
        {
            var conflicts = new ObservableCollection<Conflict>();

            var sourceRT = _dataService.GetFenvalixEntity<RESEARCHTASK>(currentID);
            // The local priority is converted to a string here, while the external priority is
            // converted when its row is added.
            var sourcePriority = sourceRT.PRIORITY.ToString();
            var sourceTitle = sourceRT.TITLE;
            var sourceDescription = sourceRT.DESCRIPTION;
            var sourceSparms = sourceRT.SEARCHPARAMETERS;

            if (_fileType == EFileInterfaceType.Fenvalix2HEZ)
            {
                var targetRT = _fenvalix2DataService.GetFenvalixEntity<RESEARCHTASK>(extID);
                conflicts.Add(new Conflict { FieldName = "Fenvalix ID", SourceValue = targetRT.TASKID.ToString(), TargetValue = sourceRT.TASKID.ToString() });
                conflicts.Add(new Conflict { FieldName = "Last Updated", SourceValue = targetRT.UPDATEDDATE.ToString(), TargetValue = sourceRT.UPDATEDDATE.ToString() });
                conflicts.Add(new Conflict { FieldName = "Task Title", SourceValue = targetRT.TITLE, TargetValue = sourceTitle });
                conflicts.Add(new Conflict { FieldName = "Description", SourceValue = targetRT.DESCRIPTION, TargetValue = sourceDescription });
                conflicts.Add(new Conflict { FieldName = "Search Parameters", SourceValue = targetRT.SEARCHPARAMETERS, TargetValue = sourceSparms });
                conflicts.Add(new Conflict { FieldName = "Priority", SourceValue = targetRT.PRIORITY.ToString(), TargetValue = sourcePriority });
            }

            // For any file type other than Fenvalix2HEZ this collection is empty, even though the
            // local task has been loaded.
            return conflicts;
        }
    }
}
