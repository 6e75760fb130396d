/*
 * Estimates a birth date from a stated age and the document date, builds travel, arrival and
 * departure date text, creates and fills event records, keeps the list of visible event types, and
 * reads typed values out of common and per-subject content. EstBirthFromAge splits the packed
 * document date into month and year and reads the document's own date qualifier to choose one
 * estimate or a range. It then calls CalcEstdBirthDate once or twice and returns the DateField's
 * stored text. The helpers share _DocDataVM, its DocSubjects and CommonContentRecs, and
 * IndexedEventTypeList, and several look only at the first document subject.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using EVENTTYPELOOKUP = Fenvalix.Models.EVENTTYPELOOKUP;

/** @file
 *  @brief Service that supports parts of the application that are related 
 *  to Event and Event type support functions. 
*/
namespace Fenvalix.DataService
{
    /// <summary>
    /// Data Service (partial class) supports bringing data from the database to the
    /// Document and related Event related fields, and the saving of Documents modified by the 
    /// TabDataExtract project. 
    /// </summary>
    public partial class EventService : IEventService
    {
        /// <summary>
        /// Parses a free-text age into years and months, subtracts it from the event month and
        /// year, and returns a DateField. The field is a single approximate date when the birth
        /// month settles the year, otherwise a between-range. Returns null for a zero or over-2200
        /// year, a blank age, or unparsable age text (with ErrorString set). An age that yields
        /// neither years nor months returns the blank field built from an empty string.
        /// </summary>
        DateField CalcEstdBirthDate(int imonth, int iyear, int iBirthMonth, string age, out string ErrorString, bool rounded,
                                    bool nextBD)
        {
            // Assigned first because it is an out parameter; it stays empty unless unrecognized
            // age text is found.
            ErrorString = "";
            // Starts blank and is filled only on the INFANT path or after years or months were
            // found.
            DateField fld = new DateField("", _configService, _dialogService,false);
            int iYrs = 0;
            int iMos = 0;
            bool foundMos = false;
            int calcYear;
            int calcMon;
            // Despite its name, weeks holds the most recently parsed bare number until a following
            // unit token (W, M, Y/J, D/T) decides what it counts.
            int weeks = 0;
            // True when the previous token was a bare number; two numbers in a row are rejected,
            // and a unit token only consumes weeks when this is set.
            var lastNum = false;


            // A zero event year leaves nothing to subtract from, and a year above 2200 is rejected
            // outright.
            if (iyear == 0)
            {
                return null;
            }

            if (iyear > 2200)
            {
                return null;
            }

            if (string.IsNullOrEmpty(age.Trim()))
            {
                return null;
            }

            //insert a space wherever a number and an alpha chr. meet.
            StringBuilder newAge = new StringBuilder();
            // Example trace: "5y3m" becomes "5 y 3 m" and "10wks" becomes "10 wks", so each unit
            // word becomes its own token for the split below. Any character that is neither digit
            // nor letter is copied and resets both flags.
            bool foundNum = false;
            bool foundAlpha = false;

            for (int i = 0, loopTo = age.Length - 1; i <= loopTo; i += 1)
            {
                if (char.IsNumber(age[i]))
                {
                    foundNum = true;
                    if (!foundAlpha)
                    {
                        newAge.Append(age.Substring(i, 1));
                    }
                    else
                    {
                        newAge.Append(" ");
                        newAge.Append(age.Substring(i, 1));
                        foundAlpha = false;
                    }
                }
                else if (!char.IsLetter(age[i]))
                {
                    newAge.Append(age.Substring(i, 1));
                    foundNum = false;
                    foundAlpha = false;
                }
                else
                {
                    foundAlpha = true;
                    if (!foundNum)
                    {
                        newAge.Append(age.Substring(i, 1));
                    }
                    else
                    {
                        newAge.Append(" ");
                        newAge.Append(age.Substring(i, 1));
                        foundNum = false;
                    }
                }
            }

            // Rebinding age means the error messages below quote the spaced form, not the caller's
            // original text.
            age = newAge.ToString();


            // Splitting on these separators with RemoveEmptyEntries drops runs of spaces and
            // punctuation, so "5 y, 3 m" yields the tokens 5, y, 3 and m.
            foreach (string str in age.Split(new[] { " ", ",", ";", "+", "-", "&" }, StringSplitOptions.RemoveEmptyEntries))
            {
                string str2 = str;
                if (str2.Contains("/"))
                {
                    string[] split = str2.Split(new[] { "/" }, StringSplitOptions.None); // split at "/" to see if it is a date
                    int NA, DE;
                    // A fraction is read as part of a year: "1/2" gives 6 months and "3/4" gives
                    // 9, and integer division truncates, so "1/5" gives 2. A token whose two parts
                    // do not both parse, such as "5/", is passed over rather than rejected.
                    if (int.TryParse(split[0], out NA) && int.TryParse(split[1], out DE))
                    {
                        if (DE == 0)
                        {
                            ErrorString = "Age contained unrecognized data." + Environment.NewLine + "(" + age.ToString() + ")";
                            return null;
                        }
                        // This replaces any months already counted rather than adding to them.
                        iMos = NA * 12 / DE;
                    }

                    lastNum = false;
                }
                // it is a week counter
                else if (str2.ToUpper().StartsWith("W"))
                {
                    // Weeks become months by whole division by 4: "10 w" gives 2 months and "3 w"
                    // gives 0, which leaves the age empty unless years are also given.
                    if (lastNum && weeks > 0)
                    {
                        iMos = weeks / 4;
                        weeks = 0;
                    }

                    lastNum = false;
                }
                // it is a month counter
                else if (str2.ToUpper().StartsWith("M"))
                {
                    if (lastNum && weeks > 0)
                    {
                        // Like the week and year branches, this assigns rather than adds, so a
                        // later month token overrides an earlier one.
                        iMos = weeks;
                        weeks = 0;
                    }

                    lastNum = false;
                }
                // it is a year counter
                else if (str2.ToUpper().StartsWith("Y") | str2.ToUpper().StartsWith("J"))
                {
                    if (lastNum && weeks > 0)
                    {
                        iYrs = weeks;
                        weeks = 0;
                    }

                    lastNum = false;
                }
                else if (str2.ToUpper().StartsWith("D") | str2.ToUpper().StartsWith("T"))
                {
                    // ignore days (or "days old") - but try to round
                    if (lastNum && weeks > 15)
                    {
                        // Days only nudge the month count: more than 15 days adds one month, and
                        // if that carries months past 12 they wrap to 1 and foundMos adds a year
                        // later. Example: "11 m 20 d" gives 12 months, while "12 m 20 d" gives 1
                        // month plus one extra year.
                        iMos += 1;
                        if (iMos > 12)
                        {
                            iMos = 1;
                            foundMos = true;
                        }
                    }

                    // weeks is cleared even when the day count is too small to round, so the days
                    // are never taken as years after the loop.
                    weeks = 0;
                    lastNum = false;
                }
                // shortcut search for "INFANT" and return 0/iyr.
                else if (str2.ToUpper().Contains("INFANT") && iyear > 0)
                {
                    // Returns at once with the event's own month and year qualified as by,
                    // ignoring any numbers already parsed.
                    fld.DateType = EDateType.Approximate;
                    fld.Qualifier = EDateModifier.dmBy;
                    fld.Modifier = EDateModifier.dmNone;
                    fld.Dates[0].Day = 0;
                    fld.Dates[0].Month = imonth;
                    fld.Dates[0].Year = iyear;
                    return fld;
                }
                else
                {
                    // A failed TryParse also sets weeks to 0, so any pending number is dropped
                    // when a word follows it.
                    if (!int.TryParse(str2, out weeks))
                    {
                        // not a number, so just set lastNum to false and continue
                        // must remove "AND" because Parse() can't parse "AND" - "AGE 5 AND 2 DAY(S)"  used to fail because of this.
                        str2 = str2.ToUpper().Replace("AND", "");
                        // Only a token that is empty once every AND is removed is accepted. Any
                        // other unknown word, such as "AGE", sets ErrorString and returns null.
                        if (!string.IsNullOrEmpty(str2.Trim()))
                        {
                            ErrorString = "Age contained unrecognized data." + Environment.NewLine + "(" + age.ToString() + ")";
                            return null;
                        }
                        else
                        {
                            lastNum = false;
                        }
                    }
                    else
                    {
                        // Two bare numbers with no unit between them, such as "5 3", are ambiguous
                        // and rejected.
                        if (lastNum)
                        {
                            ErrorString = "Age contained unrecognized data." + Environment.NewLine + "(" + age.ToString() + ")";
                            return null;
                        }
                        else
                        {
                            lastNum = true;
                        }
                    }
                }
            }

            // A trailing bare number with no unit counts as years when no Y token set them: "25"
            // gives 25 years, while in "5 y 3" the 3 is dropped because years are already set.
            if (iYrs == 0 && weeks > 0)
            {
                iYrs = weeks;
            }

            // Carries the month wrap made by day rounding into the year count.
            if (foundMos)
            {
                iYrs += 1;
            }

            // When neither years nor months were found, the field is returned untouched.
            if (iYrs > 0 | iMos > 0)
            {
                calcYear = iyear - iYrs;

                // An unknown event month (0 or negative) leaves the birth month unknown; otherwise
                // months are borrowed from the year. Example: month 3 minus 5 months gives -2,
                // which becomes 10 of the previous year; exactly 0 also wraps, to 12.
                if (imonth <= 0)
                {
                    calcMon = 0;
                }
                else
                {
                    calcMon = imonth - iMos;

                    while (calcMon <= 0)
                    {
                        calcMon += 12;
                        calcYear -= 1;
                    }
                }

                // Keeps the month in range when the event month passed in was above 12.
                if (calcMon > 12)
                {
                    calcMon = 12;
                }


                // If the Date Options have Default BirthMonth enabled then 
                // assume the exect date occurred in that month.
                int expMon = calcMon;
                // expMon is the month the birth is assumed to fall in, while calcMon stays the
                // month reached by subtraction; the branches below compare the two to choose
                // between a single date and a range.
                if (iBirthMonth > 0)
                {
                    expMon = iBirthMonth;
                }

                int expectedYear = calcYear;

                // Sets the default event assertion for the standard
                // birth event to nextBD. This is usually done when the
                // default birthday is set to Dec. 31.
                // So 1945(d)25(y) becomes AFTER BD 1946 and
                //    1945(d)25(w) becomes 1946 
                if (nextBD)
                {
                    // The net effect is that expectedYear always ends as the event year, while
                    // calcYear moves one year later than the plain subtraction.
                    calcYear += 1;
                    expectedYear = calcYear;
                    if (expectedYear != iyear)
                    {
                        expectedYear = iyear;
                    }
                }
                // No month is known from either the event or the birth month, so the result is a
                // year-only between-range. Example: event year 1900, age "25", not rounded, nextBD
                // off: calcYear 1875 becomes 1874, giving between 1874 and 1875; with rounded set
                // the start drops four more years, to 1870.
                if (expMon == 0)
                {
                    // One year back when the age is whole years or months only; two years back
                    // when both years and months were given.
                    calcYear = iMos == 0 || iYrs <= 0 ? calcYear - 1 : calcYear - 2;
                    // The test iYrs / 5 * 5 == iYrs accepts multiples of 5 from 15 upward, and for
                    // those the start of the range moves four years earlier.
                    if (rounded && iYrs >= 15 && (iYrs / 5 * 5) == iYrs) // rounded to 15 or 20.
                    {
                        calcYear = calcYear - 5 + 1;
                    }

                    fld.DateType = EDateType.dtRange;
                    fld.Qualifier = EDateModifier.dmNone;
                    fld.Modifier = EDateModifier.dmBetween;
                    fld.Dates[0].Day = 0;
                    fld.Dates[0].Month = 0;
                    fld.Dates[0].Year = calcYear;

                    fld.Dates[1].Day = 0;
                    fld.Dates[1].Month = 0;
                    fld.Dates[1].Year = expectedYear;
                }
                else if (iMos == 0)
                {
                    // Month known and the age is whole years, so the birth is placed one year
                    // before the plain subtraction. Example: event June 1900, age 30, birth month
                    // 9: calcYear 1870 becomes 1869, and since 9 > 6 the result is during
                    // September 1869. With birth month 3 it is during March 1870 instead.
                    calcYear -= 1;
                    if (rounded && iYrs >= 15 && (iYrs / 5 * 5) == iYrs) // rounded to 15 or 20.
                    {
                        calcYear = calcYear - 5 + 1;
                    }

                    // A birth month later in the year than the event month selects the earlier
                    // year, calcYear.
                    if (iBirthMonth > 0 && calcMon > 0 && iBirthMonth > calcMon)
                    {
                        fld.DateType = EDateType.Approximate;
                        fld.Qualifier = EDateModifier.During;
                        fld.Modifier = EDateModifier.dmNone;
                        fld.Dates[0].Day = 0;
                        fld.Dates[0].Month = expMon;
                        fld.Dates[0].Year = calcYear;
                    }
                    // if the calcMon is greater than the birthday then the exprMon
                    // for the second
                    else if (iBirthMonth > 0 && iBirthMonth < calcMon)
                    {
                        // A birth month earlier than the event month selects expectedYear, the
                        // later of the two years.
                        fld.DateType = EDateType.Approximate;
                        fld.Qualifier = EDateModifier.During;
                        fld.Modifier = EDateModifier.dmNone;
                        fld.Dates[0].Day = 0;
                        fld.Dates[0].Month = expMon;
                        fld.Dates[0].Year = expectedYear;
                    }
                    else
                    {
                        // Reached when no birth month is set or it equals the event month. The
                        // result is a range over the same month in two consecutive years, e.g.
                        // between June 1869 and June 1870.
                        fld.DateType = EDateType.dtRange;
                        fld.Qualifier = EDateModifier.dmNone;
                        fld.Modifier = EDateModifier.dmBetween;
                        fld.Dates[0].Day = 0;
                        fld.Dates[0].Month = expMon;
                        fld.Dates[0].Year = calcYear;

                        fld.Dates[1].Day = 0;
                        fld.Dates[1].Month = expMon;
                        fld.Dates[1].Year = expectedYear;
                    }
                }
                else
                {
                    // Months were given, so one more month is taken off and wrapped into the
                    // previous year when it reaches 0. The birth-month tests below compare against
                    // this reduced month, while expMon keeps its value from before the reduction.
                    calcMon -= 1;
                    if (calcMon <= 0)
                    {
                        calcMon = 12;
                        calcYear -= 1;
                    }
                    if (rounded && iYrs >= 15 && (iYrs / 5 * 5) == iYrs) // rounded to 15 or 20.
                    {
                        calcYear = calcYear - 5 + 1;
                    }
                    if (iBirthMonth > 0 && calcMon > 0 && iBirthMonth > calcMon)
                    {
                        fld.DateType = EDateType.Approximate;
                        fld.Qualifier = EDateModifier.During;
                        fld.Modifier = EDateModifier.dmNone;
                        fld.Dates[0].Day = 0;
                        fld.Dates[0].Month = expMon;
                        fld.Dates[0].Year = calcYear;
                    }
                    // if the calcMon is greater than the birthday then the exprMon
                    // for the second
                    else if (iBirthMonth > 0 && iBirthMonth < calcMon)
                    {
                        fld.DateType = EDateType.Approximate;
                        fld.Qualifier = EDateModifier.During;
                        fld.Modifier = EDateModifier.dmNone;
                        fld.Dates[0].Day = 0;
                        fld.Dates[0].Month = expMon;
                        fld.Dates[0].Year = expectedYear;
                    }
                    else
                    {
                        // Without a decisive birth month this spans from the reduced month to
                        // expMon, and the end moves into the next year when it would not follow
                        // the start. Example: event June 1900, age "30 y 2 m": calcMon 4 becomes
                        // 3, giving between March 1870 and April 1870.
                        fld.DateType = EDateType.dtRange;
                        fld.Qualifier = EDateModifier.dmNone;
                        fld.Modifier = EDateModifier.dmBetween;
                        fld.Dates[0].Day = 0;
                        fld.Dates[0].Month = calcMon;
                        fld.Dates[0].Year = calcYear;

                        fld.Dates[1].Day = 0;
                        fld.Dates[1].Month = expMon;
                        fld.Dates[1].Year = calcYear;
                        if (expMon <= calcMon)
                        {
                            fld.Dates[1].Year += 1;
                        }
                    }
                }
            }

            // Here fld is either the filled estimate or, when no years or months were parsed,
            // still the blank field it started as.
            return fld;
        }

