/*
 * Wraps the event list the service returns under "data"; LiveCalendar.GetCalendar deserializes
 * into it, sets its parent and keeps Events.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.LiveCalendar {
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class CalendarEvents : LiveCalendarItemBase {
		#region Properties

		#region Property Events

		[System.Runtime.Serialization.DataMember(Name = "data")]
		public List<Event> Events { get; set; }

		#endregion

		#endregion
	}
}
