/*
 * Flattens a research objective into a report row from one of two inputs. The first is the stored
 * RESEARCHOBJECTIVE model together with a project title supplied by the caller. The second is a
 * task-panel record whose nested Objective carries the same fields and which itself holds the
 * project title and ID. Both constructors map the fields the same way, turn a missing user rating
 * or project ID into 0, and look up the creator and updater names through the data service.
 */
namespace Fenvalix.ReportService
{
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using System;
    using System.ComponentModel;

    public class RptResearchObjective 
    {
        public long ResearchObjectiveID { get; set; }

        public string AlternateID { get; set; }

        public string Title { get; set; }

        public string Objective { get; set; }

        public string KnownInformation { get; set; }

        public string Hypothesis { get; set; }

        public string Conclusion { get; set; }

        public long PriorityRating { get; set; }

        /// <summary>
        /// Zero stands both for a rating of 0 and for a rating never set, since both constructors
        /// collapse null to 0.
        /// </summary>
        public long UserRating { get; set; }

        public string StatusNote { get; set; }

        public string Comments { get; set; }

        public bool Completed { get; set; }

        public bool Hidden { get; set; }

        public long ProjectID { get; set; }

        public string ProjectTitle { get; set; }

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

        /// <summary>
        /// The empty default applies only to rows made with the parameterless constructor; the
        /// other two overwrite it with the source URL, which may be null.
        /// </summary>
        public string URL { get; set; } = string.Empty;


        public RptResearchObjective() { }


        /// <summary>
        /// Constructor used by OBJECTIVE records built for the report.
        /// </summary>
        public RptResearchObjective(RESEARCHOBJECTIVE objective, string projectTitle, IDataService dsvc)
        {
            // The objective model holds no project title, so the caller passes it in; the project
            // ID still comes from the model.
            ResearchObjectiveID = objective.RESEARCHOBJECTIVEID;
            AlternateID = objective.ALTERNATEID;
            Title = objective.TITLE;
            Objective = objective.OBJECTIVE;
            KnownInformation = objective.KNOWNINFORMATION;
            Hypothesis = objective.HYPOTHESIS;
            Conclusion = objective.CONCLUSION;
            PriorityRating = objective.PRIORITYRATING;
            UserRating = objective.USERRATING ?? 0;
            StatusNote = objective.STATUSNOTE;
            Comments = objective.COMMENTS;
            Completed = objective.COMPLETED;
            Hidden = objective.HIDDEN;
            URL = objective.URL;

            ProjectTitle = projectTitle;
            ProjectID = objective.PROJECTID ?? 0;

            CreatedDate = objective.CREATEDDATE;
            UpdatedDate = objective.UPDATEDDATE;
            // One lookup per name; the result is dereferenced without a check, so both IDs must
            // resolve.
            CreatedBy = dsvc.GetResearcherByID(objective.CREATEDBYID).NAME;
            UpdatedBy = dsvc.GetResearcherByID(objective.UPDATEDBYID).NAME;
        }


        /// <summary>
        /// Constructor used by TaskPanel.ObjViewModels collection.
        /// </summary>
        public RptResearchObjective(TaskPanelRecordVM objVM, IDataService dsvc)
        {
            // ID and ALTERNATEID come from the panel record itself, while the remaining content
            // fields come from its nested Objective, which must be loaded or these lines throw.
            ResearchObjectiveID = objVM.ID;
            AlternateID = objVM.ALTERNATEID;
            Title = objVM.Objective.TITLE;
            Objective = objVM.Objective.OBJECTIVE;
            KnownInformation = objVM.Objective.KNOWNINFORMATION;
            Hypothesis = objVM.Objective.HYPOTHESIS;
            Conclusion = objVM.Objective.CONCLUSION;
            PriorityRating = objVM.Objective.PRIORITYRATING;
            UserRating = objVM.Objective.USERRATING ?? 0;
            StatusNote = objVM.Objective.STATUSNOTE;
            Comments = objVM.Objective.COMMENTS;
            Completed = objVM.Objective.COMPLETED;
            Hidden = objVM.Objective.HIDDEN;
            URL = objVM.Objective.URL;

            // Project title and ID are read from the panel record, not from the nested objective.
            ProjectTitle = objVM.ProjectTitle;
            ProjectID = objVM.ProjectID ?? 0;

            CreatedDate = objVM.Objective.CREATEDDATE;
            UpdatedDate = objVM.Objective.UPDATEDDATE;
            CreatedBy = dsvc.GetResearcherByID(objVM.Objective.CREATEDBYID).NAME;
            UpdatedBy = dsvc.GetResearcherByID(objVM.Objective.UPDATEDBYID).NAME;
        }

    }
}
