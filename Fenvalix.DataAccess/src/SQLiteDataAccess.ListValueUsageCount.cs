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
        /// Returns the total number of rows that reference listValueID under infoTypeCode, summed
        /// across every source below; zero means no reference was found in any of them.
        /// </summary>
        public long GetListValueUsageCount(long infoTypeCode, string listValueID)
        {
            string sql;
            long count = 0;

            sql = "SELECT dc.DOCUMENTID AS DOCUMENTID FROM DOCUMENTCOMMONCONTENT dc WHERE INFOTYPECODE = @ITCode AND VALUE = @LV;";

            var documentCommonID = _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID });
            // Every matching content row is counted, so one document holding the value in several
            // rows adds several to the total.
            count = count + documentCommonID.Count();

            // DISTINCT counts each linked document once, even when several detail rows of that
            // document hold the value.
            sql = "SELECT DISTINCT sdl.DOCUMENTID AS DOCUMENTID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID WHERE dd.INFOTYPECODE = @ITCode AND dd.VALUE = @LV;";

            var detailDocumentID = (from dd in _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID })
                                    select dd).ToList();
            if (detailDocumentID != null)
            {
                count = count + detailDocumentID.Count();
            }

            // Every matching source field row is counted, so a source using the value in several
            // fields adds each of them.
            sql = "SELECT sc.SOURCEID AS SOURCEID FROM SOURCEFIELDCONTENT sc WHERE INFOTYPECODE = @ITCode AND FIELDVALUE = @LV;";

            var sourceID = (from s in _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID })
                            select s).ToList();

            if (sourceID != null)
            {
                count = count + sourceID.Count();
            }

            sql = "SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE SUBEVENTID = @LV;";

            // The query is only run here; its rows are read when the event case calls Count() on
            // them.
            var eventDocumentID = _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID });

            // A document is returned once even when both venue columns hold the value, because the
            // OR matches a single row.
            sql = "SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE (VENUENAME1ID = @LV OR VENUENAME2ID = @LV);";

            var venueDocumentID = _ClzConnection.Query(sql, new { ITCode = infoTypeCode, LV = listValueID });

            // Event and venue rows were fetched for every code, but only the matching case below
            // adds them; for any other code those results are never counted.
            switch (infoTypeCode)
            {
                case 110946717861716070L:
                    if (eventDocumentID != null)
                    {
                        count = count + eventDocumentID.Count();
                    }
                    break;
                case 50922524714527011L:
                case 50922524721152629L:
                case 80956340184419648L:
                    if (venueDocumentID != null)
                    {
                        count = count + venueDocumentID.Count();
                    }
                    break;
                case 50922524721169605L:
                case 50922524721245718L:
                case 200583198874438432L:
                case 256397323669853457L:
                    // GROUP BY yields one row per document, so several subject links in the same
                    // document add only one to the total.
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME1 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate1 = (from as1 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as1).ToList();

                    if (associate1 != null)
                    {
                        count = count + associate1.Count();
                    }
                    break;
                // This code checks two name columns, so a document whose ACTUALNAME1 and
                // ACTUALNAME4 both hold the value is counted once by each query.
                case 79695149254341597L:
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME1 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate1And4 = (from as1 in _ClzConnection.Query(sql, new { LV = listValueID })
                                          select as1).ToList();

                    if (associate1And4 != null)
                    {
                        count = count + associate1And4.Count();
                    }

                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME4 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate4And1 = (from as4 in _ClzConnection.Query(sql, new { LV = listValueID })
                                          select as4).ToList();

                    if (associate4And1 != null)
                    {
                        count = count + associate4And1.Count();
                    }
                    break;
                case 50922524721797043L:
                case 200732512290985530L:
                case 200732604127353960L:
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME2 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate2 = (from as2 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as2).ToList();

                    if (associate2 != null)
                    {
                        count = count + associate2.Count();
                    }
                    break;
                case 50922524714161339L:
                case 200732625134553461L:
                    sql = "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME3 = @LV GROUP BY sdl.DOCUMENTID;";

                    var associate3 = (from as3 in _ClzConnection.Query(sql, new { LV = listValueID })
                                      select as3).ToList();

                    if (associate3 != null)
                    {
                        count = count + associate3.Count();
                    }
                    break;
                case 200732657043759779L:
                case 204042399644568900L:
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

            // This is a separate switch, so the subject count is added independently of whatever
            // the first switch already added.
            switch (infoTypeCode)
            {
                case 200729387923433806L:
                case 200729414757766841L:
                case 200729335670194580L:
                case 200729218838089937L:
                    // Each subject whose entity type is this value is counted, whether or not it
                    // is linked to any document.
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

            return count;
        }

        #endregion
        #endregion
    }
}
