/*
 * Describes one stored report definition, with codes, name, type, sort order, display and page
 * settings, the layout text and audit fields.
 */
namespace Fenvalix.Models
{
    using System;

    /// <summary>
    /// Serializable lets instances go through .NET runtime serialization, which covers all fields,
    /// public or not.
    /// </summary>
    [Serializable]
    public class ReportModel
    {
        public long ID { get; set; }

        public long REPORTCODE { get; set; }

        public long TEMPLATEGROUPCODE { get; set; }

        /// <summary>
        /// REPORTID starts as an empty string, while the other strings start as null.
        /// </summary>
        public string REPORTID { get; set; } = string.Empty;

        public string REPORTNAME { get; set; }

        public string DESCRIPTION { get; set; }

        public bool STANDARD { get; set; }

        public bool DEFAULT { get; set; }

        public long REPORTTYPE { get; set; }

        public long NAVIGATIONCLASS { get; set; }

        public long SORTORDER { get; set; }

        public bool SHOW { get; set; }

        public bool LANDSCAPE { get; set; }

        public long PAPERKIND { get; set; }

        public bool USECACHE { get; set; }

        /// <summary>
        /// The report layout is held as one string.
        /// </summary>
        public string REPX { get; set; }

        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
