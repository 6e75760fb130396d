/*
 * Translates time zone ids in both directions through one fixed table of Windows names and their
 * Olson counterparts. Forward lookups use the dictionary directly, and reverse lookups scan its
 * values, so both directions stay consistent without a second table.
 */
using System.Collections.Generic;
using System.Linq;

namespace BRIRENEX.Common
{
    /// <summary>
    /// Maps Windows time zone ids to Olson (IANA) ids and back; an id not in the table (as on
    /// systems whose ids are Olson ids already) is returned unchanged.
    /// </summary>
    public static class RegionUtils
    {
        /// <summary>
        /// Holds 17 entries with unique values as well as keys, so each reverse lookup finds at
        /// most one match and every entry round-trips. The default comparer is case-sensitive, so
        /// "utc" is not found.
        /// </summary>
        private static readonly Dictionary<string, string> WindowsToOlson = new Dictionary<string, string>
        {
            { "UTC", "Etc/UTC" },
            { "GMT Standard Time", "Europe/London" },
            { "W. Europe Standard Time", "Europe/Berlin" },
            { "Romance Standard Time", "Europe/Paris" },
            { "Central Europe Standard Time", "Europe/Budapest" },
            { "E. Europe Standard Time", "Europe/Chisinau" },
            { "FLE Standard Time", "Europe/Kiev" },
            { "Turkey Standard Time", "Europe/Istanbul" },
            { "Russian Standard Time", "Europe/Moscow" },
            { "Eastern Standard Time", "America/New_York" },
            { "Central Standard Time", "America/Chicago" },
            { "Mountain Standard Time", "America/Denver" },
            { "Pacific Standard Time", "America/Los_Angeles" },
            { "Tokyo Standard Time", "Asia/Tokyo" },
            { "China Standard Time", "Asia/Shanghai" },
            { "India Standard Time", "Asia/Calcutta" },
            { "AUS Eastern Standard Time", "Australia/Sydney" },
        };

        public static string WindowsToOlsonTimeZ(string windowsId)
        {
            string olson;
            // For example "Tokyo Standard Time" gives "Asia/Tokyo", while "Asia/Tokyo" is returned
            // as it is. A null id makes TryGetValue throw ArgumentNullException.
            return WindowsToOlson.TryGetValue(windowsId, out olson) ? olson : windowsId;
        }

        public static string OlsonTimeZToWindows(string olsonId)
        {
            // A linear, case-sensitive scan: "Europe/Paris" gives "Romance Standard Time", and an
            // unmatched id, null included, falls through ?? and comes back unchanged.
            return WindowsToOlson.Where(p => p.Value == olsonId).Select(p => p.Key).FirstOrDefault() ?? olsonId;
        }
    }
}
