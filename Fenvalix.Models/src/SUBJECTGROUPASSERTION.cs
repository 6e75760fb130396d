/*
 * Records one assertion that places a subject in a group for a document, using a group type code,
 * a group id and a role code. It also carries a second value, a sequence number and evidence text.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SUBJECTGROUPASSERTION
	{
		[Key]
		public long ASSERTIONID { get; set; }

		public long? DOCUMENTID { get; set; }
		/// <summary>
		/// SUBJECTTYPE is int? here, while the event and family assertions use long?.
		/// </summary>
		public int? SUBJECTTYPE { get; set; }
		public long? SUBJECTID { get; set; }
		public long? GROUPTYPECODE { get; set; }
		public long? GROUPID { get; set; }
		public long? ROLECODE { get; set; }
		public string VALUE2 { get; set; }
		public string RATIONALE { get; set; }
		public string INFORMANT { get; set; }
		public long? INFORATING { get; set; }
		public long? SEQUENCENO { get; set; }
		public string EVIDENCEASSESSMENT { get; set; }
		public string REMARKS { get; set; }
	}
}
