/*
 * Holds one research task's stored fields together with display strings and its search result
 * links. It also holds a nested SOURCE whose REPOSITORY is prebuilt.
 */
namespace Fenvalix.Models
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.DataAnnotations;

    public class RESEARCHTASK
    {
        /// <summary>
        /// The constructor builds the nested graph in dependency order: Source first, then
        /// Source.Repository, then each list on them. Assigning Source.Repository or its lists
        /// before Source exists would throw a NullReferenceException. After construction, code can
        /// add media links, tasks or content records to the source and repository straight away.
        /// </summary>
        public RESEARCHTASK()
        {
            ResultInfoRecs = new List<SEARCHRESULTLINK>();

            Source = new SOURCE();
            Source.Repository = new REPOSITORY();
            Source.Repository.ReposMediaLinks = new List<MediaLinkModel>();
            Source.Repository.Tasks = new List<TaskPanelRecord>();

            Source.SourceContentRecs = new List<SOURCEFIELDCONTENT>();
            Source.SourceMediaLinks = new List<MediaLinkModel>();
            Source.Tasks = new List<TaskPanelRecord>();
        }

        [Key]
        public long TASKID { get; set; }

        public string ALTERNATEID { get; set; }

        public string TITLE { get; set; }

        public long TASKTYPE { get; set; }

        public long? RESEARCHOBJECTIVEID { get; set; }

        public long? SOURCEID { get; set; }

        public long? REPOSITORYID { get; set; }

        public long? RESEARCHERID { get; set; }

        /// <summary>
        /// The start and completion dates are nullable numbers, with StartDateStr and
        /// CompletionDateStr as separate display text; nothing in this type keeps the two forms in
        /// step.
        /// </summary>
        public long? STARTDATE { get; set; }

        public long? COMPLETIONDATE { get; set; }

        public string DESCRIPTION { get; set; }

        public string SEARCHPARAMETERS { get; set; }

        public string RESULTS { get; set; }

        /// <summary>
        /// PRIORITYRATING is non-nullable and reads 0 when unset, unlike the nullable USERRATING.
        /// </summary>
        public long PRIORITYRATING { get; set; }

        public string COMMENTS { get; set; }

        public string STATUSNOTE { get; set; }

        public long? USERRATING { get; set; }

        public bool COMPLETED { get; set; }

        public bool HIDDEN { get; set; }

        public string URL { get; set; }

        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }

        public long? ProjectID { get; set; }

        public string StartDateStr { get; set; }

        public string CompletionDateStr { get; set; }

        public string TaskTypeStr { get; set; }

        public string RepositoryName { get; set; }

        public string SourceTitle { get; set; }

        public string SourceName { get; set; }

        /// <summary>
        /// This starts as an empty list from the constructor.
        /// </summary>
        public List<SEARCHRESULTLINK> ResultInfoRecs { get; set; }

        public string CustomDocColumns { get; set; }

        /// <summary>
        /// This is always non-null right after construction, though a caller can replace it.
        /// </summary>
        public SOURCE Source { get; set; }
    }
}
