/*
 * Entity for a research task keyed by TASKID; nullable IDs let it point to a research objective, a
 * SOURCE, a REPOSITORY and a RESEARCHER, and any of these can be left empty.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class RESEARCHTASK
    {
        [Key]
        public long? TASKID { get; set; }

        public string ALTERNATEID { get; set; }

        public string TITLE { get; set; }

        public long TASKTYPE { get; set; }

        public long? RESEARCHOBJECTIVEID { get; set; }

        public long? SOURCEID { get; set; }

        public long? REPOSITORYID { get; set; }

        public long? RESEARCHERID { get; set; }

        /// <summary>
        /// STARTDATE and COMPLETIONDATE are nullable long, not DateTime like the audit dates below,
        /// so they need their own conversion wherever dates are compared or shown.
        /// </summary>
        public long? STARTDATE { get; set; }

        public long? COMPLETIONDATE { get; set; }

        public string DESCRIPTION { get; set; }

        public string RESULTS { get; set; }

        public string SEARCHPARAMETERS { get; set; }

        public long PRIORITY { get; set; }

        public string COMMENTS { get; set; }

        public string STATUSNOTE { get; set; }


        public long? USERRATING { get; set; }

        /// <summary>
        /// COMPLETED and HIDDEN are short values, as in RESEARCHOBJECTIVE, not bool.
        /// </summary>
        public short COMPLETED { get; set; }

        public short HIDDEN { get; set; }


        public string URL { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
