/*
 * Entity for a research objective keyed by RESEARCHOBJECTIVEID and tied to a project by PROJECTID;
 * RESEARCHTARGETLINK and RESEARCHTASK each carry a RESEARCHOBJECTIVEID that points back to it.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class RESEARCHOBJECTIVE
    {
        [Key]
        public long? RESEARCHOBJECTIVEID { get; set; }

        public long? PROJECTID { get; set; }

        public string ALTERNATEID { get; set; }

        public string TITLE { get; set; }

        public string OBJECTIVE { get; set; }

        public string KNOWNINFORMATION { get; set; }

        public string HYPOTHESIS { get; set; }

        public string CONCLUSION { get; set; }

        /// <summary>
        /// PRIORITY is non-nullable, so it reads 0 when never set, while USERRATING stays null.
        /// </summary>
        public long PRIORITY { get; set; }


        public long? USERRATING { get; set; }

        public string STATUSNOTE { get; set; }


        public string COMMENTS { get; set; }

        /// <summary>
        /// COMPLETED and HIDDEN are short values, not bool, so code that reads them compares
        /// numbers.
        /// </summary>
        public short COMPLETED { get; set; }
        public short HIDDEN { get; set; }

        public long? CREATEDBYID { get; set; }

        public string URL { get; set; }


        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
