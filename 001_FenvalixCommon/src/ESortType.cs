namespace Fenvalix.Common
{
    public enum ESortType
    {
        /// <summary>
        /// stNone is shown as "Alphabetic".
        /// </summary>
        [EnumLabel("Alphabetic")]
        stNone,
        [EnumLabel("Date Extract")]
        stDateExtract,
        [EnumLabel("Leading Digits")]
        stLeadingDigits,
        [EnumLabel("DateTime")]
        stDateTime,
        Ascending,
        ByPosition,
        Descending,
        NoSort,
        SortByData,
        SortByDescCode,
        SortByText,
        Birthdate,
        DateSort,
        Numeric,
        eNumberSort,
        eStringSort
    }
}
