/*
 * Sort modes; the four labelled members, 0 to 3, stay browsable, while every member from Ascending
 * on is marked Browsable(false).
 */
using System.ComponentModel;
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
        /// <summary>
        /// Browsable(false) hides these from property grids and designers; they keep implicit
        /// values 4 to 15.
        /// </summary>
        [Browsable(false)] Ascending,
        [Browsable(false)] ByPosition,
        [Browsable(false)] Descending,
        [Browsable(false)] NoSort,
        [Browsable(false)] SortByData,
        [Browsable(false)] SortByDescCode,
        [Browsable(false)] SortByText,
        [Browsable(false)] Birthdate,
        [Browsable(false)] DateSort,
        [Browsable(false)] Numeric,
        [Browsable(false)] eNumberSort,
        [Browsable(false)] eStringSort
    }
}
