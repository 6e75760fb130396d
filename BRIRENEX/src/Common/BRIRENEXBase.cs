/*
 * Converts DateTime values to and from a dashed ISO 8601 style text form and Unix time in seconds
 * or milliseconds. The text readers strip dashes and colons before handing off to Utility. The
 * seconds helpers are built on the millisecond ones, and both measure from the shared UTC epoch.
 */
using System;
using System.Xml.Serialization;

namespace BRIRENEX.Common
{
    public static class BRIRENEXBase
    {
        #region " Public Functions "

        /// <summary>
        /// Utc kind makes ToLocalTime in UnixMsecToDateTime shift the result into local time.
        /// </summary>
        static DateTime UNIX_EPOCH = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        public static DateTime WLToDate(this string value)
        {
            return Utility.Iso8601ToDate(value.Replace("-", "").Replace(":", ""));
        }

        public static DateTime WLToDateTime(string value)
        {
            return Utility.Iso8601ToDateTime(value.Replace("-", "").Replace(":", ""));
        }

        public static string DateTimeToWL(DateTime value)
        {
            System.TimeZone z = System.TimeZone.CurrentTimeZone;
            DateTime currentDate = System.DateTime.Now;

            // The offset is taken for the current moment, not for value's date, so a value on the
            // other side of a daylight saving change still gets today's offset.
            System.TimeSpan span = z.GetUtcOffset(currentDate);

            // Format <year>-<month>-<day>T<Hour>:<Min>:<Second><TimeZone><Hour>:<Min>

            string result =  value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss");
            // A zero offset takes the minus branch, so UTC prints -00:00, while a +05:30 zone
            // prints +05:30.
            if (span.TotalMinutes > 0) result += "+";
            else result += "-";

            return result + IntToZStr(Math.Abs(span.Hours).ToString(), 2) + ":" + IntToZStr(Math.Abs(span.Minutes).ToString(), 2);
        }

        public static string DateToWL(this DateTime value)
        {
            // 2017-05-08T00:00:00Z
            return value.ToString("yyyy'-'MM'-'dd") + "T00:00:00Z";
        }

        #region " Date Functions "

        public static long DateTimeToUnixMsec(System.DateTime value)
        {
            return Convert.ToInt64((value.ToUniversalTime() - UNIX_EPOCH).TotalMilliseconds);
        }

        public static System.DateTime UnixMsecToDateTime(long value)
        {
            return UNIX_EPOCH.AddMilliseconds(Convert.ToDouble(value)).ToLocalTime();
        }

        public static long DateTimeToUnix(System.DateTime value)
        {
            return Convert.ToInt64((DateTimeToUnixMsec(value)) / 1000);
        }

        public static System.DateTime UnixToDateTime(string value)
        {
            // The cast binds before the multiply, so a string of 1.9 is cut to 1 and becomes 1000
            // ms.
            return UnixMsecToDateTime((long)Convert.ToDouble(value) * 1000);
        }

        #endregion

        /// <summary>
        /// Left-pads with zeros by copying value in from the right, e.g. (7, 2) gives 07; a value
        /// longer than length indexes below zero and throws IndexOutOfRangeException.
        /// </summary>
        internal static string IntToZStr(string value, int length)
        {
            char[] result = new char[length];

            for (var i = 0; i < result.Length; i++)
            {
                result[i] = '0';
            }

            for (int i = 0; i < value.Length; i++)
            {
                result[length - 1 - i] = value[value.Length - 1 - i];
            }
            return new string(result);

        }
        #endregion
    }

}
