/*
 * Bit flags where None is zero and Male|Female gives three.
 */
using System;

namespace BRIRENEX.Common
{
    [Flags]
    public enum Gender
    {
        Male = 1,
        Female = 2,
        None = 0
    }
}
