/*
 * Records one assertion that relates a subject to a second subject type within a family group for
 * a document. It uses two relation codes and carries rationale, informant and evidence text.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class FAMILYASSERTION
	{
		[Key]
		public long ASSERTIONID { get; set; }

		public long? DOCUMENTID { get; set; }
		public long? SUBJECTTYPE { get; set; }
		public long? SUBJECTID { get; set; }
		public long? SEQUENCENO { get; set; }
		public long? SUBJECT2TYPE { get; set; }
		public long? FAMILYGROUPID { get; set; }
		public long? RELATION1CODE { get; set; }
		public long? RELATION2CODE { get; set; }
		/// <summary>
		/// PARENTCHILD is a plain int, not nullable, so it starts at 0 when unset.
		/// </summary>
		public int PARENTCHILD { get; set; }
		public string RATIONALE { get; set; }
		public string INFORMANT { get; set; }
		public long? INFORATING { get; set; }
		public string EVIDENCEASSESSMENT { get; set; }
		public string REMARKS { get; set; }
	}
}
