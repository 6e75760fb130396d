/*
 * Rewrites the four actual-name columns of subject-document links whose subject has type 16. Each
 * non-empty name goes to AddActualToNameLookups with the artifact subject type and its slot
 * number. A non-null result replaces the name with its string form. Rows come back from the shared
 * _ClzConnection as dynamic Dapper rows, are updated in memory, then copied into a typed
 * SUBJECTDOCUMENTLINK and saved through SimpleCRUD, so every lookup call for a row happens before
 * that row is written.
 */
using System.Data.Common;
using Fenvalix.Common;
using Dapper;


namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
	{
        /// <summary>
        /// Runs one query, then one lookup per non-empty name and one update per returned row, all
        /// on the same connection.
        /// </summary>
        public void UpdateSubjectDocLinkArtifacts()
        {
            // The WHERE test on a SUBJECT column drops links with no matching subject despite the
            // LEFT JOIN. The SubjectType alias serves only this filter and is not copied back.
            var sql = "SELECT SUBJECTDOCUMENTLINK.*, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 16;";
            var allWithLinkTypeArtifacts = Dapper.SqlMapper.Query(_ClzConnection, sql);
            if(allWithLinkTypeArtifacts != null)
            {
                foreach ( var dynamicCasedLinkArtifacts in allWithLinkTypeArtifacts )
                {
                    // A null column becomes an empty string here, so the check below skips it and
                    // the row keeps its null.
                    string actualName1 = dynamicCasedLinkArtifacts.ACTUALNAME1 ?? "";
                    string actualName2 = dynamicCasedLinkArtifacts.ACTUALNAME2 ?? "";
                    string actualName3 = dynamicCasedLinkArtifacts.ACTUALNAME3 ?? "";
                    string actualName4 = dynamicCasedLinkArtifacts.ACTUALNAME4 ?? "";
                    if(string.IsNullOrEmpty(actualName1) == false)
                    {
                        // The slot number tells the lookup which of the four columns the name came
                        // from. If ACTUALNAME1 is "X" and the call returns 42, the column becomes
                        // "42".
                        var objectIdEntry1 = AddActualToNameLookups(actualName1, (int)ESubjectType.Artifact, 1);
                        // A null result leaves the original name in the row unchanged.
                        if(objectIdEntry1 != null)
                        {
                            dynamicCasedLinkArtifacts.ACTUALNAME1 = objectIdEntry1.ToString();
                        }
                    }
                    if(string.IsNullOrEmpty(actualName2) == false)
                    {
                        var objectIdEntry2 = AddActualToNameLookups( actualName2, (int)ESubjectType.Artifact, 2 );
                        if ( objectIdEntry2 != null )
                        {
                            dynamicCasedLinkArtifacts.ACTUALNAME2 = objectIdEntry2.ToString();
                        }
                    }
                    if(string.IsNullOrEmpty(actualName3) == false)
                    {
                        var objectIdEntry3 = AddActualToNameLookups( actualName3, (int)ESubjectType.Artifact, 3 );
                        if ( objectIdEntry3 != null )
                        {
                            dynamicCasedLinkArtifacts.ACTUALNAME3 = objectIdEntry3.ToString();
                        }
                    }
                    if(string.IsNullOrEmpty(actualName4) == false)
                    {
                        var objectIdEntry4 = AddActualToNameLookups( actualName4, (int)ESubjectType.Artifact, 4 );
                        if ( objectIdEntry4 != null )
                        {
                            dynamicCasedLinkArtifacts.ACTUALNAME4 = objectIdEntry4.ToString();
                        }
                    }

// Copies every column, including any names rewritten above, into a typed entity so SimpleCRUD can
// map it to the table.
var updateLinkArtifact = new SUBJECTDOCUMENTLINK
                    {
                        SUBJECTDOCUMENTID = dynamicCasedLinkArtifacts.SUBJECTDOCUMENTID,
                        DOCUMENTID = dynamicCasedLinkArtifacts.DOCUMENTID,
                        SUBJECTID = dynamicCasedLinkArtifacts.SUBJECTID,
                        ACTUALNAME1 = dynamicCasedLinkArtifacts.ACTUALNAME1,
                        ACTUALNAME2 = dynamicCasedLinkArtifacts.ACTUALNAME2,
                        ACTUALNAME3 = dynamicCasedLinkArtifacts.ACTUALNAME3,
                        ACTUALNAME4 = dynamicCasedLinkArtifacts.ACTUALNAME4,
                        COLNUMBER = dynamicCasedLinkArtifacts.COLNUMBER,
                        CREATEDBYID = dynamicCasedLinkArtifacts.CREATEDBYID,
                        CREATEDDATE = dynamicCasedLinkArtifacts.CREATEDDATE,
                        UPDATEDBYID = dynamicCasedLinkArtifacts.UPDATEDBYID,
                        UPDATEDDATE = dynamicCasedLinkArtifacts.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = dynamicCasedLinkArtifacts.ISPRINCIPALSUBJECT,
                        ROLECODE = dynamicCasedLinkArtifacts.ROLECODE,
                        ROLECODE2 = dynamicCasedLinkArtifacts.ROLECODE2,
                        DETAILLINEID = dynamicCasedLinkArtifacts.DETAILLINEID,
                        PAGE = dynamicCasedLinkArtifacts.PAGE,
                        LINE = dynamicCasedLinkArtifacts.LINE
                    };
                    // Runs for every selected row, even when none of its four names changed.
                    Dapper.SimpleCRUD.Update(_ClzConnection, updateLinkArtifact);

                }
            }
            
        }
    }
}
