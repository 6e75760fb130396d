/*
 * Reads which family groups each subject-document link belongs to and returns them as one list of
 * family group IDs per link ID.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{                                                             //class and methods for accessing and storing record data in SQLite DB
    public partial class SQLiteDataAccess
    {
        public Dictionary<long, List<long>> GetFamilyAssertions()
        {
            // Get family assertions for all document/person links that have familial relationships
            Dictionary<long, List<long>> outDict = new Dictionary<long, List<long>>();
            // The inner join keeps only links whose document and subject pair also appears in
            // FAMILYASSERTION, so links without a family assertion get no dictionary entry.
            string sqlTxt = "SELECT sdl.SUBJECTDOCUMENTID as ID, fam.FAMILYGROUPID FROM SUBJECTDOCUMENTLINK sdl INNER JOIN FAMILYASSERTION fam ON sdl.DOCUMENTID = fam.DOCUMENTID AND sdl.SUBJECTID = fam.SUBJECTID;";
            // Dapper's non-generic Query returns dynamic rows, so ID and FAMILYGROUPID are read
            // through the column aliases in the SQL.
            var famAsserts = _ClzConnection.Query(sqlTxt);
            
            foreach (var fam in famAsserts)
            {
                // A link with several assertions, such as ID 5 with groups 2 and 9, ends as 5
                // mapped to [2, 9]. Repeated groups are kept.
                if (outDict.ContainsKey(fam.ID))
                {
                    outDict[fam.ID].Add(fam.FAMILYGROUPID);
                }
                else
                {
                    List<long> FAMILYGROUPID = new List<long>();
                    FAMILYGROUPID.Add(fam.FAMILYGROUPID);
                    outDict.Add(fam.ID, FAMILYGROUPID);
                }
            }
            
            // Empty when no rows match.
            return outDict;
        }
    }
}
