/*
 * Gathers a document's columns and its linked records into one object: the source, common content
 * rows, subjects, media links, event, family and group targets, and tasks. It repeats most of
 * DOCUMENT's columns but has no key attribute and no REPOSITORYID, and it adds DISPLAYONEDIT.
 * Every list property starts null, so code reading it must check for null or fill the list first.
 */
using System;
using System.Collections.Generic;

namespace Fenvalix.Models
{
	public class DocumentDataModel
	{
		/// <summary>
		/// Named DocumentID here, against DOCUMENTID in DOCUMENT.
		/// </summary>
		public long DocumentID { get; set; }
		public long? TEMPLATECODE { get; set; }
		public long? SOURCEID { get; set; }
		/// <summary>
		/// SOURCE holds the full source object next to SOURCEID; nothing here keeps the two in
		/// step.
		/// </summary>
		public SOURCE SOURCE { get; set; }
		public string DESCRIPTION { get; set; }
		public string USERFILEID { get; set; }
		public string YEAR { get; set; }
		public short? MONTH { get; set; }
		public string DAY { get; set; }
		public string SORTDATE { get; set; }
		public long? EVENTTYPECODE { get; set; }
		public long? SUBEVENTID { get; set; }
		public long? ADM0PLACEPARTID { get; set; }
		public long? ADM1PLACEPARTID { get; set; }
		public long? ADM2PLACEPARTID { get; set; }
		public long? ADM3PLACEPARTID { get; set; }
		public long? ADM4PLACEPARTID { get; set; }
		public long? ADM5PLACEPARTID { get; set; }
		public long? PRIMARYMEDIAID { get; set; }
		public long? DISPLAYONEDIT { get; set; }
		public string REMARKS { get; set; }
		public Int32? AUTHORED { get; set; }
		public Int32? ORIGINALITY { get; set; }
		public string CUSTOMCOLUMNS { get; set; }
		public long? ACCESSDATE { get; set; }
		public long? VENUENAME1ID { get; set; }
		public long? VENUENAME2ID { get; set; }
		public string PLACESUMMARY { get; set; }
		public Int32 PLACESUMMARYLOCKED { get; set; }
		public string PLACELATITUDE { get; set; }
		public string PLACELONGITUDE { get; set; }
		public long? USERRATING { get; set; }
		public string USERFIELD1 { get; set; }
		public string USERFIELD2 { get; set; }
		public string SUBJECT { get; set; }
		/// <summary>
		/// INFORMANT, RECIPIENT and FILEPATH have no empty-string default here, so unlike in
		/// DOCUMENT they start null.
		/// </summary>
		public string INFORMANT { get; set; }
		public string RECIPIENT { get; set; }
		public string FILEPATH { get; set; }
		public string URL { get; set; }
		public long? CREATEDBYID { get; set; }
		public DateTime? CREATEDDATE { get; set; }
		public long? UPDATEDBYID { get; set; }
		public DateTime? UPDATEDDATE { get; set; }
		public List<DOCUMENTCOMMONCONTENT> CommonContentRecs { get; set; }
		public List<DocumentSubjectModel> DocSubjects { get; set; }
		public List<MediaLinkModel> MediaLinks { get; set; }
		/// <summary>
		/// Events, Families and Groups share the AssertedTargetModel type and are told apart only
		/// by which list holds them.
		/// </summary>
		public List<AssertedTargetModel> Events { get; set; }
		public List<AssertedTargetModel> Families { get; set; }
		public List<AssertedTargetModel> Groups { get; set; }
		public List<TaskPanelRecord> Tasks { get; set; }
	}
}
