/*
 * Template entity keyed by ID with a SOURCETEMPLATECODE marked UniqueID, holding four template
 * strings and optional codes that match SOURCETYPELOOKUP, SOURCECATEGORYLOOKUP and
 * SOURCECATEGORYFORMLOOKUP.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SOURCETEMPLATE 
    {
        [Key]
        public long? ID { get; set; }

        [UniqueID]
        public long SOURCETEMPLATECODE { get; set; }

        public string SOURCETEMPLATENAME { get; set; }

        public string DESCRIPTION { get; set; }

        public string MAINTEMPLATE { get; set; }

        public string SOURCEDETAILTEMPLATE { get; set; }

        public string REPORTCITATIONTEMPLATE { get; set; }

        public string BIBLIOTEMPLATE { get; set; }

        /// <summary>
        /// These three are nullable, so a template may have no type, category or category form.
        /// </summary>
        public long? SOURCETYPECODE { get; set; }

        public long? CATEGORYCODE { get; set; }


        public long? CATEGORYFORMCODE { get; set; }


        public DateTime? UPDATEDDATE { get; set; }
    }
}
