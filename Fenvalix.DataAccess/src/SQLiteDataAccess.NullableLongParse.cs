/*
 * Converts a dynamic value to a nullable long: null stays null, text parsing as Int64 gives that
 * number, anything else gives 0.
 */
using System;
using System.ComponentModel.Design;


namespace Fenvalix.DataAccess
{
         public partial class SQLiteDataAccess
        {

        private long? DoParse(dynamic dVal)
        {

            if (dVal == null)
                return null;
            else
            {
                long temp;
                // Parsing goes through the value's ToString text, so a value of 42 gives 42, while
                // "4.5" or "abc" gives 0, not null.
                if (Int64.TryParse(dVal.ToString(), out temp))
                    return temp;
                else
                    return 0;
            }
        }
    }
}
