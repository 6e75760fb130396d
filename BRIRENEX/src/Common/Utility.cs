/*
 * Converts dates, date-times, durations and UTC offsets to and from compact ISO 8601 style
 * strings, escapes line breaks with "=0D", "=0A" and "=3D" codes, and wraps Base64 helpers, all as
 * stateless static methods built on the zero-padding helper IntToZStr. The string parsers
 * Iso8601ToDateTime and StringToTimeSpan walk their input once, and the date parser turns Z or a
 * numeric offset into a UTC result. Alongside these sit a reflection-based comparer that yields
 * the properties that differ, a message packet whose fields are public to read but settable only
 * inside the assembly, an abstract component base with a nesting update counter and empty work
 * hooks, and an activator that compiles a constructor call once and reuses it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq.Expressions;
using System.Reflection;
using System.Text;
using BRIRENEX.vFormats;
using System.Linq;
using BRIRENEX.Common.ObjectComparison;

namespace BRIRENEX.Common
{
    public static class Utility
    {
        #region Encoding decoding

        /// <summary>
        ///     Gets the current computer local timezone identifier.
        /// </summary>
        /// <returns></returns>
        public static string GetLocalTimeZoneId()
        {
            return TimeZoneInfo.Local.Id;
        }

        /// <summary>
        /// Reverses ConvertToCrLf. "=3D" is decoded last, so a literal "=0A" that was escaped to
        /// "=3D0A" comes back as text and not as a line feed.
        /// </summary>
        internal static string ConvertFromCrLf(string value)
        {
            if (string.IsNullOrEmpty(value))
                return value;
            return value.Replace("=0D", "\r").Replace("=0A", "\n").Replace("=3D", "=");
        }

        /// <summary>
        /// Escapes '=' before inserting the "=0D" and "=0A" codes. In the other order, the '=' of
        /// each new code would itself be turned into "=3D". Null or empty input is returned
        /// unchanged.
        /// </summary>
        internal static string ConvertToCrLf(string value)
        {
            if (string.IsNullOrEmpty(value))
                return value;
            return value.Replace("=", "=3D").Replace("\r", "=0D").Replace("\n", "=0A");
        }

        /// <summary>
        /// Right-aligns value in a field of length characters filled with '0', copying from the
        /// last character backwards, so ("7", 2) gives "07" and ("12", 4) gives "0012". value must
        /// not be longer than length, or the write index falls below zero and an
        /// IndexOutOfRangeException is thrown.
        /// </summary>
        internal static string IntToZStr(string value, int length)
        {
            var result = new char[length];

            for (var i = 0; i < result.Length; i++)
                result[i] = '0';

            for (var i = 0; i < value.Length; i++)
                result[length - i - 1] = value[value.Length - i - 1];

            return new string(result);
        }

        /// <summary>
        /// Rebuilds the value as Unspecified so that DateTimeToIso adds no "Z" or offset. The
        /// result is always the 15-character form yyyyMMddTHHmmss, with fractions of a second
        /// dropped.
        /// </summary>
        public static string DateTimeToDavIso(DateTime value)
        {
            value = new DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second,
                DateTimeKind.Unspecified);
            return DateTimeToIso(value, "", "", "");
        }

        /// <summary>
        /// Uses the same Unspecified rebuild as DateTimeToDavIso, so the result is yyyyMMdd alone
        /// at midnight and yyyyMMddTHHmmss otherwise, never with a zone suffix.
        /// </summary>
        public static string DateTimeToDavIso2(DateTime value)
        {
            value = new DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second,
                DateTimeKind.Unspecified);
            return DateTimeToIso2(value, "", "", "");
        }

        /// <summary>
        /// An explicit timeZoneString is appended as given. Otherwise Utc gets "Z", Local gets the
        /// local zone's offset at that instant, and Unspecified gets nothing. Separators default to
        /// empty, giving the basic form yyyyMMddTHHmmss.
        /// </summary>
        public static string DateTimeToIso(DateTime value, string dateSeparator = "", string timeSeparator = "",
            string timeZoneString = "")
        {
            if (value.Kind == DateTimeKind.Utc && string.IsNullOrEmpty(timeZoneString))
                timeZoneString = "Z";

            if (value.Kind == DateTimeKind.Local && string.IsNullOrEmpty(timeZoneString))
            {
                // The offset is taken for this instant, so daylight saving is reflected. A zero
                // offset is written as "Z". Otherwise hours and minutes are padded absolute values
                // with the sign taken from the total: an offset of -3:30 gives "-03:30" with
                // timeSeparator ":" and "-0330" with the default "".
                var ts = TimeZoneInfo.Local.GetUtcOffset(value);
                if (ts.TotalMinutes == 0)
                    timeZoneString = "Z";
                else if (value.Kind == DateTimeKind.Local)
                    timeZoneString += (ts.TotalMinutes > 0 ? "+" : "-") + IntToZStr(Math.Abs(ts.Hours).ToString(), 2) +
                                      timeSeparator + IntToZStr(Math.Abs(ts.Minutes).ToString(), 2);
            }

            return IntToZStr(value.Year.ToString(), 4) + dateSeparator + IntToZStr(value.Month.ToString(), 2) +
                   dateSeparator + IntToZStr(value.Day.ToString(), 2) +
                   "T" + IntToZStr(value.Hour.ToString(), 2) + timeSeparator +
                   IntToZStr(value.Minute.ToString(), 2) +
                   timeSeparator + IntToZStr(value.Second.ToString(), 2) + timeZoneString;
        }

        /// <summary>
        /// Differs from DateTimeToIso only when the time is exactly 00:00:00. Then the "T" part and
        /// the zone suffix are both left out, so midnight UTC gives just yyyyMMdd without "Z".
        /// </summary>
        public static string DateTimeToIso2(DateTime value, string dateSeparator = "", string timeSeparator = "",
    string timeZoneString = "")
        {
            if (value.Kind == DateTimeKind.Utc && string.IsNullOrEmpty(timeZoneString))
                timeZoneString = "Z";

            if (value.Kind == DateTimeKind.Local && string.IsNullOrEmpty(timeZoneString))
            {
                var ts = TimeZoneInfo.Local.GetUtcOffset(value);
                if (ts.TotalMinutes == 0)
                    timeZoneString = "Z";
                else if (value.Kind == DateTimeKind.Local)
                    timeZoneString += (ts.TotalMinutes > 0 ? "+" : "-") + IntToZStr(Math.Abs(ts.Hours).ToString(), 2) +
                                      timeSeparator + IntToZStr(Math.Abs(ts.Minutes).ToString(), 2);
            }

            return IntToZStr(value.Year.ToString(), 4) + dateSeparator + IntToZStr(value.Month.ToString(), 2) +
                   dateSeparator + IntToZStr(value.Day.ToString(), 2) +
                   (value.Hour==0 && value.Minute == 0 && value.Second == 0 ? "" : "T" + IntToZStr(value.Hour.ToString(), 2) + timeSeparator +
                   IntToZStr(value.Minute.ToString(), 2) +
                   timeSeparator + IntToZStr(value.Second.ToString(), 2) + timeZoneString);
        }

        /// <summary>
        /// The output holds only zero-padded year, month and day joined by dateSeparator, so "-"
        /// gives yyyy-MM-dd.
        /// </summary>
        public static string DateToDavIso8601(DateTime value, string dateSeparator = "")
        {
            value = new DateTime(value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second,
                DateTimeKind.Unspecified);
            return IntToZStr(value.Year.ToString(), 4) + dateSeparator + IntToZStr(value.Month.ToString(), 2) +
                   dateSeparator + IntToZStr(value.Day.ToString(), 2);
        }

        public static string DateToIso8601(DateTime value, string dateSeparator = "")
        {
            return IntToZStr(value.Year.ToString(), 4) + dateSeparator + IntToZStr(value.Month.ToString(), 2) +
                   dateSeparator + IntToZStr(value.Day.ToString(), 2);
        }

        /// <summary>
        /// Delegates to the full parser, so any time and offset in the string are kept in the
        /// result rather than cut off at the date.
        /// </summary>
        public static DateTime Iso8601ToDate(string value)
        {
            return Iso8601ToDateTime(value);
        }

        /// <summary>
        /// Parse a day string in standard format
        /// </summary>
        /// <param name="value">Day to convert</param>
        /// <param name="culture">Culture to use (optional). If not given, then the en-US culture will be used.</param>
        public static DateTime StandardDayFormat(string value, IFormatProvider culture = null)
        {
            // The true argument lets this machine's user overrides of the en-US settings apply.
            // Convert.ToDateTime throws FormatException on text it cannot read.
            culture = culture ?? new CultureInfo("en-US", true);
            return Convert.ToDateTime(value, culture);
        }

        /// <summary>
        /// Format a date to standard string format
        /// </summary>
        /// <param name="value">Date to convert</param>
        /// <param name="culture">Culture to use (optional). If not given, then the en-US culture will be used.</param>
        public static string DatetimeToStandardString(DateTime value, IFormatProvider culture = null)
        {
            // The pattern writes the day without a leading zero, the culture's abbreviated month
            // name, a four-digit year and a 24-hour clock.
            culture = culture ?? new CultureInfo("en-US", true);
            return value.ToString("d MMM yyyy HH:mm:ss", culture);
        }

        public static DateTime Iso8601ToDateTime(this string value)
        {
            // Null or empty input yields tick zero (DateTime.MinValue) with Unspecified kind
            // rather than an exception.
            if (string.IsNullOrEmpty(value))
                return new DateTime(0, DateTimeKind.Unspecified);

            var year = 0;
            var month = 0;
            var day = 0;
            var hour = 0;
            var minute = 0;
            var offsetHour = 0;
            var offsetMinute = 0;
            double seconds = 0;

            // parts[0] holds the date and parts[1] the time together with any zone suffix.
            var parts = value.Split('T');

            var offsetMarker = "";

            // get Date
            if (parts.Length > 0)
                if (parts[0].IndexOf("-") != -1)
                {
                    // Handles the extended form yyyy-MM-dd. Because the date's dashes are split
                    // off here, a '-' found later in parts[1] can only be a negative offset.
                    var dateParts = parts[0].Split('-');
                    year = Convert.ToInt16(dateParts[0]);
                    month = Convert.ToInt16(dateParts[1]);
                    day = Convert.ToInt16(dateParts[2]);
                }
                else
                {
                    // Handles the basic form yyyyMMdd, read at fixed positions of the whole
                    // string, which therefore needs at least 8 characters. Convert.ToInt16 throws
                    // FormatException on non-digits.
                    year = Convert.ToInt16(value.Substring(0, 4));
                    month = Convert.ToInt16(value.Substring(4, 2));
                    day = Convert.ToInt16(value.Substring(6, 2));
                }

            if (parts.Length > 1)
            {
                string[] timeParts;

                // Z is checked before '+' and '-', and the split leaves the time in timeParts[0].
                // For "101500Z" the second piece is empty and is ignored because the marker is Z.
                if (parts[1].IndexOf("Z") != -1)
                {
                    timeParts = parts[1].Split('Z');
                    offsetMarker = "Z";
                }
                else if (parts[1].IndexOf("+") != -1)
                {
                    timeParts = parts[1].Split('+');
                    offsetMarker = "+";
                }
                else if (parts[1].IndexOf("-") != -1)
                {
                    timeParts = parts[1].Split('-');
                    offsetMarker = "-";
                }
                else
                    timeParts = new[] { parts[1] };

                // Get time

                if (timeParts.Length > 0)
                    if (timeParts[0].IndexOf(":") != -1)
                    {
                        // Handles extended time hh:mm[:ss]. Seconds are read as a double with the
                        // invariant culture, so a fraction like "05.250" keeps its milliseconds
                        // and the dot is always the decimal point.
                        var hms = timeParts[0].Split(':');
                        hour = Convert.ToInt16(hms[0]);
                        minute = Convert.ToInt16(hms[1]);
                        seconds = hms.Length >= 3 ? Convert.ToDouble(hms[2], CultureInfo.InvariantCulture) : 0;
                    }
                    else
                    {
                        // Handles basic time hhmm[ss]. Seconds are read only when at least six
                        // characters are present, and only as whole numbers.
                        hour = Convert.ToInt16(timeParts[0].Substring(0, 2));
                        minute = Convert.ToInt16(timeParts[0].Substring(2, 2));
                        seconds = timeParts[0].Length < 6 ? 0 : Convert.ToInt16(timeParts[0].Substring(4, 2));
                    }

                // Offset digits are read from the piece after the sign with colons removed, so
                // "+05:30" and "+0530" both give 5 hours 30 minutes, and "+05" gives 5 hours with
                // no minutes.
                if (timeParts.Length == 2 && offsetMarker != "Z")
                {
                    var offsets = timeParts[1].Replace(":", "");
                    if (offsets.Length >= 2)
                        offsetHour = Convert.ToInt16(offsets.Substring(0, 2));
                    if (offsets.Length >= 4)
                        offsetMinute = Convert.ToInt16(offsets.Substring(2, 2));
                }

                // A '+' offset is subtracted to reach UTC, so its parts are negated here. A '-'
                // offset keeps them positive and is added.
                if (offsetMarker == "+")
                {
                    offsetHour = -offsetHour;
                    offsetMinute = -offsetMinute;
                }
            }

            // An offset is applied by its negation, so 10:00+02:00 gives 08:00 and 10:00-05:00
            // gives 15:00; a result with Z or an offset is marked Utc. Adding the parts to tick zero lets an
            // hour pushed out of range by the offset roll into the day before or after.
            var result = new DateTime(0, offsetMarker == "" ? DateTimeKind.Unspecified :
                DateTimeKind.Utc)
                .AddYears(year - 1)
                .AddMonths(month - 1)
                .AddDays(day - 1)
                .AddHours(hour + offsetHour)
                .AddMinutes(minute + offsetMinute)
                .AddSeconds(seconds);
            return result;
        }

        /// <summary>
        /// Splits on ';' and ORs each name into the result, matching case-insensitively. A name
        /// TryParse rejects leaves category at zero, so it adds no bits. TryParse also accepts
        /// numbers and comma-joined names. A null value throws NullReferenceException.
        /// </summary>
        internal static vEventCategory StrToCategories(string value)
        {
            var result = vEventCategory.None;

            foreach (var val in value.Split(new[] { ';' }))
            {
                Enum.TryParse(val, true, out vEventCategory category);
                result = result | category;
            }

            return result;
        }

        /// <summary>
        /// TimeSpan.Parse expects the [-]hh:mm[:ss] style form. A bare number is taken as a day
        /// count, so "0530" becomes 530 days, and unreadable text throws FormatException.
        /// </summary>
        internal static TimeSpan IsoToOffset(string value)
        {
            return TimeSpan.Parse(value);
        }

        /// <summary>
        /// Thin wrapper: the decoder object does the work and is used once per call, as is the
        /// encoder in EncodeBase64.
        /// </summary>
        public static byte[] DecodeBase64(char[] input)
        {
            var decoder = new Base64Decoder(input);
            return decoder.GetDecoded();
        }

        public static string EncodeBase64(byte[] input)
        {
            var encoder = new Base64Encoder(input);
            return new string(encoder.GetEncoded());
        }

        public static string UniversalTimeString(this DateTime value)
        {
            // ToUniversalTime treats an Unspecified value as local time and leaves a Utc value as
            // it is. The escaped T and Z are literal, so the result is always yyyyMMddTHHmmssZ in
            // UTC.
            return value.ToUniversalTime().ToString(@"yyyyMMdd\THHmmss\Z", CultureInfo.InvariantCulture);    // Immutable Format
        }

        #endregion Encoding decoding

        public static TimeSpan StringToTimeSpan(string value)
        {
            // Reads durations such as "-P1W2DT3H". Digits gather in sb until a designator letter
            // stores them under that section and clears sb. 'P', 'T' and ';' are skipped, and a
            // '+' or '-' anywhere sets the sign for the whole value.
            var sect = vDurationSection.Start;
            var sb = new StringBuilder();
            var parts = new Dictionary<vDurationSection, string>();
            var sign = 1;
            foreach(var ch in value)
            {
                switch(ch)
                {
                    case ';':
                        break;
                    case 'P':
                        break;
                    case 'T':
                        break;
                    case '+':
                        sign = 1;
                        break;
                    case '-':
                        sign = -1;
                        break;
                    // 'M' always means minutes here, since months are not kept. A repeated letter
                    // overwrites the earlier number, and digits after the last letter are dropped.
                    case 'W': sect = vDurationSection.Week; parts[sect] = sb.ToString(); sb.Clear(); break;
                    case 'H': sect = vDurationSection.Hour; parts[sect] = sb.ToString(); sb.Clear(); break;
                    case 'D': sect = vDurationSection.Day; parts[sect] = sb.ToString(); sb.Clear(); break;
                    case 'M': sect = vDurationSection.Minute; parts[sect] = sb.ToString(); sb.Clear(); break;
                    case 'S': sect = vDurationSection.Second; parts[sect] = sb.ToString(); sb.Clear(); break;
                    // Any other character, including a decimal point, goes into the number text
                    // and makes the later Convert.ToInt32 throw FormatException, so "1.5S" is
                    // rejected.
                    default:
                        sb.Append(ch);
                        break;
                }
            }

            var day = 0;
            var hour = 0;
            var minute = 0;
            var seconds = 0;
            var week = 0;

            if (parts.ContainsKey(vDurationSection.Day) && !string.IsNullOrEmpty(parts[vDurationSection.Day]))
                day = Convert.ToInt32(parts[vDurationSection.Day]);
            if (parts.ContainsKey(vDurationSection.Week) && !string.IsNullOrEmpty(parts[vDurationSection.Week]))
                week = Convert.ToInt32(parts[vDurationSection.Week]);
            if (parts.ContainsKey(vDurationSection.Second) && !string.IsNullOrEmpty(parts[vDurationSection.Second]))
                seconds = Convert.ToInt32(parts[vDurationSection.Second]);
            if (parts.ContainsKey(vDurationSection.Minute) && !string.IsNullOrEmpty(parts[vDurationSection.Minute]))
                minute = Convert.ToInt32(parts[vDurationSection.Minute]);
            if (parts.ContainsKey(vDurationSection.Hour) && !string.IsNullOrEmpty(parts[vDurationSection.Hour]))
                hour = Convert.ToInt32(parts[vDurationSection.Hour]);

            // Weeks fold into days and the sign is applied to every field. Tracing "-P1W2DT3H"
            // gives week 1, day 2 and hour 3, so days are (2 + 1 * 7) * -1 = -9 and hours are -3.
            return new TimeSpan((day + week * 7) * sign, hour * sign, minute * sign, seconds * sign);
        }

        public static string TimeSpanToString(TimeSpan? value, string separator = "")
        {
            // Null and zero give an empty string. The sign comes from the total, while each field
            // below is written as an absolute value, so -90 minutes becomes "-PT1H30M". A non-zero
            // span shorter than one second yields just "P", because fractions are not written.
            if (!value.HasValue || value.Value.TotalSeconds == 0)
                return "";
            var result = new StringBuilder();

            // Has the duration a - sign
            if (value.Value.TotalSeconds < 0)
                result.Append("-P");
            else
                result.Append("P");

            // there is an additional part for day/week
            if (value.Value.Days != 0)
            {
                if (value.Value.Days % 7 != 0) result.Append(separator + Math.Abs(value.Value.Days) + "D");
            }

            // A whole number of weeks is written in weeks and any other day count in days,
            // so 10 days becomes "P10D".
            if (value.Value.Days != 0 && value.Value.Days % 7 == 0) result.Append(separator + Math.Abs((value.Value.Days / 7)) + "W");

            // Hours, minutes and seconds go into their own builder so that "T" is added only when
            // one of them is non-zero. For example, 14 days 1 hour 30 minutes gives "P2WT1H30M".
            var timePart = new StringBuilder();

            if (value.Value.Hours != 0) timePart.Append(separator + Math.Abs(value.Value.Hours) + "H");

            if (value.Value.Minutes != 0) timePart.Append(separator + Math.Abs(value.Value.Minutes) + "M");

            if (value.Value.Seconds != 0) timePart.Append(separator + Math.Abs(value.Value.Seconds) + "S");

            // Build the string
            return result + (timePart.Length > 0 ? "T" + timePart : "");
        }

        /// <summary>
        /// Uses the same parser as Iso8601ToDateTime, so RFC 3339 strings are read by its rules,
        /// including fractional seconds after colons.
        /// </summary>
        public static DateTime Iso3339ToDateTime(string value)
        {
            return Iso8601ToDateTime(value);
        }

        public static string vOffsetToIsoTimeString(vTimeOffset durationValue)
        {
            // A null offset yields "". Otherwise the result is the sign, then hours and minutes
            // each padded to two digits with no colon, so minus, 5 and 30 give "-0530". A Sign
            // that is neither plus nor minus writes no sign character.
            if (durationValue == null)
                return "";
            return (durationValue.Sign == vSign.MinusSign ? "-" : durationValue.Sign == vSign.PlusSign ? "+" : "")
                   + IntToZStr(durationValue.Hour.ToString(), 2)
                   + IntToZStr(durationValue.Minutes.ToString(), 2);
        }

        public static vTimeOffset IsoTimeStringTovOffset(string value)
        {
            // Reverses vOffsetToIsoTimeString for the compact form only. "+0530" sets plus, delta
            // 1, Hour 5 and Minutes 30, while "05" sets only Hour. A colon, as in "+05:30", lands
            // inside the minute digits and throws FormatException. Without a sign character, Sign
            // keeps whatever new vTimeOffset gives it.
            var result = new vTimeOffset();
            if (string.IsNullOrEmpty(value))
                return result;
            var delta = 0;
            if (value.Substring(0, 1) == "+")
            {
                result.Sign = vSign.PlusSign;
                delta = 1;
            }
            if (value.Substring(0, 1) == "-")
            {
                delta = 1;
                result.Sign = vSign.MinusSign;
            }

            if (value.Length >= 2 + delta) result.Hour = Convert.ToInt16(value.Substring(delta, 2));
            if (value.Length >= 4 + delta) result.Minutes = Convert.ToInt16(value.Substring(delta + 2, 2));

            return result;
        }

    }
}
namespace BRIRENEX.Common.ObjectComparison
{
    #region Deep comparison of objects

    /// <summary>
    ///     compare a object with another
    /// </summary>
    internal static class ObjectComparison
    {
        /// <summary>
        /// Reads the public properties of val1's runtime type and compares each with the same
        /// property on val2 using object.Equals, yielding a Variance for each pair that differs.
        /// Two nulls count as equal and one null as different. Reference types without an Equals
        /// override compare by identity. The iterator is lazy, so nothing is read until the result
        /// is enumerated, and val2 must have every property of val1's type.
        /// </summary>
        public static IEnumerable<Variance> DetailedCompare<T>(this T val1, T val2)
        {
            var pi = val1.GetType().GetProperties();
            foreach (var p in pi)
            {
                var variance = new Variance { Prop = p.Name, ValA = p.GetValue(val1, null), ValB = p.GetValue(val2, null) };
                if (variance.ValA == null)
                {
                    if (variance.ValB != null)
                        yield return variance;
                    continue;
                }

                if (variance.ValB == null || !variance.ValA.Equals(variance.ValB))
                    yield return variance;
            }
        }
    }

    /// <summary>
    /// Describes one differing property: its name, the value from the first object and the value
    /// from the second.
    /// </summary>
    internal class Variance
    {
        public string Prop { get; set; }
        public object ValA { get; set; }
        public object ValB { get; set; }
    }

    #endregion Deep comparison of objects
}
namespace BRIRENEX.Common.MessageLoop
{
    public class MessageId
    {
        /// <summary>
        /// These are static readonly rather than const, so other assemblies read the values at run
        /// time instead of compiling in copies.
        /// </summary>
        public static readonly int MsgStart = 1;
        public static readonly int MsgExiting = 2;
        public static readonly int MsgQuit = 10;
        public static readonly int MsgUser = 11;
    }

    public class MessageLoopException : Exception
    {
        public MessageLoopException() { }

        public MessageLoopException(string msg) : base(msg) { }

        /// <summary>
        /// The serialization constructor lets the exception be rebuilt from SerializationInfo
        /// during runtime deserialization.
        /// </summary>
        public MessageLoopException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        public MessageLoopException(string msg, Exception exc) : base(msg, exc) { }
    }

    /// <summary>
    /// A simple message object to be sent between threads.
    /// </summary>
    public class MessagePacket
    {
        /// <summary>
        /// Public code can only read the id and the parameters, while the internal setters below
        /// let code in this assembly rewrite a packet.
        /// </summary>
        private int msgId;
        private object msgParam1;
        private object msgParam2;
        private object internalUse;

        public MessagePacket(int msgId, object msgParam1, object msgParam2)
        {
            this.msgId = msgId;
            this.msgParam1 = msgParam1;
            this.msgParam2 = msgParam2;
        }

        public int MsgId
        {
            get { return msgId; }
        }

        public object MsgParam1
        {
            get { return msgParam1; }
        }

        public object MsgParam2
        {
            get { return msgParam2; }
        }

        internal int Id
        {
            set { msgId = value; }
        }

        internal object Param1
        {
            set { msgParam1 = value; }
        }

        internal object Param2
        {
            set { msgParam2 = value; }
        }

        /// <summary>
        /// An opaque slot that only this assembly can read or write. This class never reads it
        /// itself.
        /// </summary>
        internal object InternalUse
        {
            get { return internalUse; }
            set { internalUse = value; }
        }
    }
}
namespace BRIRENEX.Common.AntiFreeze
{
    /// <summary>
    ///     Component that responds antifreeze events
    /// </summary>
    [System.ComponentModel.DesignTimeVisible(false)]
    public abstract class AntiFreezeBase : BRIRENEX.Cloud.Base.ConnectableComponent, IAntiFreezeBase
    {
        /// <summary>
        /// A nesting counter: each BeginUpdate raises it and each EndUpdate lowers it, so Updating
        /// stays true until every BeginUpdate is matched. EndUpdate stops at zero, so an extra call
        /// cannot make the count negative.
        /// </summary>
        private int _updating;

        /// <summary>
        ///     Gets updating
        /// </summary>
        public bool Updating => _updating != 0;

        /// <summary>
        ///     Begin update
        /// </summary>
        public void BeginUpdate()
        {
            _updating++;
        }

        /// <summary>
        ///     End update
        /// </summary>
        public void EndUpdate()
        {
            _updating = _updating == 0 ? 0 : _updating - 1;
        }

        /// <summary>
        ///     Visualize waiting panel during po calls
        /// </summary>
        public virtual bool ShowWaitingPanel
        {
            get => _showWaitingPanel;
            set => _showWaitingPanel = value;
        }

        /// <summary>
        /// Backing field for ShowWaitingPanel, which starts as true.
        /// </summary>
        private bool _showWaitingPanel = true;

        /// <summary>
        ///     different override to parameterless Constructor necessary for Controls placed on Forms
        /// </summary>
        public AntiFreezeBase()
        {
        }

        /// <summary>
        ///     different override to parameterless Constructor necessary for Components placed on Forms
        /// </summary>
        public AntiFreezeBase(System.ComponentModel.IContainer container)
        {
            // Adding the component to the container lets the container dispose it along with its
            // other components. A null container throws NullReferenceException.
            container.Add(this);
        }

        /// <summary>
        /// Empty virtual hooks: the base does nothing, so a subclass overrides only the events it
        /// needs.
        /// </summary>
        public virtual void DoEvents()
        {
        }

        public virtual void BeginWork(BRIRENEX.Cloud.Base.CloudBase parent)
        {
        }

        public virtual void EndWork(BRIRENEX.Cloud.Base.CloudBase parent)
        {
        }

        public virtual void WorkingProgress(BRIRENEX.Cloud.Base.HttpWorkType worktype, BRIRENEX.Cloud.Base.HttpRequestContext requestcontext, long workcount, long contentlength)
        {
        }
    }

}
namespace BRIRENEX.Cloud
{
    internal class Helpers
    {
        /// <summary>
        /// A shared alias of CultureInfo.InvariantCulture.
        /// </summary>
        public static readonly CultureInfo InvariantCulture = CultureInfo.InvariantCulture;
    }

    public class CloudActivator<TClass> where TClass : class
    {
        /// <summary>
        /// The delegate is compiled once in the constructor and reused by every GetInstance call,
        /// so no reflection is needed per instance.
        /// </summary>
        private readonly ObjectActivator<TClass> objectActivator;

        public CloudActivator()
        {
            // Takes the first public constructor. The order from GetConstructors is not defined,
            // so a class with several may get any of them, and a class with none throws
            // InvalidOperationException.
            var ctor = typeof(TClass).GetConstructors().First();
            objectActivator = GetActivator(ctor);
        }

        public TClass GetInstance()
        {
            // An empty argument array is passed, so only a parameterless constructor works. If the
            // constructor has parameters, the compiled array index throws IndexOutOfRangeException
            // on the first call.
            return objectActivator(new object[0]);
        }

        private ObjectActivator<TClass> GetActivator(ConstructorInfo ctor)
        {
            // Builds args => new TClass((P0)args[0], (P1)args[1], ...) from the constructor's
            // parameter list.
            var paramsInfo = ctor.GetParameters();

            //create a single param of type object[]
            var param =
                Expression.Parameter(typeof(object[]), "args");

            var argsExp =
                new Expression[paramsInfo.Length];

            //pick each arg from the params array 
            //and create a typed expression of them
            for (var i = 0; i < paramsInfo.Length; i++)
            {
                Expression index = Expression.Constant(i);
                var paramType = paramsInfo[i].ParameterType;

                Expression paramAccessorExp =
                    Expression.ArrayIndex(param, index);

                // Expression.Convert unboxes value types and casts reference types, so an argument
                // of the wrong type throws InvalidCastException when the delegate runs, not when
                // it is compiled.
                Expression paramCastExp =
                    Expression.Convert(paramAccessorExp, paramType);

                argsExp[i] = paramCastExp;
            }

            //make a NewExpression that calls the
            //ctor with the args we just created
            var newExp = Expression.New(ctor, argsExp);

            //create a lambda with the New
            //Expression as body and our param object[] as arg
            var lambda =
                Expression.Lambda(typeof(ObjectActivator<TClass>), newExp, param);

            //compile it
            return (ObjectActivator<TClass>)lambda.Compile();
        }
    }
}
