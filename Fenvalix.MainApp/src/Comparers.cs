/*
 * Sort comparers for grid rows and file system listings, each returning the final order for its
 * SortDirection: results are negated whenever the direction is not Ascending.
 * MappedNumericTextComparer reads one text column chosen by mapping name, splits it into digit and
 * non-digit runs and compares them run by run, with a separate lead-number path used only for the
 * SubjectID mapping. The file system comparers first group items by ItemType, then compare by
 * date, size, file type or IsUsedByFenvalix; the date variants set the base comparer's dateType
 * before delegating to it.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;


namespace Fenvalix.MainApp
{
    #region Mapped Text Comparer

    /// <summary>
    /// Compares the text of one mapped column so that embedded numbers compare by value rather than
    /// character by character.
    /// </summary>
    public class MappedNumericTextComparer : IComparer<object>, ISortDirection
    {

        /// <summary>
        /// Selects the value to compare: an ExpandoVM key, one of four BaseListItemModel row paths,
        /// or SubjectID for the lead-number path.
        /// </summary>
        private string mappingName;

        public MappedNumericTextComparer(string mappingname = "")
        {
            mappingName = mappingname;
        }

        #region ISortDirection implementation
        private ListSortDirection _SortDirection;
        /// <summary>
        /// The default, Ascending, returns results unchanged; any other value negates every nonzero
        /// result.
        /// </summary>
        public ListSortDirection SortDirection
        {
            get { return _SortDirection; }
            set { _SortDirection = value; }
        }
        #endregion ISortDirection implementation

        /// <summary>
        /// Precondition: inputStr is non-empty, since index 0 is read; Compare only calls it after
        /// an emptiness check. A leading minus is skipped, so "-5a" counts as numeric while a lone
        /// "-" does not.
        /// </summary>
        protected bool BeginsWithNumber(string inputStr)
        {
            bool isNumber = false;
            if (inputStr.Length > 1)
            {
                if (inputStr.StartsWith("-"))
                {
                    isNumber = char.IsDigit(inputStr, 1);
                }
                else
                    isNumber = char.IsDigit(inputStr, 0);
            }
            else
                isNumber = char.IsDigit(inputStr, 0);

            return isNumber;
        }

#nullable enable
        protected int? GetLeadInteger(string inputStr)
        {
            // Splitting on non-digit runs leaves an empty first element when the text starts with
            // a non-digit, e.g. "-7x" gives "", "7", "".
            string[] strArray = Regex.Split(inputStr, @"\D+");

            if (strArray.Length > 0)
            {
                if (String.IsNullOrEmpty(strArray[0]))
                {
                    // A negative is returned only when the first digit run starts right after a
                    // leading minus, so "-7x" gives -7 but "-x7" and "a7" give null.
                    if (inputStr.StartsWith("-") && strArray.Length > 1 && !String.IsNullOrEmpty(strArray[1]))
                    {
                        if (inputStr.IndexOf(strArray[1]) == 1)
                        {
                            return (Int32.Parse(strArray[1]) * -1);
                        }

                    }
                }
                else
                {
                    int number;
                    // TryParse yields null rather than throwing when the leading run exceeds
                    // Int32, e.g. 9999999999.
                    if (Int32.TryParse(strArray[0], out number))
                    {
                        return number;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns 0 for any pair it cannot read, that is a BaseListItemModel with an unlisted
        /// mapping name or an item of another type. Null BaseListItemModel columns count as empty.
        /// </summary>
        public virtual int Compare(object x, object y)
        {

            #region Local Vars Init
            string workingboxX;
            string workingboxY;
            bool nofull = false;
            int? nomNumX = null;
            int? nomNumY = null;

            string xVal = String.Empty;
            string yVal = String.Empty;
            #endregion Local Vars Init

            #region First Processing Sequence

            // The type of x alone picks the branch; y is cast to the same type.
            if (x is ExpandoVM)
            {
                xVal = ((ExpandoVM)x)[mappingName].ToString().Trim();
                // For ExpandoVM rows the mapped value is converted with ToString and trimmed, so
                // surrounding spaces do not affect order.
                yVal = ((ExpandoVM)y)[mappingName].ToString().Trim();
            }
            else
            {
                if (x is BaseListItemModel)
                {
                    // Only these four paths are supported for list rows; a SubjectID mapping on a
                    // list row therefore returns 0 here and never reaches the lead-number path.
                    switch (mappingName)
                    {
                        case "RowData.Row.COLUMN1":
                            xVal = ((BaseListItemModel)x).COLUMN1 ?? string.Empty;
                            yVal = ((BaseListItemModel)y).COLUMN1 ?? string.Empty;
                            break;
                        case "RowData.Row.ALTERNATEID":
                            xVal = ((BaseListItemModel)x).ALTERNATEID ?? string.Empty;
                            yVal = ((BaseListItemModel)y).ALTERNATEID ?? string.Empty;
                            break;
                        case "RowData.Row.LINE":
                            xVal = ((BaseListItemModel)x).LINE ?? string.Empty;
                            yVal = ((BaseListItemModel)y).LINE ?? string.Empty;
                            break;
                        case "RowData.Row.PAGE":
                            xVal = ((BaseListItemModel)x).PAGE ?? string.Empty;
                            yVal = ((BaseListItemModel)y).PAGE ?? string.Empty;
                            break;                        
                        default:
                            return 0;
                    }
                }
                else
                    return 0;
            }

            // nofull ends up true when either value is empty or does not begin with a digit
            // (allowing a leading minus); only the SubjectID path reads it.
            if (string.IsNullOrEmpty(xVal))
            {
                nofull = true;
                workingboxX = "";
            }
            else
            {
                workingboxX = xVal;
                nofull = !BeginsWithNumber(workingboxX);
            }

            if (string.IsNullOrEmpty(yVal))
            {
                nofull = true;
                workingboxY = "";
            }
            else
            {
                workingboxY = yVal;
                // OR-ing the earlier result keeps a non-numeric x from being overwritten by a
                // numeric y.
                nofull = !BeginsWithNumber(workingboxY) || nofull;
            }
            #endregion First Processing Sequence

            #region GENERAL NUMBER PROCESSING

            // Every mapping name except SubjectID, matched case-insensitively, takes this
            // run-by-run path and returns from inside it.
            if (String.Compare(mappingName, "SubjectID", true) != 0)
            {
                #region 2nd Processing Sequence
                int intCount;

                // Values split into alternating runs, e.g. "Item10b" becomes "Item", "10", "b"; a
                // minus sign is its own non-digit run here, so negatives are not read as such.
                List<String> xList = ParseByCharType(workingboxX);
                List<String> yList = ParseByCharType(workingboxY);

                // intCount becomes the number of runs both lists share and xcount the larger run
                // count; the loop walks only the shared runs.
                int xcount = xList.Count;
                intCount = xList.Count;

                xcount = Math.Max(xcount, yList.Count);
                intCount = Math.Min(intCount, yList.Count);

                // With no shared runs, two empty values are equal, and in ascending order an empty
                // value sorts after a non-empty one.
                if (intCount == 0)
                {
                    if (xList.Count == yList.Count) //both empty
                        return 0;
                    else
                    {
                        // yList has runs, so x is the empty value and goes after y in ascending
                        // order.
                        if (yList.Count > 0)
                        {
                            if (SortDirection != ListSortDirection.Ascending) return -1;
                            else return 1;
                        }
                        else
                        {
                            if (SortDirection != ListSortDirection.Ascending) return 1;
                            else return -1;
                        }
                    }
                }

                // Worked case "Item9" against "Item10": the "Item" runs are equal strings, then 9
                // and 10 both parse, so 9 < 10 gives -1 in ascending order.
                for (int i = 0; i < intCount; i = i + 1)
                {
                    nomNumX = null;
                    nomNumY = null;

                    int checkNum;
                    // Runs that both parse as Int32 compare by value and, when equal, skip the
                    // string comparison, so "007" and "7" tie; if only one parses, or a run
                    // overflows Int32, the pair falls through to the string comparison.
                    if (Int32.TryParse(xList[i], out checkNum))
                    {
                        nomNumX = checkNum;

                        if (Int32.TryParse(yList[i], out checkNum))
                        {
                            nomNumY = checkNum;

                            if (nomNumX.GetValueOrDefault().CompareTo(nomNumY.GetValueOrDefault()) > 0)
                            {
                                if (SortDirection != ListSortDirection.Ascending) return -1;
                                else return 1;
                            }
                            else if (nomNumX.GetValueOrDefault().CompareTo(nomNumY.GetValueOrDefault()) == -1)
                            {
                                if (SortDirection != ListSortDirection.Ascending) return 1;
                                else return -1;
                            }
                            else
                                continue;
                        }
                    }

                    // String.CompareTo uses the current culture, so letter runs order by culture
                    // rules.
                    if (xList[i].CompareTo(yList[i]) > 0)
                    {
                        if (SortDirection != ListSortDirection.Ascending) return -1;
                        else return 1;
                    }
                    else if (xList[i].CompareTo(yList[i]) == -1)
                    {
                        if (SortDirection != ListSortDirection.Ascending) return 1;
                        else return -1;
                    }
                }

                // All shared runs tie: equal run counts mean the values are equal; otherwise the
                // value with more runs sorts after in ascending order, e.g. "A1" before "A1b".
                if (intCount == xcount)  //all identical
                    return 0;
                else
                {
                    if (xList.Count > intCount)
                    {
                        if (SortDirection != ListSortDirection.Ascending) return -1;
                        else return 1;
                    }
                    else
                    {
                        if (SortDirection != ListSortDirection.Ascending) return 1;
                        else return -1;
                    }
                }
                #endregion 2nd Processing Sequence
            }
            #endregion GENERAL NUMBER PROCESSING

            #region Subject ID PROCESSING

            #region 2nd Processing Sequence

            // Lead-number path, reached only for SubjectID: lead integers are taken only when both
            // values begin with a digit or a minus followed by one.
            if (!nofull)
            {
                nomNumX = GetLeadInteger(workingboxX);
                nomNumY = GetLeadInteger(workingboxY);
            }

            // If either value has no usable lead integer, the whole strings are compared as text.
            if ((nomNumX == null || nomNumY == null) || nofull)
            {
                if (workingboxX.CompareTo(workingboxY) > 0)
                {
                    if (SortDirection != ListSortDirection.Ascending) return -1;
                    else return 1;
                }
                else if (workingboxX.CompareTo(workingboxY) == -1)
                {
                    if (SortDirection != ListSortDirection.Ascending) return 1;
                    else return -1;
                }
                else
                    return 0;
            }

            // Different lead integers decide the order by value, e.g. "9B" before "12A" in
            // ascending order.
            if (nomNumX.GetValueOrDefault().CompareTo(nomNumY.GetValueOrDefault()) > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (nomNumX.GetValueOrDefault().CompareTo(nomNumY.GetValueOrDefault()) == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            // Identical strings are equal outright, skipping the removal step.
            if (workingboxX.CompareTo(workingboxY) == 0)
                return 0;

            // Equal lead integers: the text up to and including the first occurrence of the
            // number's digits is cut off and the remainders compared, e.g. "007a" and "7b" both
            // lead with 7, removals leave "a" and "b", and the order rests on those.
            string numbersRemoved = nomNumX.ToString();
            // A negative lead such as -7 is searched as "-7", so the minus is removed with it.
            int indxOf = workingboxX.IndexOf(numbersRemoved);
            if (indxOf >= 0)
            {
                workingboxX = workingboxX.Remove(0, (numbersRemoved.Length + indxOf));
            }

            numbersRemoved = nomNumY.ToString();
            indxOf = workingboxY.IndexOf(numbersRemoved);
            if (indxOf >= 0)
            {
                workingboxY = workingboxY.Remove(0, (numbersRemoved.Length + indxOf));
            }

            // The remainders decide as culture-sensitive text, and equal remainders compare 0.
            if (workingboxX.CompareTo(workingboxY) > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (workingboxX.CompareTo(workingboxY) == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }
            else
                return 0;
            #endregion 2nd Processing Sequence

            #endregion Subject ID PROCESSING
        }
#nullable restore
        /// <summary>
        /// Splits text into maximal runs of digits and of non-digits in their original order; null
        /// or empty input gives an empty list.
        /// </summary>
        private List<String> ParseByCharType(String origValue)
        {
            System.Collections.Generic.List<String> proVals = new System.Collections.Generic.List<String>();

            if (String.IsNullOrEmpty(origValue))
                return proVals;

            // type is 0 before the first character, 1 inside a digit run and 2 inside a non-digit
            // run; a change of class flushes the buffer as a finished run.
            int type = 0;
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < origValue.Length; i++)
            {
                if (char.IsDigit(origValue[i]))
                {
                    switch (type)
                    {
                        case 0:
                            sb.Append(origValue[i]);
                            type = 1;
                            break;
                        case 1:
                            sb.Append(origValue[i]);
                            break;
                        default:
                            proVals.Add(sb.ToString());
                            sb.Clear();
                            sb.Append(origValue[i]);
                            type = 1;
                            break;
                    }

                }
                else
                {
                    switch (type)
                    {
                        case 0:
                            sb.Append(origValue[i]);
                            type = 2;
                            break;
                        case 2:
                            sb.Append(origValue[i]);
                            break;
                        default:
                            proVals.Add(sb.ToString());
                            sb.Clear();
                            sb.Append(origValue[i]);
                            type = 2;
                            break;
                    }
                }
            }

            // Flushes the final run, which the loop never adds itself.
            if (sb.Length > 0)
            {
                proVals.Add(sb.ToString());
            }

            return proVals;
        }
    }

    #endregion Mapped Text Comparer



    #region File System Comparers

    /// <summary>
    /// Orders by ItemType first, lower enum value first in ascending order, so items of different
    /// types never interleave; ties go to the base date comparison on the created date.
    /// </summary>
    public class FileSysCreatedDateComparer : BaseDateTimeComparer
    {
        public override int Compare(object x, object y)
        {
            FileSystemItemModelBase item1 = (FileSystemItemModelBase)x;
            FileSystemItemModelBase item2 = (FileSystemItemModelBase)y;

            int compResult = 0;
            if (item1.ItemType != item2.ItemType)
            {
                compResult = item1.ItemType < item2.ItemType ? -1 : 1;
            }

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            // dateType is assigned on each call just before delegating, so it is set whenever
            // base.Compare runs from here.
            dateType = DateType.Created;
            return base.Compare(x, y);
        }

    }
    /// <summary>
    /// Same ItemType grouping as the created-date comparer, then the base comparison with dateType
    /// Updated.
    /// </summary>
    public class FileSysModifiedDateComparer : BaseDateTimeComparer
    {
        public override int Compare(object x, object y)
        {
            FileSystemItemModelBase item1 = (FileSystemItemModelBase)x;
            FileSystemItemModelBase item2 = (FileSystemItemModelBase)y;

            int compResult = 0;
            if (item1.ItemType != item2.ItemType)
            {
                compResult = item1.ItemType < item2.ItemType ? -1 : 1;
            }

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            dateType = DateType.Updated;
            return base.Compare(x, y);
        }  
    }
    /// <summary>
    /// Same ItemType grouping, then the base comparison with dateType Accessed.
    /// </summary>
    public class FileSysAccessDateComparer : BaseDateTimeComparer
    {
        public override int Compare(object x, object y)
        {
            FileSystemItemModelBase item1 = (FileSystemItemModelBase)x;
            FileSystemItemModelBase item2 = (FileSystemItemModelBase)y;

            int compResult = 0;
            if (item1.ItemType != item2.ItemType)
            {
                compResult = item1.ItemType < item2.ItemType ? -1 : 1;
            }

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            dateType = DateType.Accessed;

            return base.Compare(x, y);
        }
    }

    /// <summary>
    /// Groups by ItemType, then orders files by numeric size and items of any other type by name,
    /// since only files are compared by Size.
    /// </summary>
    public class FileSysSizeComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection implementation
        private ListSortDirection _SortDirection;
        public ListSortDirection SortDirection
        {
            get { return _SortDirection; }
            set { _SortDirection = value; }
        }
        #endregion ISortDirection implementation

        public virtual int Compare(object x0, object y0)
        {
            FileSystemItemModelBase item1 = (FileSystemItemModelBase)x0;
            FileSystemItemModelBase item2 = (FileSystemItemModelBase)y0;

            int compResult = 0;
            if (item1.ItemType != item2.ItemType)
            {
                compResult = item1.ItemType < item2.ItemType ? -1 : 1;
            }

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            long item2Size;

            // Both items share an ItemType here, so checking item1 decides the branch for the
            // pair.
            if (item1.ItemType == EItemType.File)
            {
                long item1Size = item1.Size.NumSize;
                item2Size = item2.Size.NumSize;

                // Sizes are compared as long values, e.g. 2048 before 10240 in ascending order.
                compResult = item1Size > item2Size ? 1 : (item1Size < item2Size ? -1 : 0);

                if (compResult > 0)
                {
                    if (SortDirection != ListSortDirection.Ascending) return -1;
                    else return 1;
                }
                else if (compResult == -1)
                {
                    if (SortDirection != ListSortDirection.Ascending) return 1;
                    else return -1;
                }

                return 0;
            }
            else
            {
                // Non-file items are ordered by Name with culture-sensitive string comparison.
                string item1Size = item1.Name;
                string item2Name = item2.Name;

                compResult = item1Size.CompareTo(item2Name);

                if (compResult > 0)
                {
                    if (SortDirection != ListSortDirection.Ascending) return -1;
                    else return 1;
                }
                else if (compResult == -1)
                {
                    if (SortDirection != ListSortDirection.Ascending) return 1;
                    else return -1;
                }

                return 0;
            }
        }
    }

    /// <summary>
    /// Groups by ItemType, then orders by the FileType string; equal types compare 0.
    /// </summary>
    public class FileSysFileTypeComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection implementation
        private ListSortDirection _SortDirection;
        public ListSortDirection SortDirection
        {
            get { return _SortDirection; }
            set { _SortDirection = value; }
        }
        #endregion ISortDirection implementation

        public virtual int Compare(object x0, object y0)
        {
            FileSystemItemModelBase item1 = (FileSystemItemModelBase)x0;
            FileSystemItemModelBase item2 = (FileSystemItemModelBase)y0;

            int compResult = 0;
            if (item1.ItemType != item2.ItemType)
            {
                compResult = item1.ItemType < item2.ItemType ? -1 : 1;
            }

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            string item1Type = item1.FileType;
            string item2Type = item2.FileType;

            compResult = item1Type.CompareTo(item2Type);

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            return 0;           
        }
    }

    /// <summary>
    /// Within the same ItemType, items that have IsUsedByFenvalix set sort after the others in
    /// ascending order.
    /// </summary>
    public class FileSysItemTypeComparer : IComparer<object>, ISortDirection
    {
        #region ISortDirection implementation
        private ListSortDirection _SortDirection;
        public ListSortDirection SortDirection
        {
            get { return _SortDirection; }
            set { _SortDirection = value; }
        }
        #endregion ISortDirection implementation

        public virtual int Compare(object x0, object y0)
        {
            FileSystemItemModelBase item1 = (FileSystemItemModelBase)x0;
            FileSystemItemModelBase item2 = (FileSystemItemModelBase)y0;

            int compResult = 0;
            if (item1.ItemType != item2.ItemType)
            {
                compResult = item1.ItemType < item2.ItemType ? -1 : 1;
            }

            if (compResult > 0)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (compResult == -1)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            // Only a difference in status decides here; equal status yields 0.
            bool item1UseStatus = item1.IsUsedByFenvalix;
            bool item2UseStatus = item2.IsUsedByFenvalix;

            if (item1UseStatus && ! item2UseStatus)
            {
                if (SortDirection != ListSortDirection.Ascending) return -1;
                else return 1;
            }
            else if (item2UseStatus && ! item1UseStatus)
            {
                if (SortDirection != ListSortDirection.Ascending) return 1;
                else return -1;
            }

            return 0;
        }
    }


    #endregion File System Comparers

}
