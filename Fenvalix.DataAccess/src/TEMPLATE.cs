/*
 * Template entity keyed by ID with a TEMPLATECODE marked UniqueID, holding display settings, pages
 * and sort order, optional place-format and template-group codes, subject type, column strings,
 * audit fields and a default cite template.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class TEMPLATE 
    {
        [Key]
        public long? ID { get; set; }

        [UniqueID]
        public long TEMPLATECODE { get; set; }

        public string TITLE { get; set; }


        public long? EVENTTYPECODE { get; set; }

        public long FORMATTYPE { get; set; }


        public short USERDEFINED { get; set; }

        public string SHORTLABEL { get; set; }

        public string HELPTEXT { get; set; }


        public short SHOW { get; set; }


        public long HEADERROWHEIGHT { get; set; }

        public int PAGES { get; set; }

        public int SORTORDER { get; set; }


        public long? PLACEFORMATCODE { get; set; }


        /// <summary>
        /// TEMPLATEGROUPCODE is optional; TemplateNavItem carries the same TEMPLATEGROUPCODE,
        /// TEMPLATECODE, TITLE, SHOW, SORTORDER, HELPTEXT and DEFAULTCOLUMNS members with matching
        /// types.
        /// </summary>
        public long? TEMPLATEGROUPCODE { get; set; }

        public int C3DOCTYPE { get; set; }

        public long LANGUAGE { get; set; }

        public short ISMULTISUBJTYPE { get; set; }

        public long SUBJECTTYPE { get; set; }

        public string BANDHEADERS { get; set; }

        public string DEFAULTCOLUMNS { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
        /// <summary>
        /// DEFAULTCITETEMPLATE is nullable, so a template may have no default cite template.
        /// </summary>
        public long? DEFAULTCITETEMPLATE { get; set; }
    }
}
