/*
 * Defines the calendar, time zone and contact components, each of which registers the properties
 * it reads and writes in an override of InitProperties. Each override sets the BEGIN marker,
 * registers its properties, then sets the END marker on vProperties. Properties are written
 * between those markers in the order they were registered. The typed accessors go through
 * vProperties.GetProperty, which returns the registered holder or, if that holder is missing or of
 * another type, puts a new empty holder of the requested type in its place. The time zone nests
 * its STANDARD and DAYLIGHT collections as sub components, so their contents are written inside
 * the VTIMEZONE block.
 */
using System;

namespace BRIRENEX.vFormats
{
    public class vEvent : vRecurring<vEventParticipationStatus>
    {
        public override void InitProperties()
        {
            // The markers bracket whatever base.InitProperties registers, so the shared recurring
            // properties are written inside VEVENT.
            vProperties.vComponentBegin = "BEGIN:VEVENT";
            base.InitProperties();
            vProperties.vComponentEnd = "END:VEVENT";
        }
    }

    public class vTodo : vRecurring<vTodoParticipationStatus>
    {
        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:VTODO";
            base.InitProperties();
            vProperties.vComponentEnd = "END:VTODO";
        }
    }

    public class vJournal : vRecurring<vJournalStatus>
    {
        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:VJOURNAL";
            base.InitProperties();
            vProperties.vComponentEnd = "END:VJOURNAL";
        }
    }

    public class vFreeBusy : vCalendarComponent<vFreeBusyStatus>
    {
        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:VFREEBUSY";
            base.InitProperties();
            // STATUS is registered after the base properties and so is written after them. If the
            // base had already registered STATUS, Add replaces that holder at its original
            // position instead of adding a second one.
            vProperties.Add("STATUS", vValueType.Text, false, false);
            vProperties.vComponentEnd = "END:VFREEBUSY";
        }
    }

    /// <summary>
    /// VTIMEZONE with its STANDARD and DAYLIGHT observances.
    /// </summary>
    public class vTimeZone : vComponentBase
    {
        /// <summary>
        /// The instances are readonly because these same objects are registered as components in
        /// InitProperties. Replacing them would leave Standards and DayLights detached from what is
        /// written.
        /// </summary>
        private readonly vComponentCollection<vStandardTimeZone> _standards = new vComponentCollection<vStandardTimeZone>();
        private readonly vComponentCollection<vDaylightTimeZone> _dayLights = new vComponentCollection<vDaylightTimeZone>();

        public string Id
        {
            // If TZID holds something other than a vTextString, GetProperty replaces it with an
            // empty one, and the getter then returns that holder's empty value.
            get { return vProperties.GetProperty<vTextString>("TZID").Value; }
            set { vProperties.GetProperty<vTextString>("TZID").Value = value; }
        }

        public vComponentCollection<vStandardTimeZone> Standards { get { return _standards; } }

        public vComponentCollection<vDaylightTimeZone> DayLights { get { return _dayLights; } }

        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:VTIMEZONE";
            vProperties.Add("TZID", vValueType.Text, false, false);
            vProperties.AddComponent("STANDARD", _standards);
            vProperties.AddComponent("DAYLIGHT", _dayLights);
            vProperties.vComponentEnd = "END:VTIMEZONE";
        }
    }

    public class vStandardTimeZone : vComponentBase
    {
        /// <summary>
        /// Section is the only difference between the two observances. It feeds the BEGIN and END
        /// markers, so vDaylightTimeZone reuses the same property set but writes DAYLIGHT blocks.
        /// </summary>
        protected virtual string Section { get { return "STANDARD"; } }

        public DateTime? DtStart
        {
            get { return vProperties.GetProperty<vDateTime>("DTSTART").DateTimeValue; }
            set { vProperties.GetProperty<vDateTime>("DTSTART").DateTimeValue = value; }
        }

        public vUtcOffset OffsetFrom { get { return vProperties.GetProperty<vUtcOffset>("TZOFFSETFROM"); } }

        public vUtcOffset OffsetTo { get { return vProperties.GetProperty<vUtcOffset>("TZOFFSETTO"); } }

        public vTypeCollection<vRecur> RecurrenceRules
        {
            get { return vProperties.GetProperty<vTypeCollection<vRecur>>("RRULE"); }
        }

        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:" + Section;
            vProperties.Add("DTSTART", vValueType.DateTime, false, false);
            vProperties.Add("TZOFFSETFROM", vValueType.UtcOffset, false, false);
            vProperties.Add("TZOFFSETTO", vValueType.UtcOffset, false, false);
            // The true flag marks RRULE as iterative, so it may appear several times and is
            // exposed as a collection.
            vProperties.Add("RRULE", vValueType.Recur, true, false);
            vProperties.vComponentEnd = "END:" + Section;
        }
    }

    public class vDaylightTimeZone : vStandardTimeZone
    {
        protected override string Section { get { return "DAYLIGHT"; } }
    }

    /// <summary>
    /// One VCARD; VERSION decides how its values are written (3.0 unless set otherwise).
    /// </summary>
    public class vContact : vComponentBase, IvVersioning
    {
        public vContact()
        {
            // Setting through the property stores "3.0" in VERSION. GetProperty creates that
            // holder if InitProperties has not registered it yet.
            vCardVersion = vCardVersion.v30;
        }

        public vCardVersion vCardVersion
        {
            get
            {
                // The mapping is exact on the string, so "3.0" gives v30, while "3", "4.0 " or a
                // null value all give vNone.
                switch (vProperties.GetProperty<vTextString>("VERSION").Value)
                {
                    case "2.1": return vCardVersion.v21;
                    case "3.0": return vCardVersion.v30;
                    case "4.0": return vCardVersion.v40;
                    default: return vCardVersion.vNone;
                }
            }
            set
            {
                // vNone, or any value not listed here, writes null into VERSION.
                vProperties.GetProperty<vTextString>("VERSION").Value =
                    value == vCardVersion.v21 ? "2.1" : value == vCardVersion.v30 ? "3.0" : value == vCardVersion.v40 ? "4.0" : null;
            }
        }

        public string Id
        {
            get { return vProperties.GetProperty<vTextString>("UID").Value; }
            set { vProperties.GetProperty<vTextString>("UID").Value = value; }
        }

        public string FullName
        {
            get { return vProperties.GetProperty<vTextString>("FN").Value; }
            set { vProperties.GetProperty<vTextString>("FN").Value = value; }
        }

        /// <summary>
        /// Returns the live N holder. FirstName and LastName read and write through it, so they
        /// change the same N property that is written.
        /// </summary>
        public vCardName Name { get { return vProperties.GetProperty<vCardName>("N"); } }

        public string FirstName
        {
            get { return Name.FirstName; }
            set { Name.FirstName = value; }
        }

        public string LastName
        {
            get { return Name.LastName; }
            set { Name.LastName = value; }
        }

        public vTypeCollection<vCardEmail> Emails { get { return vProperties.GetProperty<vTypeCollection<vCardEmail>>("EMAIL"); } }

        public vTypeCollection<vCardPhone> Phones { get { return vProperties.GetProperty<vTypeCollection<vCardPhone>>("TEL"); } }

        public vTypeCollection<vCardAddress> Addresses { get { return vProperties.GetProperty<vTypeCollection<vCardAddress>>("ADR"); } }

        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:VCARD";
            vProperties.Add("VERSION", vValueType.Text, false, false);
            vProperties.Add("UID", vValueType.Text, false, false);
            vProperties.Add("FN", vValueType.Text, false, false);
            vProperties.Add("N", vValueType.CardName, false, false);
            // EMAIL, TEL and ADR are iterative, so a contact may hold several of each.
            vProperties.Add("EMAIL", vValueType.CardEmail, true, false);
            vProperties.Add("TEL", vValueType.CardPhone, true, false);
            vProperties.Add("ADR", vValueType.CardAddress, true, false);
            vProperties.vComponentEnd = "END:VCARD";
        }

        /// <summary>
        /// Exposes the version as the integer value of the vCardVersion enum for code that works
        /// against IvVersioning.
        /// </summary>
        int IvVersioning.Version { get { return (int)vCardVersion; } }

        IvComponentType IvVersioning.IvComponentType { get { return IvComponentType.vContact; } }

        vFormatType IvVersioning.Format { get { return vFormatType.vCard; } }
    }
}
