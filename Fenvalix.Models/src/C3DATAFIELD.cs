/*
 * Describes one data field by its column name, data type, size, display text and an optional info
 * type code, keyed by ID.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class C3DATAFIELD
	{
		[Key]
		public long ID { get; set; }

		public string COLUMNNAME { get; set; }
		public string DATATYPE { get; set; }
		public long DATASIZE { get; set; }
		public long? INFOTYPECODE { get; set; }
		public string DISPLAYTEXT { get; set; }
	}
}
