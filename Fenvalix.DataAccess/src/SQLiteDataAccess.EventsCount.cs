/*
 * Groups the event IDs of each document, read by one joined query over the SQLite connection, into
 * a dictionary keyed by document ID.
 */
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Windows.Documents;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {


        public Dictionary<long, List<long>> GetEventsCount()
        {
            Dictionary<long, List<long>> docEvents = new Dictionary<long, List<long>>();

            // The inner join leaves out documents that have no events, so those documents get no
            // key.
            string sql = @"SELECT doc.DOCUMENTID as ID, e.EVENTID FROM DOCUMENT doc INNER JOIN EVENT e ON doc.DOCUMENTID = e.DOCUMENTID;";
            
            foreach (var row in _ClzConnection.Query(sql))
            {
                // Rows (1,10), (1,11), (2,20) give {1: [10, 11], 2: [20]}, and a document's event
                // count is the length of its list.
                if (docEvents.ContainsKey(row.ID))
                {
                    docEvents[row.ID].Add(row.EVENTID);
                }
                else
                {
                    List<long> events = new List<long>();
                    events.Add(row.EVENTID);
                    docEvents.Add(row.ID, events);
                }
            }
            return docEvents;
        }
    }
}
