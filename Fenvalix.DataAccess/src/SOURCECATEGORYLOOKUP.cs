/*
 * Lookup row that pairs a CATEGORYCODE, marked UniqueID, with its text; SOURCETEMPLATE stores this
 * code.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SOURCECATEGORYLOOKUP 
    {
        [Key]
        public long? ID { get; set; }

        [UniqueID]
        public long CATEGORYCODE { get; set; }

        public string CATEGORY { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
