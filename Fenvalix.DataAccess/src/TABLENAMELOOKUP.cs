/*
 * Lookup row that gives a TABLENAME string for an ID; DataContentModel carries a TABLENAMEID
 * field.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public class TABLENAMELOOKUP
    {
        [Key]
        public long? ID { get; set; }

        public string TABLENAME { get; set; }
    }
}
