/*
 * Maps a category form code to its name, with an optional update date; ID is the key and is
 * separate from CATEGORYFORMCODE.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SOURCECATEGORYFORMLOOKUP
	{
		[Key]
		public long ID { get; set; }

		public long CATEGORYFORMCODE { get; set; }
		public string CATEGORYFORM { get; set; }
		public DateTime? UPDATEDDATE { get; set; }
	}
}
