/*
 * Holds one source template. It stores a code, a name, a description and four template strings:
 * main, source detail, report citation and bibliography. It also has optional type, category and
 * category form codes.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SOURCETEMPLATE
	{
		[Key]
		public long ID { get; set; }

		public long SOURCETEMPLATECODE { get; set; }
		public string SOURCETEMPLATENAME { get; set; }
		public string DESCRIPTION { get; set; }
		public string MAINTEMPLATE { get; set; }
		public string SOURCEDETAILTEMPLATE { get; set; }
		public string REPORTCITATIONTEMPLATE { get; set; }
		public string BIBLIOTEMPLATE { get; set; }
		public long? SOURCETYPECODE { get; set; }
		public long? CATEGORYCODE { get; set; }
		public long? CATEGORYFORMCODE { get; set; }
		public DateTime? UPDATEDDATE { get; set; }
	}
}
