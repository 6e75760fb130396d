using System.Collections.Generic;

namespace Fenvalix.Models
{
	/// <summary>
	/// Encapsulates event type lookup data.
	/// </summary>
	public class EventTypesModel
	{
		/// <summary>
		/// Null until assigned.
		/// </summary>
		public List<EVENTTYPELOOKUP> EventTypes { get; set; }
	}
}
