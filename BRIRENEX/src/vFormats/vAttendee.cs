/*
 * Extends the organizer address with attendee details. On output, Members maps to the MEMBER
 * parameter and DirectoryEntry to SENT-BY. On input, DirectoryEntry is read from DIR first and
 * from SENT-BY second.
 */
using BRIRENEX.Common;

namespace BRIRENEX.vFormats
{
    public class vAttendee<TParticipationStatus>: vOrganizer
    {
        public StringList Members
        {
            get
            {
                return _members;
            }
            set
            {
                _members = value;
            }
        }

        public string Role { get; set; }

        public TParticipationStatus ParticipationStatus { get; set; }

        public bool Rsvp { get; set; }

        public StringList DelegatedTo { get; set; }

        public override void Encode(vCalenderVersion version)
        {
            // The organizer encoding runs first, and the MEMBER and SENT-BY values are then set on
            // top of it.
            base.Encode(version);
            Params["MEMBER"].Value = Members.CommaText;
            Params["SENT-BY"].Value = DirectoryEntry;
        }

        public override void Decode(vCalenderVersion version)
        {
            base.Decode(version);
            DirectoryEntry = Params["DIR"].Value;
            // For example, if DIR is empty and SENT-BY holds a value, DirectoryEntry takes the
            // SENT-BY value.
            if (string.IsNullOrEmpty(DirectoryEntry))
                DirectoryEntry = Params["SENT-BY"].Value;
        }

        private StringList _members = new StringList();
    }
}
