/*
 * Groups the family group ids linked to each document or subject id into a dictionary. It runs one
 * SQL join through Dapper's dynamic Query and collects the rows by id. Only two dataset types
 * issue a query, and any other type returns an empty dictionary.
 */
using Fenvalix.Common;
using Dapper;
using System.Collections.Generic;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        
        /// <summary>
        /// Each list holds one entry per joined row, in row order, so duplicate rows give repeated
        /// ids.
        /// </summary>
        public Dictionary<long,List<long>> GetFamiliesCount(EAnalysisDataSourceTypes datasetType)
        {

            Dictionary<long, List<long>> resutDict = new Dictionary<long, List<long>>();
            string sqlStmt = string.Empty;
            // Any other dataset type leaves sqlStmt empty and never queries.
            switch (datasetType)
            {
                case EAnalysisDataSourceTypes.SrcIRPivot:
                    sqlStmt = "SELECT doc.DOCUMENTID as ID, f.FAMILYGROUPID FROM DOCUMENT doc INNER JOIN FAMILYGROUP f ON doc.DOCUMENTID = f.DOCUMENTID; ";

                    // The rows are dynamic, so trans.ID relies on the "as ID" alias in the SQL
                    // text.
                    foreach (var trans in _ClzConnection.Query(sqlStmt))
                    {
                        // Example: rows (5,10) and (5,11) yield 5 -> [10,11].
                        if (resutDict.ContainsKey(trans.ID))
                        {
                            var documents = resutDict[trans.ID];
                            documents.Add(trans.FAMILYGROUPID);
                        }
                        else
                        {
                            var documents = new List<long>();
                            documents.Add(trans.FAMILYGROUPID);

                            resutDict.Add(trans.ID, documents);
                        }
                    }

                    break;


                // This case uses the same grouping, keyed by subject id through FAMILYASSERTION.
                case EAnalysisDataSourceTypes.SubjIRPivot:
                    sqlStmt = "SELECT s.SUBJECTID as ID, f.FAMILYGROUPID FROM SUBJECT s INNER JOIN FAMILYASSERTION f ON f.SUBJECTID = s.SUBJECTID; ";

                    foreach (var trans in _ClzConnection.Query(sqlStmt))
                    {
                        if (resutDict.ContainsKey(trans.ID))
                        {
                            var documents = resutDict[trans.ID];
                            documents.Add(trans.FAMILYGROUPID);
                        }
                        else
                        {
                            var documents = new List<long>();
                            documents.Add(trans.FAMILYGROUPID);

                            resutDict.Add(trans.ID, documents);
                        }
                    }

                    break;
            }

            return resutDict;

        }
    }
}
