/*
 * Flattens a document together with one subject linked to it. It holds template, repository,
 * source, date, place and user fields, audit values kept both as text and as DateTime, and the
 * subject's name, role and principal flag. Callers fill it in, and it has no behaviour of its own.
 */
namespace Fenvalix.Models
{
    using System;

    public class DocSubjDataModel
    {
        public long DOCUMENTID { get; set; }

        public long? TEMPLATECODE { get; set; }

        public string TEMPLATETITLE { get; set; }

        public long? REPOSITORYID { get; set; }

        public string RepositoryName { get; set; }

        public long? SOURCEID { get; set; }

        public string SourceTitle { get; set; }

        public string SourceLabel { get; set; }

        public string DESCRIPTION { get; set; }

        public string USERFILEID { get; set; }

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

        public string PLACELATITUDE { get; set; }

        public string PLACELONGITUDE { get; set; }

        public string USERFIELD1 { get; set; }

        public string USERFIELD2 { get; set; }

        /// <summary>
        /// ACCESSDATE is a nullable number, not a DateTime; the shown code does not turn it into
        /// text.
        /// </summary>
        public long? ACCESSDATE { get; set; }

        public string CreatedBy { get; set; }

        /// <summary>
        /// CREATEDDATE and UPDATEDDATE are strings here, while DTC and DTU hold the nullable
        /// DateTime forms, so the two pairs can differ unless whoever fills the model keeps them in
        /// step.
        /// </summary>
        public string CREATEDDATE { get; set; }

        public string UpdatedBy { get; set; }

        public string UPDATEDDATE { get; set; }

        public DateTime? DTC { get; set; }

        public DateTime? DTU { get; set; }

        /// <summary>
        /// This is non-nullable, so a model that was never assigned a link reads 0 rather than
        /// null.
        /// </summary>
        public long SUBJECTDOCUMENTID { get; set; }

        public string ACTUALNAME { get; set; }

        public bool ISPRINCIPALSUBJECT { get; set; }

        public string Role { get; set; }
    }
}
