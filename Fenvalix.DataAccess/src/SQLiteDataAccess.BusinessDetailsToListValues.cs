/*
 * Rewrites the name columns of subject-document links for subjects of type 2. Numeric references
 * into the NAME1LOOKUP and NAME2LOOKUP tables become ids of list-value lookups built from the
 * looked-up name text. Each link row is read through a join with SUBJECT, its ACTUALNAME values
 * are converted one by one, and the whole row is written back with its other columns copied
 * unchanged. For two particular field types, the converted first name moves into ACTUALNAME4, and
 * ACTUALNAME1 takes its text from a DOCUMENTDETAILSCONTENT record, which is then deleted.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Conversion Methods

        public void ConvertBusinessDetailsToListValueLU()
        {
            // The WHERE test on SUBJECT makes the LEFT JOIN behave as an inner join, so links
            // without a matching subject row are skipped.
            string sqlBusinessDetails = "SELECT *, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 2;";
            IEnumerable<dynamic> recs = _ClzConnection.Query(sqlBusinessDetails);
            if (recs != null)
            {

                foreach (dynamic rec in recs)
                {
                    // fieldtype decides which info-type code the first name is filed under and
                    // whether the two special branches below run; zero or less sends it to the
                    // business-name code.
                    long fieldtype = HasInfoTypeField((long)rec.DOCUMENTID, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                    // Null columns become empty strings, so parsing below fails for them and they
                    // are written back as empty.
                    string otherdetail = rec.ACTUALNAME1 ?? "";
                    string otherdetail2 = rec.ACTUALNAME2 ?? "";
                    string otherdetail3 = rec.ACTUALNAME3 ?? "";
                    string otherdetail4 = rec.ACTUALNAME4 ?? "";
                    long idotherdetail = 0;
                    long idotherdetail2 = 0;
                    long idotherdetail3 = 0;
                    long idotherdetail4 = 0;
                    long iddocument = 0;

                    // Only a positive number is treated as a lookup id, and text or zero is kept
                    // as it was. For example, "17" naming a NAME1LOOKUP row with text X becomes
                    // the id returned for X, say 305, and is stored as "305".
                    if (long.TryParse(otherdetail, out idotherdetail))
                    {
                        if (idotherdetail > 0)
                        {
                            NAME1LOOKUP _item = GetRecord<NAME1LOOKUP>(idotherdetail);
                            if (_item != null)
                            {
                                if (fieldtype > 0)
                                {
                                    // GetValueOrDefault yields 0 when no id comes back, and a 0 id
                                    // makes the final row keep otherdetail, the original numeric
                                    // string.
                                    idotherdetail = AddListValueLookup(_item.NAMETEXT, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE).GetValueOrDefault();
                                    if (fieldtype == 50923311288518178 || fieldtype == 80465058912122584)
                                    {
                                        // For these two field types, the new id is carried to
                                        // ACTUALNAME4 and ACTUALNAME1 is emptied so the blocks
                                        // below can refill it.
                                        iddocument = idotherdetail;
                                        otherdetail = "";
                                        idotherdetail = 0;
                                    }
                                }
                                else
                                {
                                    idotherdetail = AddListValueLookup(_item.NAMETEXT, Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE).GetValueOrDefault();
                                }
                            }
                            else
                            {
                                // A reference to a missing lookup row is cleared rather than left
                                // as a number that points nowhere.
                                idotherdetail = 0;
                                otherdetail = string.Empty;
                            }
                        }
                    }

                    // This runs whether or not ACTUALNAME1 was numeric. When a matching content
                    // record exists, its value replaces the first name and the record is removed,
                    // so a second run finds nothing to move.
                    if (fieldtype == 50923311288518178)
                    {
                        DOCUMENTDETAILSCONTENT _item = GetFilteredRecords<DOCUMENTDETAILSCONTENT>(50923311288338354, "INFODESCCODE", (long)rec.SUBJECTDOCUMENTID, "SUBJECTDOCUMENTID").FirstOrDefault();
                        if (_item != null)
                        {
                            otherdetail = _item.VALUE;
                            _ClzConnection.Delete(_item);
                        }
                    }

                    if (fieldtype == 80465058912122584)
                    {
                        DOCUMENTDETAILSCONTENT _item = GetFilteredRecords<DOCUMENTDETAILSCONTENT>(80465058911700374, "INFODESCCODE", (long)rec.SUBJECTDOCUMENTID, "SUBJECTDOCUMENTID").FirstOrDefault();
                        if (_item != null)
                        {
                            otherdetail = _item.VALUE;
                            _ClzConnection.Delete(_item);
                        }
                    }

                    // The second name follows the same rule against NAME2LOOKUP but is always
                    // filed under the owner-name code.
                    if (long.TryParse(otherdetail2, out idotherdetail2))
                    {
                        if (idotherdetail2 > 0)
                        {
                            NAME2LOOKUP _item = GetRecord<NAME2LOOKUP>(idotherdetail2);
                            if (_item != null)
                            {
                                idotherdetail2 = AddListValueLookup(_item.NAMETEXT, Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE).GetValueOrDefault();
                            }
                            else
                            {
                                idotherdetail2 = 0;
                                otherdetail2 = string.Empty;
                            }
                        }
                    }

                    // ACTUALNAME3 is never converted, since idotherdetail3 stays 0, so it is
                    // written back unchanged; ACTUALNAME4 changes only when iddocument was set.
                    SUBJECTDOCUMENTLINK link = new SUBJECTDOCUMENTLINK()
                    {
                        SUBJECTDOCUMENTID = rec.SUBJECTDOCUMENTID,
                        DOCUMENTID = rec.DOCUMENTID,
                        SUBJECTID = rec.SUBJECTID,
                        ACTUALNAME1 = idotherdetail > 0 ? idotherdetail.ToString() : otherdetail,
                        ACTUALNAME2 = idotherdetail2 > 0 ? idotherdetail2.ToString() : otherdetail2,
                        ACTUALNAME3 = idotherdetail3 > 0 ? idotherdetail3.ToString() : otherdetail3,
                        ACTUALNAME4 = iddocument > 0 ? iddocument.ToString() : otherdetail4,
                        COLNUMBER = rec.COLNUMBER,
                        CREATEDBYID = rec.CREATEDBYID,
                        CREATEDDATE = rec.CREATEDDATE,
                        UPDATEDBYID = rec.UPDATEDBYID,
                        UPDATEDDATE = rec.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = rec.ISPRINCIPALSUBJECT,
                        ROLECODE = rec.ROLECODE,
                        ROLECODE2 = rec.ROLECODE2,
                        DETAILLINEID = rec.DETAILLINEID,
                        PAGE = rec.PAGE,
                        LINE = rec.LINE
                    };
                    // Update writes every column of the row, which is why all of them are copied
                    // from the query result.
                    _ClzConnection.Update(link);
                }
            }
        }

        #endregion
    }
}
