/*
 * Holds one search result as a flat row keyed by SEARCHRESULTID. The row can point at a document,
 * a task or both through nullable IDs. It carries the source's descriptive fields, place parts
 * from country down through five administrative levels, and audit values. Several dates are held
 * twice, once as a typed value and once as a separate string, and nothing here keeps each pair in
 * step.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class SEARCHRESULTLINK
        {
            /// <summary>
            /// [Key] marks SEARCHRESULTID as the row's identity for anything that reads data
            /// annotations.
            /// </summary>
            [Key]
            public long SEARCHRESULTID { get; set; }

            public Nullable<long> DOCUMENTID { get; set; }

            public Nullable<long> TASKID { get; set; }

            /// <summary>
            /// This string is stored apart from CREATEDDATE, so setting one leaves the other
            /// unchanged.
            /// </summary>
            public string CreatedDateStr { get; set; }

            public Nullable<System.DateTime> CREATEDDATE { get; set; }

            public string UpdatedDateStr { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

            public string CreatedBy { get; set; }

            public string UpdatedBy { get; set; }

            public string TEMPLATETITLE { get; set; }

            public string RepositoryName { get; set; }

            public string SourceTitle { get; set; }

            public string SourceLabel { get; set; }

            public string DESCRIPTION { get; set; }

            public string REMARKS { get; set; }

            public string ALTERNATEID { get; set; }

            public string YEAR { get; set; }

            public string DocumentDate { get; set; }

            public string SORTDATE { get; set; }

            public string EventType { get; set; }

            public string Country { get; set; }

            public string AdminDiv1 { get; set; }

            public string AdminDiv2 { get; set; }

            public string AdminDiv3 { get; set; }

            public string AdminDiv4 { get; set; }

            public string AdminDiv5 { get; set; }

            public string PLACESUMMARY { get; set; }

            public Nullable<int> AUTHORED { get; set; }

            public Nullable<int> ORIGINALITY { get; set; }

            public string SUBJECT { get; set; }
            
            public string INFORMANT { get; set; }
            
            public string RECIPIENT { get; set; }
            
            public string FILEPATH { get; set; }
            
            public string FILENAME { get; set; }

            public string AccessDateStr { get; set; }
            
            /// <summary>
            /// ACCESSDATE is a nullable long rather than a DateTime like CREATEDDATE, so code that
            /// reads both date kinds cannot handle them alike.
            /// </summary>
            public Nullable<long> ACCESSDATE { get; set; }

            public Nullable<long> USERRATING { get; set; }
            
            public string URL { get; set; }

            public string ExportDateStr { get; set; }

            /// <summary>
            /// This is non-nullable, so a result with no children reads 0 instead of null.
            /// </summary>
            public long CHILDCOUNT { get; set; }

        }
