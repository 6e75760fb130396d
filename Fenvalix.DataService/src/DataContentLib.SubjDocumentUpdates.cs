/*
 * Builds and refreshes the subject entries attached to a document's detail data, as part of
 * DataContentLib. CreateNewSubjDocument assembles a new subject link with temporary negative IDs,
 * recounts role fields on the first template page, fills its detail content and tags the
 * document's last detail row with the link ID. UpdateDocSubjectsContent later pairs each document
 * subject with its detail row through that LinkedIndex. For changed rows it unloads the row into
 * the subject, reformats event dates, pushes detail records into the link and rebuilds names.
 * UpdateEventDateFields and GetContentString compose combined date strings from separate part
 * fields, and UpdateSubjectNameFields re-resolves the four name IDs.
 */
namespace Fenvalix.DataService
{
    using Fenvalix.Common;
    using Fenvalix.DataAccess;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using DevExpress.Xpf.Core;
    using System;
    using System.Collections.Generic;
    using System.Windows;
    using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
    using SUBJECT = Fenvalix.Models.SUBJECT;
    using SUBJECTDOCUMENTLINK = Fenvalix.Models.SUBJECTDOCUMENTLINK;

    public partial class DataContentLib
    {
        #region Methods
        /// <summary>
        /// Creates the view model for a subject newly linked to the document. Empty actual names,
        /// current researcher stamps and UTC times are set before the detail content is filled.
        /// subjectID defaults to -1 when the caller has no subject yet.
        /// </summary>
        private DocumentSubjectModelVM CreateNewSubjDocument(DocumentDataModelVM docDataModelVM, long detailLineID, int SubjectType, long subjectID = -1)
        {
        
            SUBJECT subject = null;
            long docID = docDataModelVM.DocumentID;
            // Outside migration the subject is looked up by the given ID. During migration a null
            // ID is passed, so the existing subject row is not required.
            if (!DataSvc.IsDbVersionMigration())
            {
                subject = GetSubject(subjectID, SubjectType);
            }
            else
            {
                //データベースバージョンマイグレーション中には、Subject（DocSubject）が物理削除されているかもしれないので、チェックしない
                subject = GetSubject(null, SubjectType);
                
            }

            // The link starts with blank page, line, column and actual-name strings and no role
            // codes. The caller or the detail unload fills these in later.
            var docSub = new DocumentSubjectModel
            {
                SUBJDOCLINK = new SUBJECTDOCUMENTLINK
                {
                    SUBJECTID = subjectID, // this is a tmp ID until it is permanently saved. After save, we reset to actual DB ID. See SaveDocumentData
                    SUBJECTDOCUMENTID = -1,  //これはわざと-1で一時的なIDにしている　For Dapper　でinsertした時にMgrにSUBJECTDOCUMENTIDの値が返ってくるので、上書きされるはず。
                    DOCUMENTID = docID,
                    ACTUALNAME1 = "",
                    ACTUALNAME2 = "",
                    ACTUALNAME3 = "",
                    ACTUALNAME4 = "",
                    DETAILLINEID = detailLineID,
                    ISPRINCIPALSUBJECT = false,
                    LINE = "",
                    PAGE = "",
                    COLNUMBER = "",
                    ROLECODE = null,
                    ROLECODE2 = null,
                    CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                },
                Subject = subject,
                DetailContentRecs = new List<DOCUMENTDETAILSCONTENT>()
            };

            // NAME comes from the subject's own name parts. ACTUALNAME comes from the link's
            // actual names, which are still the empty strings set above, so it starts from blanks.
            docSub.NAME = TextUtils.BuildFullName(docSub.Subject.Name1, docSub.Subject.Name2, docSub.Subject.Name3, docSub.Subject.Name4, (ESubjectType)docSub.Subject.SUBJECTTYPE);
            docSub.ACTUALNAME = TextUtils.BuildFullName(docSub.SUBJDOCLINK.ACTUALNAME1, docSub.SUBJDOCLINK.ACTUALNAME2, docSub.SUBJDOCLINK.ACTUALNAME3, docSub.SUBJDOCLINK.ACTUALNAME4, (ESubjectType)docSub.Subject.SUBJECTTYPE);

            // テンプレートに初めて図表　編集者を作成した時に、編集者ロールが２つになるため、テンプレート取得後にRoleCountを再計算する     
            if (_TemplateLib.GetDetailsLayout() != null && _TemplateLib.GetDetailsLayout().Pages.Count > 0)
            {
                // RoleCount is reset before counting so repeated calls do not keep adding to the
                // previous total. For example, two role fields and one relation field on page 0
                // give RoleCount 3.
                _TemplateLib.GetDetailsLayout().Pages[0].RoleCount = 0;

                // Only the first page's fields are counted, and each field adds at most one, since
                // a field has a single INFOTYPECODE.
                foreach (FieldModelVM fvm in _TemplateLib.GetDetailsLayout().Pages[0].Fields)
                {
                    if (fvm.INFOTYPECODE == Constants.SUBJ_DOC_ROLE_INFOTYPECODE)
                    {
                        _TemplateLib.GetDetailsLayout().Pages[0].RoleCount++;
                    }

                    if (fvm.INFOTYPECODE == Constants.SUBJ_DOC_RELATION_INFOTYPECODE)
                    {
                        _TemplateLib.GetDetailsLayout().Pages[0].RoleCount++;
                    }
                }
            }

            // Fix NPE: if TemplateLib.GetDetailsLayout() returns null, let's stop and report error
            FillDetailedContent(docSub, docDataModelVM.DetailContent);
            var docSubVM = new DocumentSubjectModelVM(docSub);
            docSubVM.SUBJDOCLINK.SUBJECTDOCUMENTID = -1 * detailLineID;  //これはわざと-1で一時的なIDにしている　For Dapper　でinsertした時にMgrにSUBJECTDOCUMENTIDの値が返ってくるので、上書きされるはず。


            // ダイアログのチェックボックスからコピーするフラグ
            dynamic dobVM = docDataModelVM.DetailContent.Records[docDataModelVM.DetailContent.Records.Count - 1];
            // LinkedIndex is the value UpdateDocSubjectsContent compares with each subject's
            // SUBJECTDOCUMENTID to find this row. The newest detail row is taken as the last
            // element of Records, so Records must not be empty here.
            dobVM.LinkedIndex = docSub.SUBJDOCLINK.SUBJECTDOCUMENTID;
            ((ExpandoVM)dobVM).CopyFlag = true;

            // When no details layout is loaded, the error is logged and shown to the user, and the
            // caller receives null instead of a view model.
            if (_TemplateLib.GetDetailsLayout() == null)
            {
                LogUtil.Log("CreateNewSubjDocument: Template has not been loaded properly.", ELogPriority.Error);
                DataSvc.DialogService().ShowExceptionMessage("The template for this document has not been loaded properly.", "Contact Fenvalix support.");
                return null;
            }

            return docSubVM;
        }

