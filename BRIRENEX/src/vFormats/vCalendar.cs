/*
 * Models a calendar document as top-level text properties plus collections of events, to-dos,
 * journals, free/busy entries and time zones, all registered in vProperties by InitProperties.
 * Saving first normalizes VERSION and fills empty ids with random values. It then has vProperties
 * render the whole tree into a StringBuilder and writes that to the stream as UTF-8. Loading
 * clears the serializer and feeds the stream through a vReader bound to the same vProperties, one
 * property at a time. Time zones can be built from .NET TimeZoneInfo rules, and
 * SetTimeZoneForComponents tags non-UTC dates with DefaultTimeZone.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

#endregion

// ReSharper disable CheckNamespace
namespace BRIRENEX.vFormats
// ReSharper restore CheckNamespace
{
    /// <summary>
    /// IvVersioning is implemented explicitly at the end of the class, reporting the calendar
    /// format and the numeric value of Version. InsertFromStream hands this object to vReader as
    /// CurrentVersion.
    /// </summary>
    [ToolboxBitmap(typeof (VCalendar))]
    [DesignTimeVisible(true)]
    public class VCalendar : vFormat, IvVersioning
    {
        /// <summary>
        /// Backing collections for the sub-components. Field initializers run before any base
        /// constructor, so these already exist whenever InitProperties registers them with
        /// vProperties. The same instances are returned by VEvents, VTodos, VJournals and
        /// VFreeBusy.
        /// </summary>
        protected vComponentCollection<vEvent> _vEvents = new vComponentCollection<vEvent>();
        protected vComponentCollection<vFreeBusy> _vFreeBusy = new vComponentCollection<vFreeBusy>();
        protected vComponentCollection<vJournal> _vJournals = new vComponentCollection<vJournal>();
        protected vComponentCollection<vTimeZone> _vTimeZones = new vComponentCollection<vTimeZone>();
        protected vComponentCollection<vTodo> _vTodos = new vComponentCollection<vTodo>();


        /// <summary>
        /// Every new calendar starts at version 2.0; Version can be switched to v1 before saving.
        /// </summary>
        public VCalendar()
        {
            Version = vCalenderVersion.v2;
        }

        public vCalenderVersion Version
        {
            // Maps the VERSION text to the enum: "1.0" gives v1 and "2.0" gives v2. Any other
            // text, including a null or empty value, falls back to v2.
            get
            {
                switch (vProperties.GetProperty<vTextString>("VERSION").Value)
                {
                    case "1.0":
                        return vCalenderVersion.v1;
                    case "2.0":
                        return vCalenderVersion.v2;
                    default:
                        return vCalenderVersion.v2;
                }
            }
            set
            {
                switch (value)
                {
                    case vCalenderVersion.v1:
                        vProperties.GetProperty<vTextString>("VERSION").Value = "1.0";
                        break;
                    case vCalenderVersion.v2:
                        vProperties.GetProperty<vTextString>("VERSION").Value = "2.0";
                        break;
                    default:
                        // Only v1 and v2 have a text form; any other enum value is rejected before
                        // VERSION is touched.
                        throw new ArgumentOutOfRangeException("value");
                }
            }
        }

        public String ProdId
        {
            get { return vProperties.GetProperty<vTextString>("PRODID").Value; }
            set { vProperties.GetProperty<vTextString>("PRODID").Value = value; }
        }

        public String Method
        {
            get { return vProperties.GetProperty<vTextString>("METHOD").Value; }
            set { vProperties.GetProperty<vTextString>("METHOD").Value = value; }
        }


        public String CalendarScale
        {
            get { return vProperties.GetProperty<vTextString>("CALSCALE").Value; }
            set { vProperties.GetProperty<vTextString>("CALSCALE").Value = value; }
        }

        public String OlsonTimeZone { get; set; }

        public vComponentCollection<vTimeZone> VTimeZones
        {
            // Looked up by the VTIMEZONE key, under which InitProperties registers _vTimeZones,
            // rather than returned from the field as the other collections are.
            get { return vProperties.GetProperty<vComponentCollection<vTimeZone>>("VTIMEZONE"); }
        }

        public vComponentCollection<vEvent> VEvents
        {
            get { return _vEvents; }
        }

        public vComponentCollection<vTodo> VTodos
        {
            get { return _vTodos; }
        }

        public vComponentCollection<vJournal> VJournals
        {
            get { return _vJournals; }
        }

        public vComponentCollection<vFreeBusy> VFreeBusy
        {
            get { return _vFreeBusy; }
        }


        public override void InitProperties()
        {
            // Brackets the calendar with BEGIN and END markers and registers each top-level text
            // property and each sub-component collection under its calendar name. The collections
            // passed here are the same objects the public properties expose.
            vProperties.vComponentBegin = "BEGIN:VCALENDAR";
            vProperties.Add("METHOD", vValueType.Text, false, false, false, 0);
            vProperties.Add("VERSION", vValueType.Text, false, false, false, 0);
            vProperties.Add("TZ", vValueType.Text, false, false, false, 0);
            vProperties.Add("PRODID", vValueType.Text, false, false, false, 0);
            vProperties.Add("CALSCALE", vValueType.Text, false, false, false, 0);
            vProperties.AddComponent("VTIMEZONE", _vTimeZones);
            vProperties.AddComponent("VFREEBUSY", _vFreeBusy);
            vProperties.AddComponent("VEVENT", _vEvents);
            vProperties.AddComponent("VTODO", _vTodos);
            vProperties.AddComponent("VJOURNAL", _vJournals);
            vProperties.vComponentEnd = "END:VCALENDAR";
        }


        /// <summary>
        /// Builds a VTIMEZONE from a .NET time zone, appends it to VTimeZones and returns it. Each
        /// adjustment rule yields one STANDARD entry and, when the zone observes daylight saving,
        /// one DAYLIGHT entry. Both start at the rule's DateStart and recur yearly until its
        /// DateEnd. A zone with no adjustment rules gets an id but no sub-components.
        /// </summary>
        public vTimeZone AddFromTimeZoneInfo(TimeZoneInfo timeZoneInfo)
        {
            if (timeZoneInfo == null)
                throw new ArgumentNullException("timeZoneInfo");


            // The entry is appended before it is filled, so an exception thrown later leaves a
            // partly built time zone in VTimeZones.
            vTimeZone timeZone = _vTimeZones.Add();

            // The stored id is the Olson name that RegionUtils derives from the Windows id.
            timeZone.Id = RegionUtils.WindowsToOlsonTimeZ(timeZoneInfo.Id);


            foreach (TimeZoneInfo.AdjustmentRule rule in timeZoneInfo.GetAdjustmentRules())
            {
                vStandardTimeZone standard = timeZone.Standards.Add();

                if (timeZoneInfo.SupportsDaylightSavingTime)
                {
                    // With daylight saving, STANDARD runs from the daylight offset back to the
                    // base offset. Example: a base of +1:00 with a 1:00 delta gives OffsetFrom 2 h
                    // 0 min and OffsetTo 1 h 0 min.
                    standard.OffsetFrom.Hour = timeZoneInfo.BaseUtcOffset.Hours + rule.DaylightDelta.Hours;
                    standard.OffsetFrom.Minutes = timeZoneInfo.BaseUtcOffset.Minutes + rule.DaylightDelta.Minutes;
                    standard.OffsetTo.Hour = timeZoneInfo.BaseUtcOffset.Hours;
                    standard.OffsetTo.Minutes = timeZoneInfo.BaseUtcOffset.Minutes;
                }
                else
                {
                    // Without daylight saving, both offsets are the base offset.
                    standard.OffsetFrom.Hour = timeZoneInfo.BaseUtcOffset.Hours;
                    standard.OffsetFrom.Minutes = timeZoneInfo.BaseUtcOffset.Minutes;
                    standard.OffsetTo.Hour = timeZoneInfo.BaseUtcOffset.Hours;
                    standard.OffsetTo.Minutes = timeZoneInfo.BaseUtcOffset.Minutes;
                }

                // One sign covers both offsets and follows the base offset alone; an offset of
                // zero counts as plus.
                if (timeZoneInfo.BaseUtcOffset.TotalMinutes >= 0)
                {
                    standard.OffsetFrom.Sign = vSign.PlusSign;
                    standard.OffsetTo.Sign = vSign.PlusSign;
                }
                else
                {
                    standard.OffsetFrom.Sign = vSign.MinusSign;
                    standard.OffsetTo.Sign = vSign.MinusSign;
                }

                // Copies DateStart to whole seconds; the new DateTime has Kind Unspecified.
                standard.DtStart = new DateTime(rule.DateStart.Year,
                                                      rule.DateStart.Month,
                                                      rule.DateStart.Day,
                                                      rule.DateStart.Hour,
                                                      rule.DateStart.Minute,
                                                      rule.DateStart.Second);


                // When the start transition is a fixed-date rule, STANDARD recurs yearly on the
                // month and day of DaylightTransitionEnd, the change back to standard time.
                // Otherwise the recurrence is built from that transition's week, month and day of
                // week.
                if (rule.DaylightTransitionStart.IsFixedDateRule)
                {
                    vRecur recur = standard.RecurrenceRules.Add();
                    recur.Frequency = vCalendarRecurrenceFrequency.Yearly;
                    recur.ByMonth.Add(rule.DaylightTransitionEnd.Month);
                    recur.ByMonthDay.Add(rule.DaylightTransitionEnd.Day);
                    recur.Until = rule.DateEnd;
                }
                else
                {
                    vRecur recur = standard.RecurrenceRules.Add();
                    recur.Frequency = vCalendarRecurrenceFrequency.Yearly;
                    recur.ByWeekNo.Add(rule.DaylightTransitionEnd.Week);
                    recur.ByMonth.Add(rule.DaylightTransitionEnd.Month);
                    recur.ByDay.Add(new VDay
                                        {
                                            Day = -1,
                                            DayOfWeek = rule.DaylightTransitionEnd.DayOfWeek,
                                        }
                        );
                    recur.Until = rule.DateEnd;
                }


                // Zones without daylight saving stop here, so they get STANDARD entries only.
                if (timeZoneInfo.SupportsDaylightSavingTime == false)
                    continue;

                vDaylightTimeZone dayLight = timeZone.DayLights.Add();


                // DAYLIGHT mirrors STANDARD, running from the base offset to base plus delta. For
                // a +1:00 zone with a 1:00 delta that is 1 h 0 min to 2 h 0 min.
                dayLight.OffsetFrom.Hour = timeZoneInfo.BaseUtcOffset.Hours;
                dayLight.OffsetFrom.Minutes = timeZoneInfo.BaseUtcOffset.Minutes;
                dayLight.OffsetTo.Hour = timeZoneInfo.BaseUtcOffset.Hours + rule.DaylightDelta.Hours;
                dayLight.OffsetTo.Minutes = timeZoneInfo.BaseUtcOffset.Minutes + rule.DaylightDelta.Minutes;

                dayLight.DtStart = new DateTime(rule.DateStart.Year,
                                                      rule.DateStart.Month,
                                                      rule.DateStart.Day,
                                                      rule.DateStart.Hour,
                                                      rule.DateStart.Minute,
                                                      rule.DateStart.Second);

                // Same recurrence shape as above, but taken from DaylightTransitionStart, the
                // change into daylight time.
                if (rule.DaylightTransitionStart.IsFixedDateRule)
                {
                    vRecur recur = dayLight.RecurrenceRules.Add();
                    recur.Frequency = vCalendarRecurrenceFrequency.Yearly;
                    recur.ByMonth.Add(rule.DaylightTransitionStart.Month);
                    recur.ByMonthDay.Add(rule.DaylightTransitionStart.Day);
                    recur.Until = rule.DateEnd;
                }
                else
                {
                    vRecur recur = dayLight.RecurrenceRules.Add();
                    recur.Frequency = vCalendarRecurrenceFrequency.Yearly;
                    recur.ByWeekNo.Add(rule.DaylightTransitionStart.Week);
                    recur.ByMonth.Add(rule.DaylightTransitionStart.Month);
                    recur.ByDay.Add(new VDay
                                        {
                                            Day = 1,
                                            DayOfWeek = rule.DaylightTransitionStart.DayOfWeek,
                                        }
                        );
                    recur.Until = rule.DateEnd;
                }

                // Here the sign follows the daylight offset rather than the base. Example: a base
                // of -1:00 with a 1:00 delta totals 0 minutes, so both DAYLIGHT offsets get a plus
                // sign while STANDARD used minus.
                if (timeZoneInfo.BaseUtcOffset.TotalMinutes + rule.DaylightDelta.TotalMinutes >= 0)
                {
                    dayLight.OffsetFrom.Sign = vSign.PlusSign;
                    dayLight.OffsetTo.Sign = vSign.PlusSign;
                }
                else
                {
                    dayLight.OffsetFrom.Sign = vSign.MinusSign;
                    dayLight.OffsetTo.Sign = vSign.MinusSign;
                }
            }


            return timeZone;
        }


        private String _defaultTimeZone;

        /// <summary>
        /// Resolves in this order: an explicitly set non-empty value, else the Id of the first
        /// entry in VTimeZones, else an empty string. Setting null or "" therefore brings back the
        /// fallback rather than clearing the default.
        /// </summary>
        public String DefaultTimeZone
        {
            get
            {
                if (!String.IsNullOrEmpty(_defaultTimeZone))
                    return _defaultTimeZone;
                if (VTimeZones.Count > 0)
                    return VTimeZones[0].Id;

                return "";
            }
            set { _defaultTimeZone = value; }
        }

        /// <summary>
        /// Stamps DTSTART, DTSTAMP and DTEND of every journal, event, to-do and free/busy entry
        /// with DefaultTimeZone when the value is present and its Kind is Local or Unspecified. UTC
        /// values and absent values keep whatever TimeZone they had. DefaultTimeZone is read at
        /// each assignment, so add time zones or set the default before calling. With neither in
        /// place, the empty string is assigned.
        /// </summary>
        public void SetTimeZoneForComponents()
        {
            foreach (vJournal component in VJournals)
            {
                // Example: 09:00 with Kind Unspecified gets the default zone, while 09:00 UTC is
                // left as it is.
                if (component.vDtStart.DateTimeValue != null)
                {
                    if (component.vDtStart.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStart.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtStamp.DateTimeValue != null)
                {
                    if (component.vDtStamp.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStamp.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtEnd.DateTimeValue != null)
                {
                    if (component.vDtEnd.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtEnd.TimeZone = DefaultTimeZone;
                    }
                }
            }

            // Events, to-dos and free/busy entries repeat the same three checks as journals.
            foreach (vEvent component in VEvents)
            {
                if (component.vDtStart.DateTimeValue != null)
                {
                    if (component.vDtStart.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStart.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtStamp.DateTimeValue != null)
                {
                    if (component.vDtStamp.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStamp.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtEnd.DateTimeValue != null)
                {
                    if (component.vDtEnd.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtEnd.TimeZone = DefaultTimeZone;
                    }
                }
            }

            foreach (vTodo component in VTodos)
            {
                if (component.vDtStart.DateTimeValue != null)
                {
                    if (component.vDtStart.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStart.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtStamp.DateTimeValue != null)
                {
                    if (component.vDtStamp.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStamp.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtEnd.DateTimeValue != null)
                {
                    if (component.vDtEnd.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtEnd.TimeZone = DefaultTimeZone;
                    }
                }
            }

            foreach (vFreeBusy component in VFreeBusy)
            {
                if (component.vDtStart.DateTimeValue != null)
                {
                    if (component.vDtStart.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStart.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtStamp.DateTimeValue != null)
                {
                    if (component.vDtStamp.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtStamp.TimeZone = DefaultTimeZone;
                    }
                }

                if (component.vDtEnd.DateTimeValue != null)
                {
                    if (component.vDtEnd.DateTimeValue.Value.Kind != DateTimeKind.Utc)
                    {
                        component.vDtEnd.TimeZone = DefaultTimeZone;
                    }
                }
            }
        }


        /// <summary>
        /// Uses the machine's local zone id from Utility.GetLocalTimeZoneId. FindSystemTimeZoneById
        /// throws TimeZoneNotFoundException when the system does not know that id.
        /// </summary>
        public vTimeZone AddCurrentTimeZone()
        {
            return AddFromTimeZoneInfo(TimeZoneInfo.FindSystemTimeZoneById(Utility.GetLocalTimeZoneId()));
        }

        /// <summary>
        /// Takes an Olson name and converts it to a Windows id for the .NET lookup.
        /// AddFromTimeZoneInfo then converts back, so the stored id comes from that round trip
        /// through RegionUtils and not from the argument directly.
        /// </summary>
        public vTimeZone AddTimeZone(String olsonTimeZ)
        {
            return AddFromTimeZoneInfo(TimeZoneInfo.FindSystemTimeZoneById(RegionUtils.OlsonTimeZToWindows(olsonTimeZ)));
        }


        /// <summary>
        /// Replaces the stream's previous contents. SetLength(0) requires a stream that supports
        /// both seeking and writing.
        /// </summary>
        public override void SaveToStream(Stream stream)
        {
            // Reassigning Version rewrites VERSION through the setter, so an empty or unrecognized
            // value, which reads as v2, is saved as "2.0".
            Version = Version;

            // Seeded from a new Guid, so separate saves draw different id sequences.
            Random rnd = new Random(Guid.NewGuid().GetHashCode());
            // Only empty ids are filled. Each generated id is four random numbers joined by '-':
            // the first three are below 1,000,000 and the last below 5,000,000, e.g.
            // 48213-907-664120-4173902. Alarms inside events get ids as well; free/busy entries
            // are left as they are.
            foreach (vEvent vEvent in VEvents)
            {
                if (String.IsNullOrEmpty(vEvent.Id))
                {
                    vEvent.Id = rnd.Next(1000000) +
                                "-" +
                                rnd.Next(1000000) +
                                "-" +
                                rnd.Next(1000000) +
                                "-" +
                                rnd.Next(5000000);
                }
                foreach (vAlarm vAlarm in vEvent.Alarms)
                {
                    if (String.IsNullOrEmpty(vAlarm.Id))
                    {
                        vAlarm.Id = rnd.Next(1000000) +
                                    "-" +
                                    rnd.Next(1000000) +
                                    "-" +
                                    rnd.Next(1000000) +
                                    "-" +
                                    rnd.Next(5000000);
                    }
                }
            }
            // Time zones, journals and to-dos follow the same rule.
            foreach (vTimeZone vTimeZone in VTimeZones)
            {
                if (String.IsNullOrEmpty(vTimeZone.Id))
                {
                    vTimeZone.Id = rnd.Next(1000000) +
                                   "-" +
                                   rnd.Next(1000000) +
                                   "-" +
                                   rnd.Next(1000000) +
                                   "-" +
                                   rnd.Next(5000000);
                }
            }

            foreach (vJournal vJournal in VJournals)
            {
                if (String.IsNullOrEmpty(vJournal.Id))
                {
                    vJournal.Id = rnd.Next(1000000) +
                                  "-" +
                                  rnd.Next(1000000) +
                                  "-" +
                                  rnd.Next(1000000) +
                                  "-" +
                                  rnd.Next(5000000);
                }
            }

            foreach (vTodo vTodo in VTodos)
            {
                if (String.IsNullOrEmpty(vTodo.Id))
                {
                    vTodo.Id = rnd.Next(1000000) +
                               "-" +
                               rnd.Next(1000000) +
                               "-" +
                               rnd.Next(1000000) +
                               "-" +
                               rnd.Next(5000000);
                }
            }

            
            // Truncation happens only after the id pass; the text is then built in memory in full
            // and written with a single call.
            stream.SetLength(0);
            var sb1 = new StringBuilder();

            vProperties.AppendToStringBuilder(sb1, vFormatType.vCalendar, (int) Version);


            // UTF8Encoding.GetBytes emits no byte-order mark, so the stream holds only the encoded
            // text.
            Byte[] b = new UTF8Encoding().GetBytes(sb1.ToString());

            stream.Write(b, 0, b.Length);
        }

        /// <summary>
        /// Replaces the current contents: Clear empties vProperties, then reading restarts at the
        /// beginning of the stream, which must therefore be seekable.
        /// </summary>
        public override void LoadFromStream(Stream stream)
        {
            Clear();

            stream.Position = 0;
            InsertFromStream(stream);
        }

        public override void Clear()
        {
            vProperties.Cleanup();
        }

        /// <summary>
        /// Adds the stream's contents to what is already loaded, without clearing, reading from the
        /// stream's current position to its end. Each property string from
        /// vStringFormat.ReadProperty passes through Utility.ConvertFromCrLf before vReader
        /// interprets it into vProperties. Reading stops when ReadProperty returns null.
        /// </summary>
        public override void InsertFromStream(Stream stream)
        {
            CloudStringStream text = new CloudStringStream();
            stream.CopyTo(text);

            text.Position = 0;
            using (vStringFormat sf = new vStringFormat(text.StringData))
            {
                using (var vReader = new vReader(vProperties))
                {
                    vReader.CurrentVersion = this;
                    String v = sf.ReadProperty();

                    while (v != null)
                    {
                        vReader.Interpret(Utility.ConvertFromCrLf(v));

                        v = sf.ReadProperty();
                    }
                }
            }
        }

        #region Implementation of IvVersioning

        /// <summary>
        /// These explicit members report the calendar component type and format, and give Version
        /// as its enum integer.
        /// </summary>
        IvComponentType IvVersioning.IvComponentType
        {
            get { return IvComponentType.vCalendar; }
        }

        vFormatType IvVersioning.Format
        {
            get { return vFormatType.vCalendar; }
        }

        int IvVersioning.Version
        {
            get { return (int) Version; }
        }

        #endregion
    }
}
