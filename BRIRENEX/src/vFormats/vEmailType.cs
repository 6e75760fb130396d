/*
 * Email bits with no zero member; Internet|Pref is three.
 */
using System;

namespace BRIRENEX.vFormats
{
    [Flags]
    public enum vEmailType
    {
        Internet = 1,
        Pref = 2
    }
}
