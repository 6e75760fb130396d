/*
 * Entity for a researcher keyed by RESEARCHERID, with the same name, address and contact layout as
 * REPOSITORY, a COMMENTS field, and created and updated dates.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class RESEARCHER
    {
        [Key]
        public long? RESEARCHERID { get; set; }

        public string NAME { get; set; }

        public string ADDRESS1 { get; set; }

        public string ADDRESS2 { get; set; }


        public long? CITYID { get; set; }


        public long? STATEID { get; set; }

        public string POSTALCODE { get; set; }

        public long? COUNTRYID { get; set; }

        public string PHONE1 { get; set; }

        public string PHONE2 { get; set; }

        public string EMAIL { get; set; }

        public string HOMEPAGEURL { get; set; }

        public string ADDRNOTES { get; set; }


        public string COMMENTS { get; set; }

        /// <summary>
        /// Unlike REPOSITORY, this class has no CREATEDBYID or UPDATEDBYID, so only the two dates
        /// are tracked.
        /// </summary>
        public DateTime? CREATEDDATE { get; set; }

        public DateTime? UPDATEDDATE { get; set; }


    }
}
