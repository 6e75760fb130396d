/*
 * Pairs a subject-document link id with the document and subject ids, the subject's name, a role
 * description and a principal flag; it is the row type of SubjectDocDataModel.Subjects.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SubjectDataLinkModel
	{
		[Key]
		public long SUBJECTDOCUMENTID { get; set; }

		public long? DOCUMENTID { get; set; }
		public long? SUBJECTID { get; set; }
		public string SubjectName { get; set; }
		public string RoleDesc { get; set; }
		public Boolean IsPrincipal { get; set; }
	}
}
