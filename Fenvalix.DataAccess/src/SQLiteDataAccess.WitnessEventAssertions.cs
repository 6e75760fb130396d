/*
 * Maps each subject document link ID to the event IDs of non-principal event assertions that share
 * that link's document and subject. A single Dapper query runs on the class's shared connection,
 * and the rows are grouped in memory.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        /// <summary>
        /// Returns a dictionary which holds a list of all 
        /// events (values) for every witness event assertion (key).
        /// </summary>
        public Dictionary<long, List<long>> GetWitnessEventAssertions()
        {
            Dictionary<long, List<long>> witnessEvents = new Dictionary<long, List<long>>();

            // The join matches assertions to links on both document and subject, and ISPRINCIPAL =
            // 0 keeps only non-principal rows.
            string SQL_getAllWitnessEventAssertions = @"SELECT sdl.SUBJECTDOCUMENTID as ID, eva.EVENTID FROM SUBJECTDOCUMENTLINK sdl 
                                                            INNER JOIN EVENTASSERTION eva ON sdl.DOCUMENTID = eva.DOCUMENTID AND sdl.SUBJECTID = eva.SUBJECTID
                                                            WHERE eva.ISPRINCIPAL = 0; ";

            IEnumerable<dynamic> wieResult = _ClzConnection.Query<dynamic>(SQL_getAllWitnessEventAssertions);

            foreach (var w in wieResult)
            {
                // A link ID that appears in several rows collects all of its event IDs, in row
                // order.
                if (witnessEvents.ContainsKey(w.ID))
                {
                    witnessEvents[w.ID].Add(w.EVENTID);
                }
                else
                {
                    // The list is created the first time an ID is seen.
                    witnessEvents.Add(w.ID, new List<long>());
                    witnessEvents[w.ID].Add(w.EVENTID);
                }
            }

            // If the query returns no rows, the dictionary is empty rather than null.
            return witnessEvents;
        }
    }
}
