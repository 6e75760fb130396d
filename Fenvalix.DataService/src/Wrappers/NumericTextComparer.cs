/*
 * Compares arbitrary objects in natural order by their string form, so that "file9" sorts before
 * "file10". Compare trims both strings and splits each into alternating runs of digits and
 * non-digits with ParseByCharType. It compares the runs pairwise, numerically when both parse as
 * int and with String.CompareTo otherwise. When one run list is a prefix of the other, the longer
 * one sorts later, and blank values sort after everything else. NumericTextComparer adds nothing
 * and defers to the base class.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Fenvalix.DataService.Wrappers
{
    public class NumericTextComparer : BaseNumericTextComparer
    {
        public override int Compare(object x, object y)
        {
            //< 0 = x comes before y. = 0 they are equal(and order does not matter).> 0 x comes after y.  
            return base.Compare(x, y);
        }
    }

    public class BaseNumericTextComparer : IComparer<object>
    {
        /// <summary>
        /// Returns true when the string starts with a digit, or with '-' followed by a digit: "-5"
        /// gives true, while "-" and "a1" give false. It throws for an empty string, which Compare
        /// avoids by calling it only on non-blank trimmed text.
        /// </summary>
        protected bool BeginsWithNumber(string inputStr)
        {
            if (inputStr.Length > 1)
            {
                if (inputStr.StartsWith("-"))
                {
                    return (Char.IsDigit(inputStr, 1));
                }
                else
                {
                    return (Char.IsDigit(inputStr, 0));
                }
            }
            else
                return (Char.IsDigit(inputStr, 0));
        }

        /// <summary>
        /// Returns the integer at the very start of the string, or null. Splitting "42x" on
        /// non-digit runs gives ["42", ""] and the result 42. Splitting "-12a" gives ["", "12",
        /// ""], and the result is -12 because the digits begin right after the '-'. "a1" gives
        /// null. A leading run too large for int gives null in the positive branch, while int.Parse
        /// throws OverflowException in the negative branch.
        /// </summary>
        protected int? GetLeadInteger(string inputStr)
        {
            string[] parsedArray = Regex.Split(inputStr, @"\D+");

            if (parsedArray.Length > 0)
            {
                if (string.IsNullOrEmpty(parsedArray[0]))
                {
                    if (inputStr.StartsWith("-") && parsedArray.Length > 1)
                    {
                        if (!string.IsNullOrEmpty(parsedArray[1]))
                        {
                            if (inputStr.IndexOf(parsedArray[1]) == 1)
                            {
                                return (int.Parse(parsedArray[1]) * -1);
                            }
                        }
                    }
                }
                else
                {
                    int intVal;
                    if (int.TryParse(parsedArray[0], out intVal))
                    {
                        return intVal;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// x and y must be non-null, since both are converted with ToString before any check.
        /// </summary>
        public virtual int Compare(object x, object y)
        {
            string xStr;
            string yStr;
            bool specialCompare = false;
            int? intX = null;
            int? intY = null;

            // A blank value is compared as the empty string, which produces no runs.
            if (string.IsNullOrWhiteSpace(x.ToString()))
            {
                specialCompare = true;
                xStr = "";
            }
            else
            {
                xStr = x.ToString().Trim();
                specialCompare = specialCompare || !BeginsWithNumber(xStr);
            }

            if (string.IsNullOrWhiteSpace(y.ToString()))
            {
                specialCompare = true;
                yStr = "";
            }
            else
            {
                yStr = y.ToString().Trim();
                specialCompare = specialCompare || !BeginsWithNumber(yStr);
            }

            List<string> xParsedStrList = ParseByCharType(xStr);
            List<string> yParsedStrList = ParseByCharType(yStr);

            int lRequired, lOptional;
            // lRequired is the longer run count and lOptional the shorter one; only the first
            // lOptional runs can be compared pairwise.
            lRequired = xParsedStrList.Count; lOptional = xParsedStrList.Count;

            lRequired = Math.Max(lRequired, yParsedStrList.Count);

            lOptional = Math.Min(lOptional, yParsedStrList.Count);

            // At least one side has no runs. The result is equal when both are blank; otherwise
            // the blank side sorts after the other, so Compare("", "a") returns 1.
            if (lOptional == 0)
            {
                if (xParsedStrList.Count == yParsedStrList.Count) { return 0; }
                else if (yParsedStrList.Count > 0) { return 1; }
                else return -1;
            }
            else
            {
                for (int i = 0; i < lOptional; i++)
                {
                    intX = null;
                    intY = null;
                    int tInt;
                    // For example, "file10" and "file9" split into ["file","10"] and ["file","9"];
                    // the text runs tie, and 10 > 9 gives 1. A '-' forms its own non-digit run, so
                    // signs are compared as text, and a digit run too long for int falls through
                    // to text comparison.
                    if (int.TryParse(xParsedStrList[i], out tInt))
                    {
                        intX = tInt;

                        int tIntY;
                        if (int.TryParse(yParsedStrList[i], out tIntY))
                        {
                            intY = tIntY;

                            //both are integers and we'll compare as integers
                            if (intX.GetValueOrDefault().CompareTo(intY.GetValueOrDefault()) > 0)
                            { return 1; }
                            else if (intX.GetValueOrDefault().CompareTo(intY.GetValueOrDefault()) == -1)
                            { return -1; }
                            continue;
                        }
                    }

                    // Reached when either run is not an int. Text runs are ordered by
                    // String.CompareTo, which depends on the current culture.
                    if (xParsedStrList[i].CompareTo(yParsedStrList[i]) > 0)
                    { return 1; }
                    else if (xParsedStrList[i].CompareTo(yParsedStrList[i]) == -1)
                    { return -1; }
                }

                // All compared runs tie. Equal run counts mean the values are equal; otherwise the
                // value with more runs sorts later, so "a1" comes before "a1b".
                if (lOptional == lRequired)
                { return 0; }
                else
                {
                    if (xParsedStrList.Count > lOptional) //this means aParsedList has more items - so compare from left to right. 
                    { return 1; }
                    else return -1;   // this means bParsedList has more items - so compare from left to right.   
                }
            }
        }

        /// <summary>
        /// Splits text into maximal runs of digits and non-digits, in order: "ab12c" gives ["ab",
        /// "12", "c"]. An empty string gives an empty list.
        /// </summary>
        private List<string> ParseByCharType(string origValue)
        {
            List<string> nwStrList = new List<string>();

            if (string.IsNullOrEmpty(origValue)) { return nwStrList; } //empty string - just return.

            int lastCharType = 0; //1 = numeric; 2 = nonnumeric 
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < origValue.Length; i++)
            {
                if (Char.IsDigit(origValue[i]))
                {
                    // A lastCharType of 0 (nothing yet) or 1 (inside a digit run) keeps appending.
                    // A change of character type flushes the current run and starts a new one.
                    if (lastCharType < 2)
                    {
                        sb.Append(origValue[i]);
                        lastCharType = 1;
                    }
                    else
                    {
                        nwStrList.Add(sb.ToString());
                        sb.Clear();
                        sb.Append(origValue[i]);
                        lastCharType = 1;
                    }
                }
                else
                {
                    if (lastCharType == 1)
                    {
                        nwStrList.Add(sb.ToString());
                        sb.Clear();
                        sb.Append(origValue[i]);
                        lastCharType = 2;
                    }
                    else
                    {
                        sb.Append(origValue[i]);
                        lastCharType = 2;
                    }
                }
            }

            // Flushes the final run, which the loop never adds itself.
            if (sb.Length > 0)
            {
                nwStrList.Add(sb.ToString());
            }

            return nwStrList;
        }
   }
}
