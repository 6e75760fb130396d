/*
 * Maps a category code to its name, with an optional update date; ID is the key and is separate
 * from CATEGORYCODE.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SOURCECATEGORYLOOKUP
	{
		[Key]
		public long ID { get; set; }

		public long CATEGORYCODE { get; set; }
		public string CATEGORY { get; set; }
		public DateTime? UPDATEDDATE { get; set; }
	}
}
