/*
 * Builds 64 bit ids that sort roughly by creation time. NewID packs the UTC date and time parts,
 * plus three random fields, into fixed bit ranges of the shared _UniqueID, with InsertToBase
 * masking and shifting each value. The field also keeps the last id returned.
 */
using System;

namespace Fenvalix.Common
{
    // Builds a 64 bit id from the current UTC time and some random bits.
    public static class UniqueID
    {
        /// <summary>
        /// High to low: year 55–62, month 51–54, day 46–50, hour 41–45, minute 35–40, second 29–34,
        /// millisecond 19–28, random 11–18, 3–10, 0–2. Bit 63 stays clear.
        /// </summary>
        private const int _YearLength = 8;
        private const int _YearOffset = 55;
        private const int _MonthLength = 4;
        private const int _MonthOffset = 51;
        private const int _DayLength = 5;
        private const int _DayOffset = 46;
        private const int _HourLength = 5;
        private const int _HourOffset = 41;
        private const int _MinLength = 6;
        private const int _MinOffset = 35;
        private const int _SecLength = 6;
        private const int _SecOffset = 29;
        private const int _MSLength = 10;
        private const int _MSOffset = 19;
        private const int _R1Length = 8;
        private const int _R1Offset = 11;
        private const int _R2Length = 8;
        private const int _R2Offset = 3;
        private const int _R3Length = 3;
        private const int _R3Offset = 0;

        private static long _UniqueID;

        private static Random rnd = new Random();

        public static long NewID()
        {
            DateTime now = DateTime.UtcNow;
            long previousID = _UniqueID;

            _UniqueID = 0;

            InsertToBase(now.Year - 2017, _YearOffset, _YearLength);
            InsertToBase(now.Month, _MonthOffset, _MonthLength);
            InsertToBase(now.Day, _DayOffset, _DayLength);
            InsertToBase(now.Hour, _HourOffset, _HourLength);
            InsertToBase(now.Minute, _MinOffset, _MinLength);
            InsertToBase(now.Second, _SecOffset, _SecLength);
            InsertToBase(now.Millisecond, _MSOffset, _MSLength);
            // Next excludes its upper bound, so these fields hold 0–254 and 0–6.
            InsertToBase(rnd.Next(0, 255), _R1Offset, _R1Length);
            InsertToBase(rnd.Next(0, 255), _R2Offset, _R2Length);
            InsertToBase(rnd.Next(0, 7), _R3Offset, _R3Length);

            // An id equal to the previous one is bumped by one.
            if (previousID == _UniqueID)
            {
                _UniqueID++;
            }

            return _UniqueID;
        }

        private static void InsertToBase(long value, int bitOffset, int numBits)
        {
            long mask = 1;

            for (int bit = 0; bit < numBits; bit++)
            {
                mask *= 2;
            }

            // Mask is 2^numBits - 1; month 7 gives 7 & 15 = 7, shifted 51 bits.
            mask--;

            value &= mask;
            value <<= bitOffset;

            _UniqueID += value;
        }
    }
}