        /// <summary>
        /// Rewrites up to five combined date fields from their separate part fields in the
        /// subject's detail records. A combined field is written only when it and at least one of
        /// its parts exist.
        /// </summary>
        private void UpdateEventDateFields(DocumentSubjectModelVM subjDocModelVM, DocumentDataModelVM docModelVM)
        {
            // An index of -1 means the matching field was not found among the detail records.
            int eventDateIndex = -1;
            int eventYearIndex = -1;
            int eventMonthIndex = -1;
            int eventDayIndex = -1;
            int event2DateIndex = -1;
            int event2YearIndex = -1;
            int event2MonthIndex = -1;
            int event2DayIndex = -1;
            int event3DateIndex = -1;
            int event3YearIndex = -1;
            int event3MonthIndex = -1;
            int event3DayIndex = -1;
            int eventClaratHistIndex = -1;
            int event4DateIndex = -1;
            int event4YearIndex = -1;
            int event4MonthIndex = -1;
            int event4DayIndex = -1;

            // A null event type becomes 0, so only a document whose EVENTTYPECODE equals the
            // burial constant reaches the funeral-date branch below.
            long eventType = docModelVM.EVENTTYPECODE ?? 0;

            // Each record index is stored under its info type code. If a code occurs more than
            // once, the last occurrence wins.
            for (int i = 0; i < subjDocModelVM.DetailContentRecs.Count; i++)
            {
                switch (subjDocModelVM.DetailContentRecs[i].INFOTYPECODE)
                {
                    case Constants.DOC_EVENT_DAY_INFOTYPECODE:
                        eventYearIndex = i;
                        break;
                    case Constants.DOC_EVENT_MONTH_INFOTYPECODE:
                        eventMonthIndex = i;
                        break;
                    case Constants.DOC_EVENT_YEAR_INFOTYPECODE:
                        eventDayIndex = i;
                        break;
                    case Constants.DOC_EVENT_DATE_INFOTYPECODE:
                        eventDateIndex = i;
                        break;

                    case Constants.SUBJ_DOC_BIRTHDAY_INFOTYPECODE:
                        event2YearIndex = i;
                        break;
                    case Constants.SUBJ_DOC_BIRTHMONTH_INFOTYPECODE:
                        event2MonthIndex = i;
                        break;
                    case Constants.SUBJ_DOC_BIRTHYEAR_INFOTYPECODE:
                        event2DayIndex = i;
                        break;
                    case Constants.SUBJ_DOC_BIRTHDATE_INFOTYPECODE:
                        event2DateIndex = i;
                        break;

                    case Constants.SUBJ_DOC_DEATHDAY_INFOTYPECODE:
                        event3YearIndex = i;
                        break;
                    case Constants.SUBJ_DOC_DEATHMONTH_INFOTYPECODE:
                        event3MonthIndex = i;
                        break;
                    case Constants.SUBJ_DOC_DEATHYEAR_INFOTYPECODE:
                        event3DayIndex = i;
                        break;
                    case Constants.SUBJ_DOC_DEATHDATE_INFOTYPECODE:
                        event3DateIndex = i;
                        break;

                    case Constants.SUBJ_DOC_ENUMDAY_INFOTYPECODE:
                        event4YearIndex = i;
                        break;
                    case Constants.SUBJ_DOC_ENUMMONTH_INFOTYPECODE:
                        event4MonthIndex = i;
                        break;
                    case Constants.SUBJ_DOC_ENUMYEAR_INFOTYPECODE:
                        event4DayIndex = i;
                        break;
                    case Constants.SUBJ_DOC_ENUMDATE_INFOTYPECODE:
                        event4DateIndex = i;
                        break;

                    case Constants.SUBJ_DOC_FUNERALDATE_INFOTYPECODE:
                        eventClaratHistIndex = i;
                        break;
                }
            }

            // Missing parts contribute empty strings. Trim removes only the outer spaces, so "",
            // "3", "12" gives "3 12", while "1990", "", "5" gives "1990  5" with a double space
            // kept.
            if (eventDateIndex > -1)
            {
                if (eventYearIndex > -1 || eventMonthIndex > -1 || eventDayIndex > -1)
                {
                    string eyear = "";
                    string emonth = "";
                    string eday = "";
                    string sysDate = "";

                    if (eventYearIndex > -1)
                    {
                        eyear = GetContentString(subjDocModelVM, eventYearIndex);
                    }
                    if (eventMonthIndex > -1)
                    {
                        emonth = GetContentString(subjDocModelVM, eventMonthIndex);
                    }
                    if (eventDayIndex > -1)
                    {
                        eday = GetContentString(subjDocModelVM, eventDayIndex);
                    }

                    sysDate = string.Format("{0} {1} {2}", eyear, emonth, eday);
                    sysDate = sysDate.Trim();
                    subjDocModelVM.DetailContentRecs[eventDateIndex].VALUE = sysDate;
                }
            }

            // This group and the two that follow repeat the same composition for their own part
            // and date indexes. The groups are independent, so their order does not affect the
            // results.
            if (event4DateIndex > -1)
            {
                if (event4YearIndex > -1 || event4MonthIndex > -1 || event4DayIndex > -1)
                {
                    string e4year = "";
                    string e4month = "";
                    string e4day = "";

                    string sysDate = "";

                    if (event4YearIndex > -1)
                    {
                        e4year = GetContentString(subjDocModelVM, event4YearIndex);
                    }
                    if (event4MonthIndex > -1)
                    {
                        e4month = GetContentString(subjDocModelVM, event4MonthIndex);
                    }
                    if (event4DayIndex > -1)
                    {
                        e4day = GetContentString(subjDocModelVM, event4DayIndex);
                    }

                    sysDate = string.Format("{0} {1} {2}", e4year, e4month, e4day);
                    sysDate = sysDate.Trim();
                    subjDocModelVM.DetailContentRecs[event4DateIndex].VALUE = sysDate;
                }
            }


            if (event2DateIndex > -1)
            {
                if (event2YearIndex > -1 || event2MonthIndex > -1 || event2DayIndex > -1)
                {
                    string e2year = "";
                    string e2month = "";
                    string e2day = "";

                    string sysDate = "";

                    if (event2YearIndex > -1)
                    {
                        e2year = GetContentString(subjDocModelVM, event2YearIndex);
                    }
                    if (event2MonthIndex > -1)
                    {
                        e2month = GetContentString(subjDocModelVM, event2MonthIndex);
                    }
                    if (event2DayIndex > -1)
                    {
                        e2day = GetContentString(subjDocModelVM, event2DayIndex);
                    }

                    sysDate = string.Format("{0} {1} {2}", e2year, e2month, e2day);
                    sysDate = sysDate.Trim();
                    subjDocModelVM.DetailContentRecs[event2DateIndex].VALUE = sysDate;
                }
            }
            if (event3DateIndex > -1)
            {
                if (event3YearIndex > -1 || event3MonthIndex > -1 || event3DayIndex > -1)
                {
                    string e3year = "";
                    string e3month = "";
                    string e3day = "";

                    string sysDate = "";

                    if (event3YearIndex > -1)
                    {
                        e3year = GetContentString(subjDocModelVM, event3YearIndex);
                    }
                    if (event3MonthIndex > -1)
                    {
                        e3month = GetContentString(subjDocModelVM, event3MonthIndex);
                    }
                    if (event3DayIndex > -1)
                    {
                        e3day = GetContentString(subjDocModelVM, event3DayIndex);
                    }

                    sysDate = string.Format("{0} {1} {2}", e3year, e3month, e3day);
                    sysDate = sysDate.Trim();
                    subjDocModelVM.DetailContentRecs[event3DateIndex].VALUE = sysDate;
                }
            }
            // For burial events, the funeral-date field receives the same composed string as the
            // first event date group, built from that group's part indexes.
            if (eventType == Constants.BURIAL_EVENTTYPE && eventClaratHistIndex > -1)
            {
                if (eventYearIndex > -1 || eventMonthIndex > -1 || eventDayIndex > -1)
                {
                    string eyear = "";
                    string emonth = "";
                    string eday = "";

                    string sysDate = "";

                    if (eventYearIndex > -1)
                    {
                        eyear = GetContentString(subjDocModelVM, eventYearIndex);
                    }
                    if (eventMonthIndex > -1)
                    {
                        emonth = GetContentString(subjDocModelVM, eventMonthIndex);
                    }
                    if (eventDayIndex > -1)
                    {
                        eday = GetContentString(subjDocModelVM, eventDayIndex);
                    }

                    sysDate = string.Format("{0} {1} {2}", eyear, emonth, eday);
                    sysDate = sysDate.Trim();
                    subjDocModelVM.DetailContentRecs[eventClaratHistIndex].VALUE = sysDate;
                }
            }
        }

