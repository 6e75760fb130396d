/*
 * Loads the subjects asserted for one event, in sequence order, and maps each row to an
 * AssertedTargetModel whose display name is built from four looked-up name parts.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess {
    public partial class SQLiteDataAccess {
        /// <summary>
        /// Mapping is deferred by Select and runs when the caller enumerates. A null NAMEID passes
        /// an empty part to BuildFullName, a null subject type becomes 0, and ISPRINCIPAL is true
        /// only for the value 1.
        /// </summary>
        public IEnumerable<AssertedTargetModel> GetEventAssertionsForEvent(long EventID) {
            // LEFT JOINs keep assertions whose subject or name rows are missing, leaving those
            // columns null. Name lookups match on the subject's own SUBJECTTYPE, while the
            // selected SUBJECTTYPE comes from the assertion.
            const string cmd = @"SELECT ea.EVENTID as EVENTID, ea.SUBJECTID AS SUBJECTID, ea.SUBJECTTYPE, S.NAMEID1, S.NAMEID2, S.NAMEID3, S.NAMEID4, ea.ISPRINCIPAL, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4 FROM EVENTASSERTION ea LEFT JOIN SUBJECT S ON ea.SUBJECTID = S.SUBJECTID LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) WHERE ea.EVENTID = @evtId ORDER BY ea.SEQUENCENO; ";
            // Dapper binds EventID to @evtId and returns dynamic rows.
            var results = _ClzConnection.Query(cmd, new { evtId = EventID });
            // map the dynamics to our models.
            return results.Select(ea =>
                new AssertedTargetModel() {
                    ItemID = ea.EVENTID,
                    SUBJECT1ID = ea.SUBJECTID,
                    SUBJECT1TYPE = ea.SUBJECTTYPE,
                    ISPRINCIPAL = ea.ISPRINCIPAL == 1,
                    SubjectName = TextUtils.BuildFullName(
                            ea.NAMEID1 == null ? "" : (string)ea.Name1,
                            ea.NAMEID2 == null ? "" : (string)ea.Name2,
                            ea.NAMEID3 == null ? "" : (string)ea.Name3,
                            ea.NAMEID4 == null ? "" : (string)ea.Name4,
                            (ESubjectType)(ea.SUBJECTTYPE ?? 0)
                   ),
                    Surname = (string)ea.Name1,
                    GivenName = (string)ea.Name2,
                    Prefix = (string)ea.Name3,
                    Suffix = (string)ea.Name4
                }
            );
        }

    }
}
