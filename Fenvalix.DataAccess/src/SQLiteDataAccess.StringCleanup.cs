using System;
using Devart.Data.SQLite;
using Dapper;
using static Dapper.SqlMapper;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// This method cleans up a string by trimming it and eliminating all starting 
        /// ';' or ',' characters, and all ending ',' characters.
        /// </summary>
        /// <param name="str">The input string to be cleaned</param>
        /// <returns>The clened-up string</returns>
        private string StringCleanup(string str)
        {
            if (!string.IsNullOrEmpty(str))
            {
                str = str.Trim();
                // Trailing commas go first, then leading ';' or ','. Spaces exposed by either loop
                // are removed by the final Trim.
                while (str.EndsWith(","))
                {
                    if (str.Length > 1)
                    {
                        str = str.Substring(0, str.Length - 1);
                    }
                    else
                    {
                        // A lone remaining comma becomes empty, which ends the loop.
                        str = "";
                    }
                }
                while (str.StartsWith(";") || str.StartsWith(","))
                {
                    if (str.Length > 1)
                    {
                        str = str.Substring(1, str.Length - 1);
                    }
                    else
                    {
                        str = "";
                    }
                }
                // Loops stop at any space, so ", , x" leaves ", x" after this final Trim. Example:
                // " ;, Smith,, " becomes "Smith".
                return str.Trim();
            }
            else
            {
                // Null and empty both come back as "", never null.
                return "";
            }
        }
    }
}
