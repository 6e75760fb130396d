/*
 * Lists the documents of one template as top-level census entries, each with a count of its linked
 * events of one fixed event type. A single grouped SQL query runs on the class's shared
 * _ClzConnection, and each result row becomes a level-1 EarlyCensusObject with an empty Children
 * collection.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections.Generic;
using Devart.Data.SQLite;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.DataAccess
{ 
    public partial class SQLiteDataAccess
    {
        //-----------------------------------------------------------


        //---------------------------------------
        /// <summary>
        /// Method to return list of EarlyCensus recs
        /// </summary>
        public IEnumerable<EarlyCensusObject> GetExtdEarlyCensusInfoRecs(long TemplateCode)
        {
            // The event-type filter sits in the ON clause of the LEFT JOIN, so documents with no
            // such events still appear; COUNT of EVENTID skips nulls and gives them 0.
            var sql = "SELECT d.DOCUMENTID as DOCUMENTID, d.YEAR, d.PLACESUMMARY, COUNT (EVENT.EVENTID) as ChildCount, d.TEMPLATECODE " +
                "FROM  DOCUMENT d LEFT JOIN EVENT ON d.DOCUMENTID = EVENT.DOCUMENTID " +
                "AND EVENT.EVENTTYPECODE = 50921392431450691 " +
                "WHERE d.TEMPLATECODE = @tpCode " +
                "GROUP BY d.DOCUMENTID " +
                "ORDER BY d.YEAR;";

            // Name joins year, place and id, e.g. 1851, "Leeds", 42 gives "1851, Leeds  [42]" with
            // two spaces before the bracket.
            return _ClzConnection.Query(sql, new { tpCode = TemplateCode }).Select(
                doc => new EarlyCensusObject()
                {
                    Name = string.Format("{0}, {1}  [{2}]", doc.YEAR, doc.PLACESUMMARY, doc.DOCUMENTID),
                    SubjInfo = string.Empty,
                    Location = string.Empty,
                    ID = doc.DOCUMENTID,
                    TemplateID = doc.TEMPLATECODE,
                    InfoRecID = doc.DOCUMENTID,
                    SubjectID = 0,
                    SubjDocID = 0,
                    Year = 0,
                    Level = 1,
                    ChildCount = (doc.ChildCount == null) ? 0 : doc.ChildCount,
                    Children = new ObservableCollection<EarlyCensusObject>()
                }
            );
        }
        //---------------------------------------
    }
}
