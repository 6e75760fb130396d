/*
 * Builds the rows of a sync grid for one record type. Each record in the local database is
 * left-joined to its EXTERNALSYNC row for one sync file. A switch picks one SQL text per record
 * type, and the query binds the sync file id as @SYNCFILEID. Each dynamic Dapper row is then
 * mapped into a DTMGridModel, with missing values replaced by zero or an empty string. Every query
 * returns the same column aliases, so one mapping loop serves all record types.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Windows;
using System.Data.SqlClient;
using System.Collections;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
    /// <summary>
    /// Returns null rather than an empty list when recType matches no case. In that case sql stays
    /// empty and no query runs.
    /// </summary>
    public IEnumerable<DTMGridModel> GetDTMGridWithSync(ESyncType recType, long syncFileID, EFileInterfaceType fileType, bool isOtherFile, bool useSourceTitle = false)
        {
            var sql = "";

            switch (recType)
            {
                case ESyncType.Person:
                    // For the Fenvalix file type, subjects of every SUBJECTTYPE are listed, and
                    // Name2 is built only for type 1 (other types get ''). For any other file
                    // type, the WHERE clause keeps only type 1 subjects.
                    if (fileType == EFileInterfaceType.Fenvalix)
                    {
                        // The sync conditions sit in the ON clause, not in WHERE, so a subject
                        // with no matching sync row still appears, with every SY column null.
                        // GROUP BY SUBJECTID keeps one row per subject. Name2 joins N2, N4 and N3:
                        // for example "John", "Q" and "Smith" give "John Q, Smith", and all three
                        // null give " , ".
                        sql = "SELECT 0 AS IsSelected, N1.NAMETEXT AS Name1, SY.*, (CASE SUBJ.SUBJECTTYPE WHEN 1 THEN (IFNULL(N2.NAMETEXT,'') || ' ' || IFNULL(N4.NAMETEXT,'') || ', ' || IFNULL(N3.NAMETEXT,'')) ELSE '' END) AS Name2, SUBJ.SUBJECTID AS ID, SUBJ.ALTERNATEID AS ALTID, SUBJ.FSFTID AS FSFTID, SUBJ.UIDLIST AS SUBJUIDLIST, '' as Name1a,  SUBJ.EVENT1DATE As Evt1Date, SUBJ.EVENT2DATE as Evt2Date, SUBJ.EVENT3DATE as Evt3Date, SUBJ.EVENT1LOCATION As Evt1Loc, SUBJ.EVENT2LOCATION as Evt2Loc, SUBJ.EVENT3LOCATION as Evt3Loc FROM SUBJECT SUBJ LEFT JOIN NAME1LOOKUP N1 ON(SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID) LEFT JOIN NAME2LOOKUP N2 ON(SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID) LEFT JOIN NAME3LOOKUP N3 ON(SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID) LEFT JOIN NAME4LOOKUP N4 ON(SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID) LEFT JOIN EXTERNALSYNC SY ON(SUBJ.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @SYNCFILEID) GROUP BY SUBJ.SUBJECTID; ";

                    }
                    else
                    {
                        // Same columns as the Fenvalix query, but Name2 is built for every row,
                        // since the WHERE clause already restricts rows to subject type 1.
                        sql = "SELECT 0 AS IsSelected, N1.NAMETEXT AS Name1, SY.*, IFNULL(N2.NAMETEXT,'') || ' ' || IFNULL(N4.NAMETEXT,'') || ', ' || IFNULL(N3.NAMETEXT,'') AS Name2, SUBJ.SUBJECTID as ID, SUBJ.ALTERNATEID AS ALTID, SUBJ.FSFTID AS FSFTID, SUBJ.UIDLIST AS SUBJUIDLIST, '' as Name1a,  SUBJ.EVENT1DATE As Evt1Date, SUBJ.EVENT2DATE as Evt2Date, SUBJ.EVENT3DATE as Evt3Date, SUBJ.EVENT1LOCATION As Evt1Loc, SUBJ.EVENT2LOCATION as Evt2Loc, SUBJ.EVENT3LOCATION as Evt3Loc FROM SUBJECT SUBJ LEFT JOIN NAME1LOOKUP N1 ON(SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID) LEFT JOIN NAME2LOOKUP N2 ON(SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID) LEFT JOIN NAME3LOOKUP N3 ON(SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID) LEFT JOIN NAME4LOOKUP N4 ON(SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID) LEFT JOIN EXTERNALSYNC SY ON(SUBJ.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @SYNCFILEID) WHERE SUBJ.SUBJECTTYPE = 1 GROUP BY SUBJ.SUBJECTID; ";
                    }
                    break;

                case ESyncType.Source:
                    // useSourceTitle swaps the fallback order. Name1 prefers the title and falls
                    // back to the label, while Name1a does the reverse. The else branch prefers
                    // the label for Name1. Both queries drop sources whose SOURCEID is zero or
                    // less.
                    if (useSourceTitle)
                    {
                        sql = "SELECT 0 AS IsSelected, IFNULL(SRC.SOURCETITLE,SRC.SOURCELABEL) AS Name1, SY.*, '' AS Name2, SRC.SOURCEID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, IFNULL(SRC.SOURCELABEL,SRC.SOURCETITLE) as Name1a,  '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM SOURCE SRC LEFT JOIN EXTERNALSYNC SY ON(SRC.SOURCEID = SY.CLOOZID AND SY.CLOOZRECTYPE = 2 AND SY.SYNCFILEID = @SYNCFILEID) WHERE SRC.SOURCEID > 0;";
                    }
                    else
                    {
                        sql = "SELECT 0 AS IsSelected, IFNULL(SRC.SOURCELABEL,SRC.SOURCETITLE) AS Name1, SY.*, '' AS Name2, SRC.SOURCEID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, IFNULL(SRC.SOURCETITLE,SRC.SOURCELABEL) as Name1a,  '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM SOURCE SRC LEFT JOIN EXTERNALSYNC SY ON(SRC.SOURCEID = SY.CLOOZID AND SY.CLOOZRECTYPE = 2 AND SY.SYNCFILEID = @SYNCFILEID) WHERE SRC.SOURCEID > 0;";
                    }
                    break;

                case ESyncType.Project:
                    // Projects are matched to sync rows of record type 12, with no row filter, so
                    // every project is listed.
                    sql = "SELECT 0 AS IsSelected, PROJ.TITLE AS Name1, SY.*, '' AS Name2, PROJ.PROJECTID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, '' as Name1a,  '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM PROJECT PROJ LEFT JOIN EXTERNALSYNC SY ON(PROJ.PROJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 12 AND SY.SYNCFILEID = @SYNCFILEID); ";
                    break;

                case ESyncType.Objective:
                    // Research objectives use sync record type 13, and every objective is listed.
                    sql = "SELECT 0 AS IsSelected, OBJ.TITLE AS Name1, SY.*, '' AS Name2, OBJ.RESEARCHOBJECTIVEID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, '' as Name1a,  '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM RESEARCHOBJECTIVE OBJ LEFT JOIN EXTERNALSYNC SY ON(OBJ.RESEARCHOBJECTIVEID = SY.CLOOZID AND SY.CLOOZRECTYPE = 13 AND SY.SYNCFILEID = @SYNCFILEID); ";
                    break;

                case ESyncType.Task:
                    // Research tasks use sync record type 14, and every task is listed.
                    sql = "SELECT 0 AS IsSelected, TASK.TITLE AS Name1, SY.*, '' AS Name2, TASK.TASKID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, '' as Name1a,  '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM RESEARCHTASK TASK LEFT JOIN EXTERNALSYNC SY ON(TASK.TASKID = SY.CLOOZID AND SY.CLOOZRECTYPE = 14 AND SY.SYNCFILEID = @SYNCFILEID); ";
                    break;

                case ESyncType.Repository:
                    // Repositories use sync record type 5. Only repositories with an id above zero
                    // are listed.
                    sql = "SELECT 0 AS IsSelected, REPOS.REPOSITORYNAME AS Name1, SY.*, '' AS Name2, REPOS.REPOSITORYID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, '' as Name1a,  '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM REPOSITORY REPOS LEFT JOIN EXTERNALSYNC SY ON(REPOS.REPOSITORYID = SY.CLOOZID AND SY.CLOOZRECTYPE = 5 AND SY.SYNCFILEID = @SYNCFILEID) WHERE REPOS.REPOSITORYID > 0;";
                    break;

                case ESyncType.Document:
                    // Documents use sync record type 3. Name2 reads as year, event type name, ";
                    // ", place summary, for example "1850 Birth; Ohio", with each null part turned
                    // into ''. GROUP BY DOCUMENTID keeps one row per document even if the lookup
                    // joins repeat.
                    sql = "SELECT 0 AS IsSelected, IFNULL(TMP.TITLE,'') AS Name1, SY.*, IFNULL(DOC.YEAR,'') || ' ' || IFNULL(EVTLU.EVENTTYPENAME,'') || '; ' || IFNULL(DOC.PLACESUMMARY,'') AS Name2, DOC.DOCUMENTID as ID, '' AS ALTID, '' AS FSFTID, '' AS SUBJUIDLIST, '' as Name1a, '' As Evt1Date, '' as Evt2Date, '' as Evt3Date, '' As Evt1Loc, '' as Evt2Loc, '' as Evt3Loc FROM DOCUMENT DOC LEFT JOIN EXTERNALSYNC SY ON(DOC.DOCUMENTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 3 AND SY.SYNCFILEID = @SYNCFILEID) LEFT JOIN EVENTTYPELOOKUP EVTLU ON(DOC.EVENTTYPECODE = EVTLU.EVENTTYPECODE) LEFT JOIN TEMPLATE TMP ON(DOC.TEMPLATECODE = TMP.TEMPLATECODE) GROUP BY DOC.DOCUMENTID;";
                    break;

            }

            // An empty string here means no case matched, which leads to the null return at the
            // end.
            if (!string.IsNullOrEmpty(sql))
            {
                if (isOtherFile)
                {
                    // Rows for another file are looked up under SYNCFILEID -1, whatever id the
                    // caller passed. The change affects only this local parameter.
                    syncFileID = -1;
                }

                // The non-generic Dapper Query returns dynamic rows. The anonymous object supplies
                // @SYNCFILEID to the ON clause of every query.
                var ret = _ClzConnection.Query(sql, new { SYNCFILEID = syncFileID });

                var x = new List<DTMGridModel>();
                foreach (var xx in ret)
                {
                    // IsSelected is always 0 in the SQL, so every row starts unselected. SY
                    // columns are null whenever no sync row matched, which is why each one falls
                    // back to 0 or "". The CREATED and UPDATED values are copied without a
                    // default.
                    var n = new DTMGridModel()
                    {
                        IsSelected = !(xx.IsSelected == 0),
                        NameCol1 = xx.Name1 != null ? (string)xx.Name1 : "",
                        AltNameCol1 = xx.Name1a != null ? (string)xx.Name1a : "",
                        NameCol2 = StringCleanup(xx.Name2),
                        ID = (long)(xx.ID ?? 0),
                        SYNCID = (long)(xx.SYNCID ?? 0),
                        SYNCFILEID = xx.SYNCFILEID != null ? (long)xx.SYNCFILEID : 0,
                        SYNCUNIQUEID = xx.SYNCUNIQUEID != null ? xx.SYNCUNIQUEID : "",
                        SYNCID1 = xx.SYNCID1 != null ? xx.SYNCID1 : "",
                        SYNCID2 = xx.SYNCID2 != null ? xx.SYNCID2 : "",
                        SYNCID3 = xx.SYNCID3 != null ? xx.SYNCID3 : "",
                        SYNCID4 = xx.SYNCID4 != null ? xx.SYNCID4 : "",
                        UIDLIST = xx.UIDLIST != null ? xx.UIDLIST : "",
                        CLOOZID = (long)(xx.CLOOZID ?? 0),
                        CLOOZRECTYPE = (long)(xx.CLOOZRECTYPE ?? 0),
                        ALTERNATEID = (xx.ALTID != null ? xx.ALTID : ""),
                        SUBJECTFSFTID = (xx.FSFTID != null ? xx.FSFTID : ""),
                        SUBJECTUIDLIST = (xx.SUBJUIDLIST != null ? xx.SUBJUIDLIST : ""),
                        Event1Date = (xx.Evt1Date != null ? xx.Evt1Date : ""),
                        Event2Date = (xx.Evt2Date != null ? xx.Evt2Date : ""),
                        Event3Date = (xx.Evt3Date != null ? xx.Evt3Date : ""),
                        Event1Loc = (xx.Evt1Loc != null ? xx.Evt1Loc : ""),
                        Event2Loc = (xx.Evt2Loc != null ? xx.Evt2Loc : ""),
                        Event3Loc = (xx.Evt3Loc != null ? xx.Evt3Loc : ""),
                        IsExternal = isOtherFile,
                        CREATEDBYID = xx.CREATEDBYID,
                        CREATEDDATE = xx.CREATEDDATE,
                        UPDATEDBYID = xx.UPDATEDBYID,
                        UPDATEDDATE = xx.UPDATEDDATE
                    };

                    // For another file's rows with no stored unique id, the record's own ID
                    // becomes the sync key. For example, ID 42 sets both SYNCID1 and SYNCUNIQUEID
                    // to "42".
                    if (isOtherFile && string.IsNullOrEmpty(n.SYNCUNIQUEID))
                    {
                        n.SYNCID1 = xx.ID.ToString();
                        n.SYNCUNIQUEID = xx.ID.ToString();
                    }

                    x.Add(n);
                }
                // The list is fully built before it is returned, so the query results are not read
                // again after this point.
                return x;
            }

            return null;

        }

    }
}
