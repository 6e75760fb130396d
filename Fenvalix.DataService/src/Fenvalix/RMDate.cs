/*
 * Holds a date that may be empty, free text, or one or two calendar dates with qualifiers, and
 * converts between three forms: typed text, a fixed-width packed string and a display string.
 * Typed text goes through dateParser into the private fields, and then dateStrBuilder fills
 * FormatedDate. A packed string goes through dateDecoder and then dateStrBuilder. The component
 * constructors assign the fields and call dateEncoder to produce PackedDate. _datetype selects the
 * form: "." is empty, "T" is free text and "D" is dates.
 */
using System;
using System.Text;
using Fenvalix.Common;

namespace Fenvalix
{
    public class RMDate
    {
        private int _month1;
        private int _day1;
        private int _year1;
        private int _day2;
        private int _month2;
        private int _year2;
        /// <summary>
        /// "." marks an empty date, "T" marks free text held in _freetext, and "D" marks dates. For
        /// any other value, dateEncoder sets PackedDate to an empty string.
        /// </summary>
        private string _datetype;
        private string _modifier1;
        /// <summary>
        /// One-character qualifier code (A abt, C ca, E est, L calc, S say, ? maybe, 1 to 6 for
        /// prhps through cert). When it matches, its word replaces the _modifier1 word in the
        /// display string.
        /// </summary>
        private string _modifier2;
        /// <summary>
        /// _separator is the lowercase separator word found by dateParser. _intervalseparator is
        /// that word padded with spaces; when it is non-empty, dateStrBuilder prints the second
        /// date.
        /// </summary>
        private string _separator;
        private string _intervalseparator;
        private string _freetext;
        private string[] months;
        private string[] fullMonths;
        /// <summary>
        /// February is given 29 days, so dateEncoder accepts the 29th of February in any year.
        /// </summary>
        private int[] DaysInMonth;
        private string _PackedDate;
        private string _FormatedDate;

        public string FormatedDate 
        {
            get { return _FormatedDate; }
            set { _FormatedDate = value; }
        }

        public string PackedDate
        {
            get { return _PackedDate; }
            set { _PackedDate = value; }
        }

