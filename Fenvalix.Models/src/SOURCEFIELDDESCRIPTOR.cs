/*
 * Describes how one field appears in a source template: its codes, widths, sample and help text,
 * delimiters, flags, order, column and label.
 */
namespace Fenvalix.Models
{
    using System;
    using System.ComponentModel.DataAnnotations;

    public class SOURCEFIELDDESCRIPTOR
    {
        /// <summary>
        /// Key marks LINKID as the primary key for data-annotation-aware tools.
        /// </summary>
        [Key]
        public long LINKID { get; set; }

        public long? FIELDDESCCODE { get; set; }

        public long? SOURCETEMPLATECODE { get; set; }

        public long? INFOTYPECODE { get; set; }

        public int CITATIONFORM { get; set; }

        public long CONTROLWIDTH { get; set; }

        public long LABELWIDTH { get; set; }

        public string SAMPLETEXT { get; set; }

        public string HELPTEXT { get; set; }

        public long? LANGUAGE { get; set; }

        public string LEFTDELIM { get; set; }

        public string RIGHTDELIM { get; set; }

        public string ATTRIBUTE { get; set; }

        public int PRIVACYFLAG { get; set; }

        public int OPTIONALFLAG { get; set; }

        /// <summary>
        /// SEQUENCENO and COLUMNNO are non-nullable and read 0 when unset.
        /// </summary>
        public long SEQUENCENO { get; set; }

        public long COLUMNNO { get; set; }

        public string EDITFORMLABEL { get; set; }

        public bool ISVISIBLE { get; set; }

        public bool ISREQUIRED { get; set; }

        public long? C3FIELDID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        /// <summary>
        /// Editable(false) tells data-annotation-aware consumers not to allow edits to
        /// InfoTypeName; it does not stop code from setting it.
        /// </summary>
        [Editable(false)]
        public string InfoTypeName { get; set; }
    }
}
