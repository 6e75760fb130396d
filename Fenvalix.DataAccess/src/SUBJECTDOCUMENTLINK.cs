/*
 * Link row that joins a subject to a document, with up to four names as written, a
 * principal-subject marker as short, two role codes, a detail line ID, and page, line and column
 * positions as strings.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SUBJECTDOCUMENTLINK
    {
        [Key]
        public long? SUBJECTDOCUMENTID { get; set; }

        public long? DOCUMENTID { get; set; }

        public long? SUBJECTID { get; set; }


        public string ACTUALNAME1 { get; set; }


        public string ACTUALNAME2 { get; set; }


        public string ACTUALNAME3 { get; set; }


        public string ACTUALNAME4 { get; set; }

        public short ISPRINCIPALSUBJECT { get; set; }


        public long? ROLECODE { get; set; }


        public long? ROLECODE2 { get; set; }

        /// <summary>
        /// DETAILLINEID is non-nullable, so it reads 0 when unset, unlike the nullable IDs above.
        /// </summary>
        public long DETAILLINEID { get; set; }

        public string PAGE { get; set; }

        public string LINE { get; set; }

        public string COLNUMBER { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
