/*
 * Counts how often one list value is referenced across the database, so a caller can see whether
 * the value is still in use. One method runs a series of parameterised Dapper queries on the
 * class's shared connection and adds up the number of rows each returns. Three queries run for
 * every info type code. A switch on the code then adds document, subject-document link or subject
 * counts that apply only to certain codes.
 */
using Dapper;
using Devart.Data.SQLite;
using System.Data.Common;
using System.Linq;
using Fenvalix.Models;
using System;
using System.Windows;
using Fenvalix.Common;


namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Configuration Methods
        #region Delete Methods

        /// <summary>
        /// Returns a sum of row counts, not a count of distinct documents, so a document found by
        /// two queries is counted twice. Example: the value appears in 2 common-content rows, 1
        /// detail document and 0 source fields, the code is the sub-event code, and 3 documents
        /// name it as sub-event; the result is 2+1+0+3 = 6. If nothing matches, the result is 0.
        /// </summary>
        public long GetListValueUsageCount(long infoTypeCode, string listValueID)
        {
            string sql;
            long count = 0;

            // Counts raw matching rows, so a document with the value in two common-content rows
            // adds 2.
            sql = "SELECT dc.DOCUMENTID AS DOCUMENTID FROM DOCUMENTCOMMONCONTENT dc WHERE INFOTYPECODE = @ITCode AND VALUE = @LV;";

            var documentCommonID = _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID });
            count = count + documentCommonID.Count();

            // Detail content belongs to subject-document links, so the join maps each match back
            // to its document. DISTINCT makes a document count once here, even if several of its
            // subjects hold the value.
            sql = "SELECT DISTINCT sdl.DOCUMENTID AS DOCUMENTID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID WHERE dd.INFOTYPECODE = @ITCode AND dd.VALUE = @LV;";

            var detailDocumentID = (from dd in _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID })
                                    select dd).ToList();
            if (detailDocumentID != null)
            {
                count = count + detailDocumentID.Count();
            }

            // Source fields use FIELDVALUE rather than VALUE for the stored list value.
            sql = "SELECT sc.SOURCEID AS SOURCEID FROM SOURCEFIELDCONTENT sc WHERE INFOTYPECODE = @ITCode AND FIELDVALUE = @LV;";

            var sourceID = (from s in _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID })
                            select s).ToList();

            if (sourceID != null)
            {
                count = count + sourceID.Count();
            }

            // This query and the venue query below run for every code, but their counts are added
            // only in the matching cases of the switch.
            sql = "SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE SUBEVENTID = @LV;";

            var eventDocumentID = _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID });

            // One document is returned once even if both venue columns hold the value, because the
            // OR matches a single row.
            sql = "SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE (VENUENAME1ID = @LV OR VENUENAME2ID = @LV);";

            var venueDocumentID = _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID });

            // Chooses which column of the document or subject-document link stores this kind of
            // value. Codes with no case add nothing here.
            switch (infoTypeCode)
            {
                case Constants.DOC_SUBEVENTID_INFOTYPECODE:
                    if (eventDocumentID != null)
                    {
                        count = count + eventDocumentID.Count();
                    }
                    break;
                case Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE:
                case Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE:
                case Constants.SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE:
                    if (venueDocumentID != null)
                    {
                        count = count + venueDocumentID.Count();
                    }
                    break;
                case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                    // GROUP BY DOCUMENTID counts each document once, however many of its links
                    // carry the name in ACTUALNAME1.
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME1 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate1 = (from as1 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as1).ToList();

                    if (associate1 != null)
                    {
                        count = count + associate1.Count();
                    }
                    break;
                // This combined code may be stored in either ACTUALNAME1 or ACTUALNAME4, so both
                // columns are counted separately.
                case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME1 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate1And4 = (from as1 in _ClzConnection.Query(sql, new { LV = listValueID })
                                          select as1).ToList();

                    if (associate1And4 != null)
                    {
                        count = count + associate1And4.Count();
                    }

                    // A document with the value in ACTUALNAME1 on one link and in ACTUALNAME4 on
                    // another adds 1 in each query, 2 in total.
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME4 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate4And1 = (from as4 in _ClzConnection.Query(sql, new { LV = listValueID })
                                          select as4).ToList();

                    if (associate4And1 != null)
                    {
                        count = count + associate4And1.Count();
                    }
                    break;
                case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                    // Owner, registration and maker values are matched in ACTUALNAME2.
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME2 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate2 = (from as2 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as2).ToList();

                    if (associate2 != null)
                    {
                        count = count + associate2.Count();
                    }
                    break;
                case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                    // Street and original-owner values are matched in ACTUALNAME3.
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME3 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate3 = (from as3 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as3).ToList();

                    if (associate3 != null)
                    {
                        count = count + associate3.Count();
                    }
                    break;
                case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                    // Current-owner and ship-owner values are matched in ACTUALNAME4.
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME4 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate4 = (from as4 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as4).ToList();

                    if (associate4 != null)
                    {
                        count = count + associate4.Count();
                    }
                    break;
                default:
                    break;
            }

            // A separate switch so that type codes can add subjects whose entity type is this
            // value, on top of anything the first switch added.
            switch (infoTypeCode)
            {
                case Constants.SUBJ_SHIPTYPE_INFOTYPECODE:
                case Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE:
                case Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE:
                case Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE:
                    // Counts subjects, not documents, so the total mixes both kinds of reference.
                    sql = "SELECT s.SUBJECTID as SUBJECTID FROM SUBJECT s WHERE ENTITYTYPEID = @LV;";

                    var subjectCount = (from s in _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID })
                                        select s).ToList();

                    if (subjectCount != null)
                    {
                        count = count + subjectCount.Count();
                    }

                    break;
                default:
                    break;
            }

            // Any non-zero result means at least one reference to the value was found.
            return count;
        }

        #endregion
        #endregion
    }
}