        /// <summary>
        /// Looks up the display word for a date modifier in the configured modifier format, then
        /// applies the configured capitalisation. A caps setting not named below leaves the
        /// looked-up text unchanged.
        /// </summary>
        string GetModifierStrg(EDateModifier mod)
        {
            string rtn = ClzDateResources.GetModifierString(mod, _configService.GetOptions().DateModifierFormat);
            switch (_configService.GetOptions().DateModifierCaps)
            {
                case ECapsUseage.FirstLettersCaps:
                    {
                        rtn = DateTimeUtils.FirstCharToUpper(rtn);
                        break;
                    }

                case ECapsUseage.AllCaps:
                    {
                        rtn = rtn.ToUpper();
                        break;
                    }

                case ECapsUseage.NoCaps:
                    {
                        rtn = rtn.ToLower();
                        break;
                    }
            }

            return rtn;
        }
        /// <summary>
        ///  Calculates the default birth date based on an event date and age/birthmonth.
        /// </summary>
        /// <param name="age">The age at the reported event date.</param>
        /// <param name="iPkDate">The reported date of the event (e.g. original census date).</param>
        /// <param name="birthMonth">If known, the default birth month. If not, a "-" will be passed.</param>
        /// <param name="ErrorString">Will contain the detailed error string upon return if the method is called and error occurs - e.g. age is invalid.</param>
        /// <param name="rounded">Indicates if round ages are used (e.g. SSA 15, 25, 35...).</param>
        /// <param name="nextBD">Will set the defaulted assertion to NEXTBD if this is true.</param>
        /// <returns>Year (pkDate) for the "Birth" event created from the pkDate - age.</returns>
        public string EstBirthFromAge(string age, int iPkDate, string birthMonth, out string ErrorString,
                                               bool rounded, bool nextBD)
        {
            // Every early exit returns the empty string, so a caller can tell a missing date from
            // a failed estimate only where ErrorString was set.
            ErrorString = "";
            string strBirthDate = "";
            if (iPkDate == 0)
            {
                return strBirthDate;
            }

            int defaultBirthMonth = 0;
            EDateLanguage birthMoLanguage = EDateLanguage.dlEnglish;
            if (!string.IsNullOrEmpty(birthMonth))
            {
                // A birth month that IsMonth does not recognise leaves defaultBirthMonth at 0,
                // which CalcEstdBirthDate treats as no birth month.
                ClzDateResources.IsMonth(birthMonth, ref defaultBirthMonth, ref birthMoLanguage);
            }


            // The document's own date text is parsed only for its qualifier, its type and a
            // possible second year; month and year come from iPkDate.
            DateField doc_qual_fld = new DateField(_DocDataVM.YEAR, _configService, _dialogService,false);
            iPkDate /= 100; // date # includes extra two digits for additional content like "12"->"12D"
            // Example: 19000600 becomes 190006 after the division, giving month 6 and year 1900. A
            // value with no month part, such as 19000000, gives month 0.
            int imonth = iPkDate - iPkDate / 100 * 100;
            int iyear = (iPkDate - imonth) / 100;
            int iyear2 = 0;
            // Single-point qualifiers are estimated as one approximate date; when the packed date
            // had no year they fall back to the document field's second year. By always prefers
            // that second year when one is present.
            switch (doc_qual_fld.Modifier)
            {
                case EDateModifier.dmNone:
                case EDateModifier.During:
                case EDateModifier.dmAfter:
                case EDateModifier.dmAbout:
                case EDateModifier.dmBefore:
                case EDateModifier.dmCirca:
                case EDateModifier.AfterBD:
                case EDateModifier.BeforeBD:
                case EDateModifier.dmProbably:
                case EDateModifier.Spec:
                case EDateModifier.dmEstimated:
                case EDateModifier.EstBD:
                case EDateModifier.NextBD:
                    {
                        if (iyear == 0 && doc_qual_fld.Dates.Count > 1 && doc_qual_fld.Dates[1].Year > 0)
                        {
                            iyear = doc_qual_fld.Dates[1].Year;
                        }

                        doc_qual_fld.DateType = EDateType.Approximate;
                        break;
                    }

                case EDateModifier.dmBy:
                    {
                        if (doc_qual_fld.Dates.Count > 1 && doc_qual_fld.Dates[1].Year > 0)
                        {
                            iyear = doc_qual_fld.Dates[1].Year;
                        }

                        doc_qual_fld.DateType = EDateType.Approximate;
                        break;
                    }

                case EDateModifier.dmHyphen:
                    {
                        doc_qual_fld.DateType = EDateType.Approximate;
                        break;
                    }

                // Two-date qualifiers become a range only when a second year exists; otherwise
                // DateType keeps whatever the document field parsed, and the next switch decides.
                case EDateModifier.dmBetween:
                case EDateModifier.dmTo:
                case EDateModifier.dmFrom:
                case EDateModifier.dmOr:
                    {
                        if (doc_qual_fld.Dates.Count > 1 && doc_qual_fld.Dates[1].Year > 0)
                        {
                            iyear2 = doc_qual_fld.Dates[1].Year;
                            doc_qual_fld.DateType = EDateType.dtRange;
                        }

                        break;
                    }

                case EDateModifier.AndOr:
                case EDateModifier.Slash:
                case EDateModifier.Decade:
                case EDateModifier.Plain:
                case EDateModifier.Signed:
                case EDateModifier.Deposed:
                case EDateModifier.Preached:
                case EDateModifier.dmCalculated:
                case EDateModifier.Delivered:
                case EDateModifier.Recorded:
                case EDateModifier.dpSubmitted:
                case EDateModifier.Updated:
                case EDateModifier.OrEarlier:
                case EDateModifier.OrSlightlyEarlier:
                case EDateModifier.OrLater:
                case EDateModifier.OrSlightlyLater:
                case EDateModifier.OrCirca:
                case EDateModifier.dpInfant:
                case EDateModifier.dpChild:
                case EDateModifier.EstPlus:
                case EDateModifier.EstMinus:
                case EDateModifier.Written:
                case EDateModifier.Proved:
                case EDateModifier.Probated:
                case EDateModifier.Filed:
                case EDateModifier.Issued:
                case EDateModifier.Registered:
                case EDateModifier.Received:
                case EDateModifier.Published:
                case EDateModifier.Dated:
                    {
                        // bad dates - these have a valid format but no parsable date
                        return "";

                    }
            }

            // The types listed first produce no estimate, and a type not named in this switch also
            // ends with the empty result.
            switch (doc_qual_fld.DateType)
            {
                case EDateType.Blank:
                case EDateType.dtUnknown:
                case EDateType.Expanded:
                case EDateType.Hidden:
                case EDateType.Recurring:
                case EDateType.TimeSpan:
                    {
                        return strBirthDate;
                    }

                case EDateType.Approximate:
                    {
                        // ErrorString is not checked here because CalcEstdBirthDate returns null
                        // whenever it sets one.
                        DateField bfld = CalcEstdBirthDate(imonth, iyear, defaultBirthMonth, age, out ErrorString, rounded, nextBD);
                        if (bfld == null)
                        {
                            return strBirthDate;
                        }

                        // GetFormatedText is called before StoredFormat is read, and its return
                        // value is not used.
                        bfld.GetFormatedText();
                        strBirthDate = bfld.StoredFormat;
                        break;
                    }

                case EDateType.dtRange:
                    {
                        // A range runs the estimate twice, once for each end year of the document
                        // date. If iyear2 is still 0, the second call returns null and the method
                        // returns empty.
                        var bfld = CalcEstdBirthDate(imonth, iyear, defaultBirthMonth, age, out ErrorString, rounded, nextBD);
                        if (bfld == null)
                        {
                            return strBirthDate;
                        }

                        // This call's ErrorString is checked here because the second call
                        // overwrites it.
                        if (!string.IsNullOrEmpty(ErrorString))
                        {
                            return strBirthDate;
                        }

                        bfld.GetFormatedText();
                        strBirthDate = bfld.StoredFormat;

                        // Just for "Between" - there has to have been at least 2-3 years given in the Age.

                        DateField bfld2 = CalcEstdBirthDate(imonth, iyear2, defaultBirthMonth, age, out ErrorString, rounded, nextBD);
                        if (bfld2 == null)
                        {
                            return string.Empty;
                        }

                        if (!string.IsNullOrEmpty(ErrorString))
                        {
                            return string.Empty;
                        }
                        //This uses the assumed Day/Month/Year of the first birthdate for the 2nd to stay in sync. 
                        bfld2.Dates[0].Day = bfld.Dates[0].Day;
                        bfld2.Dates[0].Month = bfld.Dates[0].Month;
                        bfld2.Dates[0].Year = bfld.Dates[0].Year;

                        // When the second estimate is a range, the result spans from the first
                        // estimate's start to the second estimate's end.
                        bfld2.GetFormatedText();
                        strBirthDate = bfld2.StoredFormat;
                        break;
                    }
            }

            return strBirthDate;
        }
        /// <summary>
        /// Picks travel-date text in this order of preference: departure to arrival as a from span,
        /// departure alone with a hyphen qualifier, arrival alone qualified as by, then the event's
        /// own date qualified as by. Returns empty when none is set.
        /// </summary>
        public string GetTravelDate(AssertedTargetModelVM anEvent)
        {
            DateField dFld = new DateField(GetCommonStringValue(ContentDir.cDepartureDate, Constants.DOC_DEPARTURE_DATE_INFOTYPECODE),
                                           _configService, _dialogService, false);
            DateField rFld = new DateField(GetCommonStringValue(ContentDir.cArrivalDate, Constants.DOC_ARRIVAL_DATE_INFOTYPECODE),
                                           _configService, _dialogService, false);

            if (anEvent == null)
            {
                return string.Empty;
            }

            string strPkDate = anEvent.TargetDATE;
            string sDateEntry = "";
            if (!string.IsNullOrEmpty(dFld.StoredFormat))
            {
                if (string.IsNullOrEmpty(rFld.StoredFormat))
                {
                    dFld.Modifier = EDateModifier.dmHyphen;
                    sDateEntry = dFld.GetFormatedText();
                }
                else
                {
                    // The arrival's first date becomes the departure field's second date, turning
                    // the pair into one time span.
                    dFld.Dates[1].Day = rFld.Dates[0].Day;
                    dFld.Dates[1].Month = rFld.Dates[0].Month;
                    dFld.Dates[1].Year = rFld.Dates[0].Year;
                    dFld.DateType = EDateType.TimeSpan;
                    dFld.Modifier = EDateModifier.dmFrom;
                    sDateEntry = dFld.GetFormatedText();
                }
            }
            else if (!string.IsNullOrEmpty(rFld.StoredFormat))
            {
                rFld.Modifier = EDateModifier.dmBy;
                sDateEntry = rFld.GetFormatedText();
            }
            else if (!string.IsNullOrEmpty(strPkDate))
            {
                dFld = new DateField(strPkDate, _configService, _dialogService, false);
                dFld.Modifier = EDateModifier.dmBy;
                sDateEntry = dFld.GetFormatedText();
            }

            return sDateEntry;
        }
        /// <summary>
        /// Returns the arrival value as stored when the document has one; otherwise builds it from
        /// departure and the event date. Both give a between-range, departure alone a
        /// hyphen-qualified date, the event date alone a by date, and neither an empty string.
        /// </summary>
        public string GetArrivalDate(AssertedTargetModelVM anEvent)
        {
            string sDateEntry = string.Empty;
            DateField dFld = new DateField(GetCommonStringValue(ContentDir.cDepartureDate, Constants.DOC_DEPARTURE_DATE_INFOTYPECODE),
                                           _configService, _dialogService, false);
            DateField rFld = new DateField(GetCommonStringValue(ContentDir.cArrivalDate, Constants.DOC_ARRIVAL_DATE_INFOTYPECODE),
                                           _configService, _dialogService, false);
            DateField evFld = new DateField(anEvent.TargetDATE, _configService, _dialogService, false);
            if (string.IsNullOrEmpty(rFld.StoredFormat))
            {
                if (!string.IsNullOrEmpty(dFld.StoredFormat) && !string.IsNullOrEmpty(evFld.StoredFormat))
                {
                    // Only the event's day, month and year are copied into the second date; its
                    // qualifier is not carried over.
                    dFld.DateType = EDateType.dtRange;
                    dFld.Modifier = EDateModifier.dmBetween;
                    dFld.Dates[1].Day = evFld.Dates[0].Day;
                    dFld.Dates[1].Month = evFld.Dates[0].Month;
                    dFld.Dates[1].Year = evFld.Dates[0].Year;
                    sDateEntry = dFld.GetFormatedText();
                }
                else if (!string.IsNullOrEmpty(dFld.StoredFormat) && string.IsNullOrEmpty(evFld.StoredFormat))
                {
                    dFld.Modifier = EDateModifier.dmHyphen;
                    sDateEntry = dFld.GetFormatedText();
                }
                else if (!string.IsNullOrEmpty(evFld.StoredFormat))
                {
                    evFld.Modifier = EDateModifier.dmBy;
                    sDateEntry = evFld.GetFormatedText();
                }
            }
            else
            {
                // The arrival field's stored text is returned without reformatting, unlike the
                // other branches.
                sDateEntry = rFld.StoredFormat;
            }

            return sDateEntry;
        }