        /// <summary>
        /// An empty date: every component is zero and _datetype is ".", while PackedDate and
        /// FormatedDate stay empty.
        /// </summary>
        public RMDate()
        {
            _month1 = 0;
            _day1 = 0;
            _year1 = 0;
            _day2 = 0;
            _month2 = 0;
            _year2 = 0;
            _datetype = "";
            _modifier1 = "";
            _modifier2 = "";
            _separator = "";
            _intervalseparator = "";
            _freetext = "";
            months = new string[] { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
            fullMonths = new string[] { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };
            DaysInMonth = new int[] { 31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };
            _PackedDate = "";
            _FormatedDate="";
            _datetype = ".";
        }

        /// <summary>
        /// When packed is false, datestr is parsed as typed text; when it is true, datestr is
        /// treated as a packed string. Both paths end by computing FormatedDate.
        /// </summary>
        public RMDate(string datestr , bool packed)
        {
            _month1 = 0;
            _day1 = 0;
            _year1 = 0;
            _day2 = 0;
            _month2 = 0;
            _year2 = 0;
            _datetype = "";
            _modifier1 = "";
            _modifier2 = "";
            _separator = "";
            _intervalseparator = "";
            _freetext = "";
            months = new string[] { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
            fullMonths = new string[] { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };
            DaysInMonth = new int[] { 31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };
            _PackedDate = "";
            _FormatedDate = "";
            if (!packed)
            {
                dateParser(datestr);
                _FormatedDate = dateStrBuilder();
            }
            else
            {
                _PackedDate = datestr;
                dateDecoder();
                _FormatedDate = dateStrBuilder();
            }
        }

        /// <summary>
        /// Free text only: PackedDate and FormatedDate stay empty because neither the encoder nor
        /// the string builder runs here.
        /// </summary>
        public RMDate(string freetext)
        {
            _month1 = 0;
            _day1 = 0;
            _year1 = 0;
            _day2 = 0;
            _month2 = 0;
            _year2 = 0;
            _datetype = "";
            _modifier1 = "";
            _modifier2 = "";
            _separator = "";
            _intervalseparator = "";
            _freetext = "";
            months = new string[] { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
            fullMonths = new string[] { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };
            DaysInMonth = new int[] { 31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };
            _PackedDate = "";
            _FormatedDate = "";

            _datetype = "T";
            _freetext = freetext;
        }

        /// <summary>
        /// A single date: the second-date fields and _intervalseparator stay empty. dateEncoder
        /// fills PackedDate, but FormatedDate is never built, so it stays empty.
        /// </summary>
        public RMDate(string datetype, string mod1, string mod2, int year1, int month1, int day1)
        {
            _month1 = 0;
            _day1 = 0;
            _year1 = 0;
            _day2 = 0;
            _month2 = 0;
            _year2 = 0;
            _datetype = "";
            _modifier1 = "";
            _modifier2 = "";
            _separator = "";
            _intervalseparator = "";
            _freetext = "";
            months = new string[] { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
            fullMonths = new string[] { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };
            DaysInMonth = new int[] { 31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };
            _PackedDate = "";
            _FormatedDate = "";

            _datetype = datetype;
            _modifier1 = mod1;
            _modifier2 = mod2;
            _year1 = year1;
            _month1 = month1;
            _day1 = day1;

            dateEncoder();
        }

        /// <summary>
        /// For two dates, mod1 also picks the joining word: "-", "O", "R" and "S" give " - ", " or
        /// ", " and " and " to ". Any other code leaves the separator empty.
        /// </summary>
        public RMDate(string datetype, string mod1, string mod2, int year1, int month1, int day1, int year2, int month2, int day2)
        {
            _month1 = 0;
            _day1 = 0;
            _year1 = 0;
            _day2 = 0;
            _month2 = 0;
            _year2 = 0;
            _datetype = "";
            _modifier1 = "";
            _modifier2 = "";
            _separator = "";
            _intervalseparator = "";
            _freetext = "";
            months = new string[] { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };
            fullMonths = new string[] { "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December" };
            DaysInMonth = new int[] { 31, 29, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31 };
            _PackedDate = "";
            _FormatedDate = "";
            _datetype = datetype;
            _modifier1 = mod1;
            _modifier2 = mod2;
            if (String.Compare(mod1, "-", false) == 0)
            {
                _intervalseparator = " - ";
            }
            if (String.Compare(mod1, "O", false) == 0)
            {
                _intervalseparator = " or ";
            }
            if (String.Compare(mod1, "R", false) == 0)
            {
                _intervalseparator = " and ";
            }
            if (String.Compare(mod1, "S", false) == 0)
            {
                _intervalseparator = " to ";
            }
            _year1 = year1;
            _month1 = month1;
            _day1 = day1;
            _year2 = year2;
            _month2 = month2;
            _day2 = day2;

            dateEncoder();
        }

        /// <summary>
        /// Reads PackedDate back into the fields from the fixed positions dateEncoder writes: the
        /// type at 0, the first modifier at 1, the first year, month and day at 3, 7 and 9, the
        /// second modifier at 12, and the second year, month and day at 14, 18 and 20. For example,
        /// "DR+19000101..+19101231.." gives 1 Jan 1900, 31 Dec 1910 and the separator " and ".
        /// </summary>
        private void dateDecoder()
        {
            ResetDateComponents();

            // An empty packed string leaves every field reset, including an empty _datetype, so
            // the display string comes out empty.
            if (String.IsNullOrEmpty(PackedDate)) return;

            try
            {
                _datetype = PackedDate.Substring(0, 1);
                if (String.Compare(_datetype, ".", false) != 0)
                {
                    if (String.Compare(_datetype, "T", false) == 0)
                    {
                        // Not an empty date and is a free text string so strip off the T and return the rest of the string.
                        _freetext = PackedDate.Substring(1, PackedDate.Length - 1);
                    }
                    else
                    {
                        // Shorter strings such as "." keep zero dates. The second date is read
                        // only when the string reaches past index 20.
                        if (PackedDate.Length > 9)
                        {
                            _modifier1 = PackedDate.Substring(1, 1);
                            _year1 = Convert.ToInt32(PackedDate.Substring(3, 4));
                            _month1 = Convert.ToInt32(PackedDate.Substring(7, 2));
                            _day1 = Convert.ToInt32(PackedDate.Substring(9, 2));
                        }
                        if (PackedDate.Length > 20)
                        {
                            _modifier2 = PackedDate.Substring(12, 1);
                            _year2 = Convert.ToInt32(PackedDate.Substring(14, 4));
                            _month2 = Convert.ToInt32(PackedDate.Substring(18, 2));
                            _day2 = Convert.ToInt32(PackedDate.Substring(20, 2));
                        }
                        // set the interval separator
                        if (String.Compare(_modifier1, "-", false) == 0)
                        {
                            _intervalseparator = " - ";
                        }
                        if (String.Compare(_modifier1, "O", false) == 0)
                        {
                            _intervalseparator = " or ";
                        }
                        if (String.Compare(_modifier1, "R", false) == 0)
                        {
                            _intervalseparator = " and ";
                        }
                        if (String.Compare(_modifier1, "S", false) == 0)
                        {
                            _intervalseparator = " to ";
                        }
                    }
                }
            }
            catch (Exception e)
            {
                LogUtil.Log("Error decoding RM date:  ", PackedDate, ELogPriority.Error);
                LogUtil.LogException(e);
                // Parse failures, such as non-digit characters reaching Convert.ToInt32, are
                // logged together with the packed string and rethrown to the constructor's caller.
                throw e;
            }
        }

		/// <summary>
		/// Builds PackedDate from the fields. A year outside 0 to 9999, a month outside 0 to 12, or
		/// a day beyond DaysInMonth makes it return with PackedDate unchanged. Example: type "D",
		/// mod1 "B", no mod2 and 1900-06-15 gives "DB+19000615..+00000000..".
		/// </summary>
		private void dateEncoder()
		{
			StringBuilder dateString = new StringBuilder();

			if ((this._year1 < 0) || (this._year1 > 9999) || (this._year2 < 0) || (this._year2 > 9999) || 
				(this._month1 < 0) || (this._month1 > 12) || (this._month2 < 0) || (this._month2 > 12))
			{
				return;
			}

			// A known month bounds the day. With month 0 the day is forced to 0, so a year-only
			// date packs its month and day as zeros.
			if (this._month1 > 0)
			{
				if ((this._day1 < 0) || (this._day1 > this.DaysInMonth[this._month1 - 1]))
				{
					return;
				}
			}
			else
			{
				this._day1 = 0;
			}

			if (this._month2 > 0)
			{
				if ((this._day2 < 0) || (this._day2 > this.DaysInMonth[this._month2 - 1]))
				{
					return;
				}
			}
			else
			{
				this._day2 = 0;
			}

			if (string.IsNullOrEmpty(this._modifier1))
			{
				this._modifier1 = ".";
			}

			if (string.IsNullOrEmpty(this._modifier2))
			{
				this._modifier2 = ".";
			}

			// Only the first character of each modifier is kept, because each has a single
			// position in the packed string.
			this._modifier1 = this._modifier1.Substring(0, 1);
			this._modifier2 = this._modifier2.Substring(0, 1);

			if (string.Compare(this._datetype, ".", false) == 0)
			{
				this.PackedDate = ".";
			}
			else if (string.Compare(this._datetype, "T", false) == 0)
			{
				this.PackedDate = $"T{this._freetext}";
			}
			else
			{
				if (string.Compare(this._datetype, "D", false) == 0)
				{
					dateString.Append("D");
					dateString.Append(this._modifier1);
					dateString.Append("+");
					// Year
					dateString.Append($"{this._year1:0000}");
					// Month
					dateString.Append($"{this._month1:00}");
					// Day
					dateString.Append($"{this._day1:00}");
					dateString.Append("."); // period separator
					dateString.Append(this._modifier2);
					dateString.Append("+");
					// Year
					dateString.Append($"{this._year2:0000}");
					// Month
					dateString.Append($"{this._month2:00}");
					// Day
					dateString.Append($"{this._day2:00}");
					dateString.Append(".."); // double period separators
				}

				// Set the packed date string so the object can hold it if needed.
				this.PackedDate = dateString.ToString();
			}
		}

		/// <summary>
		/// Parses typed text into the fields. _datetype becomes "D" when the words form one or two
		/// dates, "T" (with the raw input kept as _freetext) when they don't, and "." for blank
		/// input. For example, "abt 3 mar 1850" splits into abt, 3, mar and 1850; abt sets
		/// _modifier2 to "A", the date starts at word 1, and ExtractDate gives day 3, month 3, year
		/// 1850.
		/// </summary>
		private void dateParser(string dateStr)
        {
			int FirstIntElement = 0;
			int day = 0;
			int month = 0;
			int year = 0;

			this.ResetDateComponents();
			if (!string.IsNullOrEmpty(dateStr.Trim()))
			{
				string inStr = dateStr.ToLower();
				// Padding separators with spaces lets them split into words of their own; the runs
				// of blanks this creates are collapsed below. Replacing "or" also splits "before",
				// so the next replacement rejoins it.
				inStr = inStr.Replace("-", " - ");
				inStr = inStr.Replace("and", " and ");
				inStr = inStr.Replace("to", " to ");
				inStr = inStr.Replace("or", " or ");
				inStr = inStr.Replace("bef or e", "before");
				inStr = inStr.Replace(",", " ");
				while (inStr.Contains("  "))
				{
					inStr = inStr.Replace("  ", " ");
				}

				inStr = inStr.Trim();

				// Splitting on '/' as well lets numeric forms such as 6/15/1900 reach ExtractDate
				// as three words.
				string[] words = this.ParseStr(inStr);

				int separatorIndex = this.TestForSeparator(words);
				if (separatorIndex > -1)
				{
					this._separator = words[separatorIndex];
					this._intervalseparator = $" {this._separator} ";
				}

				// Both modifier tests look only at the first word. The separator then adjusts
				// _modifier1: "or" forces "O", "between" is kept only with "and", and "from" with
				// "to" becomes "S", so "from 1900 to 1910" packs as S.
				this._modifier1 = this.TestForModifier(words[0]);
				if (this._separator.Equals("or"))
				{
					this._modifier1 = "O";
				}
				else if (this._modifier1.Equals("R") && !this._separator.Equals("and"))
				{
					this._modifier1 = string.Empty;
				}
				else if (this._modifier1.Equals("F") && this._separator.Equals("to"))
				{
					this._modifier1 = "S";
				}
				this._modifier2 = this.TestForModifier2(words[0]);
				// A recognised modifier word is skipped, so the first date begins at the next
				// word.
				if (!string.IsNullOrEmpty(this._modifier1) || !string.IsNullOrEmpty(this._modifier2))
				{
					FirstIntElement++;
				}

				// The first date runs up to the word before the separator, or to the last word
				// when there is no separator.
				int iend = separatorIndex - 1;
				if (iend < 0)
				{
					iend = words.Length - 1;
				}
				// A first date of a single word is marked as free text here, but the ExtractDate
				// call below still runs. If it succeeds, _datetype is reset to "D" and only
				// _freetext keeps the raw input.
				if (iend == 0)
				{
					this._freetext = dateStr;
					this._datetype = "T";
				}
				if (!(bool)this.ExtractDate(words, FirstIntElement, iend, ref day, ref month, ref year))
				{
					this._freetext = dateStr;
					this._datetype = "T";
					return;
				}
				this._day1 = day;
				this._month1 = month;
				this._year1 = year;
				this._datetype = "D";
				// The second date uses the words after the separator; a trailing separator with
				// nothing after it keeps just the first date. For "from 1900 to 1910" the
				// separator is word 2, word 1 gives year 1900 and word 3 gives year 1910.
				if (separatorIndex > -1 && separatorIndex < words.Length - 1)
				{
					FirstIntElement = separatorIndex + 1;
					iend = words.Length - 1;
					if (!(bool)this.ExtractDate(words, FirstIntElement, iend, ref day, ref month, ref year))
					{
						this._freetext = dateStr;
						this._datetype = "T";
						return;
					}
					this._day2 = day;
					this._month2 = month;
					this._year2 = year;
					this._datetype = "D";
				}
			}
			else
			{
				this._datetype = ".";
				this._freetext = string.Empty;
			}
		}

		/// <summary>
		/// Builds the display text as modifier word, first date, separator and second date. Each
		/// date is written as day, three-letter month and year, leaving out zero parts. "T" dates
		/// return _freetext instead. Example: mod1 "R", 1 Jan 1900, separator " and " and 31 Dec
		/// 1910 give "between 1 Jan 1900 and 31 Dec 1910".
		/// </summary>
		private string dateStrBuilder()
		{
			StringBuilder firstDate = new StringBuilder();
			StringBuilder secondDate = new StringBuilder();
			StringBuilder result = new StringBuilder();
			try
			{
				if (this._day1 > 0)
				{
					firstDate.Append($"{this._day1} ");
				}
				if (this._month1 > 0)
				{
					firstDate.Append($"{this.months[this._month1 - 1]}");
				}
				if (this._year1 > 0)
				{
					if (firstDate.Length > 0)
					{
						firstDate.Append(" ");
					}
					firstDate.Append($"{this._year1}");
				}
				// The second date is printed only when a separator exists, so second-date fields
				// without one are ignored.
				if (!string.IsNullOrEmpty(this._intervalseparator))
				{
					if (this._day2 > 0)
					{
						secondDate.Append($"{this._day2} ");
					}
					if (this._month2 > 0)
					{
						secondDate.Append($"{this.months[this._month2 - 1]}");
					}
					if (this._year2 > 0)
					{
						if (secondDate.Length > 0)
						{
							secondDate.Append(" ");
						}
						secondDate.Append($"{this._year2}");
					}
				}
				string modifierText = string.Empty;
				// Empty modifiers are written back as "." into the fields themselves, so calling
				// this method changes _modifier1 and _modifier2.
				if (string.IsNullOrEmpty(this._modifier1))
				{
					this._modifier1 = ".";
				}
				string modifier1 = this._modifier1.Substring(0, 1);
				if (String.Compare(modifier1, "A", false) == 0)
				{
					modifierText = "after ";
				}
				else if (String.Compare(modifier1, "B", false) == 0)
				{
					modifierText = "before ";
				}
				else if (String.Compare(modifier1, "F", false) == 0)
				{
					modifierText = "from ";
				}
				else if (String.Compare(modifier1, "I", false) == 0)
				{
					modifierText = "since ";
				}
				else if (String.Compare(modifier1, "R", false) == 0)
				{
					modifierText = "between ";
				}
				else if (String.Compare(modifier1, "S", false) == 0)
				{
					modifierText = "from ";
				}
				else if (String.Compare(modifier1, "T", false) == 0)
				{
					modifierText = "to ";
				}
				else if (String.Compare(modifier1, "U", false) == 0)
				{
					modifierText = "until ";
				}
				else if (String.Compare(modifier1, "Y", false) == 0)
				{
					modifierText = "by ";
				}
				if (string.IsNullOrEmpty(this._modifier2))
				{
					this._modifier2 = ".";
				}
				string modifier2 = this._modifier2.Substring(0, 1);
				// A recognised qualifier code overwrites the relation word chosen above rather
				// than adding to it. "." and unknown codes leave that word as it was.
				switch (modifier2)
				{
					case "?":
						modifierText = "maybe ";
						break;

					case "A":
						modifierText = "abt ";
						break;

					case "C":
						modifierText = "ca ";
						break;

					case "E":
						modifierText = "est ";
						break;

					case "L":
						modifierText = "calc ";
						break;

					case "S":
						modifierText = "say ";
						break;

					default:
						switch (modifier2)
						{
							case "1":
								modifierText = "prhps ";
								break;

							case "2":
								modifierText = "appar ";
								break;

							case "3":
								modifierText = "likely ";
								break;

							case "4":
								modifierText = "poss ";
								break;

							case "5":
								modifierText = "prob ";
								break;

							case "6":
								modifierText = "cert ";
								break;
						}
						break;
				}
				// Free text is checked only after the modifier handling, so the field rewrites
				// above still happen for "T" dates.
				if (string.Compare(this._datetype, "T", false) == 0)
				{
					return this._freetext;
				}
				result.Append(modifierText);
				result.Append(firstDate.ToString());
				result.Append(this._intervalseparator);
				result.Append(secondDate.ToString());
				return result.ToString();
			}
			catch (Exception ex)
			{
				// Failures are logged and rethrown to the constructor's caller.
				LogUtil.Log("Error building RM date string.", ELogPriority.Error);
				LogUtil.LogException(ex);
				throw ex;
			}
		}

		/// <summary>
		/// Reads one date from the words FirstIntElement to iend, which must span one to three
		/// words, and returns a boxed bool that callers cast. Accepted forms are a year ("1850"), a
		/// day and month with optional year ("3 mar 1850"), a numeric month, day and year ("6 15
		/// 1900"), and a month with optional day and year ("mar 3 1850"). On success, any parts not
		/// given are set to 0.
		/// </summary>
		private object ExtractDate(
		  string[] words,
		  int FirstIntElement,
		  int iend,
		  ref int day,
		  ref int month,
		  ref int year)
		{
			int Num1 = 0;
			int Num2 = 0;
			int Num3 = 0;
			if (iend >= FirstIntElement && iend <= unchecked(FirstIntElement + 2))
			{
				if (this.TestForNumber(words[FirstIntElement], ref Num1))
				{
					if (iend < unchecked(FirstIntElement + 1))
					{
						year = Num1;
						day = 0;
						month = 0;
						return true;
					}

					// After a leading number, a month word means day-month order. Otherwise the
					// second word must be a number, and the first number is taken as the month.
					int Num4 = this.TestForMonth(words[unchecked(FirstIntElement + 1)]);
					if (Num4 != 0)
					{
						day = Num1;
						month = Num4;
						if (iend < unchecked(FirstIntElement + 2))
						{
							year = 0;
							return true;
						}
						if (!this.TestForNumber(words[iend], ref Num3))
						{
							return false;
						}
						year = Num3;
						return true;
					}
					if (!this.TestForNumber(words[unchecked(FirstIntElement + 1)], ref Num4))
					{
						return false;
					}
					// Two bare numbers with no third word are rejected.
					if (iend < unchecked(FirstIntElement + 2))
					{
						return false;
					}
					if (!this.TestForNumber(words[iend], ref Num3))
					{
						return false;
					}
					day = Num4;
					month = Num1;
					year = Num3;
					return true;
				}
				Num1 = this.TestForMonth(words[FirstIntElement]);
				if (Num1 <= 0)
				{
					return false;
				}
				if (iend < unchecked(FirstIntElement + 1))
				{
					month = Num1;
					day = 0;
					year = 0;
					return true;
				}
				if (!this.TestForNumber(words[unchecked(FirstIntElement + 1)], ref Num2))
				{
					return false;
				}
				if (iend < unchecked(FirstIntElement + 2))
				{
					month = Num1;
					day = Num2;
					year = 0;
					return true;
				}
				if (!this.TestForNumber(words[iend], ref Num3))
				{
					return false;
				}
				month = Num1;
				day = Num2;
				year = Num3;
				return true;
			}
			return false;
		}

        /// <summary>
        /// Reads the first year straight from PackedDate positions 3 to 6 for "D" dates. A zero
        /// year, or any other date type, gives an empty string.
        /// </summary>
        public string GetYear()
        {
			if (string.Compare(_datetype, "D", false) == 0)
			{
				int year1 = Convert.ToInt32(PackedDate.Substring(3, 4));
				if (year1 > 0)
				{
					return year1.ToString();
				}
			}
			return string.Empty;
        }

        private string[] ParseStr(string inStr)
        {
            return inStr.Split(new Char[] { ' ', '/' });
        }

        /// <summary>
        /// Clears every parsed component and modifier, but not PackedDate, FormatedDate or the
        /// lookup arrays, so dateDecoder can call it after PackedDate has been set.
        /// </summary>
        private void ResetDateComponents()
        {
            _month1 = 0;
            _day1 = 0;
            _year1 = 0;
            _day2 = 0;
            _month2 = 0;
            _year2 = 0;
            _datetype = "";
            _modifier1 = "";
            _modifier2 = "";
            _separator = "";
            _intervalseparator = "";
            _freetext = "";
        }

        /// <summary>
        /// Maps an exact, case-sensitive relation word to its _modifier1 code, or returns an empty
        /// string when the word is not one of them.
        /// </summary>
        private string TestForModifier(string inStr)
        {
			if (String.Compare(inStr, "before", false) == 0)
			{
				return "B";
			}

			if (String.Compare(inStr, "after", false) == 0)
			{
				return "A";
			}

			if (String.Compare(inStr, "between", false) == 0)
			{
				return "R";
			}

			if (String.Compare(inStr, "by", false) == 0)
			{
				return "Y";
			}

			if (String.Compare(inStr, "from", false) == 0)
			{
				return "F";
			}

			if (String.Compare(inStr, "since", false) == 0)
			{
				return "I";
			}

			if (String.Compare(inStr, "to", false) == 0)
			{
				return "T";
			}

			if (String.Compare(inStr, "until", false) == 0)
			{
				return "U";
			}

			return string.Empty;
		}

        /// <summary>
        /// Maps a qualifier word or its abbreviation to the _modifier2 code that dateStrBuilder
        /// prints, or returns an empty string.
        /// </summary>
        private string TestForModifier2(string inStr)
        {
			if (String.Compare(inStr, "abt", false) == 0 || String.Compare(inStr, "about", false) == 0)
			{
				return "A";
			}

			if (String.Compare(inStr, "ca", false) == 0 || String.Compare(inStr, "circa", false) == 0)
			{
				return "C";
			}

			if (String.Compare(inStr, "est", false) == 0 || String.Compare(inStr, "estimated", false) == 0)
			{
				return "E";
			}

			if (String.Compare(inStr, "calc", false) == 0 || String.Compare(inStr, "calculated", false) == 0)
			{
				return "L";
			}

			if (String.Compare(inStr, "say", false) == 0)
			{
				return "S";
			}

			if (String.Compare(inStr, "cert", false) == 0 || String.Compare(inStr, "certainly", false) == 0)
			{
				return "6";
			}

			if (String.Compare(inStr, "prob", false) == 0 || String.Compare(inStr, "probably", false) == 0)
			{
				return "5";
			}

			if (String.Compare(inStr, "poss", false) == 0 || String.Compare(inStr, "possibly", false) == 0)
			{
				return "4";
			}

			if (String.Compare(inStr, "likely", false) == 0)
			{
				return "3";
			}

			if (String.Compare(inStr, "appar", false) == 0 || String.Compare(inStr, "apparently", false) == 0)
			{
				return "2";
			}

			if (String.Compare(inStr, "prhps", false) == 0 || String.Compare(inStr, "perhaps", false) == 0)
			{
				return "1";
			}

			if (String.Compare(inStr, "maybe", false) == 0)
			{
				return "?";
			}

			return string.Empty;
		}

        /// <summary>
        /// Matches by prefix against the lowercase abbreviations, so "mar", "march" and "sept" all
        /// match; it returns 1 to 12, or 0 when none matches. Input must already be lowercase, as
        /// dateParser makes it.
        /// </summary>
        private int TestForMonth(string inStr)
        {
			int monthNumber = 1;
			foreach (string month in this.months)
			{
				if (inStr.StartsWith(month.ToLower()))
				{
					return monthNumber;
				}
				monthNumber++;
			}
			return 0;
        }

        /// <summary>
        /// Surrounding spaces are ignored, and TryParse sets Num to 0 on failure.
        /// </summary>
        private bool TestForNumber(string inStr , ref int Num)
        {
            return (int.TryParse(inStr.Trim(), out Num));
        }

        /// <summary>
        /// Returns the index of the first separator word, so in "1900 - 1910 or 1920" the "-" at
        /// index 1 wins. Returns -1 when there is no separator.
        /// </summary>
        private int TestForSeparator(string[] words)
        {
            int position = 0;
            foreach (string word in words)
            {
                if (word.Equals("-") || word.Equals("or") || word.Equals("and") || word.Equals("to"))
                {
                    return position;
                }
                position++;
            }
            return -1;
        }

    }
}
