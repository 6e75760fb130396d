/*
 * Entity for a repository record keyed by REPOSITORYID, holding a name, contact and address text,
 * and city, state and country as nullable ID references, plus created and updated audit fields.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class REPOSITORY
    {
        /// <summary>
        /// The DataAnnotations Key attribute marks REPOSITORYID as the primary key; because it is
        /// nullable, an instance can exist with no key value set.
        /// </summary>
        [Key]
        public long? REPOSITORYID { get; set; }

        public string REPOSITORYNAME { get; set; }

        public string ALTERNATEID { get; set; }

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


        /// <summary>
        /// DISPLAYONEDIT is a nullable long, so reading code gets null rather than a false or zero
        /// when it is unset.
        /// </summary>
        public long? DISPLAYONEDIT { get; set; }
        
        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
