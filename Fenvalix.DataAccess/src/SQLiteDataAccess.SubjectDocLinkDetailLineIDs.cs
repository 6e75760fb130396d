/*
 * Renumbers DETAILLINEID in SUBJECTDOCUMENTLINK so each document's links run 1, 2, 3… in the order
 * the query returns them. Only rows whose stored number differs are written back; for example, a
 * document whose rows hold 1, 3, 4 gets its second and third rows set to 2 and 3.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;


namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// 按文档重新编排SUBJECTDOCUMENTLINK的DETAILLINEID
        /// </summary>
        public void UpdateSubjectDocLinkDetailLineIDs()
        {
            // Sorting by DOCUMENTID keeps each document's rows together, so a single pass with one
            // running counter can number them.
            string sQuery = "SELECT SUBJECTDOCUMENTLINK.* FROM SUBJECTDOCUMENTLINK ORDER BY SUBJECTDOCUMENTLINK.DOCUMENTID";
            var rt = _ClzConnection.Query(sQuery);

            long iCurrLine = 1;
            // Starts at zero so the first row with a positive DOCUMENTID counts as a new document
            // and resets the counter.
            long iCurrDocument = 0;


            foreach (var dt in rt)
            {
                bool bNeedUpdate = false;

                // A larger DOCUMENTID means a new group has begun, so numbering restarts at 1.
                if (dt.DOCUMENTID > iCurrDocument)
                {
                    iCurrLine = 1;
                    bNeedUpdate = false;
                    iCurrDocument = dt.DOCUMENTID;

                    if ((long)dt.DETAILLINEID != iCurrLine)
                    {
                        bNeedUpdate = true;
                    }
                }
                else
                {
                    if ((long)dt.DETAILLINEID != iCurrLine)
                    {
                        bNeedUpdate = true;
                    }
                }

                //如果需要，更新
                if (bNeedUpdate)
                {
                    // Every column is copied from the row read, so only DETAILLINEID differs from
                    // the stored values.
                    SUBJECTDOCUMENTLINK did = new SUBJECTDOCUMENTLINK
                    {
                        SUBJECTDOCUMENTID = dt.SUBJECTDOCUMENTID,
                        DOCUMENTID = dt.DOCUMENTID,
                        SUBJECTID = dt.SUBJECTID,
                        ACTUALNAME1 = dt.ACTUALNAME1,
                        ACTUALNAME2 = dt.ACTUALNAME2,
                        ACTUALNAME3 = dt.ACTUALNAME3,
                        ACTUALNAME4 = dt.ACTUALNAME4,
                        COLNUMBER = dt.COLNUMBER,
                        CREATEDBYID = dt.CREATEDBYID,
                        CREATEDDATE = dt.CREATEDDATE,
                        UPDATEDBYID = dt.UPDATEDBYID,
                        UPDATEDDATE = dt.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = dt.ISPRINCIPALSUBJECT,
                        ROLECODE = dt.ROLECODE,
                        ROLECODE2 = dt.ROLECODE2,
                        DETAILLINEID = iCurrLine,
                        PAGE = dt.PAGE,
                        LINE = dt.LINE
                    };

                    // The counter still advances after this, even when nothing was written, so the
                    // next row expects the following number.
                    _ClzConnection.Update(did);
                }
                //所有处理后，行加一
                iCurrLine++;
            }
        }
    }
}
