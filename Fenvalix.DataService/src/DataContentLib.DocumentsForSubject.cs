/*
 * Builds the list of documents linked to one subject by turning each row of the subject-document
 * query into a SubjectDocDataModel, replacing most nulls with zero or an empty string. For every
 * document it then runs a second query for all subjects linked to that document, resolving their
 * role codes through GetRole. It also fetches the media links owned by the document, so each row
 * costs two further lookups after the first query.
 */
using System;
using System.Collections.Generic;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;


namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        public List<SubjectDocDataModel> GetDocumentsForSubject(long templateGroup, long subjectID)
        {
            // The arguments go in the reverse order of this method's parameters: the subject ID
            // first, then the template group.
            var result = DataSvc.GetDataAccess().GetSubjectDocuments(subjectID, templateGroup);
            var docs = new List<SubjectDocDataModel>();

            // Each row is read through dynamic binding, so the property names below are matched
            // against the row object only at runtime.
            foreach (dynamic row in result)
            {
                // Nullable numeric columns are coalesced before the cast, so a null SUBJECTID
                // becomes 0, while ROLEDESC, REMARKS, DESCRIPTION and YEAR stay null when missing;
                // ISPRINCIPALSUBJECT is true only for the value 1, and a DBNull thumbnail becomes
                // a null array.
                var doc = new SubjectDocDataModel
                {
                    SUBJECTDOCUMENTID = (long)(row.SUBJECTDOCUMENTID ?? 0),
                    SUBJECTID = (long)(row.SUBJECTID ?? 0),
                    DOCUMENTID = (long)(row.DOCUMENTID ?? 0),
                    TEMPLATECODE = (long)(row.TEMPLATECODE ?? 0),
                    ACTUALNAME1 = row.ACTUALNAME1 ?? "",
                    ACTUALNAME2 = row.ACTUALNAME2 ?? "",
                    ACTUALNAME3 = row.ACTUALNAME3 ?? "",
                    ACTUALNAME4 = row.ACTUALNAME4 ?? "",
                    ISPRINCIPALSUBJECT = row.ISPRINCIPALSUBJECT == 1,
                    ROLEDESC = row.ROLEDESC,
                    REMARKS = row.REMARKS,
                    CreatedDateStr = DateTimeUtils.DateTimeString((DateTime?)row.LINKCREATEDDATE),
                    UpdatedDateStr = DateTimeUtils.DateTimeString((DateTime?)row.LINKUPDATEDDATE),
                    TEMPLATETITLE = TextUtils.UpdateEventDesc(row.EVENTTYPENAME ?? "", row.TEMPLATETITLE ?? "", row.SubEventName ?? ""),
                    SourceTitle = row.STitle ?? "",
                    SourceLabel = row.SLabel ?? "",
                    RepositoryName = row.RName ?? "",
                    DESCRIPTION = row.DESC,
                    YEAR = row.YEAR,
                    DocumentDate = TextUtils.BuildDateStr(row.YEAR, row.MONTH, row.DAY),
                    SORTDATE = row.SORTDATE,
                    EventType = row.EVENTTYPENAME ?? "",
                    SubEventType = row.SubEventName ?? string.Empty,
                    Country = row.PName0 ?? "",
                    AdminDiv1 = row.PName1 ?? "",
                    AdminDiv2 = row.PName2 ?? "",
                    AdminDiv3 = row.PName3 ?? "",
                    AdminDiv4 = row.PName4 ?? "",
                    AdminDiv5 = row.PName5 ?? "",
                    ACCESSDATE = row.ACCESSDATE,
                    AccessDateStr = DateTimeUtils.DateStringFromLong(row.ACCESSDATE),
                    PLACESUMMARY = row.PLACESUMMARY ?? "",
                    ALTERNATEID = row.USERFILEID,
                    USERRATING = (long)(row.USERRATING ?? 0),
                    CreatedBy = row.CrByName ?? "",
                    UpdatedBy = row.UpdByName ?? "",
                    PLACELATITUDE = row.Latitude ?? "",
                    PLACELONGITUDE = row.Longitude ?? "",
                    SUBJECT = row.SubjectDesc ?? "",
                    INFORMANT = row.INFORMANT ?? "",
                    RECIPIENT = row.RECIPIENT ?? "",
                    URL = row.URL ?? string.Empty,
                    THUMBNAIL = (byte[])(!Convert.IsDBNull(row.THUMBNAIL) ? row.THUMBNAIL : null)
                };

                // A document without an ID is looked up as ID 0; the subject list is rebuilt for
                // each document from this query's rows.
                var subjects = DataSvc.GetDataAccess().GetDocSubjects(doc.DOCUMENTID.GetValueOrDefault());
                doc.Subjects = new List<SubjectDataLinkModel>();
                foreach (dynamic subject in subjects)
                {
                    var linkItem = new SubjectDataLinkModel
                    {
                        SUBJECTDOCUMENTID = (long)(subject.SUBJECTDOCUMENTID ?? 0),
                        SUBJECTID = (long)(subject.SUBJECTID ?? 0),
                        DOCUMENTID = (long)(subject.DOCUMENTID ?? 0),
                        SubjectName = TextUtils.BuildFullName(subject.Name1 ?? "", subject.Name2 ?? "", subject.Name3 ?? "", subject.Name4 ?? "", (ESubjectType)(subject.SUBJECTTYPE ?? 0)),
                        RoleDesc = GetRole((long)(subject.ROLECODE ?? 0)).ROLEDESCRIPTOR
                    };
                    // Two role descriptors are joined with a slash, e.g. "A" and "B" give "A/B";
                    // if the first is empty only "B" is kept, and an empty second leaves the first
                    // unchanged.
                    string role2 = GetRole((long)(subject.ROLECODE2 ?? 0)).ROLEDESCRIPTOR;
                    if (!string.IsNullOrEmpty(role2))
                    {
                        if (string.IsNullOrEmpty(linkItem.RoleDesc)) linkItem.RoleDesc = role2;
                        else linkItem.RoleDesc = linkItem.RoleDesc + "/" + role2;
                    }
                    linkItem.IsPrincipal = subject.ISPRINCIPALSUBJECT == 1;

                    doc.Subjects.Add(linkItem);
                }

                // Media links are requested with the document as owner, using the same defaulted
                // ID as the subject lookup.
                doc.MediaLinks = DataSvc.GetMediaLinksForOwner(doc.DOCUMENTID.GetValueOrDefault(), EMediaOwnerType.DOCUMENT);
                docs.Add(doc);
            }
            // When the first query returns no rows, the result is an empty list rather than null.
            return docs;
        }
    }
}
