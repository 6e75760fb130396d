/*
 * Lists kinds of date; no values are set, so members count up from dtUnknown at 0, with the
 * dt-prefixed ones first.
 */
namespace Fenvalix.Common
{
    public enum EDateType
    {
        dtUnknown,
        dtText,
        dtSingle,
        dtPeriod,
        dtRange,
        dtPhrase,
        dtQuarter,
        dtConflict,
        Approximate,
        BetweenInclusive,
        Blank,
        Either,
        Expanded,
        Fuzzy,
        Hidden,
        Literal,
        Range_Fuzzy,
        Range_Strict,
        Recurring,
        Strict,
        TimeSpan,
        Undetermined
    }
}
