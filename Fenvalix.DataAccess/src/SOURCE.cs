/*
 * Entity for a source keyed by SOURCEID, holding titles and labels; nullable IDs for author,
 * website owner, publisher, repository and media type; a SOURCETEMPLATECODE; URLs; text fields;
 * and audit data.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SOURCE
    {
        // Source Table
        [Key]
        public long? SOURCEID { get; set; }

        public string ALTERNATEID { get; set; }

        public string SOURCETITLE { get; set; }

        public string SOURCELABEL { get; set; }

        public string ARTICLETITLE { get; set; }

        public string COLLECTIONNAME { get; set; }


        /// <summary>
        /// SOURCETEMPLATECODE holds the template's code, not its ID; in SOURCETEMPLATE that code is
        /// marked UniqueID, separately from the Key on ID.
        /// </summary>
        public long? SOURCETEMPLATECODE { get; set; }

        public long? SOURCEAUTHORID { get; set; }

        public long? WEBSITEOWNERID { get; set; }


        public long? PUBLISHERID { get; set; }


        public long? REPOSITORYID { get; set; }

        public string URL { get; set; }

        public string QUICKURL { get; set; }

        public string BULKCAPTURE { get; set; }

        public string REMARKS { get; set; }


        public long? DISPLAYONEDIT { get; set; }

        /// <summary>
        /// ACCESSDATE is a nullable long, unlike the DateTime audit fields, so it needs its own
        /// conversion to be shown as a date.
        /// </summary>
        public long? ACCESSDATE { get; set; }


        public long? USERRATING { get; set; }


        public long? MEDIATYPEID { get; set; }


        public string SOURCELOCATION { get; set; }


        public string DETAILOVERRIDE { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
