/*
 * Static helpers for string and value conversion, quoting, file paths and display text. They turn
 * raw or database values (null, DBNull, text) into typed values with fixed fallbacks, build paths
 * and quoted path strings, and fill or assemble names, places, dates and event titles. The methods
 * keep no shared state, and apart from IsValidFolder calling FixDirectorySeparator they are
 * independent.
 */
using System;
using System.Text;
using System.IO;

namespace Fenvalix.Common
{
    public static class TextUtils
    {
        /// <summary>
        /// Strings shorter than maxwidth get leading spaces, so "7" becomes "    7". Longer strings
        /// are returned unchanged, and null or empty gives "".
        /// </summary>
        public static string PaddedStr(string aStr, int maxwidth = 5)
        {
            if (string.IsNullOrEmpty(aStr))
                return "";
            else
                return aStr.PadLeft(maxwidth);
        }

        /// <summary>
        /// Each of these three parsers returns null rather than throwing when the text is null, not
        /// numeric or out of the type's range.
        /// </summary>
        public static long? StringToLong(string svalue)
        {
            if (long.TryParse(svalue, out long avalue))
                return avalue;
            else
                return null;
        }
        public static int? StringToInt(string svalue)
        {
            if (int.TryParse(svalue, out int avalue))
                return avalue;
            else
                return null;
        }
        public static short? StringToShort(string svalue)
        {
            if (short.TryParse(svalue, out short avalue))
                return avalue;
            else
                return null;
        }

        /// <summary>
        /// This extension method never throws on bad input; null, DBNull and unparseable values all
        /// give 0.
        /// </summary>
        public static int ObjectToInt(this object svalue)
        {
            if (Convert.IsDBNull(svalue) || (svalue == null))
                return 0;
            else
            {
                // A boxed int is unboxed directly. Any other type goes through its text, so a
                // boxed long 5 parses from "5" to 5, while a double 3.5 gives "3.5", fails to
                // parse and yields 0.
                if (svalue.GetType() == typeof(int))
                    return (int)svalue;
                else
                {
                    if (int.TryParse(svalue.ToString(), out int avalue))
                        return avalue;
                }
                return 0;
            }
        }

        public static long ObjectToLong(object svalue)
        {
            if (Convert.IsDBNull(svalue) || (svalue == null))
                return 0;
            else
            {
                // Boxed long and boxed int are unboxed directly, because unboxing an int as long
                // would throw. Everything else falls back to parsing its text.
                if (svalue.GetType() == typeof(long))
                    return (long)svalue;
                else
                if (svalue.GetType() == typeof(int))
                    return (int)svalue;
                else
                if (long.TryParse(svalue.ToString(), out long avalue))
                    return avalue;
            }
            return 0;
        }

        /// <summary>
        /// Extension method: DBNull and null both map to "", so callers can display database fields
        /// without checks.
        /// </summary>
        public static string ObjectToString(this object val)
        {
            if (Convert.IsDBNull(val) || (val == null))
                return "";
            return val.ToString();
        }
        
        /// <summary>
        /// Each double quote becomes two, so a"b turns into a""b. Null or empty input gives "".
        /// </summary>
        public static string QuoteDoubler(this string astr)
        {
            if (!string.IsNullOrEmpty(astr))
                return astr.Replace("\"", "\"\"");
            else
                return "";
        }
        /// <summary>
        /// Each apostrophe becomes two, so O'Hara turns into O''Hara. Null or empty input gives "".
        /// </summary>
        public static string ApostropheDoubler(string str)
        {
            if (!string.IsNullOrEmpty(str))
                return str.Replace("'", "''");
            else
                return "";
        }
        
        // Return true if the object is DB.Null, and false if otherwise.
        public static bool IsDBNull(object obj)
        {
            return DBNull.Value.Equals(obj);
        }


        /// <summary>
        /// Packs a date as a number in the given order: Hungarian gives yyyymmdd, so 14 October
        /// 2008 is 20081014 (081014 with twoDigitYear).
        /// </summary>
        public static int MakeDateInt(DateTime date, EDateOrder order, bool twoDigitYear)
        {
            // With twoDigitYear, 2008 % 100 is 8, and 8*10000 + 10*100 + 14 gives the int 81014;
            // the leading zero exists only in a formatted string.
            int year = twoDigitYear ? date.Year % 100 : date.Year;
            return year * 10000 + date.Month * 100 + date.Day;
        }

        /// <summary>
        /// Fix the directory separator of the given path
        /// </summary>
        /// <param name="pathstr"></param>
        /// <param name="bWantIt"></param>
        public static void FixDirectorySeparator(ref string pathstr, bool bWantIt = true)
        {
            // Only the final character is checked, so at most one separator is added or removed
            // per call.
            bool bHasSep = pathstr.EndsWith(Path.DirectorySeparatorChar.ToString());
            if (bWantIt && (!bHasSep))
            {
                pathstr = pathstr + Path.DirectorySeparatorChar.ToString();
                return;
            }
            // Removing drops exactly one trailing separator; a path ending in two keeps one.
            if (bHasSep && (!bWantIt))
                pathstr = pathstr.Substring(0, pathstr.Length - 1);
        }

