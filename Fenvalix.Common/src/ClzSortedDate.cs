using System;
using System.Text;


namespace Fenvalix.Common
{
    /// <summary>
    /// Reads and rebuilds a 25-character sort field: a lock flag 'L' or 'U', then the sort, start
    /// and end dates, each as 8-digit yyyymmdd.
    /// </summary>
    public class ClzSortedDate
    {
        #region Properties
        protected string _SortDateField;
        /// <summary>
        /// Set to the sort field value from the sorted dates field in the information record table
        /// </summary>
        public string SortDateField
        {
            get { return _SortDateField; }
            set { _SortDateField = value; }
        }

        protected int _SortingDate;
        /// <summary>
        /// The numeric representation of the sorting date.
        /// </summary>
        public int SortingDate
        {
            get { return _SortingDate; }
            set { _SortingDate = value; }
        }

        protected int _StartDate;
        /// <summary>
        /// The start date for the event
        /// </summary>
        public int StartDate
        {
            get { return _StartDate; }
            set { _StartDate = value; }
        }

        protected int _EndDate;
        /// <summary>
        /// The end date for the event
        /// </summary>
        public int EndDate
        {
            get { return _EndDate; }
            set { _EndDate = value; }
        }

        /// <summary>
        /// Returns if the sorted date field is locked by the user.
        /// </summary>
        public bool IsLocked { get; set; }

        /// <summary>
        /// The date value for an empty date field being set
        /// </summary>
        protected const string EMPTY_DATE_FIELD = "U000000000000000000000000";
        #endregion

        #region Create and Destroy

        /// <summary>
        /// Setup just the default class values
        /// </summary>
        public ClzSortedDate()
        {
        }

        /// <summary>
        /// Creates the class with the default values
        /// </summary>
        /// <param name="aFirstLanguage"></param>
        public ClzSortedDate(EDateLanguage aFirstLanguage)
        {
        }
        #endregion

        #region Sorted Date Methods

        #region Breakdown/Rebuild methods
        /// <summary>
        /// Breaks down the sorted date for the structures, returns the integer in case linked or single date event.
        /// </summary>
        /// <param name="sortDateStr"></param>
        /// <returns>The numeric representation of the breakdown string</returns>
        public int BreakdownSortDateStr(string sortDateStr)
        {
            Int32 year = 0;
            Int32 month = 0;
            Int32 day = 0;
            // The year, month and day are thrown away; only the packed integer is returned.
            return this.BreakdownSortDateStr(sortDateStr, out year, out month, out day);
        }

        /// <summary>
        /// Breaks down the sorted date for the structures, returns the integer in case linked or single date event.
        /// </summary>
        /// <param name="sortDateStr"></param>
        /// <param name="year"></param>
        /// <param name="month"></param>
        /// <param name="day"></param>
        /// <returns>The numeric representation of the breakdown string</returns>
        int BreakdownSortDateStr(string sortDateStr, out Int32 year, out Int32 month, out Int32 day)
        {
            Int32 rslt = 0;
            year = 0;
            month = 0;
            day = 0;
            // Anything other than exactly 8 characters is logged and gives 0, never an exception.
            if (string.IsNullOrEmpty(sortDateStr) || (sortDateStr.Length != 8))
            {
                if (string.IsNullOrEmpty(sortDateStr))
                {
                    sortDateStr = "<empty>";
                }

                LogUtil.Log(string.Format("SortedDate: BreakdownSortDateStr - Invalid or empty date found. ({0})", sortDateStr), ELogPriority.Information);
                return rslt;
            }

            String yearStr = sortDateStr.Substring(0, 4);
            String monthStr = sortDateStr.Substring(4, 2);
            String dayStr = sortDateStr.Substring(6, 2);
            // If any part fails to parse the result stays 0. For example "18730415" gives
            // 18730415.
            if (int.TryParse(yearStr, out year) && int.TryParse(monthStr, out month) && int.TryParse(dayStr, out day))
            {
                rslt = (year * 10000) + (month * 100) + day;
            }
            return rslt;
        }

        /// <summary>
        /// Builds a date string from integer value, returns the string value (in yyyymmdd format).
        /// </summary>
        /// <param name="dvalue"></param>
        /// <returns>Build sort date string.</returns>
        public string BuildDateStr(Int32 dvalue)
        {
            // Unpacks yyyymmdd by integer division, for example 18730415 gives year 1873, month 4
            // and day 15.
            Int32 year = dvalue / 10000;
            Int32 month = (dvalue - (year * 10000)) / 100;
            Int32 day = dvalue - (year * 10000) - (month * 100);
            return this.BuildDateStr(year, month, day);
        }

