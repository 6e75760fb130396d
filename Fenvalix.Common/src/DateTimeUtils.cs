/*
 * Converts between DateTime values, nullable YYYYMMDD numbers and display strings, and adds a
 * string extension that capitalizes the first character. The integer form packs a date as
 * year*10000 + month*100 + day, so 5 March 2023 is 20230305. DateTimeToLong builds that number,
 * and DateTimeFromLong and DateStringFromLong split it with integer division.
 * MatchStringToDateTime reads the same layout from an eight-character string but repairs
 * out-of-range parts instead of rejecting them. Null input gives an empty string or null
 * throughout.
 */
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Security.Permissions;
using System.Windows;
using System.Windows.Threading;

namespace Fenvalix.Common
{
    public static class DateTimeUtils
    {
        /// <summary>DateTime as string with abbreviated month name</summary>
        public static string DateTimeString(DateTime? dt)
        {
            if (dt == null) { return ""; }
            var dtlocal = dt.Value;
            // A value with no kind is assumed to be UTC, so ToLocalTime shifts it by the local
            // offset; a Local value passes through ToLocalTime unchanged.
            if (dtlocal.Kind == DateTimeKind.Unspecified)
            {
                dtlocal = DateTime.SpecifyKind(dtlocal, DateTimeKind.Utc);
            }
            dtlocal = dtlocal.ToLocalTime();
            // An instant that falls on 5 March 2023 in local time formats as 5 Mar 2023; month
            // abbreviations follow the current culture.
            return dtlocal.ToString("d MMM yyyy");
        }

        /// <summary>Date as a string with abbreviated or full month name</summary>
        public static string DateString(DateTime? dt, bool abbrv = true)
        {
            if (dt == null) { return ""; }
            // Unlike DateTimeString, no time zone conversion is applied; the date is formatted as
            // stored.
            DateTime dtlocal = dt.Value;
            if (abbrv)
            {
                return dtlocal.ToString("d MMM yyyy");
            }
            else
            {
                return dtlocal.ToString("d MMMM yyyy");
            }
        }

        /// <summary>Makes the first character of a string uppercase</summary>
        public static string FirstCharToUpper(this string input)
        {
            // Null and empty input both give an empty string, so callers never get null back.
            switch (input)
            {
                case null: return string.Empty;
                case "": return string.Empty;
                // ToUpper uses the current culture; the rest of the string is kept as it is.
                default: return input.Length > 1 ? 
                        input.First().ToString().ToUpper() + input.Substring(1) : 
                        input.First().ToString().ToUpper();
            }
        }

        /// <summary>Date as a string with abbreviated or full month name from a YYYYMMDD value</summary>
        public static string DateStringFromLong(long? dt, bool abbrv = true)
        {
            if (dt == null) { return ""; }
            // Tracing 20230305: iyr = 2023, imo = 305 / 100 = 3 and iday = 305 - 300 = 5. The
            // parts are not validated here, so a month of 0 or 13 is passed straight to the month
            // lookup.
            int idt = (int)dt;
            int iyr = idt / 10000; // Integer divide
            int imo = (idt - (iyr * 10000)) / 100; // Integer divide
            int iday = (idt - (iyr * 10000)) - (imo * 100);
            string smonth;
            if (abbrv)
            {
                smonth = ClzDateResources.GetMonthAbbr(imo, EDateLanguage.dlEnglish);
            }
            else
            {
                smonth = ClzDateResources.GetMonthName(imo, EDateLanguage.dlEnglish);
            }

            return $"{iday.ToString()} {smonth} {iyr.ToString()}";
        }

        /// <summary>YYYYMMDD value</summary>
        public static long? DateTimeToLong(DateTime dt)
        {
            int yr = dt.Year;
            int mo = dt.Month;
            // For 5 March 2023 this is 5 + 300 + 20230000 = 20230305; the result is never null
            // despite the nullable return type.
            return dt.Day + (mo * 100) + (yr * 10000);
        }

        /// <summary>Converts a long YYYYMMDD number into a date time if possible</summary>
        public static DateTime? DateTimeFromLong(long? dt)
        {
            if (dt == null)
            {
                return null;
            }
            // Splits the number the same way as DateStringFromLong, so 20230305 gives year 2023,
            // month 3 and day 5.
            int idt = (int)dt;
            int yr = idt / 10000; // Integer divide
            int mo = (idt - (yr * 10000)) / 100; // Integer divide
            int day = (idt - (yr * 10000)) - (mo * 100);
            // A zero month or day, or a day beyond the month, yields null.
            if (yr < 1 || yr > 9999 || mo < 1 || mo > 12 || day < 1 || day > DateTime.DaysInMonth(yr, mo))
            {
                return null;
            }
            return new DateTime(yr, mo, day);
        }

        /// <summary>Matches a string to a datetime.  Only matched strings of the format YYYYMMDD</summary>
        public static DateTime? MatchStringToDateTime(string str)
        {
            // The all-zero and all-nine strings map to the earliest and latest representable
            // DateTime values.
            if (str == "00000000")
            {
                return DateTime.MinValue;
            }
            if (str == "99999999")
            {
                return DateTime.MaxValue;
            }
            if (!string.IsNullOrEmpty(str))
            {
                if (str.Length == 8)
                {
                    int yr = 0;
                    int mo = 0;
                    int da = 0;
                    // Despite its name, ok becomes true when any of the three parts fails to
                    // parse, and a true value makes the method return null.
                    bool ok = false;
                    if (int.TryParse(str.Substring(0, 4), out int i))
                    {
                        yr = i;
                    }
                    else
                    {
                        ok = true;
                    }
                    if (int.TryParse(str.Substring(4, 2), out int mm))
                    {
                        mo = mm;
                        // A zero month becomes January and any month above 12 becomes December, so
                        // 20231305 yields 5 December 2023.
                        if (mo == 0)
                        {
                            mo = 1;
                        }
                        if (mm > 12)
                        {
                            mo = 12;
                        }
                    }
                    else
                    {
                        ok = true;
                    }
                    if (int.TryParse(str.Substring(6, 2), out int dd))
                    {
                        da = dd;
                        if (da == 0)
                        {
                            // A zero day becomes the 15th, so 20230500 gives 15 May 2023.
                            da = 15;
                        }
                        if (dd > 31)
                        {
                            // Days above 31 take the last day of the parsed month. The switch uses
                            // the raw month, so month 13 falls to the default of 31, which is
                            // still valid for the clamped December.
                            switch (mm)
                            {
                                case 2:
                                    da = 28;
                                    break;
                                case 4:
                                case 6:
                                case 9:
                                case 11:
                                    da = 30;
                                    break;
                                default:
                                    da = 31;
                                    break;
                            }
                        }
                    }
                    else
                    {
                        ok = true;
                    }
                    if (!ok)
                    {
                        // A zero or negative year gives null because DateTime has no year 0; four
                        // digits cannot exceed 9999.
                        if (yr > 0)
                        {
                            // Days from 29 to 31 that the month lacks (for example 20230230) are
                            // clamped to the last day of the month.
                            da = Math.Min(da, DateTime.DaysInMonth(yr, mo));
                            return new DateTime(yr, mo, da);
                        }
                    }
                }
            }
            // Null, empty, wrongly sized and partly unparseable strings all end here.
            return null;
        }
    }
}
