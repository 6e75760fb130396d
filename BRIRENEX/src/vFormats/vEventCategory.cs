/*
 * Event categories as single bits that combine by OR; Business|Meeting is 18, and None, zero,
 * marks no category.
 */
using System;

namespace BRIRENEX.vFormats
{
    [Flags]
    public   enum vEventCategory
    {
        None = 0,
        Appointment = 1,
        Business = 2,
        Education = 4,
        Holiday = 8,
        Meeting = 16,
        Miscellaneous = 32,
        Personal = 64,
        Phonecall = 128,
        SickDay = 256,
        SpecialOccasion = 512,
        Travel = 1024,
        Vacation = 2048
    }
}
