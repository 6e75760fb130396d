/*
 * Holds one calendar attendee as read from the event JSON: email, display name and the raw
 * response status string, with ResponseStatus giving a typed view parsed from that raw string on
 * each read.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleCalendar
{
    /// <summary>
    /// Attendee
    /// </summary>
    [Serializable]
    [DataContract]
    public class Attendee
    {
        /// <summary>
        /// Email Address
        /// </summary>
        [DataMember(Name="email")]
        public string Email { get; set; }

        /// <summary>
        /// Display name;
        /// </summary>
        [DataMember(Name = "displayName")]
        public string Name { get; set; }

        /// <summary>
        /// ResponseStatus String
        /// </summary>
        [DataMember(Name = "responseStatus")]
        public string ResponseStatusString { get; set; }

        /// <summary>
        /// Response status
        /// </summary>
        public ResponseStatus ResponseStatus
        {
            get 
            {
                ResponseStatus rs;
                // Case-insensitive parse; a null or unmatched string leaves rs at the enum's zero
                // value, which is what gets returned.
                Enum.TryParse<ResponseStatus>(ResponseStatusString, true, out rs);
                return rs;
            }
            set 
            {
            }
        }
    }
}
