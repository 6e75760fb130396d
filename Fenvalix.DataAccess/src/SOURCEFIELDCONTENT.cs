/*
 * Holds one field value of a source: SOURCEID names the source and FIELDDESCCODE the field, with
 * FIELDVALUE kept apart from a separate SORTVALUE string.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public class SOURCEFIELDCONTENT
    {
        [Key]
        public long? FIELDID { get; set; }

        public long? SOURCEID { get; set; }

        public long? FIELDDESCCODE { get; set; }

        public string FIELDVALUE { get; set; }

        public string SORTVALUE { get; set; }

        public long INFOTYPECODE { get; set; }
    }
}
