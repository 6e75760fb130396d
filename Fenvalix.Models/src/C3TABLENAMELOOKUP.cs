/*
 * Maps a numeric ID, the key, to a table name string.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class C3TABLENAMELOOKUP
	{
		[Key]
		public long ID { get; set; }

		public string TABLENAME { get; set; }
	}
}
