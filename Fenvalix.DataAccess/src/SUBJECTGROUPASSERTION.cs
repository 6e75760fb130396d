/*
 * Assertion row that ties a subject, by type and ID, to a group, by type code and ID, within a
 * document, with a role code, a second value, rationale, informant, rating, evidence and source
 * detail text.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public class SUBJECTGROUPASSERTION 
    {
        [Key]
        public long? ASSERTIONID { get; set; }

        public long? DOCUMENTID { get; set; }

        public long? SUBJECTTYPE { get; set; }

        public long? SUBJECTID { get; set; }

        public long? GROUPTYPECODE { get; set; }

        public long? GROUPID { get; set; }

        public long? ROLECODE { get; set; }

        public string VALUE2 { get; set; }

        public string RATIONALE { get; set; }

        public string INFORMANT { get; set; }


        public long? INFORATING { get; set; }

        public string EVIDENCEASSESSMENT { get; set; }

        public string REMARKS { get; set; }

        public string SOURCEDETAIL { get; set; }


        public string SOURCEDETAILCOMMENTS { get; set; }


        public string AKANOTE { get; set; }

        /// <summary>
        /// Every ID and code here is nullable, SEQUENCENO included, so each reads null until it is
        /// set.
        /// </summary>
        public long? SEQUENCENO { get; set; }
    }
}
