/*
 * Replaces the business name text stored in subject-document links with lookup ids.
 * UpdateSubjectDocLinkBusinesses reads every link whose subject has type 2 through the shared
 * _ClzConnection. It sends each non-empty name in slots one to three to AddActualToNameLookups and
 * stores the returned id as text in that slot. Each link is then written back as a full
 * SUBJECTDOCUMENTLINK row, whether or not any slot changed.
 */
namespace Fenvalix.DataAccess
{
    using System;
    using Dapper;

    public partial class SQLiteDataAccess
    {
        public void UpdateSubjectDocLinkBusinesses()
        {
            // Because the WHERE clause tests a SUBJECT column, links with no matching subject are
            // dropped, so only links joined to a type-2 subject come back.
            string query = $"SELECT SUBJECTDOCUMENTLINK.*, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 2;";
            // Rows come back as dynamic objects, so column names such as ACTUALNAME1 are resolved
            // at run time and not checked when compiling.
            var subDocLinks = _ClzConnection.Query(query);
            if (subDocLinks != null)
            {
                foreach (var subDocLink in subDocLinks)
                {
                    // Null names become empty strings so the IsNullOrEmpty checks below skip them.
                    string subBusinessLink1 = subDocLink.ACTUALNAME1 ?? "";
                    string subBusinessLink2 = subDocLink.ACTUALNAME2 ?? "";
                    string subBusinessLink3 = subDocLink.ACTUALNAME3 ?? "";
                    if (!string.IsNullOrEmpty(subBusinessLink1))
                    {
                        // The third argument tells the lookup which slot the name came from; a
                        // null result leaves the original text in place.
                        long? businessActualLookupId = AddActualToNameLookups(subBusinessLink1, (int)Fenvalix.Common.ESubjectType.Business, 1);
                        if (businessActualLookupId != null)
                        {
                            subDocLink.ACTUALNAME1 = businessActualLookupId.ToString();
                        }
                    }

                    if (!string.IsNullOrEmpty(subBusinessLink2))
                    {
                        long? businessActualLookupId = AddActualToNameLookups(subBusinessLink2, (int)Fenvalix.Common.ESubjectType.Business, 2);
                        if (businessActualLookupId != null)
                        {
                            subDocLink.ACTUALNAME2 = businessActualLookupId.ToString();
                        }
                    }

                    if (!string.IsNullOrEmpty(subBusinessLink3))
                    {
                        long? businessActualLookupId = AddActualToNameLookups(subBusinessLink3, (int)Fenvalix.Common.ESubjectType.Business, 3);
                        if (businessActualLookupId != null)
                        {
                            subDocLink.ACTUALNAME3 = businessActualLookupId.ToString();
                        }
                    }

                    // Only the first three name slots are converted; ACTUALNAME4 and every other
                    // column are carried over unchanged so the update keeps their current values.
                    SUBJECTDOCUMENTLINK subDocLinkSet = new SUBJECTDOCUMENTLINK()
                    {
                        SUBJECTDOCUMENTID = subDocLink.SUBJECTDOCUMENTID,
                        DOCUMENTID = subDocLink.DOCUMENTID,
                        SUBJECTID = subDocLink.SUBJECTID,
                        ACTUALNAME1 = subDocLink.ACTUALNAME1,
                        ACTUALNAME2 = subDocLink.ACTUALNAME2,
                        ACTUALNAME3 = subDocLink.ACTUALNAME3,
                        ACTUALNAME4 = subDocLink.ACTUALNAME4,
                        COLNUMBER = subDocLink.COLNUMBER,
                        CREATEDBYID = subDocLink.CREATEDBYID,
                        CREATEDDATE = subDocLink.CREATEDDATE,
                        UPDATEDBYID = subDocLink.UPDATEDBYID,
                        UPDATEDDATE = subDocLink.UPDATEDDATE,
                        ISPRINCIPALSUBJECT = subDocLink.ISPRINCIPALSUBJECT,
                        ROLECODE = subDocLink.ROLECODE,
                        ROLECODE2 = subDocLink.ROLECODE2,
                        DETAILLINEID = subDocLink.DETAILLINEID,
                        PAGE = subDocLink.PAGE,
                        LINE = subDocLink.LINE
                    };

                    _ClzConnection.Update(subDocLinkSet);
                }
            }
        }
    }
}