        public static string BuildFilePath(string dirpath, string filename)
        {
            string resultpath;
            // Whitespace is trimmed first so separators hidden behind spaces are still stripped.
            // All leading separators of the file name and all trailing ones of the directory go,
            // so " dir/ " and "/a.txt" join with one separator as "dir/a.txt" on a system using
            // '/'.
            filename = filename.Trim().TrimStart(System.IO.Path.DirectorySeparatorChar);
            dirpath = dirpath.Trim().TrimEnd(System.IO.Path.DirectorySeparatorChar);
            resultpath = dirpath + Path.DirectorySeparatorChar + filename;
            return resultpath;
        }

        public static bool IsAbsolutePath(string path, out string emsg)
        {
            emsg = "";
            try
            {
                // An exception thrown while inspecting the path is reported through emsg and the
                // result is false. A plain relative path gives false with an empty emsg.
                if (System.IO.Path.IsPathRooted(path))
                    return true;
            }
            catch (Exception e)
            {
                emsg = e.Message;
            }
            return false;
        }

        public static bool IsValidFolder(string path, out string emsg)
        {
            emsg = "";
            try
            {
                // The trailing separator is stripped before Directory.Exists. A missing folder
                // returns false with emsg left empty; only an exception fills emsg.
                FixDirectorySeparator(ref path, false);
                if (System.IO.Directory.Exists(path))
                    return true;
            }
            catch (Exception e)
            {
                emsg = e.Message;
            }
            return false;
        }
        
        
        public static string FilePathFormatter(string path)
        {
            //Surround the given string with double quotes OR single quotes (preferably single), depending
            //on whether there are spaces and/or internal quote marks.
            bool hasSemiColon = false;
            bool hasApos = false;
            bool hasQuote = false;

            // A semicolon or apostrophe selects double quotes, doubling any inner double quotes,
            // so a;b"c becomes "a;b""c". A path whose only special character is a double quote is
            // wrapped in apostrophes. Any other path is returned unchanged.
            hasSemiColon = path.IndexOf(";") > -1;
            hasApos = path.IndexOf("'") > -1;
            hasQuote = path.IndexOf('"') > -1;
            if (hasSemiColon | hasApos | hasQuote)
            {
                if (hasSemiColon | hasApos)
                {
                    if (hasQuote)
                        path = TextUtils.QuoteDoubler(path);
                    return "\"" + path + "\"";
                }
                else if (hasQuote)
                    return "'" + path + "'";
            }
            return path;
        }

        //<summary>
        //Collapse the Event, Document or Master record ID to just the Id without the name to make it Thinner
        //</summary>
        public static string InitialID(string strID)
        {
            // Only the text before the first '|' is kept, trimmed, so "12 | Smith" becomes "12".
            // Text with no '|' is returned as it is, untrimmed.
            if (strID.Contains("|"))
            {
                string[] split = strID.Split('|');
                if (split.Length > 0)
                    return split[0].Trim();
            }
            else
                return strID;
            return string.Empty;
        }

        public static string UpdateEventDesc(string eventType, string templateTitle, string subeventType = "")
        {
            // split a templateTitle to use for updating the Event eventType (Event Template; Next; Elements)
            string retstr = "";
            if (string.IsNullOrEmpty(eventType))
                eventType = "Unspecified";
            if (string.IsNullOrEmpty(subeventType))
                subeventType = "";
            // "<event>" takes precedence: when present, any "<subevt>" is left in place. Empty
            // event types become "Unspecified" but empty subevent types become "".
            if (templateTitle.Contains("<event>"))
                templateTitle = templateTitle.Replace("<event>", eventType);
            else if (templateTitle.Contains("<subevt>"))
            {
                templateTitle = templateTitle.Replace("<subevt>", subeventType).Trim();
                // When the filled title starts with "[", every '[' and ']' anywhere in it is
                // removed, so "[<subevt>]" with "Birth" gives "Birth".
                if (templateTitle.StartsWith("[", StringComparison.Ordinal))
                {
                    templateTitle = templateTitle.Replace("[", "");
                    templateTitle = templateTitle.Replace("]", "");
                }
            }
            return retstr + templateTitle.Trim();
        }
        
        
        public static string UpdateShortEventDesc(string eventType, string templateTitle, string subeventType = "")
        {
            // split a templateTitle into shorter form to use for updating the Event eventType (Event Template; Next; Elements)
            string retstr = "";
            if (string.IsNullOrEmpty(eventType))
                eventType = "Unspecified";
            // Unlike UpdateEventDesc, an empty subevent type here becomes "Unspecified".
            if (string.IsNullOrEmpty(subeventType))
                subeventType = "Unspecified";
            if (templateTitle.Contains("<event>"))
                templateTitle = templateTitle.Replace("<event>", eventType);
            else if (templateTitle.Contains("<subevt>"))
                templateTitle = templateTitle.Replace("<subevt>", subeventType);

            int idx = -1;
            idx = templateTitle.IndexOf("[Generic");
            // The title is cut at "[Generic" only when that text is not at the very start.
            // "<event> [Generic]" with "Census" becomes "Census [Generic]", is cut at index 7 to
            // "Census ", and trims to "Census".
            if (idx >= 1)
                templateTitle = templateTitle.Substring(0, idx);

            templateTitle = templateTitle.Replace("(Tabular)", "");
            templateTitle = templateTitle.Replace("; Tabular", "");

            return retstr + templateTitle.Trim();
        }

