/*
 * Defines GetSortDate, a three-argument SQLite function that hands day, month and year to the
 * sortFunc delegate and returns its string.
 */
using Devart.Data.SQLite;
using System;

namespace Fenvalix.DataAccess
{
    public delegate string UpdateSortDateFunction(string day, long month, string year);

    public class UpdateSQLiteFunctionSD : SQLiteScalarFunction
    {
        /// <summary>
        /// Must be assigned before SQLite runs the function, since Execute calls it directly.
        /// </summary>
        public UpdateSortDateFunction sortFunc { get; set; }

        public UpdateSQLiteFunctionSD() : base("GetSortDate", 3)
        {
        }

        protected override object Execute(object[] args, SQLiteConnection connection)
        {
            // A null month argument becomes -1.
            long unboundsOrder = ((Int64?)args[1]).GetValueOrDefault(-1);
            int order = (int)unboundsOrder;

            var DayString = args[0].ToString();
            var YearString = args[2].ToString();

            return sortFunc(DayString, order, YearString);
        }
    }
}
