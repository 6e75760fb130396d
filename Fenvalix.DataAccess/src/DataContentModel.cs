/*
 * Property bag for one content row: nullable ID and code fields, a display VALUE with a separate
 * SORTVALUE string, bool flags, and value and sort types typed as enums from Fenvalix.Common.
 */
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public class DataContentModel
    {
        public long CONTENTID {  get; set; }

        public long? RECDOCID { get; set; }

        public long? INFODESCCODE { get; set; }

        public long? INFOTYPECODE { get; set; }


        public long PRIMARYCLASSIFICATION { get; set; }

        public string SORTVALUE { get; set; }

        public string VALUE { get; set; }

        public bool ISDETAIL { get; set; }

        public bool INPLACESUMMARY { get; set; }

        /// <summary>
        /// VALUETYPE is typed as the EInfoValueType enum, while CiteFieldModel and CommonFieldModel
        /// hold VALUETYPE as long, so values copied from them need a cast.
        /// </summary>
        public EInfoValueType VALUETYPE { get; set; }

        public bool ISPLACETYPE { get; set; }

        public bool ISSOURCEDETAIL { get; set; }

        public bool ISSOURCEFIELD { get; set; }
        public bool SORTABLE { get; set; }

        /// <summary>
        /// SORTTYPE is the ESortType enum, while CiteFieldModel keeps SORTTYPE as int and SORTABLE
        /// as int, so both need converting when copied into this class.
        /// </summary>
        public ESortType SORTTYPE { get; set; }

        public long TABLENAMEID { get; set; }

        public long SUBJECTTYPE { get; set; }

        public long? ROLECODE { get; set; }
    }
}
