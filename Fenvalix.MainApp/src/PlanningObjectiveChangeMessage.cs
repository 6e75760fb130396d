/*
 * Carries one TaskPanelRecordVM as ObjectiveItem, which is null until assigned.
 */
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    public class PlanningObjectiveChangeMessage
    {
        public TaskPanelRecordVM ObjectiveItem { get; set; }
    }
}
