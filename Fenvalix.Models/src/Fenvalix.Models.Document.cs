/*
 * Holds one stored content value for a document, with VALUE and SORTVALUE text and the codes tying
 * it to an information descriptor and type. The Editable(false) properties repeat settings that
 * FieldModel also carries under the same names. DataAnnotations flags them read-only, so code that
 * honors that attribute leaves them out of writes.
 */
using System.ComponentModel.DataAnnotations;
using Fenvalix.Common;

namespace Fenvalix.Models
{
    public class DOCUMENTDETAILSCONTENT
    {
        /// <summary>
        /// CONTENTID is the key. Among the other id-like columns, only SUBJECTDOCUMENTID and the
        /// read-only LOOKUPID and ROLECODE are nullable.
        /// </summary>
        [Key]
        public long CONTENTID { get; set; }
        public long INFODESCCODE { get; set; }
        public long INFOTYPECODE { get; set; }
        public long? SUBJECTDOCUMENTID { get; set; }
        public string VALUE { get; set; }
        public string SORTVALUE { get; set; }
        public int PRIMARYCLASSIFICATION { get; set; }
        public long SUBJECTTYPE { get; set; }

        [Editable(false)]
        public bool ISDETAIL { get; set; }
        [Editable(false)]
        public bool INPLACESUMMARY { get; set; }
        [Editable(false)]
        public EInfoValueType VALUETYPE { get; set; }
        [Editable(false)]
        public EInfoControlType CONTROLTYPE { get; set; }
        [Editable(false)]
        public bool ISPLACETYPE { get; set; }
        [Editable(false)]
        public bool ISSOURCEDETAIL { get; set; }
        [Editable(false)]
        public bool ISSOURCEFIELD { get; set; }
        [Editable(false)]
        public bool SORTABLE { get; set; }
        [Editable(false)]
        public ESortType SORTTYPE { get; set; }
        [Editable(false)]
        public long? LOOKUPID { get; set; }
        [Editable(false)]
        public long TABLENAMEID { get; set; }
        [Editable(false)]
        public bool ISCONTENT { get; set; }
        [Editable(false)]
        public long? ROLECODE { get; set; }
        /// <summary>
        /// VALUESTRING is a second writable string beside VALUE, and this class does not derive
        /// either one from the other.
        /// </summary>
        public string VALUESTRING { get; set; }
    }
}
