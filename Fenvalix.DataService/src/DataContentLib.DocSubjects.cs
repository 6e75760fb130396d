/*
 * Loads the subjects linked to one document and turns each returned record into three objects: a
 * SUBJECT, a SUBJECTDOCUMENTLINK and a DocumentSubjectModel that holds both. Before building them,
 * it recounts the role and relation fields on the first page of the template's details layout into
 * that page's RoleCount. Each finished subject model is appended to the document model's
 * DocSubjects. It is then handed, with the same detail data set, to FillDetailedContent, so that
 * call receives a model whose subject, link and names are already set.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using Fenvalix.DataAccess;
using System.Windows;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
using SUBJECT = Fenvalix.Models.SUBJECT;
using SUBJECTDOCUMENTLINK = Fenvalix.Models.SUBJECTDOCUMENTLINK;
namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Appends to docModel.DocSubjects without clearing it first, so calling this twice for the
        /// same model adds every subject a second time.
        /// </summary>
        private void FillDocSubjects(DocumentDataModel docModel, DynDataSet subjDocDetailData)
        {
            var aSubjectList = DataSvc.GetDataAccess().GetDocSubjects(docModel.DocumentID);
            // When there is no details layout or it has no pages, the count is skipped and
            // RoleCount keeps whatever value it had before.
            if (_TemplateLib.GetDetailsLayout() != null && _TemplateLib.GetDetailsLayout().Pages.Count > 0)
            {
                // Reset before counting so that repeated loads do not add onto an earlier total;
                // for example, a page with one role field and one relation field ends at 2.
                _TemplateLib.GetDetailsLayout().Pages[0].RoleCount = 0;
                foreach (FieldModelVM aField in _TemplateLib.GetDetailsLayout().Pages[0].Fields)
                {
                    if (aField.INFOTYPECODE == Constants.SUBJ_DOC_ROLE_INFOTYPECODE)
                        _TemplateLib.GetDetailsLayout().Pages[0].RoleCount++;
                    if (aField.INFOTYPECODE == Constants.SUBJ_DOC_RELATION_INFOTYPECODE)
                        _TemplateLib.GetDetailsLayout().Pages[0].RoleCount++;
                }
            }

            // One record carries both the subject columns and the link columns, which is why a
            // single row fills two objects below.
            foreach (var subJson in aSubjectList)
            {
                // Text fields fall back to an empty string and the four name IDs fall back to 0.
                // The place part IDs and audit fields stay nullable. Any nonzero ISLIVING value
                // counts as living.
                var aSUBJECT = new SUBJECT
                {
                    SUBJECTID = (long) subJson.SUBJECTID,
                    SUBJECTTYPE = (int) subJson.SUBJECTTYPE,
                    Name1 = (string) subJson.Name1 ?? "",
                    Name2 = (string) subJson.Name2 ?? "",
                    Name3 = (string) subJson.Name3 ?? "",
                    Name4 = (string) subJson.Name4 ?? "",
                    NAMEID1 = (long?) subJson.NAMEID1 ?? 0,
                    NAMEID2 = (long?) subJson.NAMEID2 ?? 0,
                    NAMEID3 = (long?) subJson.NAMEID3 ?? 0,
                    NAMEID4 = (long?) subJson.NAMEID4 ?? 0,
                    ALTERNATEID = (string) subJson.ALTERNATEID ?? "",
                    ALIAS = (string) subJson.ALIAS ?? "",
                    NICKNAME = (string) subJson.NICKNAME ?? "",
                    ALTFIELD1 = (string) subJson.ALTFIELD1 ?? "",
                    ALTFIELD2 = (string) subJson.ALTFIELD2 ?? "",
                    EVENT1DATE = (string) subJson.EVENT1DATE ?? "",
                    EVENT1LOCATION = (string) subJson.EVENT1LOCATION ?? "",
                    EVENT1SORTDATE = (string) subJson.EVENT1SORTDATE ?? "",
                    EVENT2DATE = (string) subJson.EVENT2DATE ?? "",
                    EVENT2LOCATION = (string) subJson.EVENT2LOCATION ?? "",
                    EVENT2SORTDATE = (string) subJson.EVENT2SORTDATE ?? "",
                    EVENT3DATE = (string) subJson.EVENT3DATE ?? "",
                    EVENT3LOCATION = (string) subJson.EVENT3LOCATION ?? "",
                    EVENT3SORTDATE = (string) subJson.EVENT3SORTDATE ?? "",
                    ADM0PLACEPARTID = (long?) subJson.ADM0PLACEPARTID,
                    ADM1PLACEPARTID = (long?) subJson.ADM1PLACEPARTID,
                    ADM2PLACEPARTID = (long?) subJson.ADM2PLACEPARTID,
                    ADM3PLACEPARTID = (long?) subJson.ADM3PLACEPARTID,
                    ADM4PLACEPARTID = (long?) subJson.ADM4PLACEPARTID,
                    ADM5PLACEPARTID = (long?) subJson.ADM5PLACEPARTID,
                    PLACELATITUDE = (string) subJson.PLACELATITUDE ?? "",
                    PLACELONGITUDE = (string) subJson.PLACELONGITUDE ?? "",
                    ADM0PLACE = (string) subJson.PName0 ?? "",
                    ADM1PLACE = (string) subJson.PName1 ?? "",
                    ADM2PLACE = (string) subJson.PName2 ?? "",
                    ADM3PLACE = (string) subJson.PName3 ?? "",
                    ADM4PLACE = (string) subJson.PName4 ?? "",
                    ADM5PLACE = (string) subJson.PName5 ?? "",
                    OTHERSURNAMES = (string) subJson.OTHERSURNAMES ?? "",
                    MARRIEDNAMES = (string) subJson.MARRIEDNAMES ?? "",
                    SEX = (string) subJson.SEX ?? "",
                    ISLIVING = (short) subJson.ISLIVING != 0,
                    REMARKS = (string) subJson.REMARKS ?? "",
                    EXTRA1 = (string) subJson.EXTRA1 ?? "",
                    EXTRA2 = (string) subJson.EXTRA2 ?? "",
                    EXTRA3 = (string) subJson.EXTRA3 ?? "",
                    DESCRIPTION = (string) subJson.DESCRIPTION ?? "",
                    ENTITYTYPE = (string) subJson.ENTITYTYPE ?? "",
                    FSFTID = (string) subJson.FSFTID ?? "",
                    UIDLIST = (string) subJson.UIDLIST ?? "",
                    CREATEDBYID = (long?) subJson.SCREATEDBYID,
                    CREATEDDATE = (DateTime?) subJson.SCREATEDDATE,
                    UPDATEDBYID = (long?) subJson.SUPDATEDBYID,
                    UPDATEDDATE = (DateTime?) subJson.SUPDATEDDATE
                };
                var aSubject = aSUBJECT;
                // DetailContentRecs starts as an empty list rather than null.
                var lDocSubject = new DocumentSubjectModel() { DetailContentRecs = new List<DOCUMENTDETAILSCONTENT>() };
                // The link's audit fields read the Link-prefixed columns while the subject used
                // the S-prefixed ones, keeping the two sets of audit data apart.
                // ISPRINCIPALSUBJECT is true only for exactly 1, unlike ISLIVING above.
                var aLink = new SUBJECTDOCUMENTLINK
                {
                    ACTUALNAME1 = (string) subJson.ACTUALNAME1 ?? "",
                    ACTUALNAME2 = (string) subJson.ACTUALNAME2 ?? "",
                    ACTUALNAME3 = (string) subJson.ACTUALNAME3 ?? "",
                    ACTUALNAME4 = (string) subJson.ACTUALNAME4 ?? "",
                    DETAILLINEID = (long) subJson.DETAILLINEID,
                    DOCUMENTID = (long?) subJson.DOCUMENTID,
                    ISPRINCIPALSUBJECT = (short) subJson.ISPRINCIPALSUBJECT == 1,
                    SUBJECTID = (long?) subJson.SUBJECTID,
                    LINE = (string) subJson.LINE ?? "",
                    PAGE = (string) subJson.PAGE ?? "",
                    COLNUMBER = (string) subJson.COLNUMBER ?? "",
                    ROLECODE = (long?) subJson.ROLECODE,
                    ROLECODE2 = (long?) subJson.ROLECODE2,
                    SUBJECTDOCUMENTID = (long) subJson.SUBJECTDOCUMENTID,
                    CREATEDBYID = (long?) subJson.LinkCREATEDBYID,
                    CREATEDDATE = (DateTime?) subJson.LinkCREATEDDATE,
                    UPDATEDBYID = (long?) subJson.LinkUPDATEDBYID,
                    UPDATEDDATE = (DateTime?) subJson.LinkUPDATEDDATE
                };
                var aSubjDoc = aLink;
                lDocSubject.SUBJDOCLINK = aSubjDoc;
                lDocSubject.Subject = aSubject;

                // NAME is built from the subject's stored names, while ACTUALNAME below uses the
                // names recorded on this link. Both use the subject's type, so the two differ only
                // where the names on the link differ from the subject's.
                lDocSubject.NAME = TextUtils.BuildFullName(lDocSubject.Subject.Name1, lDocSubject.Subject.Name2,
                    lDocSubject.Subject.Name3, lDocSubject.Subject.Name4, (ESubjectType) lDocSubject.Subject.SUBJECTTYPE);
                lDocSubject.ACTUALNAME = TextUtils.BuildFullName(aSubjDoc.ACTUALNAME1, aSubjDoc.ACTUALNAME2,
                    aSubjDoc.ACTUALNAME3, aSubjDoc.ACTUALNAME4, (ESubjectType) lDocSubject.Subject.SUBJECTTYPE);
                // Added to the document before its detail content is filled, so the subject is
                // already in DocSubjects while FillDetailedContent runs.
                docModel.DocSubjects.Add(lDocSubject);
                FillDetailedContent(lDocSubject, subjDocDetailData);
            }
        }
    }
}
