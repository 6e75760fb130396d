/*
 * A parent-linked Google Calendar object that carries only the JSON "id" member.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.GoogleCalendar
{
    [Serializable]
    [DataContract]
    public class ProfileBase : GoogleCalendarItemBase
    {
        [DataMember(Name = "id")]
        public string Id { get; set; }
    }
}
