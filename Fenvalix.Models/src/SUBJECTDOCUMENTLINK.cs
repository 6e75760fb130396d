/*
 * Links one subject to one document, both through nullable IDs. It records the names as written in
 * that document, whether the subject is the principal one, and up to two role codes. It also
 * records where the entry sits by detail line, page, line and column.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class SUBJECTDOCUMENTLINK
        {
            [Key]
            public long SUBJECTDOCUMENTID { get; set; }

            public Nullable<long> DOCUMENTID { get; set; }

            public Nullable<long> SUBJECTID { get; set; }

            public string ACTUALNAME1 { get; set; }

            public string ACTUALNAME2 { get; set; }

            public string ACTUALNAME3 { get; set; }

            public string ACTUALNAME4 { get; set; }

            public bool ISPRINCIPALSUBJECT { get; set; }

            public Nullable<long> ROLECODE { get; set; }

            public Nullable<long> ROLECODE2 { get; set; }

            /// <summary>
            /// DETAILLINEID is non-nullable, unlike the two IDs above, so an unset link reads 0.
            /// </summary>
            public long DETAILLINEID { get; set; }

            public string PAGE { get; set; }

            public string LINE { get; set; }

            public string COLNUMBER { get; set; }

            public Nullable<long> CREATEDBYID { get; set; }

            public Nullable<System.DateTime> CREATEDDATE { get; set; }

            public Nullable<long> UPDATEDBYID { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

        }
