/*
 * Moves building names stored as text on subject-document links into a name lookup. Each matching
 * link row is read as a dynamic row, its non-empty ACTUALNAME1 is passed to
 * AddActualToNameLookups, and the returned id replaces the text. The row is then rebuilt as a
 * typed SUBJECTDOCUMENTLINK and written back.
 */
using System.Collections.Generic;

using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public void UpdateSubjectDocLinkBuildings()
        {
            // The WHERE test on SUBJECT turns the LEFT JOIN into an inner match, so links without
            // a subject row are skipped.
            string p = @"SELECT SUBJECTDOCUMENTLINK.*, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 4;";

            IEnumerable<dynamic> result = _ClzConnection.Query(p);
            List<long> deletedLkups = new List<long>();
            if (result != null)
            {
                foreach (var link in result)
                {
                    // Null and empty names both skip the lookup step and leave the column
                    // unchanged.
                    string substr = link.ACTUALNAME1 ?? "";
                    if (!string.IsNullOrEmpty(substr))
                    {
                        // because the address field didn't exist before 5.2 we need to add all address strings for building to the address lookup
                        var newId = AddActualToNameLookups(substr, (int)ESubjectType.Building, 1);
                        // With no id returned, the original text stays; an id of 17 is stored as
                        // "17".
                        if (newId.HasValue) link.ACTUALNAME1 = newId.ToString();
                    }

                    // Only the listed columns are copied, so the joined SubjectType column does
                    // not reach the typed entity that Update writes.
                    SUBJECTDOCUMENTLINK doc = new SUBJECTDOCUMENTLINK()
                    {
                        SUBJECTDOCUMENTID = link.SUBJECTDOCUMENTID,
                        DOCUMENTID = link.DOCUMENTID,
                        SUBJECTID = link.SUBJECTID,
                        ACTUALNAME1 = link.ACTUALNAME1,
                        ACTUALNAME2 = link.ACTUALNAME2,
                        ACTUALNAME3 = link.ACTUALNAME3,
                        ACTUALNAME4 = link.ACTUALNAME4,
                        COLNUMBER = link.COLNUMBER,
                        CREATEDBYID = link.CREATEDBYID,
                        CREATEDDATE = link.CREATEDDATE,
                        UPDATEDBYID = link.UPDATEDBYID,
                        UPDATEDDATE = link.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = link.ISPRINCIPALSUBJECT,
                        ROLECODE = link.ROLECODE,
                        ROLECODE2 = link.ROLECODE2,
                        DETAILLINEID = link.DETAILLINEID,
                        PAGE = link.PAGE,
                        LINE = link.LINE,
                    };

                    // Every row is written back, including rows whose name was not changed.
                    _ClzConnection.Update(doc);
                }

                foreach (long id in deletedLkups)
                    _ClzConnection.Delete<LISTVALUELOOKUP>(id);
            }
        }
    }
}
