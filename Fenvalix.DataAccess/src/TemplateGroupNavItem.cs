/*
 * Plain mutable data holder for one template group navigation entry, with only auto-properties and
 * no behavior.
 */
using System;

namespace Fenvalix.DataAccess
{
    public class TemplateGroupNavItem
    {
        /// <summary>
        /// Nullable, so an instance can exist with no ID value assigned.
        /// </summary>
        public long? ID { get; set; }
        public long TEMPLATEGROUPCODE { get; set; }
        public string GROUPTITLE { get; set; }
        public long NAVIGATIONCLASS { get; set; }
        public long GROUPCLASS { get; set; }
        public string IMAGENAME { get; set; }
        public Int16 SHOW { get; set; }
        public Int32 LEVEL { get; set; }
        public string HELPTEXT { get; set; }
        public Int32 SORTORDER { get; set; }
        public long? PARENTGROUPCODE { get; set; }
        public string DEFAULTCOLUMNS { get; set; }
        public string GRIDCOLUMNS { get; set; }
        public string COMPOSITECOLUMNS { get; set; }
        /// <summary>
        /// Explicitly set to 0. The other properties start at their type defaults: null for strings
        /// and nullable types, zero for numbers.
        /// </summary>
        public Int16 USERDEFINED { get; set; } = 0;
        public DateTime? UPDATEDDATE { get; set; }
    }
}
