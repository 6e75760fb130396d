/*
 * Value types tagged with distinct powers of two, from Period at 1 up to CardName at 2097152,
 * without the Flags attribute.
 */
using System;

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// http://www.ietf.org/rfc/rfc2426.txt
    /// 5 Value type definitions
    /// </summary>
    public enum vValueType
    {
        Period = 1,
        Boolean = 2,
        CalAddress = 4,
        Data = 8,
        Date = 16,
        DateTime = 32,
        Duration = 64,
        Float = 128,
        Integer = 256,
        Recur = 512,
        Text = 1024,
        Time = 2048,
        Uri = 4096,
        UtcOffset = 8192,
        TextMemo = 16384,
        Organizer = 32768,
        Unknown = 65536,
        CardPhone = 131072,
        CardEmail = 262144,
        CardAddress = 524288,
        Photo = 1048576,
        CardName = 2097152,
        /// <summary>
        /// From here values count up by one, so GeoLocation, 2097153, equals CardName plus Period's
        /// bit, and the later members likewise reuse the low bits.
        /// </summary>
        GeoLocation = 2097153,
        TextComma = 2097154,
        vAttendee = 2097155,
        xProp = 2097156,
        Trigger = 2097157,
        DateTimeExtended = 2097158
    }
}
