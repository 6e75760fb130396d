/*
 * Reads and bulk-updates subject name data in a SQLite database through Dapper queries on the
 * shared _ClzConnection. Lookups cover free-text names stored on subject-document link rows, the
 * name lookup tables joined to a subject, and the subjects tied to a source's documents. Two
 * conflict checks find documents shared by two subjects, or subjects shared by two documents, and
 * return readable messages. The update methods rewrite one column value across many SUBJECT rows
 * at once and return the affected row count.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Groups the non-null, non-empty values of one ACTUALNAMEn column of SUBJECTDOCUMENTLINK
        /// and counts the link rows for each value; the count goes into ID, not a key. For example,
        /// nameFieldNo 3 queries ACTUALNAME3. Only 1 to 4 are accepted; any other value returns
        /// null rather than an empty sequence.
        /// </summary>
        public IEnumerable<IndexedNameListItem> GetIndexedNameValues(int nameFieldNo)
        {
            if ((nameFieldNo > 0) & (nameFieldNo < 5))
            {
                string namecol = string.Format("ACTUALNAME{0}", nameFieldNo.ToString());
                string sql = string.Format(
                    "SELECT {0} as ACTUALNAME, IFNULL(COUNT(SUBJECTDOCUMENTLINK.SUBJECTDOCUMENTID),0) as useCount " +
                        "FROM SUBJECTDOCUMENTLINK WHERE {0} IS NOT NULL and NOT ({0} = '') GROUP BY {0};",
                    namecol);
                return _ClzConnection.Query(sql).Select(t => new IndexedNameListItem { ID = (long)t.useCount, Name = t.ACTUALNAME });
            }
            
            return null;
        }

        /// <summary>
        /// Counts SUBJECT rows whose NAMEID{tableNo} column equals nameid by fetching the matching
        /// rows and counting them on the client.
        /// </summary>
        public int GetNameCountinSubject(long nameid, int tableNo)
        {
            string sql = string.Format("SELECT NAMEID{0} FROM SUBJECT WHERE NAMEID{0} = @NameId", tableNo.ToString());
            return _ClzConnection.Query(sql, new { NameId = nameid }).Count();
        }

        /// <summary>
        /// Lists the distinct ACTUALNAME1 values this subject has on its links to documents other
        /// than documentid. A null documentid becomes 0, so the filter then excludes only rows with
        /// DOCUMENTID 0.
        /// </summary>
        public List<IndexedNameListItem> GetActualSurnames(long subjectid, long? documentid)
        {
            string sql = string.Format(
                "SELECT DISTINCT ACTUALNAME1 FROM SUBJECTDOCUMENTLINK WHERE SUBJECTID={0} AND NOT DOCUMENTID={1};",
                subjectid.ToString(), documentid.GetValueOrDefault().ToString());
            return _ClzConnection.Query(sql).Select(t => new IndexedNameListItem { ID = 0, Name = t.ACTUALNAME1 }).ToList();
        }

        /// <summary>
        /// Returns dynamic rows for one subject-document link, with the subject's name IDs, sex and
        /// living flag, and the text from each NAMEnLOOKUP table. The joins are LEFT JOINs, so the
        /// link row still comes back with null columns when the subject or a lookup entry is
        /// missing. A lookup matches only when both SUBJECTTYPE and NAMEID agree.
        /// </summary>
        public IEnumerable<object> GetDocSubjectName(long documentID, long subjectID)
        {
            string sql =
                "SELECT SD.SUBJECTDOCUMENTID as SUBJECTDOCUMENTID, SD.DOCUMENTID as DOCUMENTID, SD.SUBJECTID as SUBJECTID, " +
                "SD.ACTUALNAME1 as ACTUALNAME1, SD.ACTUALNAME2 as ACTUALNAME2, SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, " +
                "S.NAMEID1 as NAMEID1, S.NAMEID2 as NAMEID2, S.NAMEID3 as NAMEID3, S.NAMEID4 as NAMEID4, S.SEX as SEX, S.ISLIVING as ISLIVING, " +
                "N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4 " +
                "FROM SUBJECTDOCUMENTLINK SD LEFT JOIN SUBJECT S on SD.SUBJECTID = S.SUBJECTID " +
                "LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) " +
                "LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) " +
                "LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) " +
                "LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) " +
                "WHERE SD.DOCUMENTID = @DocId AND SD.SUBJECTID = @SubjId; ";
            return _ClzConnection.Query(sql, new { DocId = documentID, SubjId = subjectID });
        }


        /// <summary>
        /// Produces one message per document linked to both subjects. An empty list means no shared
        /// documents. A non-empty list may also hold the error line added in the catch block, so
        /// callers cannot treat every entry as a conflict.
        /// </summary>
        public List<string> GetSubjDocConflicts(long fenvalixID1, long fenvalixID2)
        {
            List<string> strings = new List<string>();

            try
            {
                // Ordering the IDs means ID1 is always the smaller one, which satisfies the
                // sdl1.SUBJECTID < sdl2.SUBJECTID condition. For example, arguments (7, 3) query
                // with CID1 = 3 and CID2 = 7.
                long ID1 = Math.Min(fenvalixID1, fenvalixID2);
                long ID2 = Math.Max(fenvalixID1, fenvalixID2);
                if (ID1 == ID2) { return strings; }     // No conflicts if we're asking for the same IDs      

                string sql =
                    "SELECT  sdl1.SUBJECTID as Subj1, sdl2.SUBJECTID as Subj2, sdl1.DOCUMENTID as DocID " +
                    "FROM(SELECT * FROM SUBJECTDOCUMENTLINK) sdl1 INNER JOIN(SELECT * FROM SUBJECTDOCUMENTLINK) sdl2 " +
                    "ON sdl1.DOCUMENTID = sdl2.DOCUMENTID WHERE sdl1.SUBJECTID < sdl2.SUBJECTID " +
                    "AND sdl1.SUBJECTID = @CID1 AND sdl2.SUBJECTID = @CID2; ";
                var recs = _ClzConnection.Query(sql, new { CID1 = ID1, CID2 = ID2 });
                if (recs.Count() > 0)
                {
                    foreach (var r in recs)
                    {
                        var subjID1 = (long)r.Subj1;
                        var subjID2 = (long)r.Subj2;
                        var docID = (long)r.DocID;
                        strings.Add(string.Format("Subjects {0} & {1} are both linked to the same Information Record ID: {2}.",
                            subjID1.ToString(), subjID2.ToString(), docID));
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Unable to complete the check of subject-information record links.", "Contact Fenvalix support.", ex, true);
                strings.Add("An error interrupted the check for information record link conflicts.  Cannot continue.");
                return strings;
            }
            return strings;
        }

        /// <summary>
        /// Mirrors GetSubjDocConflicts with the roles reversed: it reports each subject linked to
        /// both documents, and it puts the smaller document ID in sdl1.
        /// </summary>
        public List<string> GetDocSubjectConflicts(long fenvalixID1, long fenvalixID2)
        {
            List<string> strings = new List<string>();

            try
            {
                long ID1 = Math.Min(fenvalixID1, fenvalixID2);
                long ID2 = Math.Max(fenvalixID1, fenvalixID2);
                if (ID1 == ID2) { return strings; }     // No conflicts if we're asking for the same IDs      

                string sql =
                    "SELECT  sdl1.DOCUMENTID as Doc1, sdl2.DOCUMENTID as Doc2, sdl1.SUBJECTID as SubjID " +
                    "FROM(SELECT * FROM SUBJECTDOCUMENTLINK) sdl1 INNER JOIN(SELECT * FROM SUBJECTDOCUMENTLINK) sdl2 " +
                    "ON sdl1.SUBJECTID = sdl2.SUBJECTID WHERE sdl1.DOCUMENTID < sdl2.DOCUMENTID " +
                    "AND sdl1.DOCUMENTID = @CID1 AND sdl2.DOCUMENTID = @CID2; ";
                var recs = _ClzConnection.Query(sql, new { CID1 = ID1, CID2 = ID2 });
                if (recs.Count() > 0)
                {
                    foreach (var r in recs)
                    {
                        var docID1 = (long)r.Doc1;
                        var docID2 = (long)r.Doc2;
                        var subjID = (long)r.SubjID;
                        strings.Add(string.Format("Information Records {0} & {1} are both linked to the same SubjectID: {2}.",
                            docID1.ToString(), docID2.ToString(), subjID));
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Unable to complete the check of subject/information record links.", "Contact Fenvalix support.", ex, true);
                strings.Add("An error interrupted the check for information record link conflicts.  Cannot continue.");
                return strings;
            }
            return strings;
        }

        /// <summary>
        /// Returns one SUBJECTID per link row for the source's documents. A subject linked to
        /// several of those documents appears once for each link.
        /// </summary>
        public List<long> GetSubjectsForSource(long sourceID)
        {
            string sql =
                "SELECT DOCUMENT.DOCUMENTID, sdl.SUBJECTID AS SUBJECTID " +
                "FROM DOCUMENT INNER JOIN SUBJECTDOCUMENTLINK sdl On DOCUMENT.DOCUMENTID = sdl.DOCUMENTID " +
                "WHERE DOCUMENT.SOURCEID = @SrcId;";
            return _ClzConnection.Query(sql, new { SrcId = sourceID }).Select(t => (long)t.SUBJECTID).ToList();
        }

        /// <summary>
        /// Reads the full SUBJECT record, replaces UIDLIST and writes the record back. If no record
        /// matches subjectID, nothing is written and the caller is not told.
        /// </summary>
        public void UpdateSubjectUIDList(long subjectID, string uidList)
        {
            var subject = GetRecord<SUBJECT>(subjectID);
            if (subject != null)
            {
                subject.UIDLIST = uidList;
                UpdateRecord<SUBJECT>(subject);
            }
        }

        /// <summary>
        /// Moves every subject of the given type from one name ID to another in column
        /// NAMEID{namePos}. For example, namePos 2 rewrites NAMEID2 and leaves the other name
        /// columns alone. Returns the number of rows changed.
        /// </summary>
        public int UpdateSubjectNameID(long oldValue, long newValue, long subjType, int namePos)
        {
            string sql = string.Format(
                "UPDATE SUBJECT SET NAMEID{0} = @NewValue  WHERE NAMEID{0} = @OldValue AND SUBJECTTYPE = @sType", namePos);
            return _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue, sType = subjType });
        }

        /// <summary>
        /// Renames a sex value across all subjects, limited to rows with SUBJECTTYPE 1.
        /// </summary>
        public int UpdateSubjectSex(string oldValue, string newValue)
        {
            string sql = "UPDATE SUBJECT SET SEX = @NewValue  WHERE SEX = @OldValue AND SUBJECTTYPE = 1";
            return _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
        }

        /// <summary>
        /// Replaces a place-part ID in column ADM{admPos}PLACEPARTID. For example, admPos 2 targets
        /// ADM2PLACEPARTID. Unlike the name update, this applies to every subject type.
        /// </summary>
        public int UpdateSubjectPlPartID(long oldValue, long newValue, int admPos)
        {
            string sql = string.Format(
                "UPDATE SUBJECT SET ADM{0}PLACEPARTID = @NewValue  WHERE ADM{0}PLACEPARTID = @OldValue", admPos);
            return _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
        }

    }// SQLiteDataAccess ***************************************************************
}
