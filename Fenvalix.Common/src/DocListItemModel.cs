/*
 * Holds one document's list row as plain auto-properties with no logic. It covers template,
 * repository and source references, date parts, a place hierarchy, people, file, thumbnail and
 * audit data. There is no constructor, so strings and nullable values start as null and
 * non-nullable IDs start at 0. Several dates are held twice, as a typed value and as a separate
 * string, and nothing here keeps the two in step.
 */
using System;

namespace Fenvalix.Common {
	public class DocListItemModel : BaseListItemModel {
		/// <summary>Report template group of information-record reports (as the report service names it).</summary>
		public const long RECORD_TEMPLATE_GROUP = 222189675071699035L;
		/// <summary>
		/// Non-nullable, so a row that was never filled reports document 0 rather than null.
		/// </summary>
		public long DOCUMENTID {
			get; set;
		}
		public long? TEMPLATECODE {
			get; set;
		}

		public long? TemplateGroup {
			get; set;
		}

		public string TEMPLATETITLE {
			get; set;
		}

		public long? REPOSITORYID {
			get; set;
		}
		public string RepositoryName {
			get; set;
		}

		public long? SOURCEID {
			get; set;
		}

		public string SourceTitle {
			get; set;
		}

		public string SourceLabel {
			get; set;
		}
		/// <summary>
		/// DAY, MonthName and YEAR sit beside DocumentDate and SORTDATE as independent strings;
		/// none is derived from another here, so whoever fills the row must keep them consistent.
		/// </summary>
		public string DAY {
			get; set;
		}
		public string MonthName {
			get; set;
		}
		public string YEAR {
			get; set;
		}
		public string DocumentDate {
			get; set;
		}
		public string SORTDATE {
			get; set;
		}
		public string EventType {
			get; set;
		}
		public string SubEventType {
			get; set;
		}
		public string Country {
			get; set;
		}
		public string AdminDiv1 {
			get; set;
		}
		public string AdminDiv2 {
			get; set;
		}

		public string AdminDiv3 {
			get; set;
		}

		public string AdminDiv4 {
			get; set;
		}
		public string AdminDiv5 {
			get; set;
		}
		/// <summary>
		/// Adm0ID to Adm5ID are non-nullable and default to 0, unlike REPOSITORYID and SOURCEID, so
		/// an unset level cannot be told apart from a stored 0 through this model.
		/// </summary>
		public long Adm0ID {
			get; set;
		}
		public long Adm1ID {
			get; set;
		}
		public long Adm2ID {
			get; set;
		}
		public long Adm3ID {
			get; set;
		}
		public long Adm4ID {
			get; set;
		}

		public long Adm5ID {
			get; set;
		}

		public string PLACESUMMARY {
			get; set;
		}

		public string VenueName1 {
			get; set;
		}

		public string VenueName2 {
			get; set;
		}
		/// <summary>
		/// Setting ExportDate does not update ExportDateStr, and the reverse is also true; the same
		/// holds for CREATEDDATE, UPDATEDDATE and ACCESSDATE and their Str partners.
		/// </summary>
		public DateTime? ExportDate {
			get; set;
		}
		public string ExportDateStr {
			get; set;
		}

		public string USERFILEID {
			get; set;
		}
		public string PLACELATITUDE {
			get; set;
		}
		public string PLACELONGITUDE {
			get; set;
		}
		public string USERFIELD1 {
			get; set;
		}

		public string USERFIELD2 {
			get; set;
		}
		public string SUBJECT {
			get; set;
		}
		public string INFORMANT {
			get; set;
		}
		public string RECIPIENT {
			get; set;
		}
		public string FILEPATH {
			get; set;
		}
		public string REMARKS {
			get; set;
		}
		public int? AUTHORED {
			get; set;
		}

		public int? ORIGINALITY {
			get; set;
		}
		public byte[] THUMBNAIL {
			get; set;
		}

		public string FILINGREF {
			get; set;
		}
		public string AccessDateStr {
			get; set;
		}
		/// <summary>
		/// Unlike the other typed dates, ACCESSDATE is held as a nullable long rather than a
		/// DateTime.
		/// </summary>
		public long? ACCESSDATE {
			get; set;
		}
		public string URL {
			get; set;
		}

		public string CreatedBy {
			get; set;
		}
		public string CreatedDateStr {
			get; set;
		}

		public string UpdatedBy {
			get; set;
		}
		public string UpdatedDateStr {
			get; set;
		}
		public DateTime? CREATEDDATE {
			get; set;
		}

		public DateTime? UPDATEDDATE {
			get; set;
		}

		public string ShipName {
			get; set;
		}

		public string ROLEDESC {
			get; set;
		}

		public string AGE {
			get; set;
		}

		public string ACTUALNAME1 {
			get; set;
		}
		public string ACTUALNAME2 {
			get; set;
		}
		public string ACTUALNAME3 {
			get; set;
		}
		public string ACTUALNAME4 {
			get; set;
		}
		public string SHORTLABEL {
			get; set;
		}

		public long SUBJECTDOCUMENTID {
			get; set;
		}

		public long SUBJECTTYPE {
			get; set;
		}
		public string ENTITYTYPE {
			get; set;
		}
		/// <summary>
		/// Nullable, so null (not set) stays distinct from false.
		/// </summary>
		public bool? COMPLETED {
			get; set;
		}
	}
}
