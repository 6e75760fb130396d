/*
 * Flattens a research project into a report row, copying its content fields, collapsing a missing
 * user rating to 0 and resolving creator and updater IDs to researcher names through the data
 * service.
 */
namespace Fenvalix.ReportService
{
    using Fenvalix.DataService;
    using Fenvalix.Models;
    using System;
    using System.ComponentModel;

    public class RptResearchProject 
    {
        public long ProjectID { get; set; }

        public string Title { get; set; }

        public string AlternateID { get; set; }

        public string Purpose { get; set; }

        public string StatusNote { get; set; }

        public string Description { get; set; }

        public string Comments { get; set; }

        public long PriorityRating { get; set; }

        public long UserRating { get; set; }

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

        /// <summary>
        /// Overwritten by the project constructor with the model's URL, which may be null.
        /// </summary>
        public string URL { get; set; } = string.Empty;


        public RptResearchProject() { }


        public RptResearchProject(PROJECT project, IDataService dsvc)
        {
            // A null project is replaced by a blank PROJECT so the copies below read that model's
            // defaults instead of throwing; the two researcher lookups still run, using the blank
            // model's ID values.
            if (project == null)
                project = new PROJECT();

            ProjectID = project.PROJECTID;
            Title = project.TITLE;
            AlternateID = project.ALTERNATEID;
            Purpose = project.PURPOSE;
            StatusNote = project.STATUSNOTE;
            Description = project.DESCRIPTION;
            Comments = project.COMMENTS;
            PriorityRating = project.PRIORITYRATING;
            // Null becomes 0, so an unset rating and a rating of 0 look the same in the report.
            UserRating = project.USERRATING ?? 0;
            Completed = project.COMPLETED;
            Hidden = project.HIDDEN;
            URL = project.URL;

            CreatedDate = project.CREATEDDATE;
            UpdatedDate = project.UPDATEDDATE;
            // Each name needs its own lookup, whose result is dereferenced unchecked.
            CreatedBy = dsvc.GetResearcherByID(project.CREATEDBYID).NAME;
            UpdatedBy = dsvc.GetResearcherByID(project.UPDATEDBYID).NAME;
        }

    }
}
