/*
 * Rewrites the subject-document links of type 4 subjects so that a numeric ACTUALNAME1 refers to a
 * list value rather than a NAME1LOOKUP row. Each link row is read with its subject, its first name
 * is resolved and re-added as a list value, and for two info type codes a matching details content
 * row supplies the text and is re-tagged as a business name. The rebuilt link is then written
 * back, one row at a time, through the shared connection.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.CSharp.RuntimeBinder;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        // Convert Building Details into List Values
        public void ConvertBuildingDetailsToListValueLU()
        {
            // The WHERE test on SUBJECT.SUBJECTTYPE drops links whose LEFT JOIN found no subject,
            // so only links to subjects of type 4 are processed.
            string sql = "SELECT *, SUBJECT.SUBJECTTYPE as SubjectType FROM SUBJECTDOCUMENTLINK LEFT JOIN SUBJECT ON SUBJECT.SUBJECTID = SUBJECTDOCUMENTLINK.SUBJECTID WHERE SUBJECT.SUBJECTTYPE = 4;";
            IEnumerable<dynamic> rows = _ClzConnection.Query(sql);

            if (rows != null)
            {
                foreach (dynamic row in rows)
                {
                    // The result is compared with zero to pick the list category and compared with
                    // two exact codes further down.
                    long locPropertyInfoType = HasInfoTypeField((long)row.DOCUMENTID, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                    // Null name columns become empty strings. ACTUALNAME2 to ACTUALNAME4 are only
                    // read here, so they are written back as read.
                    string originalBuildingInfo = row.ACTUALNAME1 ?? "";
                    string originalBuildingInfoRear = row.ACTUALNAME2 ?? "";
                    string originalBuildingInfoLeft = row.ACTUALNAME3 ?? "";
                    string originalBuildingInfoRight = row.ACTUALNAME4 ?? "";

                    long buildingInfo = 0;
                    long buildingInfoRear = 0;
                    long buildingInfoLeft = 0;
                    long buildingInfoRight = 0;

                    SUBJECTDOCUMENTLINK subjectDocumentLink;
                    NAME1LOOKUP existing;

                    // Only a positive whole number is treated as a lookup id. For text such as
                    // "North Wing", parsing fails, buildingInfo stays 0 and the text is kept as
                    // is.
                    if (long.TryParse(originalBuildingInfo, out buildingInfo) && buildingInfo > 0)
                    {
                        // For example, "12" loads NAME1LOOKUP 12. Its NAMETEXT is added as a list
                        // value in the category chosen by locPropertyInfoType, and the returned id
                        // replaces 12. A null id becomes 0, and then the original "12" is kept.
                        existing = GetRecord<NAME1LOOKUP>(buildingInfo);

                        if (existing != null)
                        {
                            if (locPropertyInfoType > 0)
                                buildingInfo = AddListValueLookup(existing.NAMETEXT, Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE).GetValueOrDefault();
                            else
                                buildingInfo = AddListValueLookup(existing.NAMETEXT, Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE).GetValueOrDefault();
                        }
                        else
                        {
                            // An id with no lookup row is cleared, so ACTUALNAME1 is saved as an
                            // empty string unless a details content row below supplies text.
                            buildingInfo = 0;
                            originalBuildingInfo = string.Empty;
                        }
                    }

                    // The content row is looked up by INFODESCCODE and this link's
                    // SUBJECTDOCUMENTID, and only the first match is used. Its VALUE reaches
                    // ACTUALNAME1 only when buildingInfo is 0, because a resolved list id takes
                    // precedence.
                    if (locPropertyInfoType == 50923311288518178L)
                    {
                        DOCUMENTDETAILSCONTENT docDetailsContent = GetFilteredRecords<DOCUMENTDETAILSCONTENT>(50923311288338354L, "INFODESCCODE", (long)row.SUBJECTDOCUMENTID, "SUBJECTDOCUMENTID").FirstOrDefault();

                        if (docDetailsContent != null)
                        {
                            originalBuildingInfo = docDetailsContent.VALUE;
                            docDetailsContent.INFOTYPECODE = Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE;
                            _ClzConnection.Update(docDetailsContent);
                        }
                    }

                    // Same as the branch above, with the other code pair.
                    if (locPropertyInfoType == 80465058912122584L)
                    {
                        DOCUMENTDETAILSCONTENT docDetailsContent = GetFilteredRecords<DOCUMENTDETAILSCONTENT>(80465058911700374L, "INFODESCCODE", (long)row.SUBJECTDOCUMENTID, "SUBJECTDOCUMENTID").FirstOrDefault();

                        if (docDetailsContent != null)
                        {
                            originalBuildingInfo = docDetailsContent.VALUE;
                            docDetailsContent.INFOTYPECODE = Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE;
                            _ClzConnection.Update(docDetailsContent);
                        }
                    }

                    // Add the subject document link from the query results.
                    subjectDocumentLink = new SUBJECTDOCUMENTLINK()
                    {
                        SUBJECTDOCUMENTID = row.SUBJECTDOCUMENTID,
                        DOCUMENTID = row.DOCUMENTID,
                        SUBJECTID = row.SUBJECTID,

                        // Actual values
                        ACTUALNAME1 = (buildingInfo > 0 ? buildingInfo.ToString() : originalBuildingInfo),
                        ACTUALNAME2 = (buildingInfoRear > 0 ? buildingInfoRear.ToString() : originalBuildingInfoRear),
                        ACTUALNAME3 = (buildingInfoLeft > 0 ? buildingInfoLeft.ToString() : originalBuildingInfoLeft),
                        ACTUALNAME4 = (buildingInfoRight > 0 ? buildingInfoRight.ToString() : originalBuildingInfoRight),

                        // Monitoring stuff - populate with what we have.
                        COLNUMBER = row.COLNUMBER,
                        CREATEDBYID = row.CREATEDBYID,
                        CREATEDDATE = row.CREATEDDATE,
                        UPDATEDBYID = row.UPDATEDBYID,
                        UPDATEDDATE = row.UPDATEDDATE,

                        ISPRINCIPALSUBJECT = row.ISPRINCIPALSUBJECT,
                        ROLECODE = row.ROLECODE,
                        ROLECODE2 = row.ROLECODE2,
                        DETAILLINEID = row.DETAILLINEID,
                        PAGE = row.PAGE,
                        LINE = row.LINE
                    };

                    // Every processed row is written back, changed or not. There is no transaction
                    // around the loop, so a failure partway leaves earlier rows already updated.
                    _ClzConnection.Update(subjectDocumentLink);
                }
            }
        }
    }
}
