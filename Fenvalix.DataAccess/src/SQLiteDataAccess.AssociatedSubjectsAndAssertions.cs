/*
 * Reads subjects and assertions linked to documents, events, family groups and subject groups from
 * the SQLite database through the shared _ClzConnection, using Dapper queries.
 * GetAssociatedSubjectsList joins document-link rows to subject, name, role and document data and
 * turns each row into a SubjectInfo. The GetList methods each filter one assertion or event table
 * by a single key column. GetChildTargetCount counts the rows whose parent column holds a given
 * id. The connection is the only state these methods share.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO.Compression;
using System.Linq;
using Dapper;
using Fenvalix.Common;
using System.Windows.Documents;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region properties


        #endregion

        /// <summary>
        /// Returns one SubjectInfo per SUBJECTDOCUMENTLINK row for the document, or an empty list
        /// when there are no links. Because every join is a LEFT JOIN, a link whose subject, names,
        /// role or document is missing still returns a row, with nulls in those columns.
        /// </summary>
        public List<SubjectInfo> GetAssociatedSubjectsList(long documentID)
        {
            // SortDate keeps the first four characters of the document's SORTDATE, so a value
            // starting "1850" gives "1850". When the document is missing it gives "0000". RoleDesc
            // is selected here but not used by the mapping below.
            string strSQLCmd = "SELECT sdl.DOCUMENTID as InfoRecID, sdl.SUBJECTID as SUBJECTID, sdl.SUBJECTDOCUMENTID as SubjInfoRecID, " +
                "IFNULL(r.ROLEDESCRIPTOR, '') as RoleDesc, IFNULL(SUBSTR(d.SORTDATE,1,4), '0000') as SortDate, " +
                "s.SUBJECTTYPE, s.EVENT1SORTDATE, s.EVENT3SORTDATE, s.EVENT2SORTDATE, N1.NAMETEXT AS Name1, " +
                "N2.NAMETEXT as Name2, N3.NAMETEXT as Name3, N4.NAMETEXT as Name4 FROM SUBJECTDOCUMENTLINK sdl " +
                "LEFT JOIN SUBJECT s ON sdl.SUBJECTID = s.SUBJECTID " +
                "LEFT JOIN NAME1LOOKUP N1 ON s.NAMEID1 = N1.NAMEID " +
                "LEFT JOIN NAME2LOOKUP N2 ON s.NAMEID2 = N2.NAMEID " +
                "LEFT JOIN NAME3LOOKUP N3 ON s.NAMEID3 = N3.NAMEID " +
                "LEFT JOIN NAME4LOOKUP N4 ON s.NAMEID4 = N4.NAMEID " +
                "LEFT JOIN [ROLELOOKUP] r ON sdl.ROLECODE = r.ROLECODE " +
                "LEFT JOIN DOCUMENT d ON sdl.DOCUMENTID = d.DOCUMENTID " +
                "WHERE sdl.DOCUMENTID = @docID;";

            // Rows are dynamic, so a null SUBJECTID from an unmatched join becomes 0. Every row
            // gets the fixed "Associated Subject" description and the Associate role, whatever
            // ROLELOOKUP holds. ToList reads all rows before the method returns.
            return _ClzConnection.Query(strSQLCmd, new { docID = documentID }).Select(s => new SubjectInfo
            {
                SubjectID = s.SUBJECTID ?? 0,
                Name = StringBuilderHelpers.BuildExtdNameStr(s.Name1, s.Name2, s.Name3, s.Name4, s.EVENT1SORTDATE, s.EVENT2SORTDATE, s.EVENT3SORTDATE, s.SUBJECTID ?? 0, s.SUBJECTTYPE),
                InfoRecYr = s.SortDate ?? string.Empty,
                RoleDesc = "Associated Subject",
                FamilyRole = EFamilyRole.Associate
            }).ToList();
        }

        public INFORMATIONTYPE GetInfoType(long infoTypeID)
        {
            // Matches the given id against INFOTYPECODE and returns the first match, or null when
            // no row has that code.
            return _ClzConnection.GetList<INFORMATIONTYPE>("where INFOTYPECODE = @ITCode", new { ITCode = infoTypeID }).FirstOrDefault();
        }

        public IEnumerable<EVENTASSERTION> GetDocEventAssertions(long? documentID)
        {
            // A null id is passed as a SQL NULL, and "= NULL" is never true in SQL, so no rows
            // come back. The same applies to each nullable-key lookup below.
            return _ClzConnection.GetList<EVENTASSERTION>("where DOCUMENTID = @DocId", new { DocId = documentID });
        }

        public IEnumerable<EVENT> GetDocEvents(long? documentID)
        {
            return _ClzConnection.GetList<EVENT>("where DOCUMENTID = @DocId", new { DocId = documentID });
        }

        public IEnumerable<EVENTASSERTION> GetEventAssertions(long? eventID)
        {
            return _ClzConnection.GetList<EVENTASSERTION>("where EVENTID = @EventId", new { EventId = eventID });
        }

        public IEnumerable<EVENTASSERTION> GetSubjectEventAssertions(long? subjectID)
        {
            return _ClzConnection.GetList<EVENTASSERTION>("where SUBJECTID = @SubjectId", new { SubjectId = subjectID });
        }

        public IEnumerable<FAMILYASSERTION> GetDocFamilyAssertions(long? documentID)
        {
            return _ClzConnection.GetList<FAMILYASSERTION>("where DOCUMENTID = @DocId", new { DocId = documentID });
        }

        public IEnumerable<FAMILYASSERTION> GetFamilyAssertions(long? familyID)
        {
            // Filters on FAMILYGROUPID, the family group's key column.
            return _ClzConnection.GetList<FAMILYASSERTION>("where FAMILYGROUPID = @FamilyId", new { FamilyId = familyID });
        }

        public IEnumerable<FAMILYASSERTION> GetSubjectFamilyAssertions(long? subjectID)
        {
            return _ClzConnection.GetList<FAMILYASSERTION>("where SUBJECTID = @SubjectId", new { SubjectId = subjectID });
        }

        public IEnumerable<SUBJECTGROUPASSERTION> GetDocGroupAssertions(long? documentID)
        {
            return _ClzConnection.GetList<SUBJECTGROUPASSERTION>("where DOCUMENTID = @DocId", new { DocId = documentID });
        }

        public IEnumerable<SUBJECTGROUPASSERTION> GetSubjGroupAssertions(long? subjGroupID)
        {
            // Filters on GROUPID, the subject group's key column.
            return _ClzConnection.GetList<SUBJECTGROUPASSERTION>("where GROUPID = @SubjGroupId", new { SubjGroupId = subjGroupID });
        }

        public IEnumerable<SUBJECTGROUPASSERTION> GetSubjectSubjGroupAssertions(long? subjectID)
        {
            return _ClzConnection.GetList<SUBJECTGROUPASSERTION>("where SUBJECTID = @SubjectId", new { SubjectId = subjectID });
        }


        /// <summary>
        /// Counts the direct children of parentid in the table that matches targetType. For
        /// example, three EVENT rows with HIGHEREVENTID 5 give 3 for parentid 5. Matching rows are
        /// fetched and counted on the client, not counted in SQL.
        /// </summary>
        public int GetChildTargetCount(long parentid, EAssertionSubjType targetType)
        {
            switch (targetType)
            {
                case EAssertionSubjType.Event:
                    const string strEVSQLCmd = "SELECT HIGHEREVENTID AS ITEMID FROM EVENT WHERE HIGHEREVENTID = @ParentId";
                    return _ClzConnection.Query(strEVSQLCmd, new { ParentId = parentid }).Count();
                case EAssertionSubjType.Family:
                    const string strFGSQLCmd = "SELECT HIGHERFAMILYID AS ITEMID FROM FAMILYGROUP WHERE HIGHERFAMILYID = @ParentId";
                    return _ClzConnection.Query(strFGSQLCmd, new { ParentId = parentid }).Count();
                case EAssertionSubjType.Group:
                    const string strSGSQLCmd = "SELECT HIGHERGROUPID AS ITEMID FROM SUBJECTGROUP WHERE HIGHERGROUPID = @ParentId";
                    return _ClzConnection.Query(strSGSQLCmd, new { ParentId = parentid }).Count();
            }
            // Any other targetType value reaches this line and returns 0 without running a query.
            return 0;
        }



  }
}
