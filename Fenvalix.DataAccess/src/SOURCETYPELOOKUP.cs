/*
 * Lookup row that pairs a SOURCETYPECODE, marked UniqueID, with a type name.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SOURCETYPELOOKUP
    {
        [Key]
        public long ID { get; set; }

        [UniqueID]
        public long SOURCETYPECODE { get; set; }

        public string SOURCETYPENAME { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