        /// <summary>
        /// Returns the departure text as stored; with no departure, the arrival date qualified as
        /// by is returned, and with neither, an empty string.
        /// </summary>
        public string GetDepartureDate()
        {
            DateField dFld = new DateField(GetCommonStringValue(ContentDir.cDepartureDate, Constants.DOC_DEPARTURE_DATE_INFOTYPECODE),
                                           _configService, _dialogService, false);
            DateField rFld = new DateField(GetCommonStringValue(ContentDir.cArrivalDate, Constants.DOC_ARRIVAL_DATE_INFOTYPECODE),
                                           _configService, _dialogService, false);
            string sDateEntry = string.Empty;
            if (string.IsNullOrEmpty(dFld.StoredFormat) && !string.IsNullOrEmpty(rFld.StoredFormat))
            {
                rFld.Modifier = EDateModifier.dmBy;
                sDateEntry = rFld.GetFormatedText();
            }
            else if (!string.IsNullOrEmpty(dFld.StoredFormat))
            {
                sDateEntry = dFld.StoredFormat;
            }

            return sDateEntry;
        }

        /// <summary>
        /// Creates a new event target for the document through the data service and names it after
        /// its event type. A null code is looked up as 0. When no type is found, a message is
        /// logged, TargetTitle keeps whatever the new model held, and that is also copied to
        /// TargetTypeName.
        /// </summary>
        private AssertedTargetModel BuildNewEvent(long? documentID, long? eventTypeCode)
        {
            AssertedTargetModel evt = _dataService.GetNewAssertedTargetModel
                (documentID, true, null, EAssertionSubjType.Event);
            evt.TargetTypeCode = eventTypeCode;
            EVENTTYPELOOKUP evtype = _dataService.GetEventType(eventTypeCode.GetValueOrDefault());
            if (evtype != null)
            {
                evt.TargetTitle = evtype.EVENTTYPENAME;
            }
            else
            {
                LogUtil.Log(
                    $"EvtFactory.BuildNewEvent called to create a new AssertedTarget for eventcode:  {(!eventTypeCode.HasValue ? "null" : eventTypeCode.ToString())}  which is not in database. ",
                    ELogPriority.Information, null);
            }

            evt.TargetTypeName = evt.TargetTitle;
            return evt;
        }

