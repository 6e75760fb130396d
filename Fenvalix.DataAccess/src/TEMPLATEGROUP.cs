/*
 * Group entity keyed by ID with a TEMPLATEGROUPCODE marked UniqueID, holding title, labels,
 * display settings, image reference, LEVEL, SORTORDER and an optional PARENTGROUPCODE.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class TEMPLATEGROUP 
    {
        [Key]
        public long? ID { get; set; }

        [UniqueID]
        public long TEMPLATEGROUPCODE { get; set; }

        public string GROUPTITLE { get; set; }

        public string SHORTLABEL { get; set; }

        public string HELPTEXT { get; set; }


        public short USERDEFINED { get; set; }

        public short SHOW { get; set; }


        public long NAVIGATIONCLASS { get; set; }


        public long? IMAGEINDEX { get; set; }


        public string IMAGENAME { get; set; }

        public int LEVEL { get; set; }

        public int SORTORDER { get; set; }


        /// <summary>
        /// PARENTGROUPCODE is null when no parent is given; TEMPLATE stores a TEMPLATEGROUPCODE,
        /// the same code field that is marked UniqueID here.
        /// </summary>
        public long? PARENTGROUPCODE { get; set; }

        public long GROUPCLASS { get; set; }

        public string DEFAULTCOLUMNS { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
