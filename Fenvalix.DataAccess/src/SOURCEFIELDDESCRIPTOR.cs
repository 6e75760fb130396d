/*
 * Describes one field of a source template: field and template codes, label and control widths,
 * delimiters, sample and help text, position by SEQUENCENO and COLUMNNO, an edit label, and
 * visibility and required settings.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SOURCEFIELDDESCRIPTOR 
    {
        [Key]
        public long? LINKID { get; set; }

        /// <summary>
        /// The UniqueID attribute is separated from its member by a blank line, but it still
        /// applies to FIELDDESCCODE, the next member; unlike the other UniqueID codes, this one is
        /// nullable.
        /// </summary>
        [UniqueID]

        public long? FIELDDESCCODE { get; set; }

        public long? SOURCETEMPLATECODE { get; set; }

        public long? INFOTYPECODE { get; set; }


        public long CONTROLWIDTH { get; set; }


        public long LABELWIDTH { get; set; }

        public int CITATIONFORM { get; set; }

        public string SAMPLETEXT { get; set; }

        public string HELPTEXT { get; set; }

        public long? LANGUAGE { get; set; }


        public string LEFTDELIM { get; set; }


        public string RIGHTDELIM { get; set; }

        public string ATTRIBUTE { get; set; }

        public int PRIVACYFLAG { get; set; }

        public int OPTIONALFLAG { get; set; }

        public long SEQUENCENO { get; set; }

        public long COLUMNNO { get; set; }

        public string EDITFORMLABEL { get; set; }
        /// <summary>
        /// ISVISIBLE and ISREQUIRED are short, while PRIVACYFLAG and OPTIONALFLAG are int, so each
        /// pair needs different comparisons.
        /// </summary>
        public short ISVISIBLE { get; set; }
        public short ISREQUIRED { get; set; }
        public long? C3FIELDID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

    }
}
