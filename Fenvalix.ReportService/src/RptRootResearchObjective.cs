/*
 * Builds the report row for a research objective on top of RptResearchObjective, optionally
 * attaching its targets, its tasks and a template-driven content set. Targets and tasks come from
 * the lists already on the view model, unless those are null or the objective is flagged
 * ForReportUse; then they are read fresh from the data service. Each task is tied back to the
 * objective before it is wrapped. The project row passed in supplies both Project and the title
 * handed to the base constructor.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
    public class RptRootResearchObjective : RptResearchObjective
    {
        [DisplayName(null)]
        public TemplatedContentSet ContentSet { get; set; }

        [DisplayName(null)]
        public bool IncludeBlankFields { get; set; }

        /// <summary>
        /// This member is set by the full constructor, so the content set built below receives
        /// the same data service as the rest of the report row.
        /// </summary>
        [DisplayName(null)]
        public IDataService _DataService { get; set; }

        [Description("Project containing this objective.")]
        [DisplayName("Project Information")]
        public RptResearchProject Project { get; set; }

        [Description("List of subjects targeted by this research objective.")]
        [DisplayName("Research Targets")]
        public List<RptResearchTarget> Targets { get; set; }

        [Description("List of research tasks contained by this objective.")]
        [DisplayName("Research Tasks")]
        public List<RptResearchTask> Tasks { get; set; }

        /// <summary>
        /// Defaults IncludeBlankFields to true and starts both lists empty; Project, ContentSet and
        /// _DataService stay null.
        /// </summary>
        public RptRootResearchObjective()
        {
            Tasks = new List<RptResearchTask>();
            Targets = new List<RptResearchTarget>();
            IncludeBlankFields = true;
        }

        /// <summary>
        /// project must be non-null because its Title is read in the base call. showTargets,
        /// showTasks and provideTemplate each gate one section. With all three false, only the base
        /// fields, Project and the empty lists are set, and ContentSet stays null.
        /// </summary>
        public RptRootResearchObjective(RESEARCHOBJECTIVEVM objVM, TEMPLATEVM templateVM, RptResearchProject project,
                                bool showTargets, bool showTasks, IDataService dataService,
                                bool includeBlankFields, bool provideTemplate) : base(objVM.Model, project.Title, dataService)
        {
            Project = project;
            Tasks = new List<RptResearchTask>();
            Targets = new List<RptResearchTarget>();
            IncludeBlankFields = includeBlankFields;
            _DataService = dataService;

            if (showTargets)
            {
                // Reloads from storage when no list is loaded or the objective is flagged for
                // report use; otherwise it reuses the in-memory links.
                if (objVM.ResearchTargets == null || objVM.ForReportUse)
                {
                    foreach (RESEARCHTARGETLINK dep in dataService.GetResearchTargetModelsByObjective(objVM.RESEARCHOBJECTIVEID))
                    {
                        Targets.Add(new RptResearchTarget(new RESEARCHTARGETLINKVM(dep), dataService));
                    }
                }
                else
                {
                    foreach (RESEARCHTARGETLINKVM depVM in objVM.ResearchTargets)
                    {
                        Targets.Add(new RptResearchTarget(depVM, dataService));
                    }
                }
            }

            if (showTasks)
            {
                if (objVM.Tasks == null || objVM.ForReportUse)
                {
                    // Tasks read from storage get new wrappers marked ForReportUse and pointed at
                    // this objective and its model before being wrapped.
                    foreach (RESEARCHTASK task in dataService.GetTasksForObjective(objVM.RESEARCHOBJECTIVEID))
                    {
                        var taskW = new RESEARCHTASKVM(task);
                        taskW.ForReportUse = true;
                        taskW.ParentResearchObjective = objVM;
                        taskW.ResearchObjective = objVM.Model;
                        Tasks.Add(new RptResearchTask(taskW, dataService));
                    }
                }
                else
                {
                    foreach (RESEARCHTASKVM taskVM in objVM.Tasks)
                    {
                        // In-memory tasks are changed in place. Their ResearchObjective is
                        // overwritten and they inherit the objective's report flag, so the
                        // caller's task wrappers keep these values afterwards.
                        taskVM.ResearchObjective = objVM.Model;
                        taskVM.ForReportUse = taskVM.ForReportUse || objVM.ForReportUse;
                        Tasks.Add(new RptResearchTask(taskVM, dataService));
                    }
                }
            }

            // RptRootResearchProject passes false here, so objectives nested in a project report
            // have no content set of their own.
            if (provideTemplate)
                LoadGeneralContent(objVM, templateVM);
        }

        private void LoadGeneralContent(RESEARCHOBJECTIVEVM objVM, TEMPLATEVM templateVM)
        {
            // Reads IncludeBlankFields and _DataService, so it must run after the constructor
            // assigns them. Place fields are never combined for objectives.
            ContentSet = new TemplatedContentSet(EReportContentSetTypes.ResearchObjective, objVM.RESEARCHOBJECTIVEID, 0, templateVM.TEMPLATECODE, 0, string.Empty, null, IncludeBlankFields, false, _DataService);
            ContentSet.LoadFormFields(objVM, templateVM);
        }
    }
}
