/*
 * Days as bits: vDaysOfWeek combines them, e.g. MO|WE is 10, while vDayOfWeek names one day with
 * the same values.
 */
using System;

namespace BRIRENEX.vFormats
{
    [Flags]
    public enum vDaysOfWeek
    {
        None = 0,
        SU = 1,
        MO = 2,
        TU = 4,
        WE = 8,
        TH = 16,
        FR = 32,
        SA = 64
    }

	public enum vDayOfWeek
	{
		SU = 1,
		MO = 2,
		TU = 4,
		WE = 8,
		TH = 16,
		FR = 32,
		SA = 64		
	}
}
