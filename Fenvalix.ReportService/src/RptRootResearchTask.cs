/*
 * Builds the report row for a research task. It adds one RptInformationRecord for each search
 * result that points to a document, loaded by ID through the data service. It also adds a
 * template-driven content set for the task. The content set is always loaded; the records are
 * built only when showInfoRecs is set.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
    public class RptRootResearchTask : RptResearchTask
    {
        [DisplayName(null)]
        public TemplatedContentSet ContentSet { get; set; }

        [DisplayName(null)]
        public bool IncludeBlankFields { get; set; }

        [DisplayName(null)]
        public IDataService _DataService { get; set; }

        [Description("List of Information Records found in searches under this task.")]
        [DisplayName("Search Results")]
        public List<RptInformationRecord> InfoRecs { get; set; }
        public RptRootResearchTask()
        {
            InfoRecs = new List<RptInformationRecord>();
            IncludeBlankFields = true;
        }

        public RptRootResearchTask(RESEARCHTASKVM taskVM, TEMPLATEVM templateVM, bool showInfoRecs, IDataService dataService, bool includeBlankFields) : base(taskVM, dataService)
        {
            InfoRecs = new List<RptInformationRecord>();
            IncludeBlankFields = includeBlankFields;
            _DataService = dataService;

            if (showInfoRecs)
            {
                foreach (SEARCHRESULTLINKVM irl in taskVM.ResultInfoRecs)
                {
                    // Every result gets its ParentTask set, including results skipped by the check
                    // below.
                    irl.ParentTask = taskVM;
                    // Results whose DOCUMENTID is null or not positive are skipped. For example,
                    // IDs null, 0 and 42 yield a single record, for 42.
                    if (irl.DOCUMENTID != null && irl.DOCUMENTID > 0)
                        InfoRecs.Add(new RptInformationRecord(irl.DOCUMENTID ?? 0, dataService));
                }
            }

            // Loaded even when showInfoRecs is false, and only after IncludeBlankFields and
            // _DataService are assigned, since it reads both.
            LoadGeneralContent(taskVM, templateVM);
        }

        private void LoadGeneralContent(RESEARCHTASKVM taskVM, TEMPLATEVM templateVM)
        {
            ContentSet = new TemplatedContentSet(EReportContentSetTypes.ResearchTask, taskVM.TASKID, 0, templateVM.TEMPLATECODE, 0, string.Empty, null, IncludeBlankFields, false, _DataService);
            ContentSet.LoadFormFields(taskVM, templateVM);
        }
    }
}
