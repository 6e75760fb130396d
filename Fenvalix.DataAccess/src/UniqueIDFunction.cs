/*
 * Defines a SQLite scalar function named NewUniqueID whose every evaluation returns a new
 * UniqueID.NewID() value.
 */
using Fenvalix.Common;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public class UniqueIDFunction : SQLiteScalarFunction<long>
    {
        public UniqueIDFunction() : base("NewUniqueID")
        {
        }

        protected override long Execute(SQLiteConnection connection)
        {
           return (UniqueID.NewID());
        }
    }
}
