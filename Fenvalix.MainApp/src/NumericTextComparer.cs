/*
 * Supplies IComparer<object> sort comparers for list rows. Each one reads one key from both rows
 * and returns -1, 0 or 1, negated when the SortDirection property is Descending. The text comparer
 * picks a string key by row type and mode, then orders it either in alternating digit and text
 * runs or by a leading signed integer followed by the text after it. The other comparers order by
 * a numeric ID, by a parsed RIN or sync string, by nullable packed dates, or by sort strings held
 * in an expando model. The derived date comparers set a protected flag or field inside each
 * Compare call before deferring to their base, which reads that state, and every comparer casts y
 * to the same type it found for x.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text.RegularExpressions;
using Fenvalix.DataService.Wrappers;
using System.Text;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Orders rows by a text key. In Normal mode the key is ALTERNATEID; in NumericTextID mode it
    /// is USERID, read only for BaseListItemModel rows. Any other pairing of row type and mode
    /// returns 0, which leaves those rows unordered relative to each other.
    /// </summary>
    public class BaseNumericTextComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection Members
        /// <summary>
        /// Starts as ListSortDirection.Ascending, the enum's zero value, until the property is set.
        /// </summary>
        ListSortDirection _SortDirection;
        public System.ComponentModel.ListSortDirection SortDirection
        {
            get => this._SortDirection;
            set => this._SortDirection = value;
        }
        #endregion

        /// <summary>
        /// Chooses both the key field and the algorithm Compare uses; only Normal and NumericTextID
        /// can produce a nonzero result.
        /// </summary>
        protected Fenvalix.Common.ESortComparerType _SortComparerType;

        public Fenvalix.Common.ESortComparerType SortComparerType
        {
            get => this._SortComparerType;
            set => this._SortComparerType = value;
        }

        /// <summary>
        /// True when the first character is a digit, or when the string starts with '-' followed by
        /// a digit. So "-3a" counts as numeric, but a lone "-" does not, because length 1 falls to
        /// the index-0 check. An empty string gives false; Compare passes only trimmed, non-empty
        /// keys.
        /// </summary>
        protected bool BeginsWithNumber(string inputStr)
        {
            if (inputStr.Length == 0)
                return false;
            if (inputStr.Length > 1 && inputStr.StartsWith("-"))
                return Char.IsDigit(inputStr, 1);
            else
                return Char.IsDigit(inputStr, 0);
        }

        /// <summary>
        /// Returns the integer at the very start of the string, or null. Splitting on runs of
        /// non-digits makes element 0 the leading digits, or an empty string when the input starts
        /// with a non-digit. For example, "42abc" gives 42, "-7x" gives -7, and "abc42" gives null.
        /// </summary>
        protected int? GetLeadInteger(string inputStr)
        {
            int? result = null;
            string[] tmpItms = Regex.Split(inputStr, @"\D+");
            if (tmpItms.Length > 0)
            {
                if (String.IsNullOrEmpty(tmpItms[0]))
                {
                    // The IndexOf check requires the digits to follow the minus directly, so "--7"
                    // yields null. int.Parse throws OverflowException here when the digits exceed
                    // the int range.
                    if (inputStr.StartsWith("-") && tmpItms.Length > 1 && !String.IsNullOrEmpty(tmpItms[1]) && inputStr.IndexOf(tmpItms[1]) == 1)
                        result = (int.Parse(tmpItms[1]) * -1);
                }
                else
                {
                    int tmpInt;
                    // A positive leading run too long for int fails TryParse and leaves the result
                    // null, which sends Compare to its whole-string comparison.
                    if (int.TryParse(tmpItms[0], out tmpInt))
                        result = tmpInt;
                }
            }
            return result;
        }

        /// <summary>
        /// Reads the keys of x and y according to the type of x and the mode, then compares them. y
        /// is cast to the same type as x, so a y of another type makes the cast throw. Each
        /// non-empty key is trimmed before use.
        /// </summary>
        public virtual int Compare(object x, object y)
        {
            string xValue, yValue;
            bool xValueNonNumeric= false, yValueNonNumeric=false;
            int? xNonLeadingNumeric = null, yNonLeadingNumeric= null;

            // The type tests run in this order and the first match wins, so a row matching several
            // of them takes the earliest branch.
            if (x is Fenvalix.Common.BaseListItemModel)
            {
                switch (_SortComparerType)
                {
                    case Fenvalix.Common.ESortComparerType.Normal:
                        if (String.IsNullOrEmpty(((Fenvalix.Common.BaseListItemModel)x).ALTERNATEID))
                        {
                            xValueNonNumeric = true;
                            xValue = "";
                        }
                        else
                        {
                            xValue = ((Fenvalix.Common.BaseListItemModel)x).ALTERNATEID.Trim();
                            xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                        }
                        if (String.IsNullOrEmpty(((Fenvalix.Common.BaseListItemModel)y).ALTERNATEID))
                        {
                            yValueNonNumeric = true;
                            yValue = "";
                        }
                        else
                        {
                            yValue = ((Fenvalix.Common.BaseListItemModel)y).ALTERNATEID.Trim();
                            yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                        }
                        break;
                    // Only BaseListItemModel rows support this mode. An empty or null USERID
                    // becomes "" and is flagged non-numeric, which later forces a plain string
                    // comparison.
                    case Fenvalix.Common.ESortComparerType.NumericTextID:
                        if (String.IsNullOrEmpty(((Fenvalix.Common.BaseListItemModel)x).USERID))
                        {
                            xValueNonNumeric = true;
                            xValue = "";
                        }
                        else
                        {
                            xValue = ((Fenvalix.Common.BaseListItemModel)x).USERID.Trim();
                            xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                        }
                        if (String.IsNullOrEmpty(((Fenvalix.Common.BaseListItemModel)y).USERID))
                        {
                            yValueNonNumeric = true;
                            yValue = "";
                        }
                        else
                        {
                            yValue = ((Fenvalix.Common.BaseListItemModel)y).USERID.Trim();
                            yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                        }
                        break;
                    // Any other mode leaves the pair unordered.
                    default:
                        return 0;
                }
            }
            else if (x is SEARCHRESULTLINKVM)
            {
                // The remaining row types support only Normal mode and read ALTERNATEID the same
                // way; any other mode returns 0.
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((SEARCHRESULTLINKVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((SEARCHRESULTLINKVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((SEARCHRESULTLINKVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((SEARCHRESULTLINKVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else if (x is RESEARCHTASKVM)
            {
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((RESEARCHTASKVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((RESEARCHTASKVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((RESEARCHTASKVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((RESEARCHTASKVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else if (x is RESEARCHOBJECTIVEVM)
            {
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((RESEARCHOBJECTIVEVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((RESEARCHOBJECTIVEVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((RESEARCHOBJECTIVEVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((RESEARCHOBJECTIVEVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else if (x is SubjectDocDataModelVM)
            {
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((SubjectDocDataModelVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((SubjectDocDataModelVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((SubjectDocDataModelVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((SubjectDocDataModelVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else if (x is SourceInfoRecListModelVM)
            {
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((SourceInfoRecListModelVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((SourceInfoRecListModelVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((SourceInfoRecListModelVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((SourceInfoRecListModelVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else if (x is DTMGridModelVM)
            {
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((DTMGridModelVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((DTMGridModelVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((DTMGridModelVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((DTMGridModelVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else if (x is TaskPanelRecordVM)
            {
                if (_SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
                {
                    if (String.IsNullOrEmpty(((TaskPanelRecordVM)x).ALTERNATEID))
                    {
                        xValueNonNumeric = true;
                        xValue = "";
                    }
                    else
                    {
                        xValue = ((TaskPanelRecordVM)x).ALTERNATEID.Trim();
                        xValueNonNumeric = xValueNonNumeric || (!BeginsWithNumber(xValue));
                    }
                    if (String.IsNullOrEmpty(((TaskPanelRecordVM)y).ALTERNATEID))
                    {
                        yValueNonNumeric = true;
                        yValue = "";
                    }
                    else
                    {
                        yValue = ((TaskPanelRecordVM)y).ALTERNATEID.Trim();
                        yValueNonNumeric = yValueNonNumeric || (!BeginsWithNumber(yValue));
                    }
                }
                else
                    return 0;
            }
            else
                return 0;

            // Normal mode splits both keys into alternating digit and non-digit runs and compares
            // them run by run, so embedded numbers sort by value. For example, "A9" and "A10"
            // split into [A,9] and [A,10]; the text runs tie and 9 < 10 gives -1 ascending, where
            // a plain string comparison would put "A10" first.
            if (this._SortComparerType == Fenvalix.Common.ESortComparerType.Normal)
            {
                List<string> xItems, yItems;
                xItems = ParseByCharType(xValue);
                yItems = ParseByCharType(yValue);

                int maxNumListItem, commonNumListItem;
                maxNumListItem = xItems.Count;
                commonNumListItem = xItems.Count;
                maxNumListItem = Math.Max(maxNumListItem, yItems.Count);
                commonNumListItem = Math.Min(commonNumListItem, yItems.Count);
                // Two empty keys tie. Otherwise the empty side sorts after the non-empty one when
                // ascending (x empty and y not returns 1), and before it when descending.
                if (commonNumListItem == 0)  //one or both are empty
                {
                    if (xItems.Count == yItems.Count)
                        return 0;

                    if (yItems.Count > 0)
                        return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                    else
                        return SortDirection == ListSortDirection.Ascending ? -1 : 1;
                }

                int? tmpXInt=null, tmpYInt=null;
                int tmpXCmpVal, tmpYCmpVal;
                // Only the runs both keys have are compared, and the first unequal run decides.
                for (int i=0; i < commonNumListItem; i++)
                {
                    tmpXInt = null;
                    tmpYInt = null;

                    // A run is compared as a number only when both runs parse as int, and equal
                    // numbers go straight to the next run. So "007" and "7" are equal, and "A007"
                    // against "A7" returns 0. A digit run against a text run, or a digit run too
                    // long for int, falls through to the string comparison below.
                    if (Int32.TryParse(xItems[i], out tmpXCmpVal))
                    {
                        tmpXInt = tmpXCmpVal;
                        if (Int32.TryParse(yItems[i], out tmpYCmpVal))
                        {
                            tmpYInt = tmpYCmpVal;
                            if (tmpXInt.GetValueOrDefault().CompareTo(tmpYInt.GetValueOrDefault()) > 0)
                                return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                            else if (tmpXInt.GetValueOrDefault().CompareTo(tmpYInt.GetValueOrDefault()) < 0)
                                return SortDirection == ListSortDirection.Ascending ? -1 : 1;
                            else //equivalent, continue
                                continue;
                        }
                    }

                    // String.CompareTo is culture-sensitive, so text runs follow the current
                    // culture's ordering rather than raw character codes.
                    if (xItems[i].CompareTo(yItems[i]) > 0)
                        return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                    else if (xItems[i].CompareTo(yItems[i]) < 0)
                        return SortDirection == ListSortDirection.Ascending ? -1 : 1;
                }

                // When every shared run ties, equal run counts give 0; otherwise the key with more
                // runs sorts later ascending, so "A1" comes before "A1B".
                if (commonNumListItem == maxNumListItem)
                    return 0;  //they are both equal;
                else if (xItems.Count > commonNumListItem)
                    return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                else
                    return SortDirection == ListSortDirection.Ascending ? -1 : 1;
            }

            // Only NumericTextID mode reaches this point. The lead integers are read only when
            // both keys begin with a digit, or with a minus and a digit; otherwise they stay null.
            if (!xValueNonNumeric && !yValueNonNumeric)
            {
                xNonLeadingNumeric = this.GetLeadInteger(xValue);
                yNonLeadingNumeric = this.GetLeadInteger(yValue);
            }

            // If either lead integer is missing, or y is not numeric, the whole trimmed keys are
            // compared as culture-sensitive strings.
            if (!xNonLeadingNumeric.HasValue || !yNonLeadingNumeric.HasValue || yValueNonNumeric)
            {
                if (xValue.CompareTo(yValue) > 0)
                    return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                else if (xValue.CompareTo(yValue) < 0)
                    return SortDirection == ListSortDirection.Ascending ? -1 : 1;
                else //equivalent
                    return 0;
            }
            else
            {
                // When both keys start with a number, the numbers decide first, so "9b" sorts
                // before "10a" ascending. Identical keys return 0; otherwise the text after the
                // numbers decides.
                if (xNonLeadingNumeric.GetValueOrDefault().CompareTo(yNonLeadingNumeric.GetValueOrDefault()) > 0)
                    return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                else if (xNonLeadingNumeric.GetValueOrDefault().CompareTo(yNonLeadingNumeric.GetValueOrDefault()) < 0)
                    return SortDirection == ListSortDirection.Ascending ? -1 : 1;
                else if (xValue.CompareTo(yValue) == 0)
                    return 0; //they are pretty much EXACTLY equivalent
                else  //same numeric values at start, check text after numeric (if they exist)
                {

                    // Removes everything up to and including the first occurrence of the number's
                    // printed form. For example, "12b" becomes "b", "007x" (lead 7) becomes "x",
                    // and "-5a" loses "-5". If the printed form is not found, as in "-007" whose
                    // lead prints as "-7", the key stays whole.
                    string tmpX = xNonLeadingNumeric.GetValueOrDefault().ToString();
                    var tmpXIndex = xValue.IndexOf(tmpX);
                    if (tmpXIndex >= 0)
                        xValue = xValue.Remove(0, tmpX.Length + tmpXIndex);
                    
                    tmpX = yNonLeadingNumeric.GetValueOrDefault().ToString();
                    var tmpYIndex = yValue.IndexOf(tmpX);
                    if (tmpYIndex >= 0)
                        yValue = yValue.Remove(0, tmpX.Length + tmpYIndex);

                    // The leftover texts decide: "12a" against "12b" compares "a" with "b" and
                    // returns -1 ascending.
                    if (xValue.CompareTo(yValue) > 0)
                        return SortDirection == ListSortDirection.Ascending ? 1 : -1;
                    else if (xValue.CompareTo(yValue) < 0)
                        return SortDirection == ListSortDirection.Ascending ? -1 : 1;
                    else //equivalent
                        return 0;
                }

            }
        }


        /// <summary>
        /// Splits a string into maximal runs of digits and non-digits in their original order;
        /// "AB12cd3" gives [AB, 12, cd, 3]. Null or empty input gives an empty list. Char.IsDigit
        /// accepts any Unicode decimal digit, so a run of such digits can still fail Int32.TryParse
        /// in Compare and be compared as text.
        /// </summary>
        private List<string> ParseByCharType(string origValue)
        {
            List<string> result = new List<string>();
            if (String.IsNullOrEmpty(origValue))
                return result;

            // Because the state starts at 0, the first character of either kind opens a run
            // without flushing an empty one.
            int currentCharType = 0;  //0=nothing yet, 1=Digit, 2=non-Digit
            StringBuilder buildSubStrValue = new StringBuilder();
            for (int i=0; i < origValue.Length; i++)
            {
                if (Char.IsDigit(origValue[i]))  //if Digit add to current value
                {
                    if (currentCharType < 2)
                    {
                        buildSubStrValue.Append(origValue[i]);
                        currentCharType = 1;
                    }
                    else
                    {
                        // A digit after a text run closes the text run and starts a new digit run.
                        result.Add(buildSubStrValue.ToString());
                        buildSubStrValue.Clear();
                        buildSubStrValue.Append(origValue[i]);
                        currentCharType = 1;
                    }
                }
                else  //not a Digit Char to add
                {
                    if (currentCharType == 1)
                    {
                        // A non-digit after a digit run closes the digit run and starts a new text
                        // run.
                        result.Add(buildSubStrValue.ToString());
                        buildSubStrValue.Clear();
                        buildSubStrValue.Append(origValue[i]);
                        currentCharType = 2;
                    }
                    else
                    {
                        buildSubStrValue.Append(origValue[i]);
                        currentCharType = 2;
                    }
                }
            }
            // Flushes the last run, which the loop itself never closes.
            if (buildSubStrValue.Length > 0)
                result.Add(buildSubStrValue.ToString());

            return result;
        }
    }


    /// <summary>
    /// Orders BaseListItemModel rows by their Int64 ID.
    /// </summary>
    public class NumericTextIDComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection Members
        ListSortDirection _SortDirection;
        public System.ComponentModel.ListSortDirection SortDirection
        {
            get => this._SortDirection;
            set => this._SortDirection = value;
        }
        #endregion
        public int Compare(object x, object y)
        {
            // Any other type of x is logged to the console and treated as equal to y.
            if (!((x is Fenvalix.Common.BaseListItemModel)))
            {
                Console.WriteLine(String.Format("NUM TXT Comparer:  X is NOT BaseListItemModel x={0}", x.ToString()));
                return 0;
            }
            // y is cast without a check, so it must also be a BaseListItemModel.
            Int64 xValue = ((Fenvalix.Common.BaseListItemModel)x).ID;
            Int64 yValue = ((Fenvalix.Common.BaseListItemModel)y).ID;

            if (xValue > yValue)
                if (this.SortDirection == ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
            else if (xValue < yValue)
                if (this.SortDirection == ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;
            return 0;
        }
    }

    /// <summary>
    /// Orders rows by a string field parsed as long: SYNCID1 for DTMGridModelVM and RIN for
    /// BaseListItemModel. Any other type of x returns 0.
    /// </summary>
    public class NumericTextRINComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection Members
        ListSortDirection _SortDirection;
        public System.ComponentModel.ListSortDirection SortDirection
        {
            get => this._SortDirection;
            set => this._SortDirection = value;
        }
        #endregion
        public int Compare(object x, object y)
        {
            string xRIN, yRIN;
            if (x is DTMGridModelVM)
            {
                xRIN = ((DTMGridModelVM)x).SYNCID1;
                yRIN = ((DTMGridModelVM)y).SYNCID1;
            }
            else if (x is Fenvalix.Common.BaseListItemModel)
            {
                xRIN = ((Fenvalix.Common.BaseListItemModel)x).RIN;
                yRIN = ((Fenvalix.Common.BaseListItemModel)y).RIN;
            }
            else
            {
                return 0;
            }

            // A parsable value uses its number, "?" becomes -1, and null, empty or other text
            // becomes 0. So when ascending, "?" comes before unparsable values; those tie with "0"
            // and come before "1". Negative values such as "-5" still sort ahead of "?".
            long xValue = 0L;
            long yValue = 0L;
            if (Int64.TryParse(xRIN, out long tmpLongX))
                xValue = tmpLongX;
            else if (xRIN == "?")
                xValue = -1L;
            //else 0

            if (Int64.TryParse(yRIN, out long tmpLongY))
                yValue = tmpLongY;
            else if (yRIN == "?")
                yValue = -1L;
            //else 0

            if (xValue > yValue)
                return this.SortDirection == ListSortDirection.Ascending ? 1 : -1;
            else if (xValue < yValue)
                return this.SortDirection == ListSortDirection.Ascending ? -1 : 1;
            return 0;
        }
    }


    public class StartDateComparer : PackedDateComparer
    {
        public override int Compare(object x0, object y0)
        {
            // Selects STARTDATE for PlanningListItemModel rows; the flag stays set on this
            // instance after the call.
            this.IsScheduled = true;
            return base.Compare(x0, y0);
        }
    }

    public class CompletionDateComparer : PackedDateComparer
    {
        public override int Compare(object x0, object y0)
        {
            // Selects COMPLETIONDATE for PlanningListItemModel rows. The base checks IsCompleted
            // after IsScheduled, so this date wins if both flags are set.
            this.IsCompleted = true;
            return base.Compare(x0, y0);
        }
    }

    /// <summary>
    /// Orders rows by nullable Int64 date values. The row type is matched exactly with GetType, so
    /// subclasses of the listed models get no date and compare as equal.
    /// </summary>
    public class PackedDateComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection Members
        ListSortDirection _SortDirection;
        public System.ComponentModel.ListSortDirection SortDirection
        {
            get => this._SortDirection;
            set => this._SortDirection = value;
        }
        #endregion

        /// <summary>
        /// Set by the derived comparers to choose which PlanningListItemModel date is read; with
        /// neither set, planning rows compare as equal.
        /// </summary>
        protected bool IsScheduled;
        protected bool IsCompleted;
        protected bool IsSearch;


        public virtual int Compare(object x0, object y0)
        {

            // x0 must be non-null, since GetType is called on it directly.
            Type xType = x0.GetType();
            object x = x0, y = y0;
            int compare = 0;
            Int64? x1 = null;
            Int64? y1 = null;
                        
            x = x0;
            y = y0;

            // Document and source rows both sort by ACCESSDATE and ignore the flags.
            if (xType == typeof(Fenvalix.Common.DocListItemModel))
            {
                x1 = ((Fenvalix.Common.DocListItemModel)x).ACCESSDATE;
                y1 = ((Fenvalix.Common.DocListItemModel)y).ACCESSDATE;
            }

            else if (xType == typeof(Fenvalix.Common.SourceListItemModel))
            {
                x1 = ((Fenvalix.Common.SourceListItemModel)x).ACCESSDATE;
                y1 = ((Fenvalix.Common.SourceListItemModel)y).ACCESSDATE;
            }
            else if (xType == typeof(Fenvalix.Common.PlanningListItemModel))
            {
                if (this.IsScheduled)
                {
                    x1 = ((Fenvalix.Common.PlanningListItemModel)x).STARTDATE;
                    y1 = ((Fenvalix.Common.PlanningListItemModel)y).STARTDATE;
                }
                // Checked after IsScheduled, so COMPLETIONDATE overrides STARTDATE when both flags
                // are true.
                if (this.IsCompleted)
                {
                    x1 = ((Fenvalix.Common.PlanningListItemModel)x).COMPLETIONDATE;
                    y1 = ((Fenvalix.Common.PlanningListItemModel)y).COMPLETIONDATE;
                }
            }
            else compare = 0;

            // A null date counts as smaller than any value, so rows without a date come first when
            // ascending; two nulls tie.
            if (x1.HasValue && y1.HasValue)
                compare = ((Int64)x1).CompareTo(y1);
            else if (x1.HasValue)
                compare = 1;  //treat null values as less than hitting values
            else if (y1.HasValue)
                compare = -1;
            else
                compare = 0;

            // The raw comparison's sign is negated for Descending, and 0 stays 0.
            if (compare > 0)
                if (this.SortDirection == ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
            else if (compare == -1)
                if (this.SortDirection == ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;

            //compare must be 0
            return 0;
        }
    }

    public class ExtractedBirthDateComparer : BaseExtractedDateComparer
    {
        public override int Compare(object x0, object y0)
        {
            // Selects BIRTHDATESORTVALUE; _dateType stays 1 on this instance after the call.
            this._dateType = 1;
            return base.Compare(x0, y0);
        }
    }

    public class ExtractedDeathDateComparer : BaseExtractedDateComparer
    {
        public override int Compare(object x0, object y0)
        {
            // Selects DEATHDATESORTVALUE; _dateType stays 2 on this instance after the call.
            this._dateType = 2;
            return base.Compare(x0, y0);
        }
    }

    public class ExtractedEventDateComparer : BaseExtractedDateComparer
    {
        public override int Compare(object x0, object y0)
        {
            // Selects EVENTDATESORTVALUE; _dateType stays 3 on this instance after the call.
            this._dateType = 3;
            return base.Compare(x0, y0);
        }
    }

    /// <summary>
    /// Orders ValidatingExpandoVM rows by a sort string held in their expando Model, with the key
    /// chosen by _dateType; rows of any other exact type compare as equal.
    /// </summary>
    public class BaseExtractedDateComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection Members
        protected ListSortDirection _SortDirection;
        public System.ComponentModel.ListSortDirection SortDirection
        {
            get => this._SortDirection;
            set => this._SortDirection = value;
        }
        #endregion
        /// <summary>
        /// The values 1, 2 and 3 select the birth, death and event sort keys; any other value,
        /// including the default 0, makes every pair equal.
        /// </summary>
        protected int _dateType;

        public virtual int Compare(object x0, object y0)
        {

            string x, y;
            // This is an exact type match, so a subclass of ValidatingExpandoVM falls to the
            // empty-string branch.
            if (x0.GetType() == typeof(ValidatingExpandoVM))
            {
                switch (_dateType)
                {
                    case 1:
                        // Each row is cast through ExpandoVM so Model can be read as a
                        // string-keyed dictionary. The key must exist, since the indexer otherwise
                        // throws KeyNotFoundException, and it must hold a non-null value, since
                        // ToString is called on it.
                        x = ((IDictionary<string, object>)((ExpandoVM)(ValidatingExpandoVM)x0).Model)["BIRTHDATESORTVALUE"].ToString();
                        y = ((IDictionary<string, object>)((ExpandoVM)(ValidatingExpandoVM)y0).Model)["BIRTHDATESORTVALUE"].ToString();
                        break;
                    case 2:
                        x = ((IDictionary<string, object>)((ExpandoVM)(ValidatingExpandoVM)x0).Model)["DEATHDATESORTVALUE"].ToString();
                        y = ((IDictionary<string, object>)((ExpandoVM)(ValidatingExpandoVM)y0).Model)["DEATHDATESORTVALUE"].ToString();
                        break;
                    case 3:
                        x = ((IDictionary<string, object>)((ExpandoVM)(ValidatingExpandoVM)x0).Model)["EVENTDATESORTVALUE"].ToString();
                        y = ((IDictionary<string, object>)((ExpandoVM)(ValidatingExpandoVM)y0).Model)["EVENTDATESORTVALUE"].ToString();
                        break;
                    default:
                        x = String.Empty;
                        y = String.Empty;
                        break;
                }
            }
            else
            {
                x = String.Empty;
                y = String.Empty;
            }



            // string.Compare uses the current culture, so rows follow date order only as far as
            // the stored sort strings' text order does.
            int compare = string.Compare(x, y);
            
            if (compare > 0) 
            {
                if (this.SortDirection == ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
            }
            else if (compare < 0)
            {
                if (this.SortDirection == ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;
            }
            return 0;  //this is if it is a match
        }


    }
}
