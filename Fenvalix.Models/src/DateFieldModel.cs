/*
 * Describes a date field as one or more DateModel parts plus text, modifier, qualifier, type,
 * source, calendar and derived sort and match strings. DateModel holds one day, month and year
 * triple together with a phrase and flags.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;
    using Fenvalix.Common;

    public class DateFieldModel
    {
        /// <summary>
        /// No constructor creates this list, so it stays null until a caller assigns one.
        /// </summary>
        public List<DateModel> Dates { get; set; }

        public string Text { get; set; }

        public EDateModifier Modifier { get; set; }

        public EDateModifier Qualifier { get; set; }

        public EDateType DateType { get; set; }

        public string StoredFormat { get; set; }

        public string SortDate { get; set; }

        public string StartingMatchDate { get; set; }

        public string EndingMatchDate { get; set; }

        public string DateVersion { get; set; }

        public EDateSource DateSource { get; set; }

        public EDateCalendar Calendar { get; set; }
    }

    public class DateModel
    {
        /// <summary>
        /// Numeric parts start at 0, which can stand for an unknown day, month or year. Phrase
        /// starts as an empty string rather than null, so it can be concatenated or compared
        /// without a null check.
        /// </summary>
        public DateModel()
        {
            Day = 0;
            Month = 0;
            Year = 0;
            Phrase = "";
            BC = false;
            Doubled = false;
        }

        public int Day { get; set; }

        public int Month { get; set; }

        public int Year { get; set; }

        public string Phrase { get; set; }

        public bool BC { get; set; }

        public bool Doubled { get; set; }
    }
}