        /// <summary>
        /// Prefers the event's own place summary and falls back to the document's when the event is
        /// null or has none.
        /// </summary>
        private string GetEventPlace(AssertedTargetModelVM mainEvent)
        {
            if (mainEvent != null && !string.IsNullOrEmpty(mainEvent.PLACESUMMARY))
            {
                return mainEvent.PLACESUMMARY; // Yes - this event allowed places.
            }

            return _DocDataVM.PLACESUMMARY; // Either no mainEvent or the "default" event didn't allow places.
        }

        /// <summary>
        /// Sets up the Event to hold the data in the original record. Various settings might change this.
        /// </summary>
        /// <param name="docSubj">Could be principal or participant.</param>
        /// <param name="mainEvent">The "Saved Document Event"</param>
        /// <returns></returns>
        private bool BuildDefaultEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent)
        {
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person)
            {
                return false; // no events associated with anything but a person.
            }

            ETemplateGroupClass tgClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;
            // Note that the mainEvent is technically not null but empty except the eventTypeCode was set.
            if (mainEvent == null)
            {
                return false; // mainEvent needs to be in this ds.
            }

            AssertedTargetModelVM targetEvent;

            // The event returned by ApplyPersonToEvent receives every field set below, and it is
            // flagged as principal whatever kind of subject docSubj is.
            targetEvent = ApplyPersonToEvent(docSubj, mainEvent,false);
            targetEvent.ISPRINCIPAL = true;
            // the principal role USED to be on the mainEvent and the participant event description was overkill.
            // Now the main event only documents the event type...or "Other". Users can specify a different role for 
            // principal events in general.
            if (string.IsNullOrEmpty(targetEvent.Role1))
            {
                targetEvent.Role1 = "Principal";
                targetEvent.ROLE1CODE = Special_ContentValues.Role_Principal;
            }

