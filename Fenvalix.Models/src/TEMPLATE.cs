/*
 * Describes one template: its code, title and labels, display flags and sort order. It links to an
 * event type, a place format and a template group. It also holds layout values such as header row
 * height, page count and band headers, plus two flags that tools reading data annotations are told
 * not to edit.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class TEMPLATE
        {
            [Key]
            public long ID { get; set; }

            public long TEMPLATECODE { get; set; }

            public string TITLE { get; set; }

            public Nullable<long> EVENTTYPECODE { get; set; }

            public long FORMATTYPE { get; set; }

            public bool USERDEFINED { get; set; }

            public string SHORTLABEL { get; set; }

            public string HELPTEXT { get; set; }

            public bool SHOW { get; set; }

            public long HEADERROWHEIGHT { get; set; }

            public int PAGES { get; set; }

            public int SORTORDER { get; set; }

            public Nullable<long> CREATEDBYID { get; set; }

            public Nullable<System.DateTime> CREATEDDATE { get; set; }

            public Nullable<long> UPDATEDBYID { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

            public Nullable<long> PLACEFORMATCODE { get; set; }

            public Nullable<long> TEMPLATEGROUPCODE { get; set; }

            public int C3DOCTYPE { get; set; }

            public long LANGUAGE { get; set; }

            public bool ISMULTISUBJTYPE { get; set; }

            public long SUBJECTTYPE { get; set; }

            /// <summary>
            /// BANDHEADERS holds a BandHeaderBlock reference rather than a plain value and stays
            /// null until it is assigned.
            /// </summary>
            public BandHeaderBlock BANDHEADERS { get; set; }

            public Nullable<long> DEFAULTCITETEMPLATE { get; set; }

            public string DEFAULTCOLUMNS { get; set; }

            /// <summary>
            /// Both flags default to false, and nothing in this class reads them. [Editable(false)]
            /// is only metadata and does not block assignment.
            /// </summary>
            [Editable(false)]
            public bool ClearOldCommonOnSave { get; set; }
            [Editable(false)]
            public bool ClearOldDetailsOnSave { get; set; }

        }