        /// <summary>
        /// Reads the text of one detail record. String-typed records use VALUESTRING and every
        /// other type uses VALUE, with null turned into an empty string so the date composition
        /// never formats null.
        /// </summary>
        private string GetContentString(DocumentSubjectModelVM docSubj, int idx)
        {
            DOCUMENTDETAILSCONTENTVM docSubjLinkRow = docSubj.DetailContentRecs[idx];

            if (docSubjLinkRow.VALUETYPE == EInfoValueType.String)
            {
                if (docSubjLinkRow.VALUESTRING != null)
                {
                    return docSubjLinkRow.VALUESTRING;
                }
                else
                {
                    return "";
                }
            }
            else
            {
                if (docSubjLinkRow.VALUE != null)
                {
                    return docSubjLinkRow.VALUE;
                }
                else
                {
                    return "";
                }
            }
        }

        /// <summary>
        /// Convenience overload that forwards the document subject's SUBJECT view model.
        /// </summary>
        private void UpdateSubjectNameFields(DocumentSubjectModelVM subjDocModelVM)
        {
            UpdateSubjectNameFields(subjDocModelVM.Subject);
        }
        /// <summary>
        /// For each of the four name parts, NameIndexIsChanging receives the part text, subject
        /// type, part number 1 to 4 and the current ID by reference. The name ID is replaced only
        /// when that call returns true.
        /// </summary>
        internal void UpdateSubjectNameFields(SUBJECTVM subjectVM)
        {
            long? nameNewIndex;

            // A part is re-resolved when its text changed or its ID is null or negative.
            if (subjectVM.Name1IsChanged || subjectVM.NAMEID1 == null || subjectVM.NAMEID1 < 0)//最初に保存する時もNAMEIDは登録されているので、通らない
            {
                nameNewIndex = subjectVM.NAMEID1;
                if (NameIndexIsChanging(subjectVM.Name1, subjectVM.SUBJECTTYPE, 1, ref nameNewIndex))
                {
                    subjectVM.NAMEID1 = nameNewIndex;
                }
            }
            if (subjectVM.Name2IsChanged || subjectVM.NAMEID2 == null || subjectVM.NAMEID2 < 0)
            {
                nameNewIndex = subjectVM.NAMEID2;
                if (NameIndexIsChanging(subjectVM.Name2, subjectVM.SUBJECTTYPE, 2, ref nameNewIndex))
                {
                    subjectVM.NAMEID2 = nameNewIndex;
                }
            }
            if (subjectVM.Name3IsChanged || subjectVM.NAMEID3 == null || subjectVM.NAMEID3 < 0)
            {
                nameNewIndex = subjectVM.NAMEID3;
                if (NameIndexIsChanging(subjectVM.Name3, subjectVM.SUBJECTTYPE, 3, ref nameNewIndex))
                {
                    subjectVM.NAMEID3 = nameNewIndex;
                }
            }
            if (subjectVM.Name4IsChanged || subjectVM.NAMEID4 == null || subjectVM.NAMEID4 < 0)
            {
                nameNewIndex = subjectVM.NAMEID4;
                if (NameIndexIsChanging(subjectVM.Name4, subjectVM.SUBJECTTYPE, 4, ref nameNewIndex))
                {
                    subjectVM.NAMEID4 = nameNewIndex;
                }
            }
        }

