/*
 * Converts the actual-name columns of document links for subjects of type 8 into ids returned by
 * AddActualToNameLookups. ACTUALNAME1 starts as a LISTVALUELOOKUP id whose VALUE is read, while
 * ACTUALNAME2 and ACTUALNAME4 are passed on as text. Each row is written back through
 * _ClzConnection.Update with ACTUALNAME3 copied unchanged, and the LISTVALUELOOKUP records read
 * for ACTUALNAME1 are deleted after every row has been updated.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataAccess;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Documents;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public void UpdateSubjectDocLinkShips()
        {
            // The WHERE on SUBJECT.SUBJECTTYPE makes this LEFT JOIN act as an inner join, so links
            // with no matching subject are not returned.
            string sql = "SELECT SUBJECTDOCUMENTLINK.*, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 8;";
            //look at each subject doc link and see if the actualnames are not null or empty.
            var res = _ClzConnection.Query(sql);
            // Deletion is deferred to after the loop, so a lookup shared by several links can
            // still be read for each of them.
            List<long> idsToRemove = new List<long>();
            if (res != null)
            {
                foreach (var r in res)
                {
                    // outname stays 0 when ACTUALNAME1 is empty or not numeric, and 0 later means
                    // there is nothing to delete for this row.
                    long outname = 0; var name1Value = "";
                    var names1 = (string)r.ACTUALNAME2 ?? "";var names2 = (string)r.ACTUALNAME4 ?? "";
                    // For example, an ACTUALNAME1 of "57" parses to 57, and the VALUE of lookup
                    // record 57 becomes name1Value.
                    if ((!string.IsNullOrEmpty(r.ACTUALNAME1)) && (long.TryParse(r.ACTUALNAME1, out outname)))
                    {
                        name1Value = GetRecord<LISTVALUELOOKUP>(outname).VALUE ?? "";
                    }

                    if (!string.IsNullOrEmpty(name1Value))
                    {
                        // The third argument matches the column being converted (1, 2 or 4); a
                        // null result leaves the column's old value in place.
                        long? outname2 = AddActualToNameLookups(name1Value, (int)ESubjectType.Ship, 1);
                        if (outname2 != null) r.ACTUALNAME1 = outname2.ToString();
                    }


                    if (!string.IsNullOrEmpty(names1))
                    {
                        long? outname3 = AddActualToNameLookups(names1, (int)ESubjectType.Ship, 2);
                        if (outname3.HasValue) r.ACTUALNAME2 = outname3.ToString();
                    }

                    if (!string.IsNullOrEmpty(names2))
                    {
                        long? outname4 = AddActualToNameLookups(names2, (int)ESubjectType.Ship, 4);
                        if (outname4.HasValue) r.ACTUALNAME4 = outname4.ToString();
                    }
                        



                    //ok we have the all the names. plug them in.
                    SUBJECTDOCUMENTLINK x = new SUBJECTDOCUMENTLINK
                    {
                        SUBJECTDOCUMENTID = r.SUBJECTDOCUMENTID,
                        DOCUMENTID = r.DOCUMENTID,
                        SUBJECTID = r.SUBJECTID,
                        ACTUALNAME1 = r.ACTUALNAME1,
                        ACTUALNAME2 = r.ACTUALNAME2,
                        ACTUALNAME3 = r.ACTUALNAME3,
                        ACTUALNAME4 = r.ACTUALNAME4,
                        COLNUMBER = r.COLNUMBER,
                        CREATEDBYID = r.CREATEDBYID,
                        CREATEDDATE = r.CREATEDDATE,
                        UPDATEDBYID = r.UPDATEDBYID,
                        UPDATEDDATE = r.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = r.ISPRINCIPALSUBJECT,
                        ROLECODE = r.ROLECODE,
                        ROLECODE2 = r.ROLECODE2,
                        DETAILLINEID = r.DETAILLINEID,
                        PAGE  = r.PAGE ,
                        LINE = r.LINE,
                    };
                    //now we update that record with the all the above data.
                    _ClzConnection.Update(x);
                    // Only ids parsed from ACTUALNAME1 are queued, and the Contains check keeps a
                    // shared id from being deleted twice.
                    if (outname != 0 && !idsToRemove.Contains(outname)){ idsToRemove.Add(outname);}

                }
                foreach(var i in idsToRemove)
                {
                    _ClzConnection.Delete<LISTVALUELOOKUP>(i);
                }



            }

        }
    }
}