            // Remarks, page, line, column and age are read from this subject's content, while the
            // source comment takes the document description.
            targetEvent.REMARKS = GetRemarksDetail(docSubj);
            targetEvent.Page = GetPageDetail(docSubj);
            targetEvent.Line = GetLineDetail(docSubj);
            targetEvent.Column = GetColumnDetail(docSubj);
            // Must pull age from the person record...because principal ages are only known if a
            // census shows who the principal family is in pct records.
            targetEvent.AGE = GetAge(docSubj);
            AddSourceDetail(docSubj, targetEvent, tgClass);
            targetEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;
            return true;
        }

        /// <summary>
        /// Returns a three-way answer from the first document subject only: true when one of its
        /// detail records has the primary info type, false when it has details but none match.
        /// Returns null when it has no details or there are no subjects. Later subjects are never
        /// examined because every path through the loop body returns.
        /// </summary>
        private bool? HasPrimaryInfoType()
        {
            foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
            {
                if (docSubj.DetailContentRecs.Count > 0)
                {
                    foreach (DOCUMENTDETAILSCONTENTVM detRec in docSubj.DetailContentRecs)
                    {
                        if (detRec.INFOTYPECODE == IsPrimaryInfoType)
                        {
                            return true;
                        }
                    }

                    return false;
                }
                else
                {
                    return null;
                }
            }
            return null;
        }
        /// <summary>
        /// Checks subject 0 only. With searchDetails, each matching detail record adds its role
        /// code to roleCodes (a missing role adds 0, duplicates kept), and the result says whether
        /// any matched. Otherwise the common records are searched, the first match returns true,
        /// and roleCodes stays empty.
        /// </summary>
        private bool HasInfoType(long infoType, bool searchDetails, out List<long> roleCodes)
        {
            roleCodes = new List<long>();
            bool foundInfoType = false;
            if (_DocDataVM.DocSubjects.Count == 0)
            {
                return false;
            }

            DocumentSubjectModelVM docSubj = _DocDataVM.DocSubjects[0]; // should always be the principal
            if (searchDetails)
            {
                if (docSubj.DetailContentRecs.Count > 0)
                {
                    foreach (DOCUMENTDETAILSCONTENTVM detRec in docSubj.DetailContentRecs)
                    {
                        if (detRec.INFOTYPECODE == infoType)
                        {
                            roleCodes.Add(detRec.ROLECODE.GetValueOrDefault());
                            foundInfoType = true;
                        }
                    }
                }
            }
            else if (_DocDataVM.CommonContentRecs.Count > 0)
            {
                foreach (DOCUMENTCOMMONCONTENTVM comRec in _DocDataVM.CommonContentRecs)
                {
                    if (comRec.INFOTYPECODE == infoType)
                    {
                        return true;
                    }
                }
            }

            return foundInfoType;
        }

        /// <summary>
        /// Counts subjects whose primary-flag detail value, on a record with no role, is exactly
        /// "1".
        /// </summary>
        private int GetNumberOfPrimaryPersons()
        {
            int rtn = 0;
            foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
            {
                if (GetBoolDetailString(docSubj, IsPrimaryInfoType))
                {
                    rtn++;
                }
            }

            return rtn;
        }


        /// <summary>
        /// Reloads the complete list of EventTypes - in alpha order because EventType list is semi-static
        /// and because of the multiple uses in events, documents, filter lists and searches.
        /// </summary>
        public void SetupIndexedEventTypeList()
        {
            // A non-empty list is cleared in place, so holders of the same ObservableCollection
            // see the change; a null or empty one is replaced by a new instance.
            if (IndexedEventTypeList != null && IndexedEventTypeList.Count > 0)
            {
                IndexedEventTypeList.Clear();
            }
            else
            {
                IndexedEventTypeList = new ObservableCollection<IndexedNameListItem>();
            }

            // Entries keep the order returned by the data service, and hidden types are left out.
            foreach (EVENTTYPELOOKUPVM aType in _dataService.GetEventTypes().EventTypes)
            {
                if (aType.HIDDEN == false)
                {
                    IndexedEventTypeList.Add(new IndexedNameListItem()
                    {
                        ID = aType.EVENTTYPECODE,
                        Name = aType.EVENTTYPENAME
                    });
                }
            }
        }

        /// <summary>
        /// Returns the population centric IndexedEventTypeList. It resets/sets it if it is not 
        /// already set.
        /// </summary>
        /// <param name="resetList">Resets the list if true.</param>
        /// <returns></returns>
        public ObservableCollection<IndexedNameListItem> GetEventTypeList(bool resetList = false)
        {
            // A reset always ends with a new collection, because the old one is emptied and nulled
            // before rebuilding; anyone still holding the old reference keeps an empty list.
            if (resetList)
            {
                IndexedEventTypeList?.Clear();
                IndexedEventTypeList = null;
                SetupIndexedEventTypeList();
            }
            else if (IndexedEventTypeList == null)
            {
                SetupIndexedEventTypeList();
            }

            return IndexedEventTypeList;
        }
        /// <summary>
        /// This can be used if there are special cases where an event type was specifically
        /// set and you need the EventTypeCode.
        /// </summary>
        /// <param name="evtName"></param>
        /// <returns></returns>
        public long? GetEventTypeCode(string evtName)
        {
            long? rtn;
            // The list is not built here, so a lookup before SetupIndexedEventTypeList or
            // GetEventTypeList returns null.
            if (string.IsNullOrEmpty(evtName) || IndexedEventTypeList == null)
            {
                rtn = null;
                return rtn;
            }

            foreach (IndexedNameListItem it in IndexedEventTypeList)
            {
                // The name match ignores case and the first entry with that name wins; hidden
                // types are not in the list, so their names return null.
                if (string.Compare(evtName, it.Name, true) == 0)
                {
                    rtn = it.ID;
                    return rtn;
                }
            }

            return null;
        }

        /// <summary>
        /// Collects distinct positive role codes of place-type detail records, in first-seen order,
        /// from the first subject only. Both branches return after that subject, and the result is
        /// empty when it has no details or there are no subjects.
        /// </summary>
        private List<long> GetListPlaceRoles()
        {
            var rtn = new List<long>();
            foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
            {
                if (docSubj.DetailContentRecs.Count > 0)
                {
                    foreach (DOCUMENTDETAILSCONTENTVM detRec in docSubj.DetailContentRecs)
                    {
                        if (detRec.ISPLACETYPE)
                        {
                            if (detRec.ROLECODE.HasValue && detRec.ROLECODE > 0 && detRec.ROLECODE.HasValue)
                            {
                                long rcode = detRec.ROLECODE.Value;
                                if (!rtn.Contains(rcode))
                                {
                                    rtn.Add(rcode);
                                }
                            }
                        }
                    }
                    // run through the 1st DS because they're all the same.
                    return rtn;
                }
                else
                {
                    return rtn;
                }
            }

            return rtn;
        }

        /// <summary>
        /// Same first-subject scan as GetListPlaceRoles, but for detail records that are not place
        /// types.
        /// </summary>
        private List<long> GetListInfoRoles()
        {
            var rtn = new List<long>();
            foreach (DocumentSubjectModelVM docSubj in _DocDataVM.DocSubjects)
            {
                if (docSubj.DetailContentRecs.Count > 0)
                {
                    foreach (DOCUMENTDETAILSCONTENTVM detRec in docSubj.DetailContentRecs)
                    {
                        if (detRec.ISPLACETYPE == false)
                        {
                            if (detRec.ROLECODE.HasValue && detRec.ROLECODE > 0 && detRec.ROLECODE.HasValue)
                            {
                                long rcode = detRec.ROLECODE.Value;
                                if (!rtn.Contains(rcode))
                                {
                                    rtn.Add(rcode);
                                }
                            }
                        }
                    }
                    // run through the 1st DS because they're all the same.
                    return rtn;
                }
                else
                {
                    return rtn;
                }
            }

            return rtn;
        }

        /// <summary>
        /// Returns the first common record for the info type: lookup values give VALUESTRING,
        /// others VALUE, and null text comes back empty. No match also gives an empty string.
        /// </summary>
        private string GetCommonStringForInfoType(long infoTypeCode)
        {
            foreach (DOCUMENTCOMMONCONTENTVM comrec in _DocDataVM.CommonContentRecs)
            {
                if (comrec.INFOTYPECODE == infoTypeCode)
                {
                    if (comrec.VALUETYPE == EInfoValueType.LookupValue)
                    {
                        if (comrec.VALUESTRING != null)
                            return comrec.VALUESTRING;
                        else return "";
                    }

                    if (comrec.VALUE != null)
                        return comrec.VALUE;
                    return "";
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Same first-match search, but it always reads VALUE whatever the value type.
        /// </summary>
        private string GetCommonValueForInfoType(long infoTypeCode)
        {
            foreach (DOCUMENTCOMMONCONTENTVM comrec in _DocDataVM.CommonContentRecs)
            {
                if (comrec.INFOTYPECODE == infoTypeCode)
                {
                    if (comrec.VALUE != null) 
                        return comrec.VALUE;
                    return "";
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// For an integer or lookup record, VALUE is parsed; if that fails, the search moves on to
        /// a later record with the same code. A record of any other type ends the search with 0.
        /// Example: two integer records holding "x" then "7" give 7.
        /// </summary>
        private int GetCommonIntForInfoType(long infoTypeCode)
        {
            foreach (DOCUMENTCOMMONCONTENTVM comrec in _DocDataVM.CommonContentRecs)
            {
                if (comrec.INFOTYPECODE == infoTypeCode)
                {
                    if (comrec.VALUETYPE == EInfoValueType.Integer ||
                        comrec.VALUETYPE == EInfoValueType.LookupValue)
                    {
                        int i;
                        if (comrec.VALUE != null && int.TryParse(comrec.VALUE, out i))
                            return i;
                        // Errr. the record was not valid (or missing)
                        continue;
                    }

                    // Probably did not want an int but something else past in wants Value not ValueString
                    // in this case was boolean
                    return 0;
                }
            }

            return 0;
        }

        /// <summary>
        /// Only the exact text "1" counts as true; "true", "0" or a missing record give false.
        /// </summary>
        private bool GetBoolCommonString(long infoTypeCode)
        {
            string s = GetCommonValueForInfoType(infoTypeCode);
            return s == "1" ? true : false;
        }
        /// <summary>
        /// Collects the info type codes of every detail record whose role equals roleCode; a null
        /// role matches only records without one, and duplicates are kept.
        /// </summary>
        private List<long> GetListInfoTypesForRole(DocumentSubjectModelVM docSubj, long? roleCode)
        {
            var rtnList = new List<long>();
            foreach (var infoRec in docSubj.DetailContentRecs)
            {
                if (infoRec.ROLECODE == roleCode)
                {
                    rtnList.Add(infoRec.INFOTYPECODE);
                }
            }

            return rtnList;
        }

        /// <summary>
        /// returns the string of the value string for that infoTypeCode, and role in the DocSubj's
        /// DetailContentRecs.
        /// </summary>
        /// <param name="docSubj"></param>
        /// <param name="infoTypeCode"></param>
        /// <param name="roleCode"></param>
        /// <returns></returns>
        private string GetDetailStringForInfoType(DocumentSubjectModelVM docSubj, long infoTypeCode, long? roleCode = null)
        {
            // A role of 0 is treated as no role, so 0 and null both select records whose ROLECODE
            // is null.
            if (roleCode == 0)
            {
                roleCode = null;
            }

            // The first record matching both code and role decides: lookup values return
            // VALUESTRING, others VALUE, and null text comes back empty.
            foreach (DOCUMENTDETAILSCONTENTVM info in docSubj.DetailContentRecs)
            {
                if (info.INFOTYPECODE == infoTypeCode)
                {
                    long? c = info.ROLECODE;
                    if (c == roleCode)
                    {
                        if (info.VALUETYPE == EInfoValueType.LookupValue)
                        {
                            if (info.VALUESTRING != null)
                                return info.VALUESTRING;
                            return "";
                        }

                        if (info.VALUE != null)
                            return info.VALUE;
                        return "";
                    }
                }
            }

            return "";
        }

        /// <summary>
        /// returns the string of the VALUE string for that infoTypeCode, and role in the DocSubj's
        /// DetailContentRecs.
        /// </summary>
        /// <param name="docSubj"></param>
        /// <param name="infoTypeCode"></param>
        /// <param name="roleCode"></param>
        /// <returns></returns>
        private string GetDetailValueForInfoType(DocumentSubjectModelVM docSubj, long infoTypeCode,
                                                 long? roleCode = null)
        {
            // Unlike GetDetailStringForInfoType, roleCode 0 is not mapped to null here, so 0
            // matches only records stored with role 0, and VALUE is read even for lookup values.
            foreach (DOCUMENTDETAILSCONTENTVM info in docSubj.DetailContentRecs)
            {
                if (info.INFOTYPECODE == infoTypeCode)
                {
                    long? c = info.ROLECODE;
                    if (c == roleCode)
                    {
                        if (info.VALUE != null)
                            return info.VALUE;
                        return "";
                    }
                }
            }

            return "";
        }

        /// <summary>
        /// Reads the role-less record's VALUE and treats only "1" as true.
        /// </summary>
        private bool GetBoolDetailString(DocumentSubjectModelVM docSubj, long infoTypeCode)
        {
            string s = GetDetailValueForInfoType(docSubj, infoTypeCode);
            return s == "1" ? true : false;
        }

        /// <summary>
        /// Parses the role-less record's text, which for a lookup value is VALUESTRING; empty or
        /// non-numeric text gives 0.
        /// </summary>
        private int GetIntDetailString(DocumentSubjectModelVM docSubj, long infoTypeCode)
        {
            int i;
            if (int.TryParse(GetDetailStringForInfoType(docSubj, infoTypeCode), out i))
            {
                return i;
            }
            else return 0;
        }
        /// <summary>
        /// Reads the common VALUE for the info type and returns 0 when it is empty or not an
        /// integer.
        /// </summary>
        private int GetIntCommonValue(DocumentSubjectModelVM docSubj, long infoTypeCode)
        {
            int i;
            if (string.IsNullOrEmpty(GetCommonValueForInfoType(infoTypeCode)))
            {
                return 0;
            }

            if (int.TryParse(GetCommonValueForInfoType(infoTypeCode), out i))
            {
                return i;
            }
            else
            {
                return 0;
            }
        }
        /// <summary>
        /// Like GetIntDetailString but parses VALUE rather than VALUESTRING; empty or non-numeric
        /// text gives 0.
        /// </summary>
        private int GetIntDetailValue(DocumentSubjectModelVM docSubj, long infoTypeCode)
        {
            int i;
            string s = GetDetailValueForInfoType(docSubj, infoTypeCode);
            if (string.IsNullOrEmpty(s))
            {
                return 0;
            }

            if (int.TryParse(s, out i))
            {
                return i;
            }
            else
            {
                return 0;
            }
        }
    }
}
