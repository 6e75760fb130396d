/*
 * Provides IComparer<object> implementations that order list-grid items of several model types by
 * event sort dates, target dates, subject names, record timestamps and document sort dates, each
 * following a ListSortDirection exposed through ISortDirection. Every Compare reads the runtime
 * type of x, casts both x and y to that type to pull the sort key, and lets the date, name and
 * target comparers treat items of unrecognised types as equal. Thin subclasses choose which key a
 * shared base reads by writing a protected field (_EventNum, dateType or _SortComparerType) at the
 * start of each Compare, then delegate to the base. The raw ordering is mapped to 1, -1 or 0, with
 * the sign flipped whenever SortDirection is anything other than Ascending.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.MainApp
    {
    #region custom comparers
    /// <summary>
    /// Event 1 comparer using event 1 sort date
    /// </summary>
    public class Event1DateComparer : BaseEventDateComparer
        {
        /// <summary>
        /// Fixes _EventNum at 1 on every call so the base reads EVENT1SORTDATE from subject items;
        /// any value set earlier through the EventNum property is replaced before the comparison
        /// runs.
        /// </summary>
        public override int Compare(object x, object y)
            {
            _EventNum = 1;
            return base.Compare(x, y);
            }
        }

    /// <summary>
    /// Event 2 comparer using event 2 sort date
    /// </summary>
    public class Event2DateComparer : BaseEventDateComparer
        {
        /// <summary>
        /// Same pattern as the event 1 comparer, with _EventNum 2 making the base read
        /// EVENT2SORTDATE and compare it on the integer path.
        /// </summary>
        public override int Compare(object x, object y)
            {
            _EventNum = 2;
            return base.Compare(x, y);
            }
        }

    /// <summary>
    /// Event 3 comparer using event 3 sort date
    /// </summary>
    public class Event3DateComparer : BaseEventDateComparer
        {
        /// <summary>
        /// Same pattern again, with _EventNum 3 selecting EVENT3SORTDATE on the integer path.
        /// </summary>
        public override int Compare(object x, object y)
            {
            _EventNum = 3;
            return base.Compare(x, y);
            }
        }

    /// <summary>
    /// Sorts by vital dates. _EventNum 4 is the only value that reads VitalDatesSort and the only
    /// one the pivot and base list branches accept, and it sends the base down the string
    /// comparison path instead of the integer one.
    /// </summary>
    public class EventVDateComparer : BaseEventDateComparer
        {
        public override int Compare(object x, object y)
            {
            _EventNum = 4;
            return base.Compare(x, y);
            }
        }

    /// <summary>
    /// Shared event-date logic. _EventNum picks which sort-date string is read: values 1 to 3
    /// compare as eight-digit integers and 4 compares the whole string. Used directly with the
    /// default _EventNum of 0, no key is read, so every pair compares equal.
    /// </summary>
    public class BaseEventDateComparer : IComparer<object>, ISortDirection
        {
        /// <summary>
        /// Starts as Ascending, the zero value of ListSortDirection, until SortDirection is
        /// assigned.
        /// </summary>
        protected ListSortDirection _SortDirection;
        /// <summary>
        /// Exposed through EventNum for use of the base class on its own; the subclasses above
        /// overwrite it at the start of each Compare.
        /// </summary>
        protected int _EventNum = 0;

        public ListSortDirection SortDirection { get => _SortDirection; set => _SortDirection = value; }

        public int EventNum { get => _EventNum; set => _EventNum = value; }

        /// <summary>
        /// x must not be null because its runtime type is read first. y is cast to whatever type x
        /// matched without a type check, so both items are expected to be of the same model type.
        /// </summary>
        public virtual int Compare(object x, object y)
            {
            int xDate;
            int yDate;
            string xstrDate = string.Empty;
            string ystrDate = string.Empty;

            object objType1 = x.GetType();
            // Matching is on the exact runtime type. Instances of classes derived from these
            // models therefore fall to the final branch, keep empty strings and compare as equal.
            if (x.GetType() == typeof(SubjListItemModel))
                {
                if (_EventNum == 1 && x != null)
                    xstrDate = ((SubjListItemModel)x).EVENT1SORTDATE;
                else if (_EventNum == 2 && x != null)
                    xstrDate = ((SubjListItemModel)x).EVENT2SORTDATE;
                else if (_EventNum == 3 && x != null)
                    xstrDate = ((SubjListItemModel)x).EVENT3SORTDATE;
                else if (_EventNum == 4 && x != null)
                    xstrDate = ((SubjListItemModel)x).VitalDatesSort;

                // A null y leaves ystrDate empty. That becomes 0 on the integer path, or sorts
                // before any non-empty string on the string path.
                if (_EventNum == 1 && y != null)
                    ystrDate = ((SubjListItemModel)y).EVENT1SORTDATE;
                else if (_EventNum == 2 && y != null)
                    ystrDate = ((SubjListItemModel)y).EVENT2SORTDATE;
                else if (_EventNum == 3 && y != null)
                    ystrDate = ((SubjListItemModel)y).EVENT3SORTDATE;
                else if (_EventNum == 4 && y != null)
                    ystrDate = ((SubjListItemModel)y).VitalDatesSort;

            } else if (x.GetType() == typeof(AnalysisPivotItemModel))
                {
                // Pivot items carry only VitalDatesSort, so for _EventNum 1 to 3 both strings stay
                // empty and every pair of pivot items compares equal.
                if (_EventNum == 4 && x != null)
                    xstrDate = ((AnalysisPivotItemModel)x).VitalDatesSort;

                if (_EventNum == 4 && y != null)
                    ystrDate = ((AnalysisPivotItemModel)y).VitalDatesSort;

            } else if (x.GetType() == typeof(BaseListItemModel) && ((BaseListItemModel)x).ModelType > 9)
                {
                // Only plain BaseListItemModel instances with ModelType above 9 reach this branch.
                // With ModelType 9 or lower the else branch below is taken, and with any event
                // other than 4 the strings stay empty; either way the pair compares equal.
                if (_EventNum == 4 && x != null)
                    xstrDate = ((BaseListItemModel)x).VitalDatesSort;

                if (_EventNum == 4 && y != null)
                    ystrDate = ((BaseListItemModel)y).VitalDatesSort;

                } else
                {
                // For unrecognised types both strings stay empty. The integer path later reassigns
                // both values from those empty strings, and the string path compares two empty
                // strings, so the result is 0 in every case.
                xDate = 0;
                yDate = 0;
                }


            // Events 1 to 3, and the unset value 0, compare numerically on the first eight
            // characters of the key. _EventNum 4 and above compare the raw strings below.
            if (_EventNum < 4)  // Convert IsoSortDatestamp to YYYYMMDD integer
                {
                // A null or empty key becomes 0, so an undated item sorts before items with a
                // positive key in ascending order and after them in descending order.
                if (!string.IsNullOrEmpty(xstrDate))
                    {
                    // The key must have at least eight characters, and those eight must parse as
                    // an int, or Substring or int.Parse throws. For example, a key starting with
                    // 00012345 followed by more text yields 12345.
                    xstrDate = xstrDate.Substring(0, 8); // truncate time part
                    xDate = int.Parse(xstrDate);
                    }
                else
                    xDate = 0;

                if (!string.IsNullOrEmpty(ystrDate))
                    {
                    ystrDate = ystrDate.Substring(0, 8); // truncate time part
                    yDate = int.Parse(ystrDate);
                    }
                else
                    yDate = 0;

                // return comparison result
                if (xDate.CompareTo(yDate) > 0)
                    {
                    // Any direction other than Ascending inverts the result: with xDate 5 and
                    // yDate 3 the method returns 1 when ascending and -1 when descending.
                    if (SortDirection != ListSortDirection.Ascending)
                        return -1;
                    else
                        return 1;
                    }
                else if (xDate.CompareTo(yDate) < 0)
                    {
                    if (SortDirection != ListSortDirection.Ascending)
                        return 1;
                    else
                        return -1;
                    }
                else
                    return 0;
                } else
                { // vital dates compare with IsoSortDatestamp
                // String.CompareTo without options uses the current culture's rules, so vital-date
                // keys are ordered as text. A key of 9 sorts after 10 because its first character
                // is compared with 1.
                if (xstrDate.CompareTo(ystrDate) > 0)
                    {
                    if (SortDirection != ListSortDirection.Ascending)
                        return -1;
                    else
                        return 1;
                    }
                else if (xstrDate.CompareTo(ystrDate) < 0)
                    {
                    if (SortDirection != ListSortDirection.Ascending)
                        return 1;
                    else
                        return -1;
                    }
                else
                    return 0;
                }
            }
        }

    /// <summary>
    /// Comparer for sorting subject and document lookup list grids by target dates
    /// </summary>
    public class TargetDateComparer : System.Collections.Generic.IComparer<object>, ISortDirection
        {
        /// <summary>
        /// Starts as Ascending until SortDirection is assigned.
        /// </summary>
        protected ListSortDirection _SortDirection;

        public ListSortDirection SortDirection { get => _SortDirection; set => _SortDirection = value; }
        
        /// <summary>
        /// x must not be null because its runtime type is read first.
        /// </summary>
        public virtual int Compare(object x, object y)
            {
            int xDate = 0;
            int yDate = 0;

                // Only exact AssertedTargetModelVM instances are keyed, and y is cast to that type
                // without a check, so both items are expected to share it. Any other type sets
                // both keys to 0 and the pair compares equal.
                if (x.GetType() == typeof(AssertedTargetModelVM))
                    {
                    xDate = ((AssertedTargetModelVM)x).TargetSORTDATE;
                    yDate = ((AssertedTargetModelVM)y).TargetSORTDATE;
                    } else
                    {
                    xDate = 0;
                    yDate = 0;
                    }
        
            // Equal keys return 0, which leaves the relative order of tied items to the sorting
            // routine that calls this comparer.
            if (xDate.CompareTo(yDate) > 0)
                if (SortDirection != ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;
            else if (xDate.CompareTo(yDate) < 0)
                if (SortDirection != ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
            else
                return 0;
            }
        }

    /// <summary>
    /// Comparer for sorting subjects by name, then by further name parts for persons
    /// </summary>
    public class SubjectNameComparer : IComparer<object>, ISortDirection
        {
        /// <summary>
        /// Starts as Ascending until SortDirection is assigned.
        /// </summary>
        ListSortDirection _SortDirection;

        public ListSortDirection SortDirection
            {
            get { return _SortDirection; }
            set { _SortDirection = value; }
            }

        /// <summary>
        /// Orders subjects by Name1 and, for persons, breaks ties with further name parts. x must
        /// not be null because its type is read first.
        /// </summary>
        public int Compare(object x, object y)
            {
            string xstr1 = string.Empty;
            string ystr1 = string.Empty;
            string xstr2 = string.Empty;
            string ystr2 = string.Empty;
            string xstr3 = string.Empty;
            string ystr3 = string.Empty;
            string xstr4 = string.Empty;
            string ystr4 = string.Empty;
            string strX;
            string strY;
            int xyCompare = 0;
            SubjListItemModel xSubj = null;
            SubjListItemModel ySubj = null;

            // Only exact SubjListItemModel instances are compared. For any other type xSubj stays
            // null, the name block is skipped, and xyCompare stays 0.
            if (x.GetType() == typeof(SubjListItemModel))
                {
                xSubj = (SubjListItemModel)x;
                ySubj = (SubjListItemModel)y;
                } else
                {
                xyCompare = 0;
                }

            // A null y also leaves ySubj null here, so the name comparison is skipped and the pair
            // is treated as equal.
            if (xSubj != null && ySubj != null)
                {
                // Null name parts are replaced with empty strings, so a missing name is compared
                // as text instead of causing an exception.
                strX = xSubj.Name1 ?? "";
                strY = ySubj.Name1 ?? "";

                // String.CompareTo is culture-sensitive, so case and accents are weighed by the
                // current culture rather than by raw character codes.
                xyCompare = strX.CompareTo(strY);
                if (xyCompare == 0) // same name, then compare further name parts
                    {
                        
                    // The subject type is read from x only. Persons break a Name1 tie by Name2,
                    // then Name4, then Name3, and each later part is checked only when all earlier
                    // parts match; for example, two persons with equal Name1 and Name2 are ordered
                    // by Name4, and by Name3 only if Name4 also matches. Other subject types stop
                    // at Name1.
                    switch ((ESubjectType)xSubj.SUBJECTTYPE)
                        {
                        case ESubjectType.Person:  // only for persons
                            {
                            strX = xSubj.Name2 ?? "";
                            strY = ySubj.Name2 ?? "";
                            xyCompare = strX.CompareTo(strY);
                            if (xyCompare == 0)
                                {
                                strX = xSubj.Name4 ?? "";
                                strY = ySubj.Name4 ?? "";
                                xyCompare = strX.CompareTo(strY);
                                if (xyCompare == 0)
                                    {
                                    strX = xSubj.Name3 ?? "";
                                    strY = ySubj.Name3 ?? "";
                                    xyCompare = strX.CompareTo(strY);
                                    }
                                }
                            }
                        break;
                        default: // all other types
                            break;
                        }
                    }
                }

            // The name result is turned into the final value here: Ascending keeps its sign and
            // any other direction swaps 1 and -1.
            if (xyCompare > 0)
                if (_SortDirection != ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;
            else if (xyCompare == -1)
                if (_SortDirection != ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
            else
                return 0;
            }
        }

    /// <summary>
    /// Date comparer for sorting grids by created date
    /// </summary>
    public class CreatedDateComparer : BaseDateTimeComparer
        {
        /// <summary>
        /// Sets dateType to Created on each call, so the base reads CREATEDDATE, or CreationDate
        /// for file system items.
        /// </summary>
        public override int Compare(object x, object y)
            {
            dateType = DateType.Created;
            return base.Compare(x, y);
            }

        }

    /// <summary>
    /// Date comparer for sorting grids by updated date
    /// </summary>
    public class UpdatedDateComparer : BaseDateTimeComparer
        {
        /// <summary>
        /// Sets dateType to Updated on each call, so the base reads UPDATEDDATE, or LastWriteDate
        /// for file system items.
        /// </summary>
        public override int Compare(object x, object y)
            {
            dateType = DateType.Updated;
            return base.Compare(x, y);
            }
        }

    /// <summary>
    /// Date comparer for sorting grids by exported date
    /// </summary>
    public class ExportedDateComparer : BaseDateTimeComparer
        {
        /// <summary>
        /// Sets dateType to Exported on each call. Only document, subject, repository and source
        /// items supply ExportDate; every other type leaves both dates null and compares equal.
        /// </summary>
        public override int Compare(object x, object y)
            {
            dateType = DateType.Exported;
            return base.Compare(x, y);
            }
        }


    public class BaseDateTimeComparer : IComparer<object>, ISortDirection
        {
        /// <summary>
        /// Selects which timestamp the base reads. Accessed is handled only in the file system
        /// branch.
        /// </summary>
        public enum DateType
            {
            Unspecified,
            Created,
            Updated,
            Exported,
            Accessed
            }

        /// <summary>
        /// Defaults to Unspecified, which no switch case handles, so the base used on its own
        /// leaves both dates null and compares every pair as equal.
        /// </summary>
        protected DateType dateType;

        /// <summary>
        /// Starts as Ascending until SortDirection is assigned.
        /// </summary>
        ListSortDirection _SortDirection;

        public ListSortDirection SortDirection
            {
            get { return _SortDirection; }
            set { _SortDirection = value; }
            }

        /// <summary>
        /// x0 must not be null because its type is read first, and y0 is cast to whichever type x0
        /// matched, so both items must share that type. xObj and yObj simply refer to the two
        /// inputs.
        /// </summary>
        public virtual int Compare(object x0, object y0)
            {
            Type objType1 = x0.GetType();
            object xObj = x0;
            object yObj = y0;
            int xyCompare = 0;
            DateTime? xDate = null;
            DateTime? yDate = null;

            xObj = (object)x0;
            yObj = (object)y0;
            // Model types are matched by exact runtime type. FileSystemItemModelBase further down
            // is tested with is, so that branch also covers types derived from it.
            if (objType1 == typeof(DocListItemModel))
                switch (dateType)
                    {
                    case DateType.Created:
                        xDate = ((DocListItemModel)xObj).CREATEDDATE;
                        yDate = ((DocListItemModel)yObj).CREATEDDATE;
                        break;
                    case DateType.Updated:
                        xDate = ((DocListItemModel)xObj).UPDATEDDATE;
                        yDate = ((DocListItemModel)yObj).UPDATEDDATE;
                        break;
                    case DateType.Exported:
                        xDate = ((DocListItemModel)xObj).ExportDate;
                        yDate = ((DocListItemModel)yObj).ExportDate;
                        break;
                    }
            else if (objType1 == typeof(SubjListItemModel))
                switch (dateType)
                    {
                    case DateType.Created:
                        xDate = ((SubjListItemModel)xObj).CREATEDDATE;
                        yDate = ((SubjListItemModel)yObj).CREATEDDATE;
                        break;
                    case DateType.Updated:
                        xDate = ((SubjListItemModel)xObj).UPDATEDDATE;
                        yDate = ((SubjListItemModel)yObj).UPDATEDDATE;
                        break;
                    case DateType.Exported:
                        xDate = ((SubjListItemModel)xObj).ExportDate;
                        yDate = ((SubjListItemModel)yObj).ExportDate;
                        break;
                    }
            else if (objType1 == typeof(ReposListItemModel))
                switch (dateType)
                    {
                    case DateType.Created:
                        xDate = ((ReposListItemModel)xObj).CREATEDDATE;
                        yDate = ((ReposListItemModel)yObj).CREATEDDATE;
                        break;
                    case DateType.Updated:
                        xDate = ((ReposListItemModel)xObj).UPDATEDDATE;
                        yDate = ((ReposListItemModel)yObj).UPDATEDDATE;
                        break;
                    case DateType.Exported:
                        xDate = ((ReposListItemModel)xObj).ExportDate;
                        yDate = ((ReposListItemModel)yObj).ExportDate;
                        break;
                    }
            else if (objType1 == typeof(SourceListItemModel))
                switch (dateType)
                    {
                    case DateType.Created:
                        xDate = ((SourceListItemModel)xObj).CREATEDDATE;
                        yDate = ((SourceListItemModel)yObj).CREATEDDATE;
                        break;
                    case DateType.Updated:
                        xDate = ((SourceListItemModel)xObj).UPDATEDDATE;
                        yDate = ((SourceListItemModel)yObj).UPDATEDDATE;
                        break;
                    case DateType.Exported:
                        xDate = ((SourceListItemModel)xObj).ExportDate;
                        yDate = ((SourceListItemModel)yObj).ExportDate;
                        break;
                    }
            else if (objType1 == typeof(PlanningListItemModel))
                switch (dateType)
                    {
                    // Planning items, and each model type after them except file system items,
                    // have no exported date. With Exported, both dates stay null and the pair
                    // compares equal.
                    case DateType.Exported:
                        break;
                    case DateType.Created:
                        xDate = ((PlanningListItemModel)xObj).CREATEDDATE;
                        yDate = ((PlanningListItemModel)yObj).CREATEDDATE;
                        break;
                    case DateType.Updated:
                        xDate = ((PlanningListItemModel)xObj).UPDATEDDATE;
                        yDate = ((PlanningListItemModel)yObj).UPDATEDDATE;
                        break;
                    }
            else if (objType1 == typeof(MediaOwnerListModel))
            switch (dateType)
                {
                case DateType.Exported:
                    break;
                case DateType.Created:
                    xDate = ((MediaOwnerListModel)xObj).CREATEDDATE;
                    yDate = ((MediaOwnerListModel)yObj).CREATEDDATE;
                    break;
                case DateType.Updated:
                    xDate = ((MediaOwnerListModel)xObj).UPDATEDDATE;
                    yDate = ((MediaOwnerListModel)yObj).UPDATEDDATE;
                    break;
                }
            else if (objType1 == typeof(AssertedTargetModelVM))
            switch (dateType)
                {
                case DateType.Exported:
                    break;
                case DateType.Created:
                    xDate = ((AssertedTargetModelVM)xObj).CREATEDDATE;
                    yDate = ((AssertedTargetModelVM)yObj).CREATEDDATE;
                    break;
                case DateType.Updated:
                    xDate = ((AssertedTargetModelVM)xObj).UPDATEDDATE;
                    yDate = ((AssertedTargetModelVM)yObj).UPDATEDDATE;
                    break;
            } else if (objType1 == typeof(ExtFileListItemModel))
            switch (dateType)
                {
                case DateType.Exported:
                    break;
                case DateType.Created:
                    xDate = ((ExtFileListItemModel)xObj).CREATEDDATE;
                    yDate = ((ExtFileListItemModel)yObj).CREATEDDATE;
                    break;
                case DateType.Updated:
                    xDate = ((ExtFileListItemModel)xObj).UPDATEDDATE;
                    yDate = ((ExtFileListItemModel)yObj).UPDATEDDATE;
                    break;
                }
            else if (objType1 == typeof(SourceInfoRecListModelVM))
            switch (dateType)
                {
                case DateType.Exported:
                    break;
                case DateType.Created:
                    xDate = ((SourceInfoRecListModelVM)xObj).CREATEDDATE;
                    yDate = ((SourceInfoRecListModelVM)yObj).CREATEDDATE;
                    break;
                case DateType.Updated:
                    xDate = ((SourceInfoRecListModelVM)xObj).UPDATEDDATE;
                    yDate = ((SourceInfoRecListModelVM)yObj).UPDATEDDATE;
                    break;
                }
            else if (xObj is FileSystemItemModelBase)
                switch (dateType)
                    {
                    case DateType.Created:
                        xDate = ((FileSystemItemModelBase)xObj).CreationDate;
                        yDate = ((FileSystemItemModelBase)yObj).CreationDate;
                        break;
                    case DateType.Updated:
                        xDate = ((FileSystemItemModelBase)xObj).LastWriteDate;
                        yDate = ((FileSystemItemModelBase)yObj).LastWriteDate;
                        break;
                    case DateType.Accessed:
                        xDate = ((FileSystemItemModelBase)xObj).LastAccessDate;
                        yDate = ((FileSystemItemModelBase)yObj).LastAccessDate;
                        break;
                    }
            else
                xyCompare = 0;

        // A missing date ranks below any present date: only x dated gives 1, only y dated gives
        // -1, and neither dated gives 0. Undated items therefore come first in ascending order and
        // last in descending order.
        if (xDate != null && yDate != null)
                {
                DateTime x = (DateTime)xDate;
                DateTime y = (DateTime)yDate;
                // DateTime.CompareTo compares ticks only and ignores Kind, so a local and a UTC
                // value with the same ticks count as equal.
                xyCompare = x.CompareTo(y);
                }else if(xDate != null)
                xyCompare = 1;
            else if (yDate != null)
                xyCompare = -1;
            else
                xyCompare = 0;
            

            // Ascending keeps the sign of xyCompare, and any other direction swaps 1 and -1.
            if (xyCompare > 0)
                if (SortDirection != ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;
            else if (xyCompare == -1)
                if (SortDirection != ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
            else
                return 0;

            }

        }

    /// <summary>
    /// Comparer for sorting document search lists by document year text
    /// </summary>
    public class DocumentYearComparer : IComparer<object>, ISortDirection
        {
        /// <summary>
        /// Starts as Ascending until SortDirection is assigned.
        /// </summary>
        ListSortDirection _SortDirection;

        public ListSortDirection SortDirection
            {
            get { return _SortDirection; }
            set { _SortDirection = value; }
            }

        /// <summary>
        /// x must not be null. Keys come from SORTDATE on four model types, and y is cast to the
        /// same type as x without a check.
        /// </summary>
        public int Compare(object x, object y)
            {
            int xDate;
            int yDate;
            string xstrDate;
            string ystrDate;

            xstrDate = string.Empty;
            ystrDate = string.Empty;

            // The outer is test also admits derived types. Inside, DocListItemModel is matched by
            // exact type, while the other three branches use is.
            if (x is DocListItemModel || x is SEARCHRESULTLINKVM || x is SubjectDocDataModelVM || x is SourceInfoRecListModelVM)
                {
                if (x.GetType() == typeof(DocListItemModel))
                    {
                    xstrDate = ((DocListItemModel)x).SORTDATE;
                    ystrDate = ((DocListItemModel)y).SORTDATE;
                    }
                else if (x is SEARCHRESULTLINKVM)
                    {
                    xstrDate = ((SEARCHRESULTLINKVM)x).SORTDATE;
                    ystrDate = ((SEARCHRESULTLINKVM)y).SORTDATE;
                    }
                else if (x is SubjectDocDataModelVM)
                    {
                    xstrDate = ((SubjectDocDataModelVM)x).SORTDATE;
                    ystrDate = ((SubjectDocDataModelVM)y).SORTDATE;
                    }
                else if (x is SourceInfoRecListModelVM)
                    {
                    xstrDate = ((SourceInfoRecListModelVM)x).SORTDATE;
                    ystrDate = ((SourceInfoRecListModelVM)y).SORTDATE;
                    }
                // As in the event comparer, the first eight characters of SORTDATE are parsed as
                // an int and a null or empty key becomes 0. A key shorter than eight characters,
                // or one whose first eight characters are not numeric, makes Substring or
                // int.Parse throw.
                if (!string.IsNullOrEmpty(xstrDate))
                    {
                    xstrDate = xstrDate.Substring(0, 8); // truncate time part
                    xDate = int.Parse(xstrDate);
                    }
                else
                    xDate = 0;
                if (!string.IsNullOrEmpty(ystrDate))
                    {
                    ystrDate = ystrDate.Substring(0, 8); // truncate time part
                    yDate = int.Parse(ystrDate);
                    }
                else
                    yDate = 0;
                }
            else
                {
                // Items of any other type compare as equal.
                xDate = 0;
                yDate = 0;
                }
            // Ascending keeps the numeric order, and any other direction reverses it; with xDate 7
            // and yDate 9, ascending returns -1 and descending returns 1.
            if (xDate.CompareTo(yDate) > 0)
                if (SortDirection != ListSortDirection.Ascending)
                    return -1;
                else
                    return 1;
            else if (xDate.CompareTo(yDate) == -1)
                if (SortDirection != ListSortDirection.Ascending)
                    return 1;
                else
                    return -1;
                else
                return 0;
            }

        }



    /// <summary>
    /// Comparer for alpha numeric text sorting general
    /// </summary>
    public class NumericTextAComparer : BaseNumericTextComparer
        {
        /// <summary>
        /// Writes Normal into the inherited _SortComparerType before each comparison, so the base
        /// starts every call from that mode for this instance.
        /// </summary>
        public override int Compare(object x, object y)
            {
            _SortComparerType = ESortComparerType.Normal;
            return base.Compare(x, y);
            }

        }

    /// <summary>
    /// Comparer for alpha numeric text sorting in Unified Document display
    /// </summary>
    public class NumericTextUComparer : BaseNumericTextComparer
        {
        /// <summary>
        /// Assigns the same Normal mode as the general comparer before delegating, so both classes
        /// hand the base an identical setting.
        /// </summary>
        public override int Compare(object x, object y)
            {
            _SortComparerType = ESortComparerType.Normal;
            return base.Compare(x, y);
            }
        }

    #endregion
    }
