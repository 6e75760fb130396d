/*
 * Lookup row that pairs a numeric key with a table name string.
 */
namespace Fenvalix.Models;

using System.ComponentModel.DataAnnotations;

        public class TABLENAMELOOKUP
        {
            [Key]
            public long ID { get; set; }

            public string TABLENAME { get; set; }

        }
