/*
 * Shared base for calendar sub-components, generic over the struct type used for attendee
 * participation and STATUS. Each accessor reads or writes an entry that InitProperties registers
 * in vProperties under its calendar name. The DateTime? accessors expose stored values. The
 * v-prefixed accessors expose the vDateTime objects themselves, whose TimeZone
 * VCalendar.SetTimeZoneForComponents sets.
 */
#region

using System;

#endregion

namespace BRIRENEX.vFormats
{
    public abstract class vCalendarComponent<TParticipationStatus> : vComponentBase where TParticipationStatus : struct
    {
        public DateTime? DtStart
        {
            get { return vProperties.GetProperty<vDateTime>("DTSTART").DateTimeValue; }
            set { vProperties.GetProperty<vDateTime>("DTSTART").DateTimeValue = value; }
        }

        public DateTime? DtEnd
        {
            get { return vProperties.GetProperty<vDateTime>("DTEND").DateTimeValue; }
            set { vProperties.GetProperty<vDateTime>("DTEND").DateTimeValue = value; }
        }

        public DateTime? DtStamp
        {
            get { return vProperties.GetProperty<vDateTime>("DTSTAMP").DateTimeValue; }
            set { vProperties.GetProperty<vDateTime>("DTSTAMP").DateTimeValue = value; }
        }

        public vDateTime vDtStart
        {
            get { return vProperties.GetProperty<vDateTime>("DTSTART"); }
        }

        public vDateTime vDtEnd
        {
            get { return vProperties.GetProperty<vDateTime>("DTEND"); }
        }

        public vDateTime vDtStamp
        {
            get { return vProperties.GetProperty<vDateTime>("DTSTAMP"); }
        }

        public vOrganizer Organizer
        {
            get { return vProperties.GetProperty<vOrganizer>("ORGANIZER"); }
        }


        public String Id
        {
            get { return vProperties.GetProperty<vTextString>("UID").Value; }
            set { vProperties.GetProperty<vTextString>("UID").Value = value; }
        }


        public String Url
        {
            get { return vProperties.GetProperty<vTextString>("URL").Value; }
            set { vProperties.GetProperty<vTextString>("URL").Value = value; }
        }

        public vTypeCollection<vAttendee<TParticipationStatus>> Attendees
        {
            get { return vProperties.GetProperty<vTypeCollection<vAttendee<TParticipationStatus>>>("ATTENDEE"); }
        }

        public vTypeCollection<vRequestStatus> RequestStatus
        {
            get { return vProperties.GetProperty<vTypeCollection<vRequestStatus>>("REQUEST-STATUS"); }
        }

        public vTypeCollection<vxProp> xProp { get; set; }

        public virtual TParticipationStatus Status
        {
            // Parses STATUS case-insensitively; when the text is null, empty or matches no member,
            // TryParse yields the default value, and that is returned. Enum.TryParse throws
            // ArgumentException if TParticipationStatus is not an enum.
            get
            {
                TParticipationStatus ret;
                Enum.TryParse(vProperties.GetProperty<vTextString>("STATUS").Value, true, out ret);
                return ret;
            }
            // Stores the member name upper-cased, so a member named Confirmed is written as
            // "CONFIRMED" and reads back through the case-insensitive parse.
            set { vProperties.GetProperty<vTextString>("STATUS").Value = value.ToString().ToUpper(); }
        }


        public override void InitProperties()
        {
            // DTSTART and DTEND are registered as extended date-times and DTSTAMP as a plain
            // date-time. Only ATTENDEE passes true as the first flag, and it is typed by
            // TParticipationStatus to match the Attendees getter.
            vProperties.Add("UID", vValueType.Text, false, false, false, 0);
            vProperties.Add("DTSTART", vValueType.DateTimeExtended, false, false, false, 0);
            vProperties.Add("DTEND", vValueType.DateTimeExtended, false, false, false, 0);
            vProperties.Add("DTSTAMP", vValueType.DateTime, false, false, false, 0);
            vProperties.Add("ORGANIZER", vValueType.Organizer, false, false, false, 0);
            vProperties.Add("URL", vValueType.Uri, false, false, false, 0);
            vProperties.Add<TParticipationStatus>("ATTENDEE", vValueType.vAttendee, true,false,false,0);
            // REQUEST-STATUS is a collection carrying its own PropertyName, and RequestStatus
            // reads it back by the same key.
            vProperties.AddComponent("REQUEST-STATUS", new vTypeCollection<vRequestStatus> { PropertyName = "REQUEST-STATUS" });
        }
    }
}