        public static string BuildLastFirstName(string name1, string name2, string name3, string name4, ESubjectType subjType)
        {
            StringBuilder sLnF = new StringBuilder();
            switch (subjType)
            {
                case ESubjectType.Person:
                    {
                        // For a person the parts are ordered name1, then ", ", then name3 and
                        // name2 separated by a space, then ", " and name4. For example "Smith",
                        // "John", "Dr" and "" give "Smith, Dr John". The comma after name1 is
                        // added only if name2 or name3 is present.
                        if (!string.IsNullOrEmpty(name1))
                            sLnF.Append(name1);
                        if (!string.IsNullOrEmpty(name2) || !string.IsNullOrEmpty(name3))
                            sLnF.Append(", ");
                        if (!string.IsNullOrEmpty(name3))
                        {
                            sLnF.Append(name3);
                            sLnF.Append(" ");
                        }
                        if (!string.IsNullOrEmpty(name2))
                            sLnF.Append(name2);
                        if (!string.IsNullOrEmpty(name4))
                        {
                            sLnF.Append(", ");
                            sLnF.Append(name4);
                        }
                        return sLnF.ToString().Trim();
                    }
                // Non-person subjects return name1 unchanged, which may be null; any other subject
                // type gives "".
                case ESubjectType.Business:
                case ESubjectType.Building:
                case ESubjectType.Ship:
                case ESubjectType.Artifact:
                    return name1;
            }
            return "";

        }

        public static string BuildFullName(string name1, string name2, string name3, string name4, ESubjectType subjType)
        {
            StringBuilder sFandL = new StringBuilder();

            switch (subjType)
            {
                case ESubjectType.Person:
                    {
                        // For a person the order is name3, name2, name1, then ", name4", so
                        // "Smith", "John", "Dr" and "Jr" give "Dr John Smith, Jr". Trim removes
                        // only the outer spaces left when leading parts are empty.
                        if (!string.IsNullOrEmpty(name3))
                        {
                            sFandL.Append(name3);
                            sFandL.Append(" ");
                        }
                        if (!string.IsNullOrEmpty(name2))
                            sFandL.Append(name2);
                        if (!string.IsNullOrEmpty(name1))
                        {
                            sFandL.Append(" ");
                            sFandL.Append(name1);
                        }
                        if (!string.IsNullOrEmpty(name4))
                        {
                            sFandL.Append(", ");
                            sFandL.Append(name4);
                        }

                        return sFandL.ToString().Trim();
                    }
                // Non-person subjects return name1 unchanged; subject types not listed give "".
                case ESubjectType.Business:
                case ESubjectType.Building:
                case ESubjectType.Ship:
                case ESubjectType.Artifact:
                    return name1;
            }
            return "";
        }
        
        public static string BuildPlaceName(string part0, string part1, string part2, string part3, string part4, string part5)
        {
            StringBuilder sPlace = new StringBuilder();
            string partstr;
            // Construct the place name by checking each of 6 combinations
            for (int i = 0; i < 6; i++)
            {
              switch (i)
                {
                    case 0: partstr = part0; break;
                    case 1: partstr = part1; break;
                    case 2: partstr = part2; break;
                    case 3: partstr = part3; break;
                    case 4: partstr = part4; break;
                    case 5: partstr = part5; break;
                    default: partstr = string.Empty; break;
                }
                // Null or empty parts are skipped, and the separator goes only between kept parts.
                // Parts "", "Leeds" and "England" give "Leeds, England", and six empty parts give
                // "".
                if (!string.IsNullOrEmpty(partstr))
                {
                    if (sPlace.Length > 0)    // Only add the preceding ', ' if there is already content in sPlace
                        sPlace.Append(", ");
                    sPlace.Append(partstr);
                }
            }
            return sPlace.ToString();
        }
        
        public static string BuildDateStr(string year, int? month, string day)
        {
            string monthStr = string.Empty;
            if (string.IsNullOrEmpty(year))
                year = string.Empty;
            // A month is looked up only when it is above zero, taking the entry at that index of
            // the English month list; null or non-positive months are left out.
            if (month != null && month > 0)
                monthStr = ClzDateResources.GetMonthString(true, true, EDateLanguage.dlEnglish)[month.GetValueOrDefault(1)];
            else
                monthStr = string.Empty;
            if (string.IsNullOrEmpty(day))
                day = string.Empty;
            // Trim removes only the outer spaces. Day "5", no month and year "1890" give "5
            // 1890", with two spaces kept inside.
            return (day + " " + monthStr + " " + year).Trim();
        }
    }
}
