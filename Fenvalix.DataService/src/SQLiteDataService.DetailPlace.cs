/*
 * Compares one record's text value, looked up by a numeric code, against a shared string and
 * reports whether it matches, may fill it, or conflicts.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        private bool GetDetailPlace(dynamic detailrec, long infoDescCode, bool isUseable, string commonStr, out string detailStr, out bool changed)
        {
            detailStr = "";
            // The lookup key is the code as decimal text, so code 42 reads entry "42".
            if (detailrec[infoDescCode.ToString()] != null && isUseable)
            {
                detailStr = DataContentLib.ObjectToText(detailrec[infoDescCode.ToString()], default(EInfoValueType));
                if (!string.IsNullOrEmpty(detailStr))
                {
                    // Comparison ignores case under the current culture, so "Hall" and "HALL"
                    // match and nothing changes.
                    if (detailStr.Equals(commonStr, StringComparison.CurrentCultureIgnoreCase))
                    {
                        changed = false;
                        return true;
                    }
                    else if (string.IsNullOrEmpty(commonStr))
                    {
                        // An empty common value can take the detail text, so changed is set.
                        changed = true;
                        return true;
                    }
                    else
                    {
                        // Two non-empty, differing values conflict.
                        changed = false;
                        return false;
                    }
                }
            }
            // A missing or empty value changes nothing, and the result follows isUseable.
            changed = false;
            return isUseable;
        }
    }
}
