/*
 * Two comparers for sorting. The first compares values as whole numbers, whether they arrive as
 * int, long or numeric text. The second orders FenvalixTemplateColumnVM items by ColPosition
 * ascending.
 */
using System;
using System.Collections.Generic;
using DevExpress.Xpf.Grid;

namespace Fenvalix.DataService.Wrappers
{
    public class NumericTextIDComparer : IComparer<object>
    {
        public int Compare(object x, object y)
        {
            long v1 = 0;
            long v2 = 0;

            // Types are matched exactly, so int and long may be mixed. Any other numeric type, a
            // mix of text and numbers, or text that does not parse as a long compares as equal.
            if (((x.GetType() == typeof(int)) || (x.GetType() == typeof(long))) &&


                (y.GetType() == typeof(int) || y.GetType() == typeof(long)))
            {
                v1 = Convert.ToInt64(x);
                v2 = Convert.ToInt64(y);
            }
            else if (x.GetType() == typeof(string) &&
                     y.GetType() == typeof(string))
            {
                // Text is compared by value, so "10" against "9" gives 1, where an ordinal string
                // comparison would put "10" first.
                if (!long.TryParse(x.ToString(), out v1))
                {
                    return 0;
                }

                if (!long.TryParse(y.ToString(), out v2))
                {
                    return 0;
                }
            }
            else
            {
                return 0;
            }

            if (v1 > v2)
            {
                return 1;
            }

            if (v1 < v2)
            {
                return -1;
            }

            return 0;
        }
    }

    public class ColumnPsnComparer : Comparer<FenvalixTemplateColumnVM>
    {
        /// <summary>
        /// The same instance or an equal ColPosition gives 0, so for example positions 2 and 7
        /// compare as -1.
        /// </summary>
        public override int Compare(FenvalixTemplateColumnVM x, FenvalixTemplateColumnVM y)
        {
            if (x == y)
            {
                return 0;
            }

            if (x.ColPosition <= y.ColPosition)
            {
                if (x.ColPosition == y.ColPosition)
                {
                    return 0;
                }
                else
                {
                    return -1;
                }
            }
            else
            {
                return 1;
            }
        }

        public override bool Equals(object obj)
        {
            return base.Equals(obj);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override string ToString()
        {
            return base.ToString();
        }
    }
}
