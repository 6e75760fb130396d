/*
 * Maps a relationship code to parent and standard flags, keyed by ID with a nullable update time.
 */
namespace Fenvalix.Models
{
    using System;
    using System.ComponentModel.DataAnnotations;

    public class FAMILYRELATIONSHIPLOOKUP
    {
        /// <summary>
        /// Key marks ID as the primary key for data-annotation-aware tools.
        /// </summary>
        [Key]
        public long ID { get; set; }

        public long RELATIIONSHIPCODE { get; set; }

        public bool ISPARENT { get; set; }

        public bool STANDARD { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
