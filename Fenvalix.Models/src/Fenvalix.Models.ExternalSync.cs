/*
 * Two records for external synchronization: EXTERNALSYNC is one synced item keyed by SYNCID, and
 * EXTERNALSYNCFILE holds a file path and type keyed by SYNCFILEID. EXTERNALSYNC's nullable
 * SYNCFILEID has the same name as that key. EXTERNALSYNC also repeats SYNCFILEPATH and
 * SYNCFILETYPE and adds text-only display fields.
 */
using System;
using System.ComponentModel.DataAnnotations;
using Fenvalix.Common;

namespace Fenvalix.Models
{
    public class EXTERNALSYNC
    {
        [Key]
        public long SYNCID { get; set; }
        public long? SYNCFILEID { get; set; }
        public string SYNCUNIQUEID { get; set; }
        /// <summary>
        /// SYNCID1 to SYNCID4 are strings and share only a name prefix with the long SYNCID key.
        /// </summary>
        public string SYNCID1 { get; set; }
        public string SYNCID2 { get; set; }
        public string SYNCID3 { get; set; }
        public string SYNCID4 { get; set; }
        public string UIDLIST { get; set; }
        public long CLOOZID { get; set; }
        public long CLOOZRECTYPE { get; set; }
      
        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        public string SYNCFILEPATH { get; set; }

        public long SYNCFILETYPE { get; set; }

        /// <summary>
        /// These strings differ only by letter case from the DateTime? and long? audit columns
        /// above. C# keeps them as separate members, and nothing here fills them from those
        /// columns.
        /// </summary>
        public string CreatedDate { get; set; }
        public string UpdatedDate { get; set; }
        public string CreatedBy { get; set; }
        public string UpdatedBy { get; set; }
        public string ExternalFileType { get; set; }
        public string NameValue { get; set; }
    }

    public class EXTERNALSYNCFILE
    {
        [Key]
        public long SYNCFILEID { get; set; }
        public string SYNCFILEPATH { get; set; }
        public long SYNCFILETYPE { get; set; }

        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
