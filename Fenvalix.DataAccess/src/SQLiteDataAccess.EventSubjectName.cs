/*
 * Adds to the partial SQLiteDataAccess class a private event helper that takes an event ID and
 * principal count and returns a string from a StringBuilder.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Text;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Event

        private string GetEventSubjName(long EventID, int NumPrincipals)
        {
            StringBuilder sb = new StringBuilder();

            return sb.ToString();
        }
        #endregion


    }
}
