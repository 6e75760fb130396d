/*
 * Describes one template group row with a title, labels, display flags, navigation and group class
 * values, an optional image, a level and a sort order.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class TEMPLATEGROUP
        {
            [Key]
            public long ID { get; set; }

            public long TEMPLATEGROUPCODE { get; set; }

            public string GROUPTITLE { get; set; }

            public string SHORTLABEL { get; set; }

            public string HELPTEXT { get; set; }

            public bool USERDEFINED { get; set; }

            public bool SHOW { get; set; }

            public long NAVIGATIONCLASS { get; set; }

            public Nullable<long> IMAGEINDEX { get; set; }

            public string IMAGENAME { get; set; }

            public int LEVEL { get; set; }

            public int SORTORDER { get; set; }

            public long GROUPCLASS { get; set; }

            public string DEFAULTCOLUMNS { get; set; }

            /// <summary>
            /// PARENTGROUPCODE is nullable, so a group can have no parent. LEVEL is stored
            /// separately and is not worked out from the parent chain here.
            /// </summary>
            public Nullable<long> PARENTGROUPCODE { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

        }
