/*
 * Holds one display row that links a subject to a document, keyed by SUBJECTDOCUMENTID. Its
 * document, source, repository, event and place details are already resolved to strings. It also
 * carries the document's linked subjects and media, a thumbnail, and search result, task and child
 * count fields.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SubjectDocDataModel
	{
		[Key]
		public long SUBJECTDOCUMENTID { get; set; }

		public long? DOCUMENTID { get; set; }
		public long? SUBJECTID { get; set; }
		public long? TEMPLATECODE { get; set; }
		/// <summary>
		/// Four ACTUALNAME columns hold name text side by side; nothing here joins them.
		/// </summary>
		public string ACTUALNAME1 { get; set; }
		public string ACTUALNAME2 { get; set; }
		public string ACTUALNAME3 { get; set; }
		public string ACTUALNAME4 { get; set; }
		public bool ISPRINCIPALSUBJECT { get; set; }
		public string ROLEDESC { get; set; }
		/// <summary>
		/// Created and updated dates arrive as preformatted strings, unlike the DateTime fields in
		/// DOCUMENT.
		/// </summary>
		public string CreatedDateStr { get; set; }
		public string UpdatedDateStr { get; set; }
		public string CreatedBy { get; set; }
		public string UpdatedBy { get; set; }
		public string PLACELATITUDE { get; set; }
		public string PLACELONGITUDE { get; set; }
		public string SUBJECT { get; set; }
		public string INFORMANT { get; set; }
		public string RECIPIENT { get; set; }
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
		public string SubEventType { get; set; }
		public string Country { get; set; }
		public string AdminDiv1 { get; set; }
		public string AdminDiv2 { get; set; }
		public string AdminDiv3 { get; set; }
		public string AdminDiv4 { get; set; }
		public string AdminDiv5 { get; set; }
		/// <summary>
		/// ACCESSDATE keeps the raw long while AccessDateStr holds text; nothing here keeps the two
		/// in step.
		/// </summary>
		public long? ACCESSDATE { get; set; }
		public string AccessDateStr { get; set; }
		public string PLACESUMMARY { get; set; }
		public long? USERRATING { get; set; }
		public byte[] THUMBNAIL { get; set; }
		public string URL { get; set; }
		public string SubjectName { get; set; }

		public List<SubjectDataLinkModel> Subjects { get; set; }

		public List<MediaLinkModel> MediaLinks { get; set; }

		public long? SEARCHRESULTID { get; set; }
		public long? TASKID { get; set; }
		public string ExportDateStr { get; set; }
		/// <summary>
		/// CHILDCOUNT is a non-nullable Int64, so it reads 0 when not set.
		/// </summary>
		public Int64 CHILDCOUNT { get; set; }
	}
}