        /// <summary>
        /// Builds the date field string from the year, month, day integer values ( returns a string of form yyyymmdd )
        /// </summary>
        /// <param name="year"></param>
        /// <param name="month"></param>
        /// <param name="day"></param>
        /// <returns>String value build day.</returns>
        public string BuildDateStr(Int32 year, Int32 month, Int32 day)
        {
            // Zero-padded so the strings sort in date order; 0 becomes "00000000".
            return year.ToString("D4") + month.ToString("D2") + day.ToString("D2");
        }

        /// <summary>
        /// Resets the class values based on the sort date field supplied, if supplied.  If nothing is supplied
        /// then uses the existing sort date field stored in the class
        /// </summary>
        /// <param name="sortDateField"></param>
        void ResetValuesFromSortDateField(string sortDateField = "")
        {
            if (string.IsNullOrEmpty(sortDateField) == false)
            {
                this.SortDateField = sortDateField;
            }

            // Fields shorter than 25 characters are normalized first so the fixed Substring
            // offsets below stay in range.
            if (string.IsNullOrEmpty(_SortDateField) == false)
            {
                // Check for proper setting if short, should be at least 8 for nothing supplied, 
                if (_SortDateField.Length < 25)
                {
                    // A field of 9 to 24 characters is left unchanged and makes the Substring
                    // calls throw.
                    if (_SortDateField.Length < 8)
                    {
                        _SortDateField = EMPTY_DATE_FIELD;
                    }
                    if (_SortDateField.Length == 8)
                    {
                        if (_SortDateField == "00000000") // Empty supplied field
                        {
                            _SortDateField = EMPTY_DATE_FIELD;
                        }
                        else
                        {
                            // A nonzero 8-digit field keeps only the lock flag 'L'; its digits are
                            // replaced by zeros.
                            _SortDateField = "L" + EMPTY_DATE_FIELD.Substring(1, 24);
                        }
                    }
                }
                IsLocked = _SortDateField.StartsWith("L");
                // Offsets 1, 9 and 17 are the three 8-character dates after the flag character.
                SortingDate = BreakdownSortDateStr(_SortDateField.Substring(1, 8));
                StartDate   = BreakdownSortDateStr(_SortDateField.Substring(9, 8));
                EndDate     = BreakdownSortDateStr(_SortDateField.Substring(17, 8));
               
            }
            else
            {
                _SortDateField = EMPTY_DATE_FIELD;
                SortingDate = 0;
                StartDate = 0;
                EndDate = 0;
            }
        }

        /// <summary>
        /// Rebuilds the sort date field based on the values in the class
        /// </summary>
        public void RebuildSortDataField()
        {
            // This is the inverse of the breakdown, giving flag + sort + start + end, 25
            // characters when each date fits in 8 digits.
            StringBuilder newString = new StringBuilder();
            if (IsLocked)
            {
                newString.Append("L");
            } 
            else
            {
                newString.Append("U");  // Unlocked date
            }
            string dateStr = BuildDateStr(this.SortingDate);
            newString.Append(dateStr);
            dateStr = BuildDateStr(this.StartDate);
            newString.Append(dateStr);
            dateStr = BuildDateStr(this.EndDate);
            newString.Append(dateStr);
            _SortDateField = newString.ToString();
        }

        /// <summary>
        /// Revises the start/end and single date structure values based on the sorted date passed in to this method.
        /// This method is called when a link event (married for example) is being processed.
        /// </summary>
        /// <param name="newSortDate"></param>
        public void ReviseStartEndDates(ClzSortedDate newSortDate)
        {
            // A zero date counts as unset, so the incoming value always replaces it.
            if ((StartDate == 0) || (newSortDate.StartDate > StartDate))
            {
                StartDate = newSortDate.StartDate;
            }
            // Start only moves later and End only moves earlier, narrowing the range to the
            // overlap of both dates.
            if ((EndDate == 0) || ((newSortDate.EndDate != 0) && (newSortDate.EndDate < EndDate)))
            {
                EndDate = newSortDate.EndDate;
            }
        }

        public void UpdateStartEndDates(string newDate)
        {
        }
        #endregion
        #endregion 
    }
}
