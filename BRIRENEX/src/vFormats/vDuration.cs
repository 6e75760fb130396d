/*
 * Sign choices and duration sections; Start comes last at five, not zero.
 */
namespace BRIRENEX.vFormats
{
    public enum vSign
    {
        MinusSign,
        PlusSign,
        Ignore
    }

    internal enum vDurationSection
    {
        Week,
        Hour,
        Minute,
        Second,
        Day,
        Start
    }
}
