/*
 * Describes a group of subjects that can nest under another group through the nullable
 * HIGHERGROUPID. A group can optionally be tied to a document, a group type and a place.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class SUBJECTGROUP
        {
            [Key]
            public long GROUPID { get; set; }

            public Nullable<long> HIGHERGROUPID { get; set; }

            public Nullable<long> DOCUMENTID { get; set; }

            public Nullable<long> GROUPTYPECODE { get; set; }

            public Nullable<long> PLACEID { get; set; }

            public string TITLE { get; set; }

            /// <summary>
            /// DATE is free text while SORTDATE is a nullable DateTime; nothing here derives one
            /// from the other.
            /// </summary>
            public string DATE { get; set; }

            public Nullable<System.DateTime> SORTDATE { get; set; }

            public string REMARKS { get; set; }

            public Nullable<long> CREATEDBYID { get; set; }

            public Nullable<System.DateTime> CREATEDDATE { get; set; }

            public Nullable<long> UPDATEDBYID { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

        }
