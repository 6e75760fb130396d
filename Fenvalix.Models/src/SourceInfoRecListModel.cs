/*
 * Holds one row of a source or document list, mixing stored values, nullable ratings and dates,
 * display strings, place parts, a thumbnail and free column slots. Some members have initializers
 * so that grid binding sees empty text or a fixed sort pattern instead of null. The type stores
 * values only and does no formatting.
 */
namespace Fenvalix.Models
{
    using System;
    using System.ComponentModel;

    public class SourceInfoRecListModel
    {
        public long ID { get; set; }

        public string DESCRIPTION { get; set; }

        public string ALTERNATEID { get; set; }

        public long? USERRATING { get; set; }

        public long PRIORITYRATING { get; set; }

        /// <summary>
        /// DisplayName(null) on CHILDCOUNT and HIDDEN sets a null display name for consumers that
        /// read that attribute.
        /// </summary>
        [DisplayName(null)]
        public long CHILDCOUNT { get; set; }

        [DisplayName(null)]
        public bool HIDDEN { get; set; }

        public long DOCUMENTID { get; set; }

        public long? TEMPLATECODE { get; set; }

        public string TEMPLATETITLE { get; set; }

        public long? REPOSITORYID { get; set; }

        public string RepositoryName { get; set; }

        public long? SOURCEID { get; set; }

        public string SourceTitle { get; set; }

        public string SourceLabel { get; set; }

        public string YEAR { get; set; }

        public string DAY { get; set; }

        public string MonthName { get; set; }

        public string DocumentDate { get; set; }

        public string SORTDATE { get; set; }

        public string EventType { get; set; }

        public string SubEventType { get; set; }

        public string Country { get; set; }

        public string AdminDiv1 { get; set; }

        public string AdminDiv2 { get; set; }

        public string AdminDiv3 { get; set; }

        public string AdminDiv4 { get; set; }

        public string AdminDiv5 { get; set; }

        public string PLACESUMMARY { get; set; }

        public string VenueName1 { get; set; }

        public string VenueName2 { get; set; }

        /// <summary>
        /// ExportDate and ExportDateStr are separate; the string is not derived from the DateTime
        /// here.
        /// </summary>
        public DateTime? ExportDate { get; set; }

        public string ExportDateStr { get; set; }

        public string USERFILEID { get; set; }

        public string PLACELATITUDE { get; set; }

        public string PLACELONGITUDE { get; set; }

        public string USERFIELD1 { get; set; }

        public string USERFIELD2 { get; set; }

        public string SUBJECT { get; set; }

        public string INFORMANT { get; set; }

        public string RECIPIENT { get; set; }

        public string FILEPATH { get; set; }

        public string REMARKS { get; set; }

        /// <summary>
        /// AUTHORED and ORIGINALITY are nullable ints, so unset stays distinct from 0.
        /// </summary>
        public int? AUTHORED { get; set; }

        public int? ORIGINALITY { get; set; }

        /// <summary>
        /// THUMBNAIL is a raw byte array that stays null when no image is loaded.
        /// </summary>
        public byte[] THUMBNAIL { get; set; }

        public string DISPLAYNAME { get; set; }

        public string AccessDateStr { get; set; }

        public long? ACCESSDATE { get; set; }

        public string URL { get; set; }

        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        /// <summary>
        /// COLUMN0 through COLUMN3 and FILENAME start empty, so unused slots bind as blank cells
        /// rather than null.
        /// </summary>
        public string COLUMN0 { get; set; } = string.Empty;

        public string COLUMN1 { get; set; } = string.Empty;

        public string COLUMN2 { get; set; } = string.Empty;

        public string COLUMN3 { get; set; } = string.Empty;

        public string FILENAME { get; set; } = string.Empty;

        /// <summary>
        /// The default is three eight-character groups of zeros joined by tildes, so a row without
        /// dates still has a value of the same shape to sort by.
        /// </summary>
        public string VitalDatesSort { get; set; } = "00000000~00000000~00000000";

        public string Principals { get; set; } = string.Empty;

        /// <summary>
        /// SubjectCount is a plain int that reads 0 until set; this type does not derive it from
        /// Principals.
        /// </summary>
        public int SubjectCount { get; set; }
    }
}
