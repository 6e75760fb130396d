/*
 * Maps a relationship code to its description, with a flag for standard entries; ID is the key and
 * is separate from RELATIONSHIPCODE.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class RELATIONSHIPLOOKUP
	{
		[Key]
		public long ID { get; set; }

		public long RELATIONSHIPCODE { get; set; }
		public string DESCRIPTION { get; set; }
		public Boolean STANDARD { get; set; }
	}
}
