/*
 * Maps each subject-document link ID to the IDs of its principal events, using one Dapper query
 * and grouping the returned rows in memory.
 */
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public Dictionary<long, List<long>> GetPrimaryEventAssertions()
        {
            var eventDict = new Dictionary<long, List<long>>();

            // A row needs both document and subject to match.
            string sql = "SELECT sdl.SUBJECTDOCUMENTID as ID, eva.EVENTID FROM SUBJECTDOCUMENTLINK sdl INNER JOIN EVENTASSERTION eva ON sdl.DOCUMENTID = eva.DOCUMENTID AND sdl.SUBJECTID = eva.SUBJECTID WHERE eva.ISPRINCIPAL = 1;";


            foreach (var assertion in _ClzConnection.Query(sql))
            {
                // The first row for an ID creates its list; later rows append, so any duplicate
                // event IDs are kept.
                if (!eventDict.ContainsKey(assertion.ID))
                {
                    eventDict.Add(assertion.ID, new List<long> { assertion.EVENTID });
                }
                else
                {
                    eventDict[assertion.ID].Add(assertion.EVENTID);
                }
            }
            // Links without a principal assertion get no key, not an empty list.
            return eventDict;
        }
    }
}
