/*
 * Rewrites the name columns of document links for subjects of type 8, replacing numeric
 * name-lookup ids with list-value lookup ids. Each linked row is read through _ClzConnection. Its
 * ACTUALNAME1, 2 and 4 values are resolved against the NAME1LOOKUP, NAME2LOOKUP and NAME4LOOKUP
 * records. Each text found is registered through AddListValueLookup under an info-type code, and
 * the rebuilt row is written back with Update.
 */
using Fenvalix.Common;
using Fenvalix.Models;

using Dapper;

using Devart.Data.SQLite;

using Microsoft.Win32;

using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Collections.Generic;
using System.Data.Common;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public void ConvertShipDetailsToListValueLU()
        {
            // The WHERE test on a SUBJECT column drops rows the LEFT JOIN left unmatched, so only
            // links to a subject of type 8 are returned.
            var sql = "SELECT *, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK " +
                      "LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID " +
                      "WHERE SUBJECT.SUBJECTTYPE = 8;";
            
            var results = _ClzConnection.Query(sql);

            if (results != null)
            {
                foreach (var item in results)
                {
                    // A positive result picks the business/ship/building name code for ACTUALNAME1
                    // below; zero or less picks the ship-name IR code.
                    long hasInfoType = HasInfoTypeField((long)item.DOCUMENTID, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);

                    // Null columns become empty strings, so TryParse and the fallback in the
                    // rebuilt link always get a string.
                    string name1 = item.ACTUALNAME1 ?? "";
                    string name2 = item.ACTUALNAME2 ?? "";
                    string name3 = item.ACTUALNAME3 ?? "";
                    string name4 = item.ACTUALNAME4 ?? "";

                    //Set these = 0 by default
                    long val1 = 0;
                    long val2 = 0;
                    long val3 = 0;
                    long val4 = 0;

                    // Non-numeric text leaves the value at 0 and the text is kept as read. For
                    // example, "ABC" gives 0, while "12" gives 12 and is looked up. ACTUALNAME3 is
                    // never parsed, so it is written back unchanged.
                    long.TryParse(name1, out val1);
                    long.TryParse(name2, out val2);
                    long.TryParse(name4, out val4);

                    if (val1 > 0)
                    {
                        // A null record means the stored id has no lookup row, and the branch
                        // below clears that name.
                        NAME1LOOKUP lookup1 = GetRecord<NAME1LOOKUP>(val1);
                        if (lookup1 != null)
                        {
                            if (hasInfoType > 0)
                            {
                                // GetValueOrDefault turns a null id into 0. For example, with val1
                                // = 12, a found record and a null result, val1 becomes 0 and
                                // ACTUALNAME1 is written back as "12".
                                val1 = AddListValueLookup(lookup1.NAMETEXT, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE).GetValueOrDefault();
                            }
                            else
                            {
                                val1 = AddListValueLookup(lookup1.NAMETEXT, Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE).GetValueOrDefault();
                            }
                        }
                        else
                        {
                            // Clearing the text makes the rebuilt link store an empty string
                            // instead of the dangling id.
                            name1 = string.Empty;
                            val1 = 0;
                        }
                    }
                    if (val2 > 0)
                    {
                        NAME2LOOKUP lookup2 = GetRecord<NAME2LOOKUP>(val2);
                        if (lookup2 != null)
                        {
                            val2 = AddListValueLookup(lookup2.NAMETEXT, Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            name2 = string.Empty;
                            val2 = 0;
                        }
                    }
                    if (val4 > 0)
                    {
                        NAME4LOOKUP lookup4 = GetRecord<NAME4LOOKUP>(val4);
                        if (lookup4 != null)
                        {
                            val4 = AddListValueLookup(lookup4.NAMETEXT, Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            name4 = string.Empty;
                            val4 = 0;
                        }
                    }

                    // A positive value is stored as the new id in text form; otherwise the
                    // possibly cleared original string is kept. All other columns are copied as
                    // read.
                    SUBJECTDOCUMENTLINK link = new SUBJECTDOCUMENTLINK
                    {
                        SUBJECTDOCUMENTID = item.SUBJECTDOCUMENTID,
                        DOCUMENTID = item.DOCUMENTID,
                        SUBJECTID = item.SUBJECTID,
                        ACTUALNAME1 = (val1 > 0) ? val1.ToString() : name1,
                        ACTUALNAME2 = (val2 > 0) ? val2.ToString() : name2,
                        ACTUALNAME3 = (val3 > 0) ? val3.ToString() : name3,
                        ACTUALNAME4 = (val4 > 0) ? val4.ToString() : name4,
                        COLNUMBER = item.COLNUMBER,
                        CREATEDBYID = item.CREATEDBYID,
                        CREATEDDATE = item.CREATEDDATE,
                        UPDATEDBYID = item.UPDATEDBYID,
                        UPDATEDDATE = item.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = item.ISPRINCIPALSUBJECT,
                        ROLECODE = item.ROLECODE,
                        ROLECODE2 = item.ROLECODE2,
                        DETAILLINEID = item.DETAILLINEID,
                        PAGE = item.PAGE,
                        LINE = item.LINE
                    };

                    // Each row is written back on its own as the loop goes, and the result of
                    // Update is discarded.
                    _ = _ClzConnection.Update(link);
                }
            }
        }
    }
}
