using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    // Not a static class in case we use mutliple databases at once.
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Kinds of detected change, each naming the follow-up work that change requires. Private,
        /// so only this class sorts changes into these cases.
        /// </summary>
        private enum ChangeCases
        {
            Unhandled,      // There a change we are not handling.
            NoValueChange,  // Change in date alone, including deletion.  (Multiple Value cells, should use different cases.)
            ValueTypeChange, // Change in ValueType.  ITTListItem probably modified.
            UpdateListLookupITC, // Might have changed list / join count.  Need to first query if current ITCount is greater than max ListItemSequence.
            ExtractFromListLookup, // Removed row from ListLookup.  Need to query if current ITCount is greater than max ListItemSequence.
            AddtoListLookup, // Added row to ListLookup.  add a new ListItem/join.
            AddtoRoleLookup, // Added row to RoleLookup.  add a new role to the ValueItem()
            Enumeration,     // Change to or from an enumeration type: not handled yet (UpdateDetailsInfoTypeCodeInDescriptor stops on it).
        }
    }

    /// <summary>
    /// SQL function "ChangeNotification" that takes no arguments; each call only raises the
    /// Monitor's DbModified flag and returns 0.
    /// </summary>
    public class DBModificationMonitor : SQLiteScalarFunction<int>
    {
        public SQLiteDataAccess Monitor { get; set; }

        public DBModificationMonitor() : base("ChangeNotification")
        {
        }

        protected override int Execute(SQLiteConnection connection)
        {
            // Monitor must be set before SQL calls this, or the call throws a
            // NullReferenceException.
            Monitor.DbModified = true;

            return 0;
        }
    }
}
