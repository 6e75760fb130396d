/*
 * Holds one document row as flat columns: template, repository and source ids, a description, a
 * date split into YEAR, MONTH and DAY plus a SORTDATE string, six administrative place-part ids,
 * venue ids, a place summary and coordinates, and created and updated audit fields. Nullable
 * numbers stay null when a column is unset. DocumentDataModel carries most of the same columns
 * together with linked records.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class DOCUMENT
	{
		/// <summary>
		/// DOCUMENTID is the primary key and the only id that is not nullable.
		/// </summary>
		[Key]
		public long DOCUMENTID { get; set; }

		public long? TEMPLATECODE { get; set; }
		public long? REPOSITORYID { get; set; }
		public long? SOURCEID { get; set; }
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
		public long? VENUENAME1ID { get; set; }
		public long? VENUENAME2ID { get; set; }
		public string PLACESUMMARY { get; set; }
		/// <summary>
		/// An Int32 rather than a bool, and not nullable, so a new instance starts at 0.
		/// </summary>
		public Int32 PLACESUMMARYLOCKED { get; set; }
		public string PLACELATITUDE { get; set; }
		public string PLACELONGITUDE { get; set; }
		public string USERFIELD1 { get; set; }
		public string USERFIELD2 { get; set; }
		public string SUBJECT { get; set; }
		public long? PRIMARYMEDIAID { get; set; }
		/// <summary>
		/// ACCESSDATE is a nullable long, not a DateTime like CREATEDDATE and UPDATEDDATE.
		/// </summary>
		public long? ACCESSDATE { get; set; }
		public string REMARKS { get; set; }
		public Int32? AUTHORED { get; set; }
		public Int32? ORIGINALITY { get; set; }
		public string CUSTOMCOLUMNS { get; set; }
		public long? USERRATING { get; set; }
		public string URL { get; set; }
		public long? CREATEDBYID { get; set; }
		public DateTime? CREATEDDATE { get; set; }
		public long? UPDATEDBYID { get; set; }
		public DateTime? UPDATEDDATE { get; set; }

		/// <summary>
		/// INFORMANT, RECIPIENT and FILEPATH start as empty strings, while the other strings start
		/// null.
		/// </summary>
		public string INFORMANT { get; set; } = string.Empty;

		public string RECIPIENT { get; set; } = string.Empty;

		public string FILEPATH { get; set; } = string.Empty;
	}
}
