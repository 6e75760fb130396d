/*
 * Parses free-form genealogical date text into a model with a front date and a back date plus
 * sortable YYYYMMDD strings, and formats the parsed parts back into display or GEDCOM text. Parse
 * upper-cases the text and strips leading zeros, GEDCOM calendar escapes, question marks and BC/AD
 * markers. It then normalizes dashes and punctuation, splits the text into tokens and classifies
 * each one into the parallel lists dateParts, PartTypes and PartValues, tracking the front date
 * before any separator word and the back date after it. ParseSingle decodes each half's numbers,
 * and CodeDate writes them into Dates[0] or Dates[1] and returns eight-digit codes from which
 * Parse derives SortDate, StartingMatchDate and EndingMatchDate. FormatDate rebuilds text from
 * Dates, Modifier, Qualifier and DateType, so Parse must run on a text before FormatDate describes
 * it; ParseSingle also sets the NumMonths and MaxDaysInMonth limits that CodeDate reads
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Fenvalix.DataAccess;
using System.Globalization;
using System.Text.RegularExpressions;


namespace Fenvalix.DataService
{
    /// <summary>
    /// Holds one parsed date value. After Clear, Dates always has two slots: Dates[0] is the front
    /// date and Dates[1] the back date of a range or a date given only after a modifier.
    /// </summary>
    public class DateField : DateFieldModelVM
    {
        /// <summary>
        /// Outcome of the last Parse. ParseSingle sets it when a number is zero, cannot be placed,
        /// forms a bad dual year or leaves month and day ambiguous.
        /// </summary>
        public enum DateFormatMsgs
        {
            Valid,
            ZeroValue,
            UnidentifiedValue,
            InvalidDualDate,
            AmbiguousMonthDday
        }

        /// <summary>
        /// Role of each token. Parse starts every token at Unidentified and assigns the word and
        /// punctuation kinds; ParseSingle later turns Digits tokens into Year, Day, Month or
        /// DigitsDblDate.
        /// </summary>
        private enum DatePartType
        {
            Ignore,
            Unidentified,
            Qualifier,
            Modifier,
            Separator,
            Slash,
            Period,
            Quarter,
            Digits,
            DigitsDblDate,
            Day,
            MonthName,
            Month,
            Year
        }
        private IConfigService _ConfigService;
        private IFenvalixDialogService _DialogService;
        /// <summary>
        /// Reset to Valid only when Parse gets non-empty text, so parsing an empty string leaves
        /// the previous status in place.
        /// </summary>
        public DateFormatMsgs DateFormatStatus { get; set; }
        /// <summary>
        /// When true, ParseSingle reads an ambiguous pair such as 3 and 7 as month 3, day 7; when
        /// false, as day 3, month 7. It must be set before Parse runs.
        /// </summary>
        public bool USorder { get; set; }
        public EDateNameFormat ModifierFormat { get; set; }

        public EDateNameFormat MonthNameFormat { get; set; }

        public ECapsUseage CapsForMonth { get; set; }

        public ECapsUseage CapsForModifiers { get; set; }

        /// <summary>
        /// When set, FormatDate passes Qualifier and Modifier through GetGEDCOMModifier before
        /// looking up their strings.
        /// </summary>
        public bool UseGedcomModifiers { get; set; }

        /// <summary>
        /// One message per DateFormatMsgs value, in declaration order, with an empty string for
        /// Valid.
        /// </summary>
        public readonly string[] DateFormats =
        {
            "",  // No error
            "No day or month can not have value 0.",
            "Non-standard format.  Attempting to extract some values.",
            "Invalid dual date useage.",
            "Ambiguous date format (order of month and day values)"
        };
        
        /// <summary>
        /// Parallel lists with one entry per token of the last parsed text: the token, its role,
        /// and its number (digit value, month number, or a modifier enum value cast to int). Parse
        /// fills all three to the same length.
        /// </summary>
        private List<string> dateParts = new List<string>();
        private List<DatePartType> PartTypes = new List<DatePartType>();
        private List<int> PartValues = new List<int>();
        /// <summary>
        /// Limits used to tell days from months. ParseSingle sets them to 13 and 30 for the Hebrew
        /// calendar and to 12 and 31 otherwise, and CodeDate reads them afterwards.
        /// </summary>
        private int NumMonths = 12;
        private int MaxDaysInMonth = 31;
        /// <summary>
        /// Parses dateText using format options from configuration. USorder is set before Parse
        /// because ParseSingle reads it to order ambiguous month/day pairs. Parse clears Text and
        /// sets it again from its own argument, so the assignment just before it does not survive.
        /// In GEDCOM mode the name formats are forced to abbreviated, all-caps values.
        /// UseGedcomModifiers is set before FormatDate because FormatDate reads it. AcceptChanges
        /// runs last, once StoredFormat holds the formatted text.
        /// </summary>
        public DateField(string dateText, IConfigService configSvc, IFenvalixDialogService dialogSvc, bool initForGEDCOM = false) : base(new DateFieldModel() { Dates = new List<DateModel>() })
        {
            _ConfigService = configSvc;
            _DialogService = dialogSvc;
            this.Clear();
            ModifierFormat = _ConfigService.GetOptions().DateModifierFormat;
            MonthNameFormat = _ConfigService.GetOptions().MonthNameFormat;
            if(_ConfigService.GetOptions().ShowMonthAllCaps)
                CapsForMonth = ECapsUseage.AllCaps;
            else
                CapsForMonth = ECapsUseage.ProperName;
            CapsForModifiers = _ConfigService.GetOptions().DateModifierCaps;
            USorder = _ConfigService.GetOptions().USDateOrder;
            Text = dateText;
            Parse(dateText);
            UseGedcomModifiers = initForGEDCOM;
            if (initForGEDCOM)
            {
                ModifierFormat =    EDateNameFormat.Abbreviated;
                MonthNameFormat =   EDateNameFormat.Abbreviated; ;
                CapsForMonth =      ECapsUseage.AllCaps;
                CapsForModifiers =  ECapsUseage.AllCaps;
                StoredFormat = FormatDate(ModifierFormat, MonthNameFormat, CapsForMonth, CapsForModifiers);
            }
            else
            {
                StoredFormat = FormatDate(ModifierFormat, MonthNameFormat, CapsForMonth, CapsForModifiers);
            }
            AcceptChanges();
        }
        
        /// <summary>
        /// Parses the same way as the first constructor, but the caller chooses the name formats
        /// and capitalization; only the date order comes from configuration. Here initForGEDCOM
        /// only switches the modifier mapping and does not override the given formats.
        /// </summary>
        public DateField(string dateText, IConfigService configSvc, IFenvalixDialogService dialogSvc, EDateNameFormat monthFmt, EDateNameFormat modifierFmt, ECapsUseage mnCaps, ECapsUseage modCaps, bool initForGEDCOM = false) : base(new DateFieldModel() { Dates = new List<DateModel>() })
        {
            _ConfigService = configSvc;
            _DialogService = dialogSvc;
            this.Clear();
            ModifierFormat = modifierFmt;
            MonthNameFormat = monthFmt;
            CapsForMonth = mnCaps;
            CapsForModifiers = modCaps;
            USorder = _ConfigService.GetOptions().USDateOrder;
            Text = dateText;
            this.Parse(dateText);
            UseGedcomModifiers = initForGEDCOM;
            StoredFormat = FormatDate(ModifierFormat, MonthNameFormat, CapsForMonth, CapsForModifiers);
            AcceptChanges();
        }
        
        /// <summary>
        /// Wraps an already parsed model without calling Parse or FormatDate. Dates, the match
        /// codes and StoredFormat are whatever dfmodel holds, and only the formatting options are
        /// loaded. GetFormatedText builds the text later if StoredFormat is empty or the model
        /// reports changes.
        /// </summary>
        public DateField(DateFieldModel dfmodel, IConfigService configSvc, IFenvalixDialogService dialogSvc) : base(dfmodel)
        {
            _ConfigService = configSvc;
            _DialogService = dialogSvc;
            ModifierFormat = _ConfigService.GetOptions().DateModifierFormat;
            MonthNameFormat = _ConfigService.GetOptions().MonthNameFormat;
            if (_ConfigService.GetOptions().ShowMonthAllCaps)
                CapsForMonth = ECapsUseage.AllCaps;
            else
                CapsForMonth = ECapsUseage.ProperName;
            CapsForModifiers = _ConfigService.GetOptions().DateModifierCaps;
            USorder = _ConfigService.GetOptions().USDateOrder;
        }

        /// <summary>
        /// Returns the preferred YYYYMMDD code, which is 00000000 when nothing could be parsed.
        /// </summary>
        public string GetSortValue()
        {
            return this.SortDate;
        }

        public bool TestMatch(string constrainingStr)
        {
            return false;
        }

        /// <summary>
        /// Reparses in place and refreshes StoredFormat with the current options; AcceptChanges is
        /// not called here.
        /// </summary>
        public void ResetDate(string aDate)
        {
            this.Clear();
            Parse(aDate);
            StoredFormat = FormatDate(ModifierFormat, MonthNameFormat, CapsForMonth, CapsForModifiers);
        }

        /// <summary>
        /// Returns the three codes joined by '~' in the order sort, start, end. An ambiguous
        /// 3/7/1850 read in US order gives 18500307~18500307~18500703. StoredFormat is emptied so
        /// that GetFormatedText rebuilds it on its next call.
        /// </summary>
        public string ParseDate(string aDate)
        {
            this.Clear();
            Parse(aDate);
            StoredFormat = "";
            if (string.IsNullOrEmpty(this.SortDate))
                return "";
            return this.SortDate + "~" + this.StartingMatchDate + "~" + this.EndingMatchDate;
        }

        public string ParseDate(string aDay, long aMonth, string aYear)
        {
            // With no month and no year, the day string alone is parsed as the full date text.
            if (aMonth <= 0 && string.IsNullOrEmpty(aYear) && !string.IsNullOrEmpty(aDay))
                return ParseDate(aDay);
            // Otherwise a year is required. The pieces are joined as day, English month
            // abbreviation and year, then parsed like typed text; without a year the result is
            // empty.
            if (!string.IsNullOrEmpty(aYear))
            {
                string monName = ClzDateResources.GetMonthAbbr((int) aMonth, EDateLanguage.English_US);
                return ParseDate(aDay + " " + monName + " " + aYear);
            }
            return "";
        }

        /// <summary>
        /// Rebuilds the cached text when the model reports changes or when nothing is cached yet.
        /// </summary>
        public string GetFormatedText()
        {
            if (IsChanged || string.IsNullOrEmpty(StoredFormat))
                StoredFormat = FormatDate(ModifierFormat, MonthNameFormat, CapsForMonth, CapsForModifiers);
            return StoredFormat;
        }

        /// <summary>
        /// Builds the GEDCOM form on demand and leaves StoredFormat untouched. Modifiers use the
        /// GEDCOM mapping only if UseGedcomModifiers is set.
        /// </summary>
        public string GetGEDCOMText()
        {
            return FormatDate(EDateNameFormat.Abbreviated, EDateNameFormat.Abbreviated, ECapsUseage.AllCaps, ECapsUseage.AllCaps);
        }
        #region Date Parsing

        /// <summary>
        /// Resets to the empty state. Two fresh slots are created so that Dates[0] and Dates[1]
        /// exist for the parser. The type becomes dtUnknown, the modifiers are cleared, the token
        /// lists are emptied, and the match range is set to its widest span, from 00000000 to
        /// 99999999.
        /// </summary>
        private void Clear()
        {
            this.Dates.Clear();
            this.Dates.Add(new DateModelVM(new DateModel()));
            this.Dates.Add(new DateModelVM(new DateModel()));
            this.DateType = EDateType.dtUnknown;
            this.Text = "";
            this.SortDate = "00000000";
            this.StartingMatchDate = "00000000";
            this.EndingMatchDate = "99999999";
            this.Qualifier = EDateModifier.dmNone;
            this.Modifier = EDateModifier.dmNone;
            dateParts.Clear();
            PartTypes.Clear();
            PartValues.Clear();
        }

        /// <summary>
        /// Removes a marker match that was found in the text padded with one space on each side.
        /// The match includes one non-letter boundary character at each end, and its padded index
        /// equals the unpadded index of its first inner character. Removing Length - 2 characters
        /// there therefore drops only the marker: for 100 BC the padded match is ' BC ' at index 4,
        /// and Remove(4, 2) leaves 100.
        /// </summary>
        private string CutMatch(string aString, string aMatch, int aIndex)
        {
            return aString.Remove(aIndex, aMatch.Length - 2).Trim();
        }
        /// <summary>
        /// Inserts a space at each boundary between a digit and a non-digit unless either side is
        /// already a space, so 5JAN1850 becomes 5 JAN 1850 and 12TH becomes 12 TH. The last
        /// character has no successor and is appended after the loop.
        /// </summary>
        private string SplitCharsAndNums(string text)
        {
            StringBuilder sb = new StringBuilder();

            if (string.IsNullOrEmpty(text)) return string.Empty;
            for (int i = 0; i < text.Length - 1; ++i)
            {
                if ((!char.IsDigit(text[i]) && char.IsDigit(text[i + 1])) ||
                     (char.IsDigit(text[i]) && !(char.IsDigit(text[i + 1]))))
                {
                    sb.Append(text[i]);
                    if (text[i] != ' ' && text[i + 1] != ' ')
                    {
                        sb.Append(" ");
                    }
                }
                else
                {
                    sb.Append(text[i]);
                }
            }
            sb.Append(text[text.Length - 1]);
            return sb.ToString();
        }
        /// <summary>
        /// Fills Dates, DateType, Modifier, Qualifier, Calendar and the three match codes from free
        /// text in three stages. First the string is normalized. Next each token is classified
        /// while the positions of the front and back dates are tracked. Finally ParseSingle decodes
        /// each half, and the codes are combined into SortDate, StartingMatchDate and
        /// EndingMatchDate.
        /// </summary>
        private void Parse(string aDate)
        {
            string theDate;
            EDateModifier eOtherModifier = EDateModifier.dmNone;
            string prefixPhrase = "";
            Clear();
            DateSource = EDateSource.None;
            // Empty input keeps the cleared state with type dtUnknown.
            if (string.IsNullOrEmpty(aDate)) return;
            
            Text = aDate;
            DateFormatStatus = DateFormatMsgs.Valid;
            theDate = aDate.ToUpper();
            // Leading zeros are dropped one at a time. A string made only of zeros becomes empty
            // and returns below as if nothing had been entered.
            while (theDate.StartsWith("0"))
            {
                if (theDate.Length > 1)
                {
                    theDate = theDate.Substring(1);
                }
                else
                    theDate = "";
            }
            theDate = theDate.TrimStart();
            if (string.IsNullOrEmpty(theDate)) return;
            // A recognized prefix phrase makes the whole entry a phrase and stops parsing, so both
            // dates keep zeros and the match range stays at its widest.
            if(ClzDateResources.IsPrefixPhrase(theDate, ref eOtherModifier, ref prefixPhrase))
            {
                DateType = EDateType.dtPhrase;
                Modifier = eOtherModifier;
                return;
            }
            // The GEDCOM calendar escape is removed so it does not become a token. Only the first
            // escape found in this order is handled, and text without one is treated as Gregorian.
            if(theDate.IndexOf("@#DGREGORIAN@") >= 0)
            {
                this.Calendar = EDateCalendar.dcGregorian;
                theDate = theDate.Replace("@#DGREGORIAN@", "").Trim();
            }
            else if (theDate.IndexOf("@#DJULIAN@") >= 0)
            {
                this.Calendar = EDateCalendar.dcJulian;
                theDate = theDate.Replace("@#DJULIAN@", "").Trim();
            }
            else if (theDate.IndexOf("@#DHEBREW@") >= 0)
            {
                this.Calendar = EDateCalendar.dcHebrew;
                theDate = theDate.Replace("@#DHEBREW@", "").Trim();
            }
            else if (theDate.IndexOf("@#DFRENCH R@") >= 0)
            {
                this.Calendar = EDateCalendar.dcFrench;
                theDate = theDate.Replace("@#DFRENCH R@", "").Trim();
            }
            else
            {
                this.Calendar = EDateCalendar.dcGregorian;
            }
            
            // StripQuestion only records the qualifier, because its argument is passed by value;
            // the question marks themselves are removed on the next line.
            StripQuestion(theDate);
            if (Qualifier == EDateModifier.Question)
            {
                theDate = theDate.Replace("?", "");
            }
            // The lowercase word produced here is upper-cased again inside ParseBCAD, which runs
            // next, so it reaches the token checks as AND.
            theDate = theDate.Replace(" & ", " and ");
            // BC and AD markers are removed, and the BC flags set, before punctuation is split
            // into tokens.
            ParseBCAD(ref theDate);
            theDate = theDate.Replace("--", "-");
            // Any Unicode dash punctuation becomes a plain hyphen, so that the count below sees
            // every dash.
            theDate = Regex.Replace(theDate, "\\p{Pd}", "-");
            Regex rx = new Regex("-");
            // A single hyphen, as in 1850-1860, becomes the standalone word HYPHEN for the
            // separator checks. With two or more hyphens, as in 1850-03-12, all of them become
            // periods on the next line.
            if(rx.Matches(theDate).Count == 1) //  Don't convert to a period if there are multiple hyphens in the string.
            {
                theDate = theDate.Replace("-", " HYPHEN ");
            }
            // Commas are dropped, and periods and slashes are padded with spaces so each becomes
            // its own token; 1850-03-12 ends up as 1850 . 03 . 12.
            theDate = theDate.Replace("-", ".");
            theDate = theDate.Replace(",", "");
            theDate = theDate.Replace(".", " . ");
            theDate = theDate.Replace("/", " / ");

            // Each pass collapses one level of space runs, which covers the doubled spaces left by
            // the padding above.
            theDate = theDate.Replace("   ", " ");
            theDate = theDate.Replace("  ", " ");

            theDate = this.SplitCharsAndNums(theDate);
            // Every token starts as Unidentified with value 0, which keeps the three lists the
            // same length.
            this.dateParts = theDate.Trim().Split(' ').ToList();
            this.PartTypes.Clear();
            this.PartValues.Clear();
            for (int i = 0; i < this.dateParts.Count; i++)
            {
                this.PartTypes.Add(DatePartType.Unidentified);
                this.PartValues.Add(0);
            }
            // Token positions for the two halves, where -1 means not seen. EndDDIndex and
            // StartMMIndex hold the first digits token and the month name before the separator.
            // SepIndex holds the separator. EndMMIndex and StartDDIndex hold the first digits
            // token and the month name after it. Phrase records that a modifier or separator was
            // found, and that is what makes the back half get parsed.
            int EndDDIndex = -1;
            int EndMMIndex = -1;
            int SepIndex = -1;
            int StartDDIndex = -1;
            int StartMMIndex = -1;
            bool Phrase = false;
            string element;
            // Each date starts as Strict; a modifier, a separator, a quarter mark or an unknown
            // word can change this inside the loop.
            DateType = EDateType.Strict;
            for (int i = 0; i < this.dateParts.Count; i++)
            {
                element = dateParts[i].Trim();
                int intvalue = 0;
                EDateLanguage language = EDateLanguage.English_US;
                // Tokens before any separator build the front date and may set Modifier, DateType
                // and SepIndex.
                if (SepIndex < 0)
                {
                    EDateModifier eModifier = EDateModifier.dmNone;
                    // The first digits token marks where the front date's numbers begin.
                    if (ClzDateResources.IsDigitsOnly(element))
                    { 
                        if (EndDDIndex < 0)
                            EndDDIndex = i;
                        PartTypes[i] = DatePartType.Digits;
                        PartValues[i] = Int32.Parse(element);
                    }
                    else if (element == "Q")
                    {
                        // A Q token makes the date Fuzzy, and FormatDate then prints Q just before
                        // the year.
                        this.DateType = EDateType.Fuzzy;
                        PartTypes[i] = DatePartType.Quarter;
                    }
                    else if (element == "/")
                    {
                        PartTypes[i] = DatePartType.Slash;
                    }
                    else if (element == ".")
                    {
                        PartTypes[i] = DatePartType.Period;
                    }
                    else if ((StartMMIndex < 0) && (ClzDateResources.IsMonth(element, ref intvalue, ref language)))
                    {
                        // Only the first month name in the front half is taken. A later one falls
                        // through to the word checks below and, unless it matches one of them,
                        // ends up in the final branch.
                        StartMMIndex = i;
                        PartTypes[i] = DatePartType.MonthName;
                        PartValues[i] = intvalue;
                    }
                    else if ((ClzDateResources.IsModifier(element, EDateModifier.dmAbout, ref eModifier)) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmBetween, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.BTW, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmCirca, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmBefore, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmEstimated, ref eModifier))    //modifier
                        {
                            // A modifier word sets Modifier and marks a phrase. Before and
                            // estimated make a fuzzy range; about, circa, between and BTW make a
                            // strict one.
                            Phrase = true;
                            this.Modifier = eModifier;
                            switch (eModifier)
                            {
                                case EDateModifier.dmBefore:
                                case EDateModifier.dmEstimated:
                                    this.DateType = EDateType.Range_Fuzzy;
                                    break;
                                case EDateModifier.dmTo:
                                case EDateModifier.dmAfter:
                                case EDateModifier.dmOr:
                                    this.DateType = EDateType.Range_Fuzzy;
                                    break;
                                case EDateModifier.dmCirca:
                                case EDateModifier.dmAbout:
                                    this.DateType = EDateType.Range_Strict;
                                    break;
                                case EDateModifier.dmBetween:
                                case EDateModifier.BTW:
                                    this.DateType = EDateType.Range_Strict;
                                    break;
                            }
                            PartTypes[i] = DatePartType.Modifier;
                            PartValues[i] = (int)eModifier;
                        }
                    else if ((ClzDateResources.IsModifier(element, EDateModifier.dmAnd, ref eModifier)) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmHyphen, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.MAR, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmTo, ref eModifier) ||
                              ClzDateResources.IsModifier(element, EDateModifier.dmOr, ref eModifier))    //separator
                    {
                        // A separator word divides the text, and later tokens go to the back date.
                        // It becomes Modifier only if no modifier word came first, which lets the
                        // cases below tell a bare X TO Y apart from forms such as BEF X TO Y or
                        // BTW X AND Y.
                        if (this.Modifier == EDateModifier.dmNone)
                            this.Modifier = eModifier;
                        SepIndex = i;
                        Phrase = true;
                        switch (eModifier)
                        {
                            case EDateModifier.dmTo:
                            case EDateModifier.dmOr:
                                this.DateType = EDateType.Range_Fuzzy;
                                // After a before modifier, TO turns the range into dmAfter. After
                                // BTW the combination contradicts itself, so it is logged and
                                // marked Undetermined.
                                if (this.Modifier == EDateModifier.dmBefore)
                                    this.Modifier = EDateModifier.dmAfter;
                                else if (this.Modifier == EDateModifier.BTW)
                                {
                                    LogUtil.Log("Contradicting date formats used:  Between X TO Y", ELogPriority.Warning);
                                    DateType = EDateType.Undetermined;
                                }
                                break;
                            // MAR between two dates gives an Either date, which FormatDate prints
                            // as X OR Y.
                            case EDateModifier.MAR:
                                this.DateType = EDateType.Either;
                                break;
                            case EDateModifier.dmAnd:
                                // AND makes a strict range. With no modifier in front, Modifier is
                                // dmAnd itself, and the form is logged as questionable and marked
                                // Undetermined.
                                this.DateType = EDateType.Range_Strict;
                                if (this.Modifier == EDateModifier.BTW)
                                    this.DateType = EDateType.Range_Strict;
                                else if(this.Modifier == EDateModifier.dmAnd)
                                {
                                    LogUtil.Log("Questionable date format,  X AND Y", ELogPriority.Warning);
                                    DateType = EDateType.Undetermined;                                    
                                }
                                break;
                            // The hyphen token is rewritten in dateParts to match the form it
                            // stands for: TO after before, and AND after BTW. With no modifier in
                            // front, Modifier is dmHyphen. It becomes dmAfter when digits came
                            // before the hyphen and dmTo when they did not, and the token is
                            // rewritten as TO. The stored part value follows the rewrite.
                            case EDateModifier.dmHyphen:
                                if (this.Modifier == EDateModifier.dmBefore)
                                {
                                    this.dateParts[i] = "TO";
                                    this.Modifier = EDateModifier.dmAfter;
                                    eModifier = EDateModifier.dmTo;
                                    this.DateType = EDateType.Range_Fuzzy;
                                } 
                                else if (this.Modifier == EDateModifier.BTW)
                                {
                                    this.dateParts[i] = "AND";
                                    eModifier = EDateModifier.dmAnd;
                                    this.DateType = EDateType.Range_Strict;
                                }
                                else if (this.Modifier == EDateModifier.dmHyphen)
                                {
                                    if (EndDDIndex >= 0)
                                        this.Modifier = EDateModifier.dmAfter;
                                    else
                                        this.Modifier = EDateModifier.dmTo;
                                    this.dateParts[i] = "TO";
                                    eModifier = this.Modifier;
                                    this.DateType = EDateType.Range_Fuzzy;
                                }
                                else
                                    DateType = EDateType.Range_Fuzzy;
                                break;
                        }
                        PartTypes[i] = DatePartType.Separator;
                        PartValues[i] = (int)eModifier;
                    }
                    else if (ClzDateResources.IsModifier(element, EDateModifier.BC, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.BCE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.AD, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.CE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.HBE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.HAE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.AH, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.Question, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.AZ, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.BZ, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.OS, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.NS, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.SACC, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.RC, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.SR, ref eModifier))  //qualifier
                    {
                        // Qualifier words set Qualifier. An ordinal suffix TH, ST, ND or RD that
                        // matched one of these checks is ignored instead of being taken as a
                        // qualifier.
                        if(i > EndDDIndex)
                        {
                            switch(element)
                            {
                                case "TH":
                                case "ST":
                                case "ND":
                                case "RD":
                                    PartTypes[i] = DatePartType.Ignore;
                                    PartValues[i] = 0;
                                    continue;
                            }
                        }
                        PartTypes[i] = DatePartType.Qualifier;
                        PartValues[i] = (int)eModifier;
                        this.Qualifier = eModifier;
                    }
                    else
                    {
                        // Any other word is ignored. Unless it is an ordinal suffix, it discards
                        // everything gathered so far, including the modifier, the separator and
                        // any question-mark qualifier. It also marks the date Undetermined, so
                        // FormatDate echoes the text in parentheses unless a later token sets
                        // DateType again. Tokens already classified keep their PartTypes.
                        PartTypes[i] = DatePartType.Ignore; 
                        PartValues[i] = 0;
                        if (i <= EndDDIndex || (element != "TH" && element != "ST" && element != "ND" && element != "RD"))
                        {
                            EndDDIndex = -1;
                            StartMMIndex = -1;
                            EndMMIndex = -1;
                            StartDDIndex = -1;
                            SepIndex = -1;
                            Modifier = EDateModifier.dmNone;
                            Qualifier = EDateModifier.dmNone;
                            Phrase = false;
                            this.DateType = EDateType.Undetermined;
                        }
                    }
                }
                else  //SepIndex >= 0
                {
                    // After the separator, tokens build the back date. Modifier and separator
                    // words are not checked here, so a second one reaches the final branch unless
                    // it matches a qualifier.
                    EDateModifier eModifier = EDateModifier.dmNone;
                    if (ClzDateResources.IsDigitsOnly(element))
                    {
                        if (EndMMIndex < 0)
                            EndMMIndex = i;
                        PartTypes[i] = DatePartType.Digits;
                        PartValues[i] = Int32.Parse(element);
                    }                    
                    else if (element == "Q")
                    {
                        this.DateType = EDateType.Fuzzy;
                        PartTypes[i] = DatePartType.Quarter;
                    }
                    else if (element == "/")
                    {
                        PartTypes[i] = DatePartType.Slash;
                    }
                    else if (element == ".")
                    {
                        PartTypes[i] = DatePartType.Period;
                    }
                    else if ((StartDDIndex < 0) && (ClzDateResources.IsMonth(element, ref intvalue, ref language)))
                    {
                        StartDDIndex = i;
                        PartTypes[i] = DatePartType.MonthName;
                        PartValues[i] = intvalue;
                    }
                    else if (ClzDateResources.IsModifier(element, EDateModifier.BC, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.BCE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.AD, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.CE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.HBE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.HAE, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.AH, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.Question, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.AZ, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.BZ, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.OS, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.NS, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.SACC, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.RC, ref eModifier) ||
                             ClzDateResources.IsModifier(element, EDateModifier.SR, ref eModifier))
                    {
                        PartTypes[i] = DatePartType.Qualifier;
                        PartValues[i] = (int)eModifier;
                        Qualifier = eModifier;
                    }
                    else
                    {
                        PartTypes[i] = DatePartType.Ignore;
                        PartValues[i] = 0;
                        // An unknown word here resets only the back-half positions and Qualifier
                        // and marks the date Undetermined; the front half and Modifier are kept.
                        if (i <= EndMMIndex || (element != "TH" && element != "ST" && element != "ND" && element != "RD"))
                        {
                            EndMMIndex = -1;
                            StartDDIndex = -1;
                            Qualifier = EDateModifier.dmNone;
                            this.DateType = EDateType.Undetermined;
                        }
                    }
                }
            }
            // For TO, OR, circa and about, positions are moved from the front to the back when the
            // back lacks them. If the back has no digits, the front's first digits index moves
            // there; if it has no month name, the front's month name moves there. For ABT 1850
            // this leaves the front empty, and 1850 is parsed as the back date.
            int FormUntilIndex = -1;
            int FormBeginIndex = -1;
            int ToUntilIndex = -1;
            int ToBeginIndex = -1;
            switch (Modifier)
            {
                case EDateModifier.dmTo:
                case EDateModifier.dmOr:
                case EDateModifier.dmCirca:
                case EDateModifier.dmAbout:
                    if (EndMMIndex == -1 && EndDDIndex >= 0)
                    {
                        EndMMIndex = EndDDIndex;
                        EndDDIndex = -1;
                    }
                    if (StartDDIndex == -1 && StartMMIndex >= 0)
                    {
                        StartDDIndex = StartMMIndex;
                        StartMMIndex = -1;
                    }
                    break;
                // For an AND with no BTW in front, back digits tokens from EndMMIndex up to but
                // not including the last token are set to Ignore, as is the back month name. The
                // date then falls back to Undetermined with no modifier and no back half.
                case EDateModifier.dmAnd:
                    if(EndMMIndex >= 0)
                    {
                        for(int x = EndMMIndex; x < PartTypes.Count-1; x++)
                        {
                            if (PartTypes[x] == DatePartType.Digits)
                                PartTypes[x] = DatePartType.Ignore;
                        }
                        EndMMIndex = -1;
                    }
                    if (StartDDIndex >= 0)
                    {
                        PartTypes[StartDDIndex] = DatePartType.Ignore;
                        StartDDIndex = -1;
                    }
                    Modifier = EDateModifier.dmNone;
                    DateType = EDateType.Undetermined;
                    Phrase = false;
                    break;
            }

            // The front date starts at the earlier of its first digits token and its month name.
            // It ends just before the separator, or at the last token when there is no separator
            // or the separator is the first token.
            if (EndDDIndex >= 0)
            {
                FormBeginIndex = EndDDIndex;
                if (StartMMIndex >= 0 && StartMMIndex < FormBeginIndex)
                    FormBeginIndex = StartMMIndex;
            }
            else
                FormBeginIndex = StartMMIndex;
            if (SepIndex > 0)
            {
                FormUntilIndex = SepIndex - 1;
            }
            else
                FormUntilIndex = dateParts.Count - 1;

            // The back date starts at the earlier of its first digits token and its month name and
            // always runs to the last token. It stays at -1 when neither was seen, and ParseSingle
            // then returns 00000000.
            if (EndMMIndex >= 0)
            {
                ToBeginIndex = EndMMIndex;
                if (StartDDIndex >= 0 && StartDDIndex < ToBeginIndex)
                    ToBeginIndex = StartDDIndex;
            }
            else
                ToBeginIndex = StartDDIndex;
            ToUntilIndex = this.dateParts.Count - 1;

            bool bDbl = Dates[0].Doubled;
            // ParseSingle returns one code, two codes (a year and the next year) for a dual date,
            // or three codes for an ambiguous month/day pair; the first comma tells which.
            string dtOne = this.ParseSingle(FormBeginIndex, FormUntilIndex, 0, ref bDbl);
            Dates[0].Doubled = bDbl;
            int indexComma = dtOne.IndexOf(",");
            if (indexComma == -1)
            {
                // A single code is used for both sort and start. The end is left at its widest for
                // a phrase with no back date, and equals the start otherwise.
                this.SortDate = dtOne;
                this.StartingMatchDate = dtOne;
                if (Phrase && ToBeginIndex == -1)
                    this.EndingMatchDate = "99999999";
                else
                    this.EndingMatchDate = dtOne;
            }
            else
            {
                // For a dual date, the first year gives the sort and start codes and the following
                // year gives the end.
                if (bDbl)
                {
                    string dt1 = dtOne.Substring(0, 8);
                    string dt2 = dtOne.Substring(indexComma + 1, 8);
                    this.SortDate = dt1;
                    this.StartingMatchDate = dt1;
                    this.EndingMatchDate = dt2;
                }
                else
                {
                    // For an ambiguous pair, the first code is the preferred reading and becomes
                    // the sort date. The second and third codes, each eight characters after a
                    // comma, set the start and the end. For 3/7/1850 in US order this gives
                    // 18500307 for sort and start and 18500703 for the end.
                    this.SortDate = dtOne.Substring(0, indexComma);
                    string soonest = dtOne.Substring(indexComma + 1, 8);
                    string latest = dtOne.Substring(indexComma + 10, 8);
                    this.StartingMatchDate = soonest;
                    this.EndingMatchDate = latest;
                }
            }
            // Zero parts of the end code are widened to 9s so that a partial date covers its whole
            // period: 18500000 becomes 18509999, and 18500300 becomes 18500399.
            if (this.EndingMatchDate == "00000000")
                this.EndingMatchDate = "99999999";
            if (this.EndingMatchDate.Substring(0, 4) == "0000")
                this.EndingMatchDate = "9999" + this.EndingMatchDate.Substring(4, 4);
            if (this.EndingMatchDate.Substring(4, 2) == "00")
                this.EndingMatchDate = this.EndingMatchDate.Substring(0, 4) + "99" + this.EndingMatchDate.Substring(6, 2);
            if (this.EndingMatchDate.Substring(6, 2) == "00")
                this.EndingMatchDate = this.EndingMatchDate.Substring(0, 6) + "99";


            // Only a date with a modifier or separator has a back half. Its code sets the end of
            // the match range and can fill gaps in the sort date.
            if (Phrase)
            {
                bDbl = Dates[1].Doubled;
                dtOne = this.ParseSingle(ToBeginIndex, ToUntilIndex, 1, ref bDbl);
                Dates[1].Doubled = bDbl;
                indexComma = dtOne.IndexOf(",");
                // A three-code answer for the back date marks the value unidentified; its second
                // code is still used as the end below.
                if (indexComma >= 0 && !bDbl)
                {
                    DateFormatStatus = DateFormatMsgs.UnidentifiedValue;
                }
                if (indexComma == -1)
                {
                    // If the front produced nothing, the back date becomes the sort date.
                    if (dtOne != "00000000" && this.SortDate == "00000000")
                        this.SortDate = dtOne;
                    string yr = dtOne.Substring(0, 4);
                    // With JAN and FEB read as months 1 and 2, 12 JAN TO 3 FEB 1850 gives the
                    // front code 00000112. That code takes the back year and keeps its own month,
                    // producing 18500112.
                    if ((yr != "0000") && (this.SortDate.Substring(0, 4) == "0000"))   // Copy year and month if not filled in front end
                    {
                        string mon = dtOne.Substring(4, 2);
                        if ((mon != "00") && (this.SortDate.Substring(4, 2) == "00"))   // Copy month if not filled in front end
                        {
                            this.SortDate = yr + mon + this.SortDate.Substring(6, 2);
                        }
                        else
                            this.SortDate = yr + this.SortDate.Substring(4, 4);
                    }
                    // The start is open when there is no front date at all; otherwise it is the
                    // sort date, possibly completed above.
                    if (FormBeginIndex == -1)
                        this.StartingMatchDate = "00000000";
                    else
                        this.StartingMatchDate = this.SortDate;
                    string frontYr = this.SortDate.Substring(0, 4);
                    if (frontYr != "0000" && dtOne.Substring(0, 4) == "0000" && ToBeginIndex > 0)  // Front candidate has specific year
                    {
                        // A single back value that was read as a day is reread as the last two
                        // digits of a year in the front's century. For 1850 TO 25, the back code
                        // 00000025 becomes 18250000, and the resulting reversed range is swapped
                        // below.
                        string day = dtOne.Substring(6, 2);
                        if (ToBeginIndex == ToUntilIndex && day != "00")  // need to provide a month value
                        {
                            dtOne = frontYr.Substring(0, 2) + dtOne.Substring(6, 2) + dtOne.Substring(4, 2) + "00";
                        }
                    }
                    else if (frontYr != "0000" && dtOne.Substring(0, 2) == "00" && ToBeginIndex > 0)    // Back date provided but not front, set century for back date
                    {
                        // A single back token whose year has 00 as its first two digits, and
                        // nonzero last two, gets the front year's first two digits: 00550000 with
                        // a front year of 1850 becomes 18550000.
                        string month = dtOne.Substring(2, 2);
                        if (ToBeginIndex == ToUntilIndex && month != "00")
                        {
                            dtOne = frontYr.Substring(0, 2) + month + dtOne.Substring(4, 4);
                        }
                    }
                    this.EndingMatchDate = dtOne;
                }
                else
                {
                    string dt2 = dtOne.Substring(indexComma + 1, 8);
                    this.EndingMatchDate = dt2;
                }
                // The end taken from the back date is widened to 9s in the same way as the front
                // end.
                if (this.EndingMatchDate == "00000000")
                    this.EndingMatchDate = "99999999";
                if (this.EndingMatchDate.Substring(0, 4) == "0000")
                    this.EndingMatchDate = "9999" + this.EndingMatchDate.Substring(4, 4);
                if (this.EndingMatchDate.Substring(4, 2) == "00")
                    this.EndingMatchDate = this.EndingMatchDate.Substring(0, 4) + "99" + this.EndingMatchDate.Substring(6, 2);
                if (this.EndingMatchDate.Substring(6, 2) == "00")
                    this.EndingMatchDate = this.EndingMatchDate.Substring(0, 6) + "99";
                // may be reversed from order expected
                if (String.Compare(StartingMatchDate, EndingMatchDate) == 1)
                {
                    // Equal-length digit codes compare in date order as strings, so a start later
                    // than the end means the two were given in reverse.
                    string temp = StartingMatchDate;
                    StartingMatchDate = EndingMatchDate;
                    EndingMatchDate = temp;
                }
            }
        }
        
        /// <summary>
        /// Builds display text from the parsed parts; Undetermined and phrase dates instead echo
        /// Text in parentheses. The layout follows DateType. Single dates print qualifier, modifier
        /// and front date, and ranges add the separator and the back date. Either dates print the
        /// front date, OR, and the back date.
        /// </summary>
        private string FormatDate(EDateNameFormat ModFormat, EDateNameFormat MonthFormat, ECapsUseage mnCaps, ECapsUseage modCaps)
        {
            string theDate = "";
            EDateModifier theModifier = Modifier;
            // dmAnd prints no modifier word and dmHyphen prints as after; the stored Modifier
            // itself is not changed.
            if(theModifier == EDateModifier.dmAnd)
            {
                theModifier = EDateModifier.dmNone;
            }

            if (theModifier == EDateModifier.dmHyphen)
                theModifier = EDateModifier.dmAfter;

            string Qual = "";       // To Format real qualifier instead of modifier

            string Mod;
            // modCaps sets the letter case. With ProperName only the first word printed is
            // capitalized: the qualifier, or the modifier when there is no qualifier. In GEDCOM
            // mode both are mapped through GetGEDCOMModifier first.
            switch (modCaps)
            {
                case ECapsUseage.ProperName:
                    if(UseGedcomModifiers)
                    {
                        Qual = DateTimeUtils.FirstCharToUpper(ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Qualifier), ModFormat));
                        if (string.IsNullOrEmpty(Qual))
                            Mod = DateTimeUtils.FirstCharToUpper(ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Modifier), ModFormat));
                        else
                            Mod = ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Modifier), ModFormat);
                    }
                    else
                    {
                        Qual = DateTimeUtils.FirstCharToUpper(ClzDateResources.GetModifierString(Qualifier, ModFormat));
                        if (string.IsNullOrEmpty(Qual))
                            Mod = DateTimeUtils.FirstCharToUpper(ClzDateResources.GetModifierString(Modifier, ModFormat));
                        else
                            Mod = ClzDateResources.GetModifierString(Modifier, ModFormat);
                    }
                    break;
                case ECapsUseage.AllCaps:
                    if(UseGedcomModifiers)
                    {
                        Qual = ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Qualifier), ModFormat).ToUpper();
                        Mod = ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Modifier), ModFormat).ToUpper();
                    }
                    else
                    {
                        Qual = ClzDateResources.GetModifierString(Qualifier, ModFormat).ToUpper();
                        Mod = ClzDateResources.GetModifierString(Modifier, ModFormat).ToUpper();
                    }
                    break;
                case ECapsUseage.None:
                    if(UseGedcomModifiers)
                    {
                        Qual = ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Qualifier), ModFormat);
                        Mod = ClzDateResources.GetModifierString(ClzDateResources.GetGEDCOMModifier(Modifier), ModFormat);
                    }
                    else
                    {
                        Qual = ClzDateResources.GetModifierString(Qualifier, ModFormat);
                        Mod = ClzDateResources.GetModifierString(Modifier, ModFormat);
                    }
                    break;
                default:
                    Qual = ClzDateResources.GetModifierString(Qualifier, ModFormat);
                    Mod = ClzDateResources.GetModifierString(Modifier, ModFormat);
                    break;

            }
            
            
            // A modifier string of the form A~B carries the range separator after the tilde: A is
            // printed before the front date and B between the two dates.
            string Sep = "";
            if(Mod.IndexOf("~") > -1)
            {
                string[] parts = Mod.Split(new char[] { '~' });
                Mod = parts[0];
                Sep = parts[1];
            }
            string MonthName = "";

            string FormDate = "";
            // The front date prints only its nonzero parts, in day, month, year order. Full month
            // names are printed as returned, while abbreviations follow mnCaps.
            if(this.Dates[0].Day > 0)
            {
                FormDate = FormDate + this.Dates[0].Day.ToString() + " ";
            }
            if (this.Dates[0].Month > 0)
            {
                if (MonthFormat == EDateNameFormat.FullName)
                {
                    MonthName = ClzDateResources.GetMonthName(this.Dates[0].Month, EDateLanguage.English_US);
                }
                else
                {
                    MonthName = ClzDateResources.GetMonthAbbr(this.Dates[0].Month, EDateLanguage.English_US);
                    if (mnCaps == ECapsUseage.AllCaps)
                    {
                        MonthName = MonthName.ToUpper();
                    }
                    else if(mnCaps == ECapsUseage.ProperName)
                    {
                        MonthName = MonthName[0].ToString().ToUpper() + MonthName.Substring(1);
                    }
                }
                FormDate = FormDate + MonthName + " ";
            }
            // A quarter date prints Q just before the year.
            if (this.DateType == EDateType.Fuzzy)
            {
                FormDate += "Q ";
            }
            if(this.Dates[0].Year > 0)
            {
                FormDate += this.Dates[0].Year.ToString();
            }
            FormDate = FormDate.Trim();

            // The back date is built the same way, without the quarter mark.
            string ToDate = "";
            if (this.Dates[1].Day > 0)
            {
                ToDate = ToDate + this.Dates[1].Day.ToString() + " ";
            }
            if (this.Dates[1].Month > 0)
            {
                if (MonthFormat == EDateNameFormat.FullName)
                {
                    MonthName = ClzDateResources.GetMonthName(this.Dates[1].Month, EDateLanguage.English_US);
                }
                else
                {
                    MonthName = ClzDateResources.GetMonthAbbr(this.Dates[1].Month, EDateLanguage.English_US);
                    if (mnCaps == ECapsUseage.AllCaps)
                    {
                        MonthName = MonthName.ToUpper();
                    }
                    else if (mnCaps == ECapsUseage.ProperName)
                    {
                        MonthName = MonthName[0].ToString().ToUpper() + MonthName.Substring(1);
                    }
                }
                ToDate = ToDate + MonthName + " ";
            }
            
            if (this.Dates[1].Year > 0)
            {
                ToDate += this.Dates[1].Year.ToString();
            }
            ToDate = ToDate.Trim();

            switch (this.DateType)
            {
                // An unparsed date prints nothing.
                case EDateType.dtUnknown:
                    theDate = "";
                    break;
                // Collapsing doubled parentheses stops text that already has them from being
                // wrapped twice.
                case EDateType.Undetermined:
                    theDate = "(" + Text + ")";
                    theDate = theDate.Replace("((", "(");
                    theDate = theDate.Replace("))", ")");
                    break;
                case EDateType.Fuzzy:       //  fuzzy single date
                case EDateType.Strict:   // strict single date
                    theDate = Qual + " " + Mod + " " + FormDate;
                    break;
                case EDateType.Range_Fuzzy:  // fuzzy range
                case EDateType.Range_Strict:  // strict range
                    theDate = Qual + " " + Mod + " " + FormDate + " " + Sep + " " + ToDate;
                    break;
                case EDateType.dtPhrase:     // text string, invalid or not recognized date
                    theDate = "(" + Text + ")";
                    theDate = theDate.Replace("((", "(");
                    theDate = theDate.Replace("))", ")");
                    break;
                case EDateType.Either:       // either/or range
                    theDate = Qual + " " + FormDate + " OR " + ToDate;
                    break;
            }
            // Empty qualifier or modifier strings leave doubled spaces, which are collapsed before
            // trimming. Text longer than two characters then gets an uppercase first letter.
            theDate = theDate.Replace("  ", " ");
            theDate = theDate.Trim();
            if (theDate.Length > 2)
                theDate = theDate[0].ToString().ToUpper() + theDate.Substring(1);
            return theDate;
        }

        /// <summary>
        /// Finds BC and AD markers in the upper-cased text, removes them and sets the BC flag on
        /// each date. A marker may include periods and a space, and must be bounded by non-letters.
        /// With zero, one or two BC markers both flags are written; three or more leave the flags
        /// and the text unchanged. The upper-cased text is also returned through aDate.
        /// </summary>
        private void ParseBCAD(ref string aDate)
        {
            MatchCollection matches;
            int indexBC = -1;
            aDate = aDate.ToUpper();
            // Padding with spaces lets a marker at the very start or end of the text meet the
            // non-letter boundaries.
            matches = Regex.Matches(" " + aDate + " ", @"[^A-Z]B\.? ?C\.?[^A-Z]");
            if (matches.Count == 0)
            { 
                Dates[0].BC = false;
                Dates[1].BC = false;
            }
            else if(matches.Count == 1)
            {
                // A single BC applies to the front date only.
                indexBC = matches[0].Index;
                aDate = CutMatch(aDate, matches[0].Value, matches[0].Index);
                Dates[0].BC = true;
                Dates[1].BC = false;
            }
            else if(matches.Count == 2)
            {
                // With two markers, both dates are BC. The later match is cut first so that the
                // earlier match's index still points at the same text.
                Dates[0].BC = true;
                Dates[1].BC = true;
                aDate = CutMatch(aDate, matches[1].Value, matches[1].Index);
                aDate = CutMatch(aDate, matches[0].Value, matches[0].Index);
            }
            // AD is searched for in the text after BC has been removed.
            matches = Regex.Matches(" " + aDate + " ", @"[^A-Z]A\.? ?D\.?[^A-Z]");
            if (matches.Count == 1)
            {
                // With one AD and one BC, their order decides which date is BC. For 100 BC TO 50
                // AD, BC is at 4 and AD at 10, so the front date is BC and the back date is not;
                // AD before BC gives the reverse. An AD with no BC is simply removed.
                int indexAD = matches[0].Index;
                aDate = CutMatch(aDate, matches[0].Value, matches[0].Index);
                if (indexAD > indexBC && indexBC >= 0)
                {
                    Dates[0].BC = true;
                    Dates[1].BC = false;
                    return;
                }
                else if (indexBC >= 0)
                {
                    Dates[0].BC = false;
                    Dates[1].BC = true;
                    return;
                }
            }
            else if (matches.Count == 2)
            {
                // Two AD markers clear both flags.
                Dates[0].BC = false;
                Dates[1].BC = false;
                aDate = CutMatch(aDate, matches[1].Value, matches[1].Index);
                aDate = CutMatch(aDate, matches[0].Value, matches[0].Index);
            }
        }

        /// <summary>
        /// Clamps the parts to the calendar limits, stores them in Dates[dateIndex] when useDate is
        /// true, and returns them as a YYYYMMDD code. Alternative readings pass useDate false so
        /// they do not overwrite the stored date.
        /// </summary>
        private string CodeDate(int year, int month, int day, bool monthByName, int dateIndex, bool useDate = true)
        {
            // Years outside 0 to 2100 become 0, meaning unknown.
            if (year < 0 || year > 2100) year = 0;
            // A one- or two-digit back year takes the front year's century: 55 with a front year
            // of 1850 becomes 1855.
            if(year < 100 && year > 0 && dateIndex == 1 && Dates[0].Year > 0)
            {
                year += (Dates[0].Year / 100)*100;
            }
            // An out-of-range day is dropped, together with a numeric month; a month given by name
            // is kept.
            if (day < 0 || day > this.MaxDaysInMonth)
            {
                day = 0;
                if (!monthByName) month = 0;
            }
            // An out-of-range month drops the day as well, so year 1850, month 14, day 3 codes as
            // 18500000.
            if (month < 0 || month > this.NumMonths)
            {
                day = 0;
                month = 0;
            }

            if(useDate)
            {
                Dates[dateIndex].Year = year;
                Dates[dateIndex].Month = month;
                Dates[dateIndex].Day = day;
            }

            // Parts are zero-padded, so a front date of year 55, month 3, day 7 gives 00550307.
            return year.ToString("D4") + month.ToString("D2") + day.ToString("D2");
        }

        /// <summary>
        /// Decodes the tokens from startIndex to endIndex into a year, month and day for
        /// Dates[dateIndex] and returns their code. Clear cases are settled in one pass over the
        /// digits tokens. Numbers that could be either a day or a month are queued in SafeIndex and
        /// placed afterwards according to what is still missing. bDblDate is set when a year, a
        /// slash and a number accepted by DoubleDateMatch form a dual year.
        /// </summary>
        private string ParseSingle(int startIndex, int endIndex, int dateIndex, ref bool bDblDate)
        {
            string aStr = "00000000";
            // A half with no start position returns 00000000 without touching Dates.
            if (startIndex < 0 || endIndex < 0 || dateParts.Count == 0 || endIndex > dateParts.Count) return aStr;  // garbage in, garbage out

            int iYear = 0;
            int iMonth = 0;
            int iDay = 0;

            bool monthByName = false;

            // The limits are set from Calendar on every call and stay in the fields for CodeDate.
            if (this.Calendar == EDateCalendar.dcHebrew)
            {
                this.NumMonths = 13;
                this.MaxDaysInMonth = 30;
            }
            else
            {
                this.NumMonths = 12;
                this.MaxDaysInMonth = 31;
            }
            
            List<int> SafeIndex = new List<int>();

            // A month name fixes the month first, so that numbers in the loop below can be taken
            // as days.
            for (int i = startIndex; i <= endIndex; i++)
            {
                if (this.PartTypes[i] == DatePartType.MonthName)
                { 
                    iMonth = this.PartValues[i];
                    monthByName = true;
                }
            }

            // Check Month values session
            int index = 0;
            int j = 0;
            // Once a token is followed by a period, later numbers that fit nowhere else are taken
            // as days; the step after the loop can turn such a day into the month.
            bool useBdayBasedOnPeriodFormat = false;
            for (int i = startIndex; i <= endIndex; i++)
            {
                if(i < endIndex && this.PartTypes[i+1] == DatePartType.Period)
                { 
                    useBdayBasedOnPeriodFormat = true;
                }
                if (this.PartTypes[i] == DatePartType.Digits)
                {
                    j++;
                    // A zero is flagged ZeroValue and skipped, except when it is the last token
                    // and directly follows the year token; in that case it falls through to the
                    // checks below.
                    if (this.PartValues[i] == 0)
                    {
                        if ((index == j - 1) && (i == endIndex))   // Value at end of string, don't worry yet
                        {
                        }
                        else
                        {
                            DateFormatStatus = DateFormatMsgs.ZeroValue;
                            continue;
                        }
                    }
                    // The first number over 100 is the year. index records its position among the
                    // digits tokens, so an index of 1 means the year came first.
                    if ((this.PartValues[i] > 100) && (iYear == 0))        //  Year value - four digits
                    {
                        iYear = this.PartValues[i];
                        this.PartTypes[i] = DatePartType.Year;
                        index = j;
                    }
                    else if ((this.PartValues[i] > this.NumMonths) && (this.PartValues[i] <= this.MaxDaysInMonth) && (iDay == 0))      // Day value - two digits
                    {
                        // A number above the month count and within the day limit (13 to 31 by
                        // default) can only be a day.
                        iDay = this.PartValues[i];
                        this.PartTypes[i] = DatePartType.Day;
                    }
                    else if ((this.PartValues[i] <= this.NumMonths) && (iMonth > 0) && (iDay == 0))   // Day value when month is already known
                    {
                        // With the month already known from a name, a small number is the day.
                        iDay = this.PartValues[i];
                        this.PartTypes[i] = DatePartType.Day;
                    }
                    else if (index == 1 && iMonth == 0 && (this.PartValues[i] <= this.NumMonths) && DateFormatStatus == 0 && i < endIndex)
                    {
                        // After a leading year, a small number with more tokens after it is the
                        // month. In 1850 . 03 . 12 this makes 3 the month, and 12 then becomes the
                        // day through the branch above.
                        iMonth = this.PartValues[i];
                        this.PartTypes[i] = DatePartType.Month;
                    }
                    else if (useBdayBasedOnPeriodFormat && iDay == 0 && DateFormatStatus == 0)
                    {
                        // In period-separated dates, an unplaced number goes to the day first.
                        iDay = this.PartValues[i];
                        this.PartTypes[i] = DatePartType.Day;
                    }
                    else if (DateFormatStatus == 0)
                    { 
                        // A second day-sized number, when a day is already set and no month is
                        // known, cannot be placed. For 25 30 both numbers exceed 12, so the status
                        // becomes UnidentifiedValue and both parts are cleared. Any other number
                        // waits in SafeIndex.
                        if(this.PartValues[i] > this.NumMonths && iDay > 0 && iMonth == 0)  // un-recognized format?
                        {
                            DateFormatStatus = DateFormatMsgs.UnidentifiedValue;
                            iMonth = 0;
                            iDay = 0;
                        }
                        else
                        { 
                            SafeIndex.Add(i);
                        }
                    }
                    // A number right after a year and a slash may be the second year of a dual
                    // date. If DoubleDateMatch accepts the pair, the token is retyped as
                    // DigitsDblDate and any day taken from it is cleared.
                    if(i > 1)
                    { 
                        if((this.PartTypes[i] == DatePartType.Day) || (this.PartTypes[i] == DatePartType.Digits))     // dbl year
                        {
                            if (this.PartTypes[i - 1] == DatePartType.Slash && this.PartTypes[i - 2] == DatePartType.Year)
                            {
                                if(ClzDateResources.DoubleDateMatch(this.PartValues[i-2], this.PartValues[i]))
                                {
                                    if(this.PartTypes[i] == DatePartType.Day)
                                        iDay = 0;
                                    this.PartTypes[i] = DatePartType.DigitsDblDate;
                                    bDblDate = true;
                                }
                            }
                        }
                    }
                }
            }
            // A period-separated date that found no month and has nothing queued uses its
            // day-sized value as the month. 1850.03 sets day 3 in the loop and month 3 here,
            // coding as 18500300.
            if(useBdayBasedOnPeriodFormat)
            {
                if (iMonth == 0 && SafeIndex.Count == 0 && iDay <= this.NumMonths)
                {
                    iMonth = iDay;
                    iDay = 0;
                }
            }

            if (SafeIndex.Count > 0)
            {
                // Some number formats are still vague
                int totalDbl = 0;
                // Counts the queued dual-year tokens; more than one makes the date invalid below.
                int lastDblIndex = -1;
                for (int i = 0; i < SafeIndex.Count; i++)
                {
                    if (this.PartTypes[SafeIndex[i]] == DatePartType.DigitsDblDate)
                    {
                        totalDbl++;
                        lastDblIndex = i;
                    }
                }

                // totalEmpty counts how many of year, month and day are still missing.
                int totalEmpty = 0;
                if (iYear == 0)
                    totalEmpty++;
                if (iMonth == 0)
                    totalEmpty++;
                if (iDay == 0)
                    totalEmpty++;
                if (totalDbl > 1)
                {
                    DateFormatStatus = DateFormatMsgs.InvalidDualDate;
                    return aStr;
                }
                else
                {
                    // With every part found, a single queued dual-year token is the second year
                    // and leaves the queue. It also leaves the queue when the missing parts are no
                    // more than the other queued values.
                    if (totalEmpty == 0 && totalDbl == 1)
                    {
                        bDblDate = true;    // might be bad data with month missing, year - year
                        SafeIndex.RemoveAt(lastDblIndex);
                    }
                    else if(totalEmpty <= (SafeIndex.Count - totalDbl) && totalDbl > 0)
                    {
                        bDblDate = true;    // if only one empty value and one dbl at the end, it's our double value
                        SafeIndex.RemoveAt(lastDblIndex);
                    }
                    else if (totalEmpty == 1 && iMonth == 0 && SafeIndex.Count == 1)    // only one empty value track left in dates, one number left.
                    {
                        // With only the month missing and one value left, a value up to the month
                        // count becomes the month; a larger value that is a dual year is taken as
                        // the second year.
                        if(this.PartValues[SafeIndex[0]] <= this.NumMonths)
                            iMonth = this.PartValues[SafeIndex[0]];
                        else if(this.PartTypes[SafeIndex[0]] == DatePartType.DigitsDblDate)
                        { 
                            bDblDate = true;    // might be bad data with month missing, year - year
                            SafeIndex.RemoveAt(lastDblIndex);
                        }
                    }

                    // Having all three parts and more than one value still queued counts as
                    // unplaceable and returns 00000000.
                    if (iDay > 0 && iMonth > 0 && iYear > 0)
                    {
                        if (SafeIndex.Count > 1)
                        {
                            DateFormatStatus = DateFormatMsgs.UnidentifiedValue;
                            return aStr;
                        }
                    }
                    else if (iYear > 0)
                    {
                        // With a known year, a single leftover fills the missing day, or fills the
                        // missing month when it is small enough.
                        if (iMonth > 0 && iDay == 0)
                        {
                            if(SafeIndex.Count == 1)
                                iDay = this.PartValues[SafeIndex[0]];
                        }
                        else if (iDay > 0 && iMonth == 0)
                        {
                            if (SafeIndex.Count == 1 && this.PartValues[SafeIndex[0]] <= this.NumMonths)
                                iMonth = this.PartValues[SafeIndex[0]];
                        }
                        else if (iDay == 0 && iMonth == 0)
                        {
                            // With only a year known, two leftovers form a month/day pair that
                            // cannot be told apart. The first code follows USorder and is the only
                            // one stored in Dates. The second and third codes use the smaller and
                            // the larger value as the month, and for a dual year the third gets
                            // the next year. For 3/7/1850 in US order the result is
                            // 18500307,18500307,18500703.
                            if (SafeIndex.Count == 2)
                            {
                                // A dual year of 1752 or later is refused here, just as it is at
                                // the end of the method.
                                if (bDblDate && iYear >= 1752)
                                {
                                    if (DateFormatStatus == DateFormatMsgs.Valid)
                                        DateFormatStatus = DateFormatMsgs.InvalidDualDate;
                                    bDblDate = false;
                                }

                                int one = this.PartValues[SafeIndex[0]];
                                int two = this.PartValues[SafeIndex[1]];
                                string firstChoice;
                                if(USorder)
                                    firstChoice = CodeDate(iYear, one, two, monthByName, dateIndex);
                                else
                                    firstChoice = CodeDate(iYear, two, one, monthByName, dateIndex);
                                string secondChoice;
                                string thirdChoice;
                                if (one < two)
                                {
                                    secondChoice = CodeDate(iYear, one, two, monthByName, dateIndex, false);
                                    if (bDblDate)
                                        iYear++;
                                    thirdChoice = CodeDate(iYear, two, one, monthByName, dateIndex,false);
                                }
                                else
                                {
                                    secondChoice = CodeDate(iYear, two, one, monthByName, dateIndex, false);
                                    if (bDblDate)
                                        iYear++;
                                    thirdChoice = CodeDate(iYear, one, two, monthByName, dateIndex, false);
                                }
                                DateFormatStatus = DateFormatMsgs.AmbiguousMonthDday;
                                return firstChoice + "," + secondChoice + "," + thirdChoice;
                            }
                            else if (SafeIndex.Count == 1)
                            {
                                // A single leftover with only a year becomes the month only when
                                // it fits and is followed by a slash or a period, as in 3/1850,
                                // which codes as 18500300. Anything else is unidentified.
                                if (DateFormatStatus == DateFormatMsgs.Valid && (this.PartValues[SafeIndex[0]] <= this.NumMonths && this.PartTypes.Count > SafeIndex[0] + 1))
                                {
                                    if (this.PartTypes[SafeIndex[0] + 1] == DatePartType.Slash || this.PartTypes[SafeIndex[0] + 1] == DatePartType.Period)
                                    {
                                        iMonth = this.PartValues[SafeIndex[0]];
                                    }
                                    else
                                    {
                                        DateFormatStatus = DateFormatMsgs.UnidentifiedValue;
                                    }
                                }
                                else
                                {
                                    DateFormatStatus = DateFormatMsgs.UnidentifiedValue;
                                }
                            }
                            else
                            {
                                // No leftovers, or more than two, return 00000000.
                                return aStr;
                            }
                        }
                    }
                    else if (iMonth <= 0 && SafeIndex.Count == 1)
                    {
                        // Without a year, a single leftover becomes the day when no day is set yet
                        // and it fits; otherwise it becomes the year.
                        if (iDay == 0 && this.PartValues[SafeIndex[0]] <= this.MaxDaysInMonth)
                        {
                            iDay = this.PartValues[SafeIndex[0]];
                        }
                        else if (iYear == 0)
                        {
                            iYear = this.PartValues[SafeIndex[0]];
                        }
                    }
                }
            }

            // Dual years are accepted only below 1752. From 1752 on, the date is coded as a single
            // year and marked InvalidDualDate unless another status was already recorded.
            if (bDblDate && iYear >= 1752)
            {
                if(DateFormatStatus == DateFormatMsgs.Valid)
                    DateFormatStatus = DateFormatMsgs.InvalidDualDate;
                bDblDate = false;
            }
            // A dual date returns the stored year and the next year, which is not stored; a year
            // of 1750 gives 17500000,17510000.
            if (bDblDate)
            {
                string cd1 = CodeDate(iYear, iMonth, iDay, monthByName, dateIndex);
                iYear++;
                string cd2 = CodeDate(iYear, iMonth, iDay, monthByName, dateIndex, false);
                return cd1 + "," + cd2;
            }
            else
            {
                return CodeDate(iYear, iMonth, iDay, monthByName, dateIndex);
            }
        }

        /// <summary>
        /// Sets Qualifier to Question when the text contains any question mark; the text is left
        /// unchanged, and a later unknown word in Parse can still clear this qualifier.
        /// </summary>
        private void StripQuestion (string aDate)
        {
            if(aDate.IndexOf("?")>-1)       // only question mark is qualifying date, not new element of data
            {
                Qualifier = EDateModifier.Question;
            }
        }
        #endregion Date Parsing
    }
}
