/*
 * Key–value row holding a FIELD name with its string VALUE, keyed by a nullable ID.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public class SYSTEM
    {
        [Key]
        public long? ID { get; set; }

        public string FIELD { get; set; }

        public string VALUE { get; set; }
    }
}
