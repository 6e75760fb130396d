/*
 * Links an existing document to a given subject and returns a view model for that document, or
 * null when the subject is missing, the document yields no info rows, or the subject is already
 * linked. For each document info row it builds a document model from the row and the subject,
 * loads the subjects and media already linked to that document, and checks whether the subject is
 * among them. If it is not, it records a new link through InsertDocSubjectRec and appends the new
 * link to the model's subject list. The view model wraps the model built from the last row
 * processed.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Remoting.Channels;
using System.Windows;
using System.Windows.Documents;
using SUBJECT = Fenvalix.Models.SUBJECT;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {

        public SubjectDocDataModelVM DirectLinkSubjDocument(long documentID, SUBJECT subject)
        {
            if (subject == null)
            {
                return null;
            }
            var lDocument = DataSvc.GetDataAccess().GetDocumentInfo(documentID);
            // An empty result is treated like a missing document, so the caller gets null and no
            // link is attempted.
            if (lDocument == null || lDocument.Count() == 0)
            {
                return null;
            }
            SubjectDocDataModel lModel = null;
            // With several info rows, each row gets its own duplicate check and insert, and lModel
            // is overwritten each time, so only the final row's model reaches the view model.
            foreach (var lDoc in lDocument)
            {
                // SUBJECTDOCUMENTID starts at -1 as a placeholder until the insert, and null text
                // fields are turned into empty strings so later string handling never sees null.
                var lDocModel = new SubjectDocDataModel
                {
                    SUBJECTDOCUMENTID = -1,
                    SUBJECTID = subject.SUBJECTID,
                    DOCUMENTID = (long)(lDoc.DOCUMENTID ?? 0),
                    TEMPLATECODE = (long)(lDoc.TEMPLATECODE ?? 0),
                    ACTUALNAME1 = subject.Name1 ?? "",
                    ACTUALNAME2 = subject.Name2 ?? "",
                    ACTUALNAME3 = subject.Name3 ?? "",
                    ACTUALNAME4 = subject.Name4 ?? "",
                    ISPRINCIPALSUBJECT = false,
                    ROLEDESC = "",
                    REMARKS = "",
                    CreatedDateStr = DateTimeUtils.DateTimeString(DateTime.Now.ToUniversalTime()),
                    UpdatedDateStr = DateTimeUtils.DateTimeString(DateTime.Now.ToUniversalTime()),
                    TEMPLATETITLE = TextUtils.UpdateEventDesc(lDoc.EVENTTYPENAME ?? "", lDoc.TEMPLATETITLE ?? "",
                        lDoc.SubEventName ?? ""),
                    SourceTitle = lDoc.STitle ?? "",
                    SourceLabel = lDoc.SLabel ?? "",
                    RepositoryName = lDoc.RName ?? "",
                    DESCRIPTION = lDoc.DESC,
                    YEAR = lDoc.YEAR,
                    SORTDATE = lDoc.SORTDATE,
                    EventType = "",
                    SubEventType = lDoc.SUBEventType ?? "",
                    ACCESSDATE = lDoc.ACCESSDATE,
                    AccessDateStr = Fenvalix.Common.DateTimeUtils.DateStringFromLong(lDoc.ACCESSDATE),
                    Country = lDoc.PName0 ?? "",
                    AdminDiv1 = lDoc.PName1 ?? "",
                    AdminDiv2 = lDoc.PName2 ?? "",
                    AdminDiv3 = lDoc.PName3 ?? "",
                    AdminDiv4 = lDoc.PName4 ?? "",
                    AdminDiv5 = lDoc.PName5 ?? "",
                    PLACESUMMARY = lDoc.PLACESUMMARY ?? "",
                    ALTERNATEID = lDoc.USERFILEID,
                    PLACELATITUDE = lDoc.Latitude ?? "",
                    PLACELONGITUDE = lDoc.Longitude ?? "",
                    SUBJECT = lDoc.SubjectDesc ?? "",
                    INFORMANT = lDoc.INFORMANT ?? "",
                    RECIPIENT = lDoc.RECIPIENT ?? "",
                    THUMBNAIL = Convert.IsDBNull(lDoc.THUMBNAIL) ? null : (byte[])lDoc.THUMBNAIL
                };
                lModel = lDocModel;

                // fetch subjects linked to this document
                lModel.Subjects = new List<SubjectDataLinkModel>();
                var lLinkedSubjects = DataSvc.GetDataAccess().GetDocSubjects((long)lModel.DOCUMENTID);
                bool lSubjectLinked = false;
                // Every linked subject read before the current subject is found is added to the
                // model's list.
                foreach (var lLinkedSubject in lLinkedSubjects)
                {
                    var lSubjectModel = new SubjectDataLinkModel
                    {
                        SUBJECTDOCUMENTID = (long)(lLinkedSubject.SUBJECTDOCUMENTID ?? 0),
                        SUBJECTID = (long)(lLinkedSubject.SUBJECTID ?? 0),
                        DOCUMENTID = (long)(lLinkedSubject.DOCUMENTID ?? 0),
                        SubjectName = TextUtils.BuildFullName((lLinkedSubject.Name1 ?? ""),
                            (lLinkedSubject.Name2 ?? ""), (lLinkedSubject.Name3 ?? ""), (lLinkedSubject.Name4 ?? ""),
                            (ESubjectType)(lLinkedSubject.SUBJECTTYPE ?? 0)),
                        RoleDesc = GetRole((long)(lLinkedSubject.ROLECODE ?? 0)).ROLEDESCRIPTOR,
                        IsPrincipal = (lLinkedSubject.ISPRINCIPALSUBJECT == 1) ? true : false,
                    };
                    lModel.Subjects.Add(lSubjectModel);
                    // The scan stops at the first entry whose SUBJECTID equals the current
                    // subject's, because a single match is enough to reject the request.
                    if (lSubjectModel.SUBJECTID == subject.SUBJECTID)
                    {
                        lSubjectLinked = true;
                        break;
                    }
                }

                // fetch media items linked to this document
                lModel.MediaLinks = DataSvc.GetMediaLinksForOwner((long)lModel.DOCUMENTID, EMediaOwnerType.DOCUMENT);
                // Media links are already loaded at this point, but on a duplicate they are
                // discarded along with the model.
                if (lSubjectLinked)
                {
                    // The user is warned before null is returned, so a caller cannot tell a
                    // duplicate link from missing input by the return value alone.
                    DataSvc.DialogService().ShowWarningMessage("The current subject is already linked to this document.", "Invalid Request");
                    return null;
                }

                // add a link between this document and the current subject
                var lNewLinkedSubject = new SubjectDataLinkModel();
                {
                    lNewLinkedSubject.SUBJECTDOCUMENTID = -1;
                    lNewLinkedSubject.SUBJECTID = subject.SUBJECTID;
                    lNewLinkedSubject.DOCUMENTID = (long)lModel.DOCUMENTID;
                    lNewLinkedSubject.SubjectName = TextUtils.BuildFullName((subject.Name1 ?? ""),
                        (subject.Name2 ?? ""), (subject.Name3 ?? ""), (subject.Name4 ?? ""),
                        (ESubjectType)subject.SUBJECTTYPE);
                    lNewLinkedSubject.RoleDesc = "";
                    lNewLinkedSubject.IsPrincipal = false;
                }
                // The count passed covers only the subjects already linked, because the new link
                // is added afterwards; for example, a document with two existing links passes 2.
                InsertDocSubjectRec(lModel, lModel.Subjects.Count);
                // The -1 placeholder is replaced by whatever SUBJECTDOCUMENTID lModel holds once
                // InsertDocSubjectRec returns, so this must come after the insert.
                lNewLinkedSubject.SUBJECTDOCUMENTID = lModel.SUBJECTDOCUMENTID;
                lModel.Subjects.Add(lNewLinkedSubject);
            }
            // lModel is not null here, because the empty-result check guarantees at least one pass
            // through the loop.
            return new SubjectDocDataModelVM(lModel);
        }

    }
}
