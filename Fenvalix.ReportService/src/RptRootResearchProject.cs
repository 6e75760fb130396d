/*
 * Builds the report row for a research project. Each of its objectives becomes a nested
 * RptRootResearchObjective, and the project itself gets a template-driven content set. The content
 * set is always loaded; objectives are built only when showObjectives is set.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
    public class RptRootResearchProject : RptResearchProject
    {
        [DisplayName(null)]
        public TemplatedContentSet ContentSet { get; set; }

        [DisplayName(null)]
        public bool IncludeBlankFields { get; set; }

        [DisplayName(null)]
        public IDataService _DataService { get; set; }

        [Description("List of the research objectives contained in this project.")]
        [DisplayName("Research Objectives")]
        public List<RptRootResearchObjective> Objectives { get; set; }

        /// <summary>
        /// Defaults IncludeBlankFields to true and starts an empty objective list; ContentSet and
        /// _DataService stay null.
        /// </summary>
        public RptRootResearchProject()
        {
            Objectives = new List<RptRootResearchObjective>();
            IncludeBlankFields = true;
        }
        public RptRootResearchProject(PROJECTVM projectVM, TEMPLATEVM templateVM, bool showObjectives, bool showTasks, IDataService dataService, bool includeBlankFields) : base(projectVM.Model, dataService)
        {
            Objectives = new List<RptRootResearchObjective>();

            IncludeBlankFields = includeBlankFields;
            _DataService = dataService;

            if (showObjectives)
            {
                // Each objective is pointed at this project's model and inherits ForReportUse
                // before wrapping. Targets and the objective's own content set are turned off,
                // while showTasks is passed on.
                foreach (RESEARCHOBJECTIVEVM objective in projectVM.ResearchObjectives)
                {
                    objective.Project = projectVM.Model;
                    objective.ForReportUse = objective.ForReportUse || projectVM.ForReportUse;
                    // this is passed as the project, so the nested objective reads whatever Title
                    // the base constructor left on this row.
                    Objectives.Add(new RptRootResearchObjective(objective, templateVM, this, false, showTasks, dataService, includeBlankFields, false));
                }
            }

            // Runs last because it reads IncludeBlankFields and _DataService, which are set above.
            LoadGeneralContent(projectVM, templateVM);
        }

        private void LoadGeneralContent(PROJECTVM projectVM, TEMPLATEVM templateVM)
        {
            ContentSet = new TemplatedContentSet(EReportContentSetTypes.ResearchProject, projectVM.PROJECTID, 0, templateVM.TEMPLATECODE, 0, string.Empty, null, IncludeBlankFields, false, _DataService);
            ContentSet.LoadFormFields(projectVM, templateVM);
        }
    }
}
