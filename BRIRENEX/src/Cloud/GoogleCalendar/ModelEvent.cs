/*
 * Maps one calendar event, and the error body of a failed request, to JSON data contracts. Status,
 * visibility and recurrence are kept as the raw serialized string or list, and their typed
 * properties convert on each access, so the raw form is what round-trips. Start, End and Attendees
 * create empty objects on first read, so StartTime, EndTime and IsAllDayEvent work on a fresh
 * Event without null checks. CalendarID and the typed convenience properties carry no DataMember
 * and are left out of the serialized form.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleCalendar
{
    #region Event Operation Class
	/// <summary>
	/// One event as exchanged with the calendar service; only members marked DataMember, including
	/// the non-public ones, are read and written by the serializer.
	/// </summary>
	[Serializable]
    [DataContract]
    public class Event
    {
        /// <summary>
        /// Event id
        /// </summary>
        [DataMember(Name="id")]
        public string Id { get; set; }

        /// <summary>
        /// ETag
        /// </summary>
        [DataMember(Name = "etag")]
        public string ETag { get; set; }

        /// <summary>
        /// Calendar id
        /// </summary>
        public string CalendarID { get; set; }

        /// <summary>
        /// Title
        /// </summary>
        [DataMember(Name="summary")]
        public string Summary { get; set; }
        /// <summary>
        /// Description
        /// </summary>
        [DataMember(Name="description")]
        public string Description { get; set; }
        /// <summary>
        /// Creation time
        /// </summary>
        [DataMember(Name="created")]
        public string Created { get; set; }
        /// <summary>
        /// Last updated time
        /// </summary>
        [DataMember(Name="updated")]
        public string Updated { get; set; }
        /// <summary>
        /// Status string
        /// </summary>
        [DataMember(Name="status")]
        internal string StatusString { get; set; }
        /// <summary>
        /// Status
        /// </summary>
        public Status Status
        {
            get 
            {
                Status st;
                // Parsed on every read; a null or unknown status yields the enum's zero value, and
                // with no setter the status changes only through StatusString.
                Enum.TryParse<Status>(StatusString, true, out st);
                return st;
            }
        }
        /// <summary>
        /// Visibility string
        /// </summary>
        [DataMember(Name="visibility")]
        internal string VisibilityString {get; set;}
        /// <summary>
        /// Visibility
        /// </summary>
        public Visibility Visibility
        {
            get
            {
                Visibility v;
                // Same fallback as Status: null or unmatched text reads as the zero value.
                Enum.TryParse<Visibility>(VisibilityString, true, out v);
                return v;
            }
            set
            {
                // Writes the enum member name into the raw string that the serializer sends.
                VisibilityString = value.ToString();
            }
        }
        /// <summary>
        /// Recurrence string
        /// </summary>
        [DataMember(Name="recurrence")]
        private List<string> RecurrenceList { get; set; }
        /// <summary>
        /// Recurrence rules, one per line
        /// </summary>
        public string Recurrence
        {
            // Joins the rule lines with CRLF, so a list of two rules reads as "rule1\r\nrule2"; a
            // null list reads as null.
            get { return RecurrenceList == null ? null : string.Join("\r\n", RecurrenceList); }
            set
            {
                // Splits on CRLF or bare LF and drops blank lines, so "A\r\n\nB\n" becomes the
                // list [A, B]; assigning null sets the list to null.
                RecurrenceList = value == null ? null
                    : new List<string>(value.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries));
            }
        }
        /// <summary>
        /// Recurrence id
        /// </summary>
        [DataMember(Name="recurringEventId")]
        public string RecurrenceID { get; set; }
        /// <summary>
        /// Maps the JSON "sequence" number; stays 0 when the member is absent.
        /// </summary>
        [DataMember(Name="sequence")]
        public int Sequence
        {
            get;
            set;
        }

        private StartEndTime start;
        [DataMember(Name="start")]
        public StartEndTime Start
        {
            get
            {
                // Any read, including the serializer's, creates and keeps an empty StartEndTime
                // when none is set, so this getter never returns null.
                start = start ?? new StartEndTime();
                return start;
            }
            set
            {
                start = value;
            }
        }
        /// <summary>
        /// Shortcut to Start.DateTime; going through the Start getter means writing it on a fresh
        /// Event first creates the start object.
        /// </summary>
        public DateTime StartTime
        {
            get { return Start.DateTime; }
            set { Start.DateTime = value; }
        }
        private StartEndTime end;
        [DataMember(Name="end")]
        public StartEndTime End
        {
            get
            {
                end = end ?? new StartEndTime();
                return end;
            }
            set
            {
                end = value;
            }
        }
        public DateTime EndTime
        {
            get { return End.DateTime; }
            set { End.DateTime = value; }
        }
        /// <summary>
        /// True only when both ends are marked all-day; setting it marks both ends the same way.
        /// </summary>
        public bool IsAllDayEvent
        {
            get { return Start.IsAllDay && End.IsAllDay; }
            set
            {
                Start.IsAllDay = value;
                End.IsAllDay = value;
            }
        }

        /// <summary>
        /// Time Zone String
        /// </summary>
        [DataMember(Name="timeZone")]
        public string TimeZone{ get; set; }

        /// <summary>
        /// Location
        /// </summary>
        [DataMember(Name="location")]
        public string Location { get; set; }
        private List<Attendee> attendees;
        /// <summary>
        /// Attendee info
        /// </summary>
        [DataMember(Name="attendees")]
        public List<Attendee> Attendees
        {
            get
            {
                // Creates and keeps an empty list on first read, so callers can Add without a null
                // check; an assigned null is replaced the same way on the next read.
                return attendees ?? (attendees = new List<Attendee>());
            }
            set
            {
                attendees = value;
            }
        }
    }
    #endregion

	#region Error Response
    /// <summary>
    /// Error response
    /// </summary>
    [Serializable]
    [DataContract]
    public class GoogleApiErrorResponse
    {
        /// <summary>
        /// Error
        /// </summary>
        [DataMember(Name = "error")]
        public GoogleApiError Error { get; set; }

        /// <summary>
        /// Detailed error info
        /// </summary>
        [Serializable]
        [DataContract]
        public class GoogleApiError
        {
            /// <summary>
            /// Error code
            /// </summary>
            [DataMember(Name = "code")]
            public string Code { get; set; }

            /// <summary>
            /// Error message
            /// </summary>
            [DataMember(Name = "message")]
            public string Message { get; set; }

        }
    }
    #endregion
}
