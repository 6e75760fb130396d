/*
 * Flattens a research task into a report row from either a full task view model or a lighter
 * task-panel record. The full view model supplies formatted start and completion dates, search
 * parameters, results, and source and repository names. The panel constructor fills only identity,
 * project, objective, description, rating and status fields, and sets the source and repository
 * names to empty strings. In both, missing project and objective IDs become 0 and a missing
 * project title becomes an empty string.
 */
namespace Fenvalix.ReportService
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using System;
    using System.ComponentModel;

    public class RptResearchTask 
    {
        public long TaskID { get; set; }

        public string AlternateID { get; set; }

        public string Title { get; set; }

        public long ProjectID { get; set; }

        public string ProjectTitle { get; set; }

        public string ProjectAlternateID { get; set; }

        public long ResearchObjectiveID { get; set; }

        public string ObjectiveAlternateID { get; set; }

        public string ObjectiveTitle { get; set; }

        public string TaskType { get; set; }

        /// <summary>
        /// Stored as already formatted text rather than DateTime; only the full view model
        /// constructor sets the two dates.
        /// </summary>
        public string StartDate { get; set; }

        public string CompletionDate { get; set; }

        public string Description { get; set; }

        public string SearchParameter { get; set; }

        public string Results { get; set; }

        public string Fees { get; set; }

        public long PriorityRating { get; set; }

        public string Comments { get; set; }

        public string StatusNote { get; set; }

        /// <summary>
        /// Unlike the project and objective rows, the rating stays nullable, so an unset rating
        /// remains null rather than becoming 0.
        /// </summary>
        public long? UserRating { get; set; }

        public bool Completed { get; set; }

        public bool Hidden { get; set; }

        [Description("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [Description("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [Description("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [Description("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        public string SourceCitation { get; set; }

        public string SourceName { get; set; }

        public string RepositoryName { get; set; }

        public string URL { get; set; } = string.Empty;


        public RptResearchTask() { }


        /// <summary>
        /// This constructor used for a task selected from the VM.
        /// </summary>
        public RptResearchTask(RESEARCHTASKVM taskVM, IDataService dsvc)
        {
            TaskID = taskVM.TASKID;
            AlternateID = taskVM.ALTERNATEID;
            Title = taskVM.TITLE;
            ProjectID = taskVM.ProjectID ?? 0;
            ProjectTitle = taskVM.ProjectTitle ?? string.Empty;
            ResearchObjectiveID = taskVM.RESEARCHOBJECTIVEID ?? 0;
            // ResearchObjective may be missing for a task with no objective loaded; the title is
            // then left empty.
            ObjectiveTitle = taskVM.ResearchObjective?.TITLE ?? string.Empty;
            TaskType = taskVM.TaskTypeStr;

            // The formatted strings are written back into the caller's view model before being
            // copied, so building a report row also refreshes that model's StartDateStr and
            // CompletionDateStr.
            taskVM.StartDateStr = DateTimeUtils.DateStringFromLong(taskVM.STARTDATE, true);
            taskVM.CompletionDateStr = DateTimeUtils.DateStringFromLong(taskVM.COMPLETIONDATE, true);

            StartDate = taskVM.StartDateStr;
            CompletionDate = taskVM.CompletionDateStr;
            Description = taskVM.DESCRIPTION;
            SearchParameter = taskVM.SEARCHPARAMETERS;
            Results = taskVM.RESULTS;

            PriorityRating = taskVM.PRIORITYRATING;
            Comments = taskVM.COMMENTS;
            StatusNote = taskVM.STATUSNOTE;
            UserRating = taskVM.USERRATING;
            Completed = taskVM.COMPLETED;
            Hidden = taskVM.HIDDEN;

            SourceName = taskVM.SourceName;
            RepositoryName = taskVM.RepositoryName;
            URL = taskVM.URL;
        }

        public RptResearchTask(TaskPanelRecordVM taskVM, IDataService dsvc)
        {
            TaskID = taskVM.ID;
            AlternateID = taskVM.ALTERNATEID;
            Title = taskVM.TITLE;
            ProjectID = taskVM.ProjectID ?? 0;
            ProjectTitle = taskVM.ProjectTitle ?? string.Empty;
            ResearchObjectiveID = taskVM.ObjectiveID ?? 0;
            // Copied without a fallback, so unlike the other constructor this title may be null.
            ObjectiveTitle = taskVM.ObjectiveTitle;
            TaskType = taskVM.TypeStr;
            // The panel record's DescStr text is used as the description; search parameters,
            // results and both dates stay null for rows built this way.
            Description = taskVM.DescStr;
            PriorityRating = taskVM.PRIORITYRATING;
            Comments = taskVM.COMMENTS;
            StatusNote = taskVM.STATUSNOTE;
            UserRating = taskVM.USERRATING;
            Completed = taskVM.COMPLETED;
            Hidden = taskVM.HIDDEN;
            URL = taskVM.URL;
            // The panel record carries no source or repository names, so both are set to empty
            // strings rather than left null.
            SourceName = string.Empty;
            RepositoryName = string.Empty;
        }

    }
}
