/*
 * Holds one document type row: its name, a nullable numeric id, a link table name, a link business
 * name and a flag for document fields.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class C3DOCTYPE
	{
		[Key]
		public long ID { get; set; }

		public string DOCTYPENAME { get; set; }
		public int? DOCTYPEC3ID { get; set; }
		public string DOCLINKTABLENAME { get; set; }
		public string DOCLINKBUSINESS { get; set; }
		public bool ISDOCFIELD { get; set; }

		/// <summary>
		/// Marked non-editable through DataAnnotations, and unlike DOCUMENT.TEMPLATECODE it is not
		/// nullable.
		/// </summary>
		[Editable(false)]
		public long TEMPLATECODE { get; set; }
	}
}
