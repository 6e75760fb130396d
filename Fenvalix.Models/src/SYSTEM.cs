/*
 * Stores one setting as a FIELD and VALUE string pair under a numeric key.
 */
namespace Fenvalix.Models;

using System.ComponentModel.DataAnnotations;

        public class SYSTEM
        {
            [Key]
            public long ID { get; set; }

            public string FIELD { get; set; }

            public string VALUE { get; set; }

        }
