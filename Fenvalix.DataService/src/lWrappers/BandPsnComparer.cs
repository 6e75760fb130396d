/*
 * Orders template header bands by ascending BandPosition, treating equal positions as equal.
 * Arguments that are equal under == compare as 0; otherwise both must be non-null because their
 * BandPosition is read. Equals, GetHashCode and ToString only defer to the base class.
 */
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService.lWrappers
{
    public class BandPsnComparer : Comparer<FenvalixTemplateHeaderBandVM>
    {
        public override int Compare(FenvalixTemplateHeaderBandVM x, FenvalixTemplateHeaderBandVM y)
        {
            if (x == y)
            {
                return 0;
            }
            else
            {
                if (x.BandPosition <= y.BandPosition)
                {
                    return (x.BandPosition == y.BandPosition)? 0 : -1;
                }
                else
                {
                    return 1;
                }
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
