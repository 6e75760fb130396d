/*
 * Data contracts for two list responses: Calendar carries the events of one calendar and
 * GoogleCalendars the list of calendars, each tagged with its kind string.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleCalendar
{
	[Serializable]
    [DataContract]
    public class Calendar : GoogleCalendarItemBase
    {
        /// <summary>
        /// "calendar#events"
        /// </summary>
        [DataMember(Name = "kind")]
        public string Kind { get; set; }

        /// <summary>
        /// Stays null when the JSON has no "items" member; it is not replaced by an empty list.
        /// </summary>
        [DataMember(Name ="items")]
        public List<Event> Events { get; set; }
    }

	[Serializable]
    [DataContract]
    public class GoogleCalendars : GoogleCalendarItemBase
    {
        /// <summary>
        /// "calendar#calendarList"
        /// </summary>
        [DataMember(Name = "kind")]
        public string Kind { get; set; }

        /// <summary>
        /// Same rule as Calendar.Events: absent "items" leaves this null.
        /// </summary>
        [DataMember(Name = "items")]
        public List<Item> Calendars { get; set; }
    }
}
