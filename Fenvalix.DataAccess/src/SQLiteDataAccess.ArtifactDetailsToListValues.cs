/*
 * Rewrites the four actual-name columns of subject-document links whose subject has type 16,
 * replacing numeric references into the NAME1LOOKUP to NAME4LOOKUP tables with ids returned by
 * AddListValueLookup. Each link row is read through Dapper as a dynamic record. Each name column
 * that parses to a positive number is resolved through GetRecord, its NAMETEXT is registered under
 * an info-type code chosen per column, and the resulting id is stored as text. A new
 * SUBJECTDOCUMENTLINK is then built from the row and passed to Update. Non-numeric name text
 * passes through unchanged.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public void ConvertArtifactDetailsToListValueLU()
        {
            // The WHERE test on SUBJECT.SUBJECTTYPE drops links with no matching subject, because
            // their joined columns are NULL and NULL = 16 is not true, so only links to type-16
            // subjects come back.
            string sql = "SELECT *, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 16;";
            var links = _ClzConnection.Query(sql);
            if (links != null)
            {
                foreach (var link in links)
                {
                    // Only the sign of this value is used, to pick the info-type code for name 1;
                    // despite its name it is not the link's DOCUMENTID.
                    var documentId = (long)HasInfoTypeField((long)link.DOCUMENTID, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                    // Null columns become empty strings, so TryParse fails cleanly and the column
                    // is written back as empty text.
                    string string1 = link.ACTUALNAME1 ?? "";
                    string string2 = link.ACTUALNAME2 ?? "";
                    string string3 = link.ACTUALNAME3 ?? "";
                    string string4 = link.ACTUALNAME4 ?? "";
                    long id1 = 0;
                    long id2 = 0;
                    long id3 = 0;
                    long id4 = 0;

                    // update actual name 1
                    if (long.TryParse(string1, out id1) && id1 > 0)
                    {
                        // This block runs only when the text is a positive integer; text such as
                        // "Smith", "0" or "-3" skips it and is kept as is.
                        NAME1LOOKUP name1;
                        name1 = GetRecord<NAME1LOOKUP>(id1);
                        if (name1 != null)
                        {
                            // Example: ACTUALNAME1 is "42" and NAME1LOOKUP row 42 exists; if
                            // AddListValueLookup returns 7, id1 becomes 7 and the column is saved
                            // as "7". If the call returns null, id1 becomes 0, so the original
                            // "42" is written back.
                            if(documentId > 0)
                                id1 = AddListValueLookup(name1.NAMETEXT, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE).GetValueOrDefault();
                            else
                                id1 = AddListValueLookup(name1.NAMETEXT, Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            // A number with no matching lookup row clears the column, so the link
                            // is saved with an empty name.
                            string1 = String.Empty;
                            id1 = 0;
                        }
                    }

                    // update actual name 2
                    if (long.TryParse(string2, out id2) && id2 > 0)
                    {
                        NAME2LOOKUP name2;
                        name2 = GetRecord<NAME2LOOKUP>(id2);
                        if (name2 != null)
                        {
                            // Names 2, 3 and 4 each always use one fixed info-type code, unlike
                            // name 1, whose code depends on documentId.
                            id2 = AddListValueLookup(name2.NAMETEXT, Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            string2 = String.Empty;
                            id2 = 0;
                        }
                    }

                    // update actual name 3
                    if (long.TryParse(string3, out id3) && id3 > 0)
                    {
                        NAME3LOOKUP name3;
                        name3 = GetRecord<NAME3LOOKUP>(id3);
                        if (name3 != null)
                        {
                            id3 = AddListValueLookup(name3.NAMETEXT, Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            string3 = String.Empty;
                            id3 = 0;
                        }

                    }
                    // update actual name 4
                    if (long.TryParse(string4, out id4) && id4 > 0)
                    {
                        NAME4LOOKUP name4;
                        name4 = GetRecord<NAME4LOOKUP>(id4);
                        if (name4 != null)
                        {
                            id4 = AddListValueLookup(name4.NAMETEXT, Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            string4 = String.Empty;
                            id4 = 0;
                        }
                    }
                    // Only the columns assigned below carry over from the dynamic row into the
                    // record passed to Update.
                    SUBJECTDOCUMENTLINK rec = new SUBJECTDOCUMENTLINK();
                    rec.SUBJECTDOCUMENTID = link.SUBJECTDOCUMENTID;
                    rec.DOCUMENTID = link.DOCUMENTID;
                    rec.SUBJECTID = link.SUBJECTID;
                    // A positive new id wins; otherwise the original or cleared text is kept.
                    rec.ACTUALNAME1 = id1 > 0 ? id1.ToString() : string1;
                    rec.ACTUALNAME2 = id2 > 0 ? id2.ToString() : string2;
                    rec.ACTUALNAME3 = id3 > 0 ? id3.ToString() : string3;
                    rec.ACTUALNAME4 = id4 > 0 ? id4.ToString() : string4;
                    rec.COLNUMBER = link.COLNUMBER;
                    rec.CREATEDBYID = link.CREATEDBYID;
                    rec.CREATEDDATE = link.CREATEDDATE;
                    rec.UPDATEDBYID = link.UPDATEDBYID;
                    rec.UPDATEDDATE = link.UPDATEDDATE;
                    rec.ISPRINCIPALSUBJECT = link.ISPRINCIPALSUBJECT;
                    rec.ROLECODE = link.ROLECODE;
                    rec.ROLECODE2 = link.ROLECODE2;
                    rec.DETAILLINEID = link.DETAILLINEID;
                    rec.PAGE = link.PAGE;
                    rec.LINE = link.LINE;

                    var linkrecord = rec;
                    // Each link is written back on its own, with one Update per row as the loop
                    // runs.
                    _ClzConnection.Update(linkrecord);
                }
            }
        }
    }
}
