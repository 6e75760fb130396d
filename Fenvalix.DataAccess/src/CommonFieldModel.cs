/*
 * Property bag with no key attribute that describes a field by info codes, a field ID and name, a
 * long value type, a subject type and a preset string value.
 */
namespace Fenvalix.DataAccess
{
    public class CommonFieldModel
    {
        public long? INFODESCCODE { get; set; }

        public long? INFOTYPECODE { get; set; }

        public long? C3FIELDID { get; set; }

        public long VALUETYPE { get; set; }

        public string C3FIELDNAME { get; set; }

        /// <summary>
        /// ISDETAIL is a short here, but DataContentModel stores ISDETAIL as bool, so copying
        /// between the two needs a conversion.
        /// </summary>
        public short ISDETAIL { get; set; }

        public long SUBJECTTYPE { get; set; }

        public string PRESETVALUE { get; set; }
    }
}
