/*
 * Records one assertion that links a subject, by type and id, to an event within a document. It
 * carries a role code, a sequence number, a principal flag, a cause and evidence text. Every link
 * id is nullable, so a row can lack any of them.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class EVENTASSERTION
	{
		[Key]
		public long ASSERTIONID { get; set; }

		public long? DOCUMENTID { get; set; }
		public long? SUBJECTTYPE { get; set; }
		public long? SUBJECTID { get; set; }
		public long? SEQUENCENO { get; set; }
		public long? EVENTID { get; set; }
		public long? ROLECODE { get; set; }
		/// <summary>
		/// ISPRINCIPAL is a non-nullable bool and defaults to false.
		/// </summary>
		public Boolean ISPRINCIPAL { get; set; }
		public string CAUSE { get; set; }
		public string RATIONALE { get; set; }
		public string INFORMANT { get; set; }
		public long? INFORATING { get; set; }
		public string EVIDENCEASSESSMENT { get; set; }
		public string REMARKS { get; set; }
	}
}