        /// <summary>
        /// Synchronises every subject of the document with the detail rows the user edited. Each
        /// subject is matched to its row by LinkedIndex, and its names are rebuilt afterwards.
        /// </summary>
        internal void UpdateDocSubjectsContent(DocumentDataModelVM docModelVM)
        {
            var lastIndex = docModelVM.DocSubjects.Count;

            // removeIndex marks where each search starts. It advances only when a match is found
            // exactly at it, so subjects whose rows are in the same order scan one record each.
            // For example, rows for A, B and C at 0, 1 and 2 move it to 1, 2 and then 3.
            int removeIndex = 0;

            foreach (var docSubj in docModelVM.DocSubjects)
            {
                var doc = docSubj.Model;
                dynamic tmpVM = null;
                int idx;
                for (idx = removeIndex; idx < docModelVM.DetailContent.Records.Count; idx++)
                {
                    var vm = docModelVM.DetailContent.Records[idx];
                    dynamic linkRec = vm;
                    // Rows are matched through the dynamic LinkedIndex member that
                    // CreateNewSubjDocument sets. The comparison happens at run time, so a row
                    // without that member fails at run time rather than at compile time.
                    if (linkRec.LinkedIndex == docSubj.SUBJDOCLINK.SUBJECTDOCUMENTID)
                    {
                        if (removeIndex == idx)
                        {
                            removeIndex++; // 順番に並んでないと次回の検索ループを短くするためのもの
                        }

                        tmpVM = vm;
                        break;
                    }
                }

                // Only unload the subject if it has changed
                if (tmpVM != null && ((ExpandoVM)tmpVM).IsChanged)
                {
                    // The subject content is unloaded before the detail content, and both run
                    // before the event dates are reformatted from the subject's fields.
                    UnloadSubjectContent(docSubj, tmpVM);
                    UnloadDetailContent(docSubj, tmpVM, (ESubjectType)docSubj.Subject.SUBJECTTYPE);

                    //必要事実を更新
                    if (docSubj.Subject.EVENT1DATEIsChanged)
                    {
                        // Each changed event date is passed through DateField and replaced by its
                        // formatted text, so the stored value follows the configured
                        // year-month-day format.
                        var sysdate = new DateField(docSubj.Subject.EVENT1DATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
                        docSubj.Subject.EVENT1DATE = sysdate.GetFormatedText();//年月日ラジオボタン対応
                    }
                    if (docSubj.Subject.EVENT2DATEIsChanged)
                    {
                        var sysdate2 = new DateField(docSubj.Subject.EVENT2DATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
                        docSubj.Subject.EVENT2DATE = sysdate2.GetFormatedText();//年月日ラジオボタン対応
                    }
                    if (docSubj.Subject.EVENT3DATEIsChanged)
                    {
                        var sysdate3 = new DateField(docSubj.Subject.EVENT3DATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
                        docSubj.Subject.EVENT3DATE = sysdate3.GetFormatedText();//年月日ラジオボタン対応
                    }
                }

                // When any detail record changed, every record in the collection is pushed into
                // the link, not only the changed ones.
                if (docSubj.DetailContentRecs.IsChanged)
                {
                    foreach (DOCUMENTDETAILSCONTENTVM vm in docSubj.DetailContentRecs)
                    {
                        UpdateSubjDocLinkData(vm, docSubj);
                    }
                }

                // ACTUALNAME is rebuilt for every subject, changed or not, from the link's four
                // actual-name parts.
                docSubj.ACTUALNAME = TextUtils.BuildFullName(docSubj.SUBJDOCLINK.ACTUALNAME1, docSubj.SUBJDOCLINK.ACTUALNAME2, docSubj.SUBJDOCLINK.ACTUALNAME3, docSubj.SUBJDOCLINK.ACTUALNAME4, (ESubjectType)docSubj.Subject.SUBJECTTYPE);

                // Name ID resolution is skipped during database version migration, matching the
                // migration handling in CreateNewSubjDocument.
                if (!DataSvc.IsDbVersionMigration())
                {
                    UpdateSubjectNameFields(docSubj);
                }
            }
        }
        #endregion  //menthods
    }
}
