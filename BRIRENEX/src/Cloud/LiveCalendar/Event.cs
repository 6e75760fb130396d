/*
 * Maps one calendar event between the service's JSON and C# types. Time fields, availability and
 * visibility are kept as the raw strings that serialization reads and writes. The public DateTime
 * and enum properties convert on each access, so setting a typed property changes the text that is
 * sent back.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.LiveCalendar {
	/// <summary>
	/// Defines an Event in an Calendar of LiveCalendar.
	/// </summary> 
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class Event {
		#region Properties

		#region Property id

		[System.Runtime.Serialization.DataMember(Name = "id")]
		public string Id { get; set; }

		#endregion

		#region Property calendar_id

		[System.Runtime.Serialization.DataMember(Name = "calendar_id")]
		public string CalendarID { get; set; }

		#endregion

		#region Property name

		[System.Runtime.Serialization.DataMember(Name = "name")]
		public string Name { get; set; }

		#endregion

		#region Property start_time

		/// <summary>
		/// The time is kept as the service's string and converted on every get and set through
		/// BRIRENEXBase.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "start_time")]
		protected string _startTime;
		public DateTime StartTime { get => BRIRENEXBase.WLToDateTime(_startTime); set => _startTime = BRIRENEXBase.DateTimeToWL(value); }

		#endregion

		#region Property description

		[System.Runtime.Serialization.DataMember(Name = "description")]
		public string Description { get; set; }

		#endregion

		#region Property end_time

		[System.Runtime.Serialization.DataMember(Name = "end_time")]
		protected string _endTime;
		public DateTime EndTime { get => BRIRENEXBase.WLToDateTime(_endTime); set => _endTime = BRIRENEXBase.DateTimeToWL(value); }

		#endregion

		#region Property location

		[System.Runtime.Serialization.DataMember(Name = "location")]
		public string Location { get; set; }

		#endregion

		#region Property created_time

		[System.Runtime.Serialization.DataMember(Name = "created_time")]
		protected string _created;
		public DateTime Created { get => BRIRENEXBase.WLToDateTime(_created); set => _created = BRIRENEXBase.DateTimeToWL(value); }

		#endregion

		#region Property updated

		[System.Runtime.Serialization.DataMember(Name = "updated")]
		protected string _updated;
		/// <summary>
		/// Reading parses with Utility.Iso8601ToDateTime, while writing formats with
		/// BRIRENEXBase.DateTimeToWL.
		/// </summary>
		public DateTime Updated { get => Utility.Iso8601ToDateTime(_updated); set => _updated = BRIRENEXBase.DateTimeToWL(value); }

		#endregion

		#region Property availability

		[System.Runtime.Serialization.DataMember(Name = "availability")]
		public string AvailabilityString { get; set; }
		public Availability Availability {
			get {
				// TryParse ignores case, so "busy" and "Busy" both match; a null or unmatched
				// string leaves value at the enum's zero value, which is what is returned.
				Enum.TryParse(AvailabilityString, true, out Availability value);
				return value;
			}
			// Stores the member name with its C# casing; GetCalendarData lower-cases it before
			// sending.
			set => AvailabilityString = value.ToString();
		}
		#endregion

		#region Property visibility

		[System.Runtime.Serialization.DataMember(Name = "visibility")]
		public string VisibilityString { get; set; }
		public Visibility Visibility {
			get {
				// Same rule as Availability: matching ignores case, and null or unknown text gives
				// the zero value.
				Enum.TryParse(VisibilityString, true, out Visibility value);
				return value;
			}
			set => VisibilityString = value.ToString();
		}

		#endregion

		#region Property recurrence

		[System.Runtime.Serialization.DataMember(Name = "recurrence")]
		public string Recurrence { get; set; }

		#endregion

		#region Property is_recurrent

		[System.Runtime.Serialization.DataMember(Name = "is_recurrent")]
		public bool IsRecurrent { get; set; }

		#endregion

		#region Property is_all_day_event

		[System.Runtime.Serialization.DataMember(Name = "is_all_day_event")]
		public bool IsAllDay { get; set; }

		#endregion

		#endregion
	}
}
