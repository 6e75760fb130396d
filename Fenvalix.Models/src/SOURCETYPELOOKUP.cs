/*
 * Lookup row that maps SOURCETYPECODE to a name; the key is the separate ID, not the code.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class SOURCETYPELOOKUP
        {
            [Key]
            public long ID { get; set; }

            public long SOURCETYPECODE { get; set; }

            public string SOURCETYPENAME { get; set; }

            
            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

        }
