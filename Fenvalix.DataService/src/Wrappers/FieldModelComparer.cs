/*
 * Orders FieldModelVM items by XPOSITION ascending, and returns 0 for the same instance or for
 * equal positions. For example, positions 3 and 5 compare as -1, and 5 and 3 as 1. Equals,
 * GetHashCode and ToString only defer to the base class.
 */
using System.Collections.Generic;


namespace Fenvalix.DataService.Wrappers
{
    public class FieldModelComparer : Comparer<FieldModelVM>
    {
        public override int Compare(FieldModelVM x, FieldModelVM y)
        {
            if (x == y)
            {
                return 0;
            }

            if (x.XPOSITION <= y.XPOSITION)
            {
                if (x.XPOSITION == y.XPOSITION)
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
