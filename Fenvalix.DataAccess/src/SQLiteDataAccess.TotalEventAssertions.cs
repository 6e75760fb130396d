/*
 * Builds a map from each subject-document link ID to the event IDs asserted for that link's
 * document and subject, using one joined query whose rows are grouped into lists.
 */
using Fenvalix.Common;
using Devart.Data.SQLite;
using Dapper;
using System.Collections.Generic;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        public Dictionary<long, List<long>> GetTotalEventAssertions()
        {
            Dictionary<long, List<long>> totalEventAssertions = new Dictionary<long, List<long>>();

            // The inner join matches on both document and subject, so links with no assertions
            // produce no key rather than an empty list.
            string sql = "SELECT sdl.SUBJECTDOCUMENTID as ID, " +
                        "eva.EVENTID " +
                        "FROM SUBJECTDOCUMENTLINK sdl " +
                        "INNER JOIN EVENTASSERTION eva on sdl.DOCUMENTID = eva.DOCUMENTID and sdl.SUBJECTID = eva.SUBJECTID;";
            // Dapper's untyped Query yields dynamic rows, read below through the ID alias and
            // EVENTID.
            var results = _ClzConnection.Query(sql);

            foreach (var counter in results)
            {
                // The first row for an ID creates its list and later rows append to it, keeping
                // duplicates in row order.
                if (totalEventAssertions.ContainsKey(counter.ID))
                {
                    totalEventAssertions[counter.ID].Add(counter.EVENTID);
                }
                else
                {
                    totalEventAssertions[counter.ID] = new List<long>() { counter.EVENTID };
                }
            }

            return totalEventAssertions;
        }
    }
}
