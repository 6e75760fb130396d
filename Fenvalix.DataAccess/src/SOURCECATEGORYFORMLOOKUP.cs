/*
 * Lookup row that pairs a CATEGORYFORMCODE, marked UniqueID, with its text; SOURCETEMPLATE stores
 * this code, not the ID.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SOURCECATEGORYFORMLOOKUP 
    {
        [Key]
        public long? ID { get; set; }

        [UniqueID]
        public long CATEGORYFORMCODE { get; set; }

        public string CATEGORYFORM { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
