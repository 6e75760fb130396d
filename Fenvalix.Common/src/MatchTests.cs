/*
 * Decides whether a field value passes a search or filter, for string, date, numeric and boolean
 * fields. Each Test method takes the value as text plus the chosen comparison kind, and returns
 * false for any kind it does not handle. TestDateValue also reports malformed input through the
 * log and the dialog service. FieldNameMatch compares column field names after removing the
 * "RowData.Row." prefix.
 */
using System;

namespace Fenvalix.Common {
    /// <summary>
    /// Helpers to determine true or false tests to compare string, year, date, and numeric filter search
    /// </summary>
    public static class MatchTests {
        /// <summary>
        /// Tst Text value based on args
        /// </summary>
        /// <param name="targetText">the value to test</param>
        /// <param name="searchText">the search or filter to apply</param>
        /// <param name="currentStrSearchType">the Not Equals, Starts With, etc value</param>
        /// <returns>True or False</returns>
        public static bool TestStringValue(string targetText, string searchText, EStringSearchTypes currentStrSearchType, bool AllowCaseSensitiveSearch = false) {
            // With the default false, both sides are upper-cased so the test ignores case: "smith"
            // StartsWith "SM" is true. Both strings must then be non-null.
            string search = searchText;
            string target = targetText;
            if (!AllowCaseSensitiveSearch) {
                search = searchText.ToUpper();
                target = targetText.ToUpper();
            }
            switch (currentStrSearchType) {
                case EStringSearchTypes.StartsWith:
                    return target.StartsWith(search);
                case EStringSearchTypes.Contains:
                    return target.Contains(search);
                case EStringSearchTypes.EndsWith:
                    return target.EndsWith(search);
                case EStringSearchTypes.EQUALS:
                    return target == search;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Common parsing of year search text
        /// </summary>
        /// <param name="targetText"></param>
        /// <param name="yearStart"></param>
        /// <param name="yearEnd"></param>
        /// <returns>True if years are valid</returns>
        private static bool ParseYearSearchText(string targetText, out int yearStart, out int yearEnd, IFenvalixDialogService dialogSvc) {
            bool retVal = false;
            yearStart = yearEnd = 0;
            if (string.IsNullOrEmpty(targetText)) {
                dialogSvc.ShowWarningMessage("No search or filter text was provided.", "Invalid Operation");
                return retVal;
            }
            string[] ss = targetText.Split(new string[] { " ", "-", "/", ",", ".", ":" }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var s in ss) {
                if (s.Length == 4) {
                    var cc = s.ToCharArray();
                    if (Char.IsDigit(cc[0]) && Char.IsDigit(cc[1]) && Char.IsDigit(cc[2]) && Char.IsDigit(cc[3])) {
                        if (yearStart > 0) {
                            yearEnd = int.Parse(s);
                            break;
                        } else
                            yearStart = int.Parse(s);
                    }
                }
            }
            if (yearStart > 0)
                retVal = true;
            return retVal;
        }
        /// <summary>
        /// Test Date value based on args
        /// </summary>
        /// <param name="targetText">the value to test</param>
        /// <param name="searchText">the search or filter to apply</param>
        /// <param name="currentYearSearchType">the "After","Before", "During", etc search type</param>
        /// <returns>True or False</returns>
        public static bool TestDateValue(string targetText, string searchText, IFenvalixDialogService dialogSvc, EYearSearchTypes currentYearSearchType) {
            if (string.IsNullOrEmpty(targetText) || string.IsNullOrEmpty(searchText))
                return false;

            // Both values must be exactly 17 digits or "~" characters: a begin date in characters
            // 0–7 and an end date in characters 9–16. Any other input logs a warning and shows a
            // dialog on every failing call.
            if (targetText.Length != 17 || searchText.Length != 17 ||
                (!System.Text.RegularExpressions.Regex.IsMatch(targetText, "[~0-9]{17}") ||
                !System.Text.RegularExpressions.Regex.IsMatch(searchText, "[~0-9]{17}"))) {
                LogUtil.Log("Invalid search or matching date value", ELogPriority.Warning);
                dialogSvc.ShowWarningMessage("Warning:  Filtering by date is incomplete due to an invalid parameter.",
                    "Invalid Date Entity");
                return false;
            }
            int targetBeginDt;
            if (!int.TryParse(targetText.Substring(0, 8), out targetBeginDt))
                return false;
            string targetEndDtStr = string.Empty;
            targetEndDtStr = targetText.Substring(9, 8);
            int targetEndDt;
            if (!int.TryParse(targetEndDtStr, out targetEndDt))
                return false;
            string cmpBegin = searchText.Substring(0, 8);
            targetEndDtStr = searchText.Substring(9, 8);
            int cmpBeginDt;
            if (!int.TryParse(cmpBegin, out cmpBeginDt))
                return false;
            int cmpEndDt;
            if (!int.TryParse(targetEndDtStr, out cmpEndDt))
                return false;
            // Ranges are inclusive. During matches when either target date lies inside the search
            // range, or when the target strictly encloses it. Search 18500101~18591231 against
            // target 18400101~18520101 matches through the target's end date.
            switch (currentYearSearchType) {
                case EYearSearchTypes.During:
                    if ((cmpBeginDt <= targetBeginDt && cmpEndDt >= targetBeginDt)) {
                        return true;
                    }
                    if ((cmpBeginDt <= targetEndDt && cmpEndDt >= targetEndDt) ||
                        (cmpBeginDt > targetBeginDt && cmpEndDt < targetEndDt)) {
                        return true;
                    }
                    break;
                case EYearSearchTypes.Before:
                    // The target only has to begin before the search ends, so overlapping ranges
                    // also count: target 18550101~18700101 is Before search 18500101~18591231.
                    if (targetBeginDt < cmpEndDt) {
                        return true;
                    }
                    break;
                case EYearSearchTypes.After:
                    // The target only has to end after the search begins.
                    if (targetEndDt > cmpBeginDt) {
                        return true;
                    }
                    break;
            }
            return false;
        }
        /// <summary>
        /// Test Numeric for filtering
        /// </summary>
        /// <param name="numStr"></param>
        /// <param name="searchText"></param>
        /// <param name="currentNumSearchType"></param>
        /// <returns></returns>
        public static bool TestNumericValue(string numStr, string searchText, ENumericSearchTypes currentNumSearchType) {
            int intVal1;
            int intVal2;
            bool isArea = false;
            int inVal1 = 0;
            int inVal2 = 0;

            searchText = searchText.Trim();
            // Digit runs are pulled from the search text. Two or more mean a range built from the
            // first two, so "10-20" gives bounds 10 and 20, and any further numbers are ignored.
            System.Text.RegularExpressions.MatchCollection a1 = System.Text.RegularExpressions.Regex.Matches(searchText, @"\d+");
            if (a1.Count == 0)
                return false;

            if (a1.Count > 1) {
                isArea = true;
                // Int32.Parse throws OverflowException for a digit run beyond the int range.
                inVal1 = Int32.Parse(a1[0].ToString());
                inVal2 = Int32.Parse(a1[1].ToString());
            }

            // In range mode, Equals and BETWEEN are inclusive, LessThan compares with the upper
            // bound, GreaterThan with the lower bound, and NotEquals means outside the range. With
            // "10-20" and value 15, all tests except NotEquals pass. The bounds are not reordered,
            // so "20-10" never matches Equals.
            if (isArea) {
                if (int.TryParse(numStr, out intVal1)) {
                    switch (currentNumSearchType) {
                        case ENumericSearchTypes.Equals:
                        case ENumericSearchTypes.BETWEEN:
                            if (intVal1 >= inVal1 && intVal1 <= inVal2) {
                                return true;
                            }
                            break;
                        case ENumericSearchTypes.LessThan:
                            if (intVal1 < inVal2) {
                                return true;
                            }
                            break;
                        case ENumericSearchTypes.GreaterThan:
                            if (intVal1 > inVal1) {
                                return true;
                            }
                            break;
                        case ENumericSearchTypes.NotEquals:
                            if (intVal1 < inVal1 || intVal1 > inVal2) {
                                return true;
                            }
                            break;
                    }
                }
            } else {
                // With one number, the whole trimmed text must parse. "about 12" fails, while "-5"
                // parses to -5. The value must also parse as an int, so "12.5" never matches, and
                // BETWEEN has no case here.
                if (int.TryParse(searchText, out intVal2) &&
                    int.TryParse(numStr, out intVal1)) {
                    switch (currentNumSearchType) {
                        case ENumericSearchTypes.Equals:
                            if (intVal1 == intVal2) {
                                return true;
                            }
                            break;
                        case ENumericSearchTypes.LessThan:
                            if (intVal1 < intVal2) {
                                return true;
                            }
                            break;
                        case ENumericSearchTypes.GreaterThan:
                            if (intVal1 > intVal2) {
                                return true;
                            }
                            break;
                        case ENumericSearchTypes.NotEquals:
                            if (intVal1 != intVal2) {
                                return true;
                            }
                            break;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Test Bool Value for filtering
        /// </summary>
        /// <param name="boolStr"></param>
        /// <param name="currentBoolSearchType"></param>
        /// <returns></returns>
        public static bool TestBooleanValue(string boolStr, EBooleanSearchTypes currentBoolSearchType) {
            // Only "true", in any letter case, counts as true. Null, empty or any other text
            // counts as false, so a False search matches all of those.
            bool actualBool = string.Equals(boolStr, "true", System.StringComparison.OrdinalIgnoreCase);
            if (currentBoolSearchType == EBooleanSearchTypes.True)
                return actualBool;
            else
                return (!actualBool);
        }
        /// <summary>
        /// test for field name match
        /// </summary>
        /// <param name="fldName1"></param>
        /// <param name="fldName2"></param>
        /// <returns></returns>
        public static bool FieldNameMatch(string fldName1, string fldName2) {
            // Every "RowData.Row." occurrence is removed from both names before a case-insensitive
            // compare, so "RowData.Row.Name" matches "NAME".
            string simpleName = fldName1.Replace("RowData.Row.", "");
            return (string.Compare(fldName2.Replace("RowData.Row.", ""), simpleName, true) == 0);
        }
    }
}
