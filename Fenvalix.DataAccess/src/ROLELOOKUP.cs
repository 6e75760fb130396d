/*
 * Lookup row that maps a ROLECODE to a text descriptor and an INFOTYPECODE, keyed by a separate
 * nullable ID.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class ROLELOOKUP
    {
        [Key]
        public long? ID { get; set; }

        /// <summary>
        /// ROLECODE is marked UniqueID apart from the Key on ID, so the role code and the row ID
        /// are two distinct values.
        /// </summary>
        [UniqueID]
        public long ROLECODE { get; set; }

        public string ROLEDESCRIPTOR { get; set; }

        public long INFOTYPECODE { get; set; }

        public short STANDARD { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
