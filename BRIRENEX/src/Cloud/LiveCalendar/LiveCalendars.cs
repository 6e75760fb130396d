/*
 * Holds the calendar list deserialized from the "data" member; GetCalendars loads it, sets its
 * parent and returns its Calendars list.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.LiveCalendar {
	/// <summary>
	/// Summary description for LiveCalendar.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class LiveCalendars : LiveCalendarItemBase {
		#region Properties

		#region Property Calendars

		[System.Runtime.Serialization.DataMember(Name = "data")]
		public List<Calendar> Calendars { get; set; }

		#endregion

		#endregion
	}
}
