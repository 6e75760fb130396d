/*
 * Holds one family group keyed by FAMILYGROUPID, with optional higher family and document ids, a
 * title with a lock flag, evidence text, and created and updated audit fields.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class FAMILYGROUP
	{
		[Key]
		public long FAMILYGROUPID { get; set; }

		public long? HIGHERFAMILYID { get; set; }
		public long? DOCUMENTID { get; set; }
		public string TITLE { get; set; }
		/// <summary>
		/// TITLELOCKED is a non-nullable bool and defaults to false.
		/// </summary>
		public Boolean TITLELOCKED { get; set; }
		public string REMARKS { get; set; }
		public string RATIONALE { get; set; }
		public string INFORMANT { get; set; }
		public long? INFORATING { get; set; }
		public string EVIDENCEASSESSMENT { get; set; }
		public long? CREATEDBYID { get; set; }
		public DateTime? CREATEDDATE { get; set; }
		public long? UPDATEDBYID { get; set; }
		public DateTime? UPDATEDDATE { get; set; }
	}
}
