using Fenvalix.Common;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using Dapper;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Controls;
using System.Data.Common;
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Null or empty gives 0, any text with "/" gives 1, otherwise the trimmed integer, else 0.
        /// So " 7 " gives 7, "3/5" gives 1 and "about 7" gives 0.
        /// </summary>
        private int GetExtdCensusAge(string sAge)
        {
            if (string.IsNullOrEmpty(sAge))
            {
                return 0;
            }

            // The slash test comes before parsing because "3/5" would fail to parse and return 0.
            // Checking first makes a range count as 1.
            if (sAge.Contains("/"))
            {
                // can use for figuring out if there is a range of ages. ie 3/5 
                return 1;
            }
            else
            {
                if (int.TryParse(sAge.Trim(), out int parsedAge))
                {
                    return parsedAge;
                }
            }

            return 0;
        }

        /// <summary>
        /// Returns the first standalone four-digit number, or -1 if there is none. "Census 1851"
        /// gives 1851, while "18510" gives -1 because \b needs a boundary on both sides.
        /// </summary>
        private int GetCensusYear(string sYear, long TemplateCode)
        {
            // find a four digit number

            string pattern = @"\b\d{4}\b";
            MatchCollection mc = Regex.Matches(sYear.Trim(), pattern);

            // The first match is the leftmost one, so "1841 or 1851" gives 1841.
            if (mc != null && mc.Count > 0 && int.TryParse(mc[0].Value, out int year))
            {
                return year;
            }

            return -1;
        }

        /// <summary>
        /// gets the member name-age information from a document. Document in this context is either a census or cert of baptism.
        /// </summary>
        /// <param name="SUBJECTDOCUMENTID">id of the subject document</param>
        /// <returns>dictionary object where the key is the information type code and the value holds the field's value</returns>
        public Dictionary<long, MemberCount> GetEarlyCensusCounts(long SUBJECTDOCUMENTID)
        {
            var lookupSQL = "SELECT ddc.INFOTYPECODE as code, ddc.VALUE as value, ddc.SUBJECTDOCUMENTID " +
                "FROM " +
                "  DOCUMENTDETAILSCONTENT ddc " +
                "INNER JOIN " +
                "  INFORMATIONTYPE info ON info.INFOTYPECODE = ddc.INFOTYPECODE " +
                "WHERE ddc.SUBJECTDOCUMENTID = @sdID;";

            // The inner join drops content rows whose code has no INFORMATIONTYPE entry.
            IEnumerable<dynamic> infoTypeRes = _ClzConnection.Query(lookupSQL, new { sdID = SUBJECTDOCUMENTID });

            Dictionary<long, MemberCount> infoTypeDict = new Dictionary<long, MemberCount>();

            if (infoTypeRes != null)
            {
                foreach (var item in infoTypeRes)
                {
                    // Only the first row for each code is kept and later duplicates are ignored.
                    // The query has no ORDER BY, so which duplicate wins follows the order the
                    // database returns.
                    if (!infoTypeDict.ContainsKey((long)item.code))
                    {

                        long code = (long)item.code;
                        MemberCount mc = new MemberCount()
                        {
                            Value = item.value,
                            ExtdHint = String.Empty
                        };
                        
                        infoTypeDict.Add(code, mc);
                    }
                }
            }

            // If no rows match, an empty dictionary is returned rather than null.
            return infoTypeDict;
        }
        /// <summary>
        /// gets the member name-age information from an extended document. Document in this context is either a census or cert of baptism.
        /// </summary>
        /// <param name="eventID">EventID of extended document</param>
        /// <returns>dictionary object where the key is the information type code of an enhanced doc field and the value is the value of the field</returns>
        public Dictionary<long, string> GetExtdEarlyCensusCounts(long eventID)
        {
            var lookupSQL = "SELECT ddc.INFOTYPECODE as code, ddc.VALUE as value, ddc.SUBJECTDOCUMENTID " +
                "FROM " +
                "  EVENTASSERTION ea " +
                "INNER JOIN SUBJECTDOCUMENTLINK sdl ON ea.DOCUMENTID = sdl.DOCUMENTID AND ea.SUBJECTID = sdl.SUBJECTID " +
                "INNER JOIN DOCUMENTDETAILSCONTENT ddc ON ddc.SUBJECTDOCUMENTID = sdl.SUBJECTDOCUMENTID " +
                "INNER JOIN " +
                "  INFORMATIONTYPE info ON info.INFOTYPECODE = ddc.INFOTYPECODE " +
                "WHERE ea.EVENTID = @evtID ORDER BY ea.SEQUENCENO;";

            IEnumerable<dynamic> res = _ClzConnection.Query(lookupSQL, new { evtID = eventID });

            Dictionary<long, string> infoTypeDict = new Dictionary<long, string>();

            if (res != null)
            {
                foreach (var item in res)
                {
                    // The first row per code wins. Rows come sorted by SEQUENCENO, so the lowest
                    // sequence number is kept.
                    if (!infoTypeDict.ContainsKey((long)item.code))
                    {
                        infoTypeDict.Add((long)item.code, item.value);
                    }
                }
            }

            return infoTypeDict;
        }
    }
}
