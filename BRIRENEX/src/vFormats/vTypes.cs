/*
 * Typed property values for the vCard and iCalendar writer. Each class keeps its typed data in its
 * own members and moves it to and from the text in vTypeBase.Value through Encode, which
 * AppendToStringBuilder calls before writing, and Decode, which turns read text back. Text values
 * go through vUtility's escaping, while dates and offsets go through Utility's ISO conversions.
 * Parameters such as TZID, VALUE and DIR are read and set through the Params indexer, which
 * creates any that are missing. Classes that override nothing keep the raw text as it is.
 */
using System;
using BRIRENEX.Common;

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// TEXT value; ',', ';', '\' and line breaks are backslash-escaped when written (except in
    /// vCard 2.1) and unescaped when read.
    /// </summary>
    public class vTextString : vTypeBase
    {
        /// <summary>
        /// This hides the base string Value: the plain text lives here and base.Value holds the
        /// escaped form, so Encode must run before writing and Decode after reading for the two to
        /// agree.
        /// </summary>
        public new string Value { get; set; }

        public override void Encode(vCalenderVersion version) { base.Value = vUtility.EscapeText(Value); }
        public override void Decode(vCalenderVersion version) { Value = vUtility.UnescapeText(base.Value); }
        /// <summary>
        /// vCard 2.1 passes the text through unchanged; every other vCard version escapes it, so
        /// "a,b" is written as "a\,b".
        /// </summary>
        public override void Encode(vCardVersion version) { base.Value = version == vCardVersion.v21 ? Value : vUtility.EscapeText(Value); }
        public override void Decode(vCardVersion version) { Value = version == vCardVersion.v21 ? base.Value : vUtility.UnescapeText(base.Value); }

        public override vValueType ValueType { get { return vValueType.Text; } }
    }

    /// <summary>
    /// Multi-line text held as a StringList.
    /// </summary>
    public class vTextMemo : vTypeBase
    {
        /// <summary>
        /// The list is readonly: Decode replaces its Text rather than the list, so a reference
        /// taken from Value stays valid after reading.
        /// </summary>
        private readonly StringList _value = new StringList();

        public new StringList Value { get { return _value; } }

        /// <summary>
        /// Escaping turns the memo's line breaks into \n, so the whole text fits one content line
        /// before folding.
        /// </summary>
        public override void Encode(vCalenderVersion version) { base.Value = vUtility.EscapeText(_value.Text); }
        public override void Decode(vCalenderVersion version) { _value.Text = vUtility.UnescapeText(base.Value); }
        public override void Encode(vCardVersion version) { base.Value = vUtility.EscapeText(_value.Text); }
        public override void Decode(vCardVersion version) { _value.Text = vUtility.UnescapeText(base.Value); }

        public override vValueType ValueType { get { return vValueType.TextMemo; } }
    }

    public class vUri : vTextString
    {
        public override vValueType ValueType { get { return vValueType.Uri; } }
    }

    /// <summary>
    /// DATE-TIME value with an optional TZID parameter; a value without a time part (VALUE=DATE)
    /// is read as a date and written back as one.
    /// </summary>
    public class vDateTime : vTypeBase
    {
        /// <summary>
        /// Null means no value; Encode then leaves base.Value null, and AppendToStringBuilder skips
        /// the line unless Required or FillIfEmpty is set.
        /// </summary>
        public DateTime? DateTimeValue { get; set; }

        public string TimeZone { get; set; }

        /// <summary>
        /// Protected so vDate can force date form in its constructor.
        /// </summary>
        protected bool IsDate { get; set; }

        public override void Encode(vCalenderVersion version)
        {
            // The indexer adds TZID and VALUE if they are absent, so after Encode both parameters
            // exist, holding null when there is no time zone or the value is not a date.
            Params["TZID"].Value = TimeZone;
            Params["VALUE"].Value = IsDate ? "DATE" : null;
            base.Value = !DateTimeValue.HasValue ? null
                : IsDate ? Utility.DateToIso8601(DateTimeValue.Value) : Utility.DateTimeToIso(DateTimeValue.Value);
        }

        public override void Decode(vCalenderVersion version)
        {
            TimeZone = Params["TZID"].Value;
            // The value is a date when VALUE=DATE or when the text has no 'T' separator. Because
            // this assignment overwrites IsDate, a vDate that reads a value with a time part
            // becomes date-time.
            IsDate = Params["VALUE"].Value == "DATE" || (!string.IsNullOrEmpty(base.Value) && base.Value.IndexOf('T') < 0);
            DateTimeValue = string.IsNullOrEmpty(base.Value) ? (DateTime?)null : Utility.Iso8601ToDateTime(base.Value);
        }

        /// <summary>
        /// vCard values use the iCalendar v2 rules, TZID and VALUE handling included.
        /// </summary>
        public override void Encode(vCardVersion version) { Encode(vCalenderVersion.v2); }
        public override void Decode(vCardVersion version) { Decode(vCalenderVersion.v2); }

        public override vValueType ValueType { get { return vValueType.DateTime; } }
    }

    public class vDateTimeExtended : vDateTime
    {
        public override vValueType ValueType { get { return vValueType.DateTimeExtended; } }
    }

    public class vDate : vDateTime
    {
        /// <summary>
        /// Starts as a date; Decode can still change IsDate from what it reads.
        /// </summary>
        public vDate() { IsDate = true; }

        public override vValueType ValueType { get { return vValueType.Date; } }
    }

    public class vInteger : vTypeBase
    {
        /// <summary>
        /// Hides the base string; null when there is no value or the text is not an integer.
        /// </summary>
        public new long? Value { get; set; }

        public override void Encode(vCalenderVersion version) { base.Value = Value.HasValue ? Value.Value.ToString() : null; }

        public override void Decode(vCalenderVersion version)
        {
            long value;
            // TryParse fails on null, empty, non-numeric or out-of-range text, and any of these
            // gives null rather than an error.
            Value = long.TryParse(base.Value, out value) ? value : (long?)null;
        }

        public override vValueType ValueType { get { return vValueType.Integer; } }
    }

    /// <summary>
    /// UTC offset such as +0100, as sign, hours and minutes.
    /// </summary>
    public class vTimeOffset : vTypeBase
    {
        /// <summary>
        /// Defaults to plus, so an offset built without setting Sign counts as positive.
        /// </summary>
        public vTimeOffset() { Sign = vSign.PlusSign; }

        public vSign Sign { get; set; }
        public int Hour { get; set; }
        public int Minutes { get; set; }

        public override void Encode(vCalenderVersion version) { base.Value = Utility.vOffsetToIsoTimeString(this); }

        public override void Decode(vCalenderVersion version)
        {
            // Utility returns a new instance, and its parts are copied because this object itself
            // cannot be replaced.
            vTimeOffset offset = Utility.IsoTimeStringTovOffset(base.Value);
            Sign = offset.Sign;
            Hour = offset.Hour;
            Minutes = offset.Minutes;
        }
    }

    public class vUtcOffset : vTimeOffset
    {
        public override vValueType ValueType { get { return vValueType.UtcOffset; } }
    }

    /// <summary>
    /// A BYDAY entry of a recurrence rule, e.g. -1SU. Without an explicit Sign it follows Day.
    /// </summary>
    public class VDay
    {
        private vSign? _sign;

        public int? Day { get; set; }

        public DayOfWeek DayOfWeek { get; set; }

        public vSign Sign
        {
            // With no explicit sign, a negative Day gives MinusSign (Day -1 for the last such
            // weekday); a positive or null Day gives Ignore, since null < 0 is false.
            get { return _sign ?? (Day < 0 ? vSign.MinusSign : vSign.Ignore); }
            set { _sign = value; }
        }
    }

    // Values kept as their text.
    public class vDuration : vTypeBase { public override vValueType ValueType { get { return vValueType.Duration; } } }
    public class vPeriod : vTypeBase { public override vValueType ValueType { get { return vValueType.Period; } } }
    public class vFloat : vTypeBase { public override vValueType ValueType { get { return vValueType.Float; } } }
    public class vTime : vTypeBase { public override vValueType ValueType { get { return vValueType.Time; } } }
    public class vData : vTypeBase { public override vValueType ValueType { get { return vValueType.Data; } } }
    public class vPhoto : vTypeBase { public override vValueType ValueType { get { return vValueType.Photo; } } }
    public class vGeoLocation : vTypeBase { public override vValueType ValueType { get { return vValueType.GeoLocation; } } }
    public class vTrigger : vTypeBase { public override vValueType ValueType { get { return vValueType.Trigger; } } }
    public class vxProp : vTypeBase { public override vValueType ValueType { get { return vValueType.xProp; } } }

    /// <summary>
    /// ORGANIZER: a calendar address with a DIR parameter.
    /// </summary>
    public class vOrganizer : vCalAddress
    {
        public string DirectoryEntry { get; set; }

        public override void Encode(vCalenderVersion version)
        {
            // The base encodes the address and its own parameters first; DIR is added afterwards.
            base.Encode(version);
            // A null DirectoryEntry still creates a DIR parameter, holding a null value.
            Params["DIR"].Value = DirectoryEntry;
        }

        public override void Decode(vCalenderVersion version)
        {
            base.Decode(version);
            // Read after the base decode, so the address fields are already set when DIR is read.
            DirectoryEntry = Params["DIR"].Value;
        }

        public override vValueType ValueType { get { return vValueType.Organizer; } }
    }
}
