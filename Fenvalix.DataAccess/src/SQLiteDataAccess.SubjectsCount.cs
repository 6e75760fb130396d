/*
 * Builds a map from each record ID of one analysis data source (documents, events or family
 * groups) to the subject IDs linked to it. It runs one join query on the shared SQLite connection
 * and groups the returned rows by ID. Each of the three cases repeats the same grouping loop over
 * its own query.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Common;

using Fenvalix.Common;

using Dapper;

using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// A data source type other than the three handled cases matches no case, so no query runs
        /// and an empty dictionary is returned.
        /// </summary>
        public Dictionary<long, List<long>> GetSubjectsCount(EAnalysisDataSourceTypes datasetType)
        {
            // Keys come from the column each query aliases as ID. Values hold subject IDs in the
            // order rows are read, and duplicates are kept because List.Add does not check for
            // them.
            Dictionary<long, List<long>> countingBetwSubjectsNDataSource = new Dictionary<long, List<long>>();
            string sSQL = string.Empty;

            switch (datasetType)
            {
                case EAnalysisDataSourceTypes.SrcIRPivot:
                    sSQL = ("SELECT doc.DOCUMENTID as ID, sdl.SUBJECTID FROM DOCUMENT doc INNER JOIN SUBJECTDOCUMENTLINK sdl ON doc.DOCUMENTID = sdl.DOCUMENTID; ");

                    // Execute the query

                    foreach (dynamic data in _ClzConnection.Query(sSQL))
                    {
                        // Record already has subjects

                        if (countingBetwSubjectsNDataSource.ContainsKey(data.ID))
                        {
                            countingBetwSubjectsNDataSource[data.ID].Add(data.SUBJECTID);
                        }
                        else
                        {
                            // The first row for an ID creates its list, and the next line adds
                            // that row's subject, so no list is ever empty. For example, rows
                            // (5,10), (5,11), (7,10) give {5:[10,11], 7:[10]}.
                            countingBetwSubjectsNDataSource.Add(data.ID, new List<long>()); // Create new data structure for this combination
                            countingBetwSubjectsNDataSource[data.ID].Add(data.SUBJECTID);
                        }
                    }

                    break; 
                case EAnalysisDataSourceTypes.EventsPivot:
                    // ORDER BY SEQUENCENO makes each event's subject list follow assertion
                    // sequence, since rows are appended as they are read; the documents query has
                    // no ORDER BY, so its order is not fixed.
                    sSQL = ("SELECT e.EVENTID as ID, eva.SUBJECTID, eva.SEQUENCENO FROM EVENT e INNER JOIN EVENTASSERTION eva ON e.EVENTID = eva.EVENTID ORDER BY eva.SEQUENCENO;");

                    // Execute the script
                    foreach (dynamic data in _ClzConnection.Query(sSQL))
                    {
                        // Record already has subjects

                        if (countingBetwSubjectsNDataSource.ContainsKey(data.ID))
                        {
                            countingBetwSubjectsNDataSource[data.ID].Add(data.SUBJECTID);
                        }
                        else
                        {
                            countingBetwSubjectsNDataSource.Add(data.ID, new List<long>()); // Create new data structure for this combination
                            countingBetwSubjectsNDataSource[data.ID].Add(data.SUBJECTID);
                        }
                    }

                    break;

                case EAnalysisDataSourceTypes.FamiliesPivot:

                    // As with events, family subject lists follow SEQUENCENO order.
                    sSQL = ("SELECT fam.FAMILYGROUPID as ID, fva.SUBJECTID, fva.SEQUENCENO FROM FAMILYGROUP fam INNER JOIN FAMILYASSERTION fva ON fam.FAMILYGROUPID = fva.FAMILYGROUPID ORDER BY fva.SEQUENCENO; ");

                    // Execute the script

                    foreach (dynamic data in _ClzConnection.Query(sSQL))
                    {
                        if (countingBetwSubjectsNDataSource.ContainsKey(data.ID))
                        {
                            countingBetwSubjectsNDataSource[data.ID].Add(data.SUBJECTID);
                        }
                        else
                        {
                            countingBetwSubjectsNDataSource.Add(data.ID, new List<long>()); // Create new data structure for this combination
                            countingBetwSubjectsNDataSource[data.ID].Add(data.SUBJECTID);
                        }
                    }

                    break;
            }

            // A new dictionary is built on every call, so callers get an independent result.
            return countingBetwSubjectsNDataSource;
        }
    }
}
