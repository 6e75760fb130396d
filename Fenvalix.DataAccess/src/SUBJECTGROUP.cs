/*
 * Group entity keyed by GROUPID; HIGHERGROUPID can name another group, and DOCUMENTID and PLACEID
 * tie it to a document and a place, all optional.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SUBJECTGROUP
    {
        [Key]
        public long? GROUPID { get; set; }

        public long? HIGHERGROUPID { get; set; }

        public long? DOCUMENTID { get; set; }

        public long? GROUPTYPECODE { get; set; }


        public long? PLACEID { get; set; }

        public string TITLE { get; set; }

        public string DATE { get; set; }

        /// <summary>
        /// SORTDATE is an int while DATE is text, unlike SUBJECT, where the sort dates are strings.
        /// </summary>
        public int SORTDATE { get; set; }


        public string REMARKS { get; set; }


        public string TIP { get; set; }

        public long? SEQUENCENO { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
