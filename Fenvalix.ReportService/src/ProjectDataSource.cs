/*
 * Builds research project report models. GetDetailRecords passes the selected project IDs one by
 * one to BuildProjectModel. That method uses the data service's current project when one is loaded
 * and otherwise loads the requested one; it then points the template at the research project
 * layout, fills the fields, and clears anything it loaded itself. GetLookupList offers either the
 * current project alone or the full project planning list.
 */
using System.Collections.Generic;
using System.ComponentModel;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;
using System.Collections.ObjectModel;

namespace Fenvalix.ReportService
{
    [DisplayName("Project Record Datasource")]
    [HighlightedClass]
    // A data component that exposes a Project ("root") collection
    public class ProjectDataSource : BaseFenvalixDataSource
    {
        // allow defined data sources to include/exclude data source details, unless otherwise specified by TemplateGroupCode
        private bool showObjectives;
        /// <summary>
        /// These flags go unchanged into each RptRootResearchProject. With the default constructor
        /// the show flags stay false and includeBlankFields stays true.
        /// </summary>
        private bool showTasks;
        private bool includeBlankFields = true;


        // Present the full list selected by the user
        [DisplayName("Research Projects")]
        [HighlightedMember]
        public IEnumerable<RptRootResearchProject> GetDetailRecords(long[] selectedRecords)
        {
            // A null selection yields no rows, and null models are skipped.
            if (selectedRecords != null)
                foreach (var recordID in selectedRecords)
                {
                    var project = BuildProjectModel(recordID);
                    if (project != null)
                        yield return project;
                }
        }

        [DisplayName("Research Project Lookup Listt")]
        [HighlightedMember]
        public IEnumerable<PlanningListItemModel> GetLookupList()
        {
            var retVal = new ObservableCollection<PlanningListItemModel>();
            if (_DataService != null && _DataService.FenvalixDBReady())
            {
                var proj = _DataService.GetCurrentProject();
                // DISPLAYNAME is the ID, a dash and the title, with a null title shown as empty;
                // for example, PROJECTID 12 with TITLE null gives "12 - ".
                if (proj != null)
                    retVal.Add(new PlanningListItemModel()
                    {
                        PROJECTID = proj.PROJECTID,
                        ProjectTitle = proj.TITLE,
                        PRIORITYRATING = proj.PRIORITYRATING,
                        COMPLETED = proj.COMPLETED,
                        HIDDEN = proj.HIDDEN,
                        ALTERNATEID = proj.ALTERNATEID,
                        USERRATING = proj.USERRATING,
                        DISPLAYNAME = $"{proj.PROJECTID.ToString()} - {(proj.TITLE != null ? proj.TITLE : "").ToString()}"
                    });
                else
                    retVal = _DataService.GetReportPlanningListItems(EListModelType.project);
            }
            return retVal;
        }


        // default constructor is needed for using this data source
        public ProjectDataSource()
        {
            TemplateGroupCode = Constants.PROJECT_REC_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.Project;
        }

        //  constructor used in report, controlling dataset columns with Fields that have absolute values
        public ProjectDataSource(bool showObjectives, bool showTasks, bool includeBlankFields)
        {
            TemplateGroupCode = Constants.PROJECT_REC_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.Project;
            this.includeBlankFields = includeBlankFields;
            this.showObjectives = showObjectives;
            this.showTasks = showTasks;

            // Registers this instance as the report service's current data source, which the
            // default constructor does not do.
            ReportService.Instance.CurrentDataSource = this;
        }


        public RptRootResearchProject BuildProjectModel(long projectID)
        {
            var project = _DataService.GetCurrentProject();
            var template = _DataService.GetCurrentTemplate();
            bool weLoadedItHere = false;
            // An already loaded current project is used whatever projectID was asked for; only
            // when none is loaded is projectID loaded here.
            if (project == null)
            {
                weLoadedItHere = true;
                project = _DataService.LoadCurrentProject(projectID);
            }

            if (project != null)
            {
                // ForReportUse is true only for a project that this method loaded.
                project.ForReportUse = weLoadedItHere;
                // The current template is pointed at the research project template and its field
                // layout, and SetupProjectContent fills those fields from the project before the
                // model is built.
                template.TEMPLATECODE = Constants.RESEARCH_PROJECT_TEMPLATE;
                template.FieldSetModelVM = _DataService.GetCurrentResearchLayout(ETemplateLevelType.Project);
                _DataService.SetupProjectContent(template.FieldSetModelVM.Fields, project);
            }

            var projModel = new RptRootResearchProject(project, template, showObjectives, showTasks, _DataService, includeBlankFields);
            // Clearing what was loaded here leaves no current project, so the next ID in the
            // selection gets loaded instead of reusing this one.
            if (weLoadedItHere == true)
            {
                _DataService.ClearCurrentProject();
                _DataService.ClearCurrentTemplate();
            }

            return projModel;
        }
    }
}
