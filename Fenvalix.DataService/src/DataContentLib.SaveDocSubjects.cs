namespace Fenvalix.DataService
{
    using Fenvalix.AccessSupport;
    using Fenvalix.Common;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using DevExpress.Mvvm;
    using DevExpress.XtraReports.Parameters;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    #region Fenvalix Subject Document Methods

    /// <summary>
    /// Provides common data access methods for Subject View Models.
    /// </summary>
    public partial class DataContentLib : IDataContentLib
    {
        // Save Subject and Subject-Document link for main subjects and subject additional links.
        internal void SaveDocSubjects(DocumentDataModelVM docModelVM)
        {
            List<long> removedSubjectIDs = new List<long>();
            if (!docModelVM.IsChanged) return;

            bool bSubjectsDeleted = false;
            // Delete all Subject-Document links for links that have been removed.
            // Checking for orphan subjects is done later.
            foreach (var item in docModelVM.DocSubjects.RemovedItems)
            {  // DELETING A SUBJECT PUTS THE ITEM HERE
                // Linking an existing subject (even from another Document) creates ObjectID<0
                if (item.SUBJDOCLINK.SUBJECTDOCUMENTID > 0)
                {
                    removedSubjectIDs.Add(item.SUBJDOCLINK.SUBJECTID.GetValueOrDefault());
                    DeleteSubjDocumentLinks(item.SUBJDOCLINK.DOCUMENTID.GetValueOrDefault(), item.SUBJDOCLINK.SUBJECTID.GetValueOrDefault());
                    bSubjectsDeleted = true;
                }
            }

            // If we have a large number of Subjects to save, commit the current transaction to catch and db checkpoints.
            bool inTransaction = DataSvc.GetDataAccess().HasTransaction();
            bool closeTrans = false;
            // The split into several transactions only happens when the caller already holds a
            // transaction and there are more than 50 subjects. In every other case the whole save
            // runs inside whatever transaction the caller holds.
            if (docModelVM.DocSubjects.Count > 50 && inTransaction)
            {
                DataSvc.GetDataAccess().CloseTransaction(true);
                DBUtils.DoEvents();
                closeTrans = true;
            }

            // Now insert/update any remaining subject content.
            int nAttempt = 0;
            int MAX_ATTEMPTS = 40;
            double nRecCtr = 0;
            int nDetailCount = docModelVM.DocSubjects.Count;
            int detailRecNum = 0;
            long nDetailLineID = 1;
            // Progress starts at 0 percent here. If DocSubjects is empty, 0/0 in double arithmetic
            // gives NaN, and casting NaN to int has no fixed meaning, so the first report is not
            // guaranteed to be 0.
            DataSvc.UpdateLongDocConversion((int)(nRecCtr / nDetailCount * 100));

            foreach (var item in docModelVM.DocSubjects)
            { // For each subject, find the detail record linked to it.
                if (closeTrans)
                {
                    if (!DataSvc.GetDataAccess().HasTransaction())
                        DataSvc.GetDataAccess().BeginTransaction();
                }
                DocumentSubjectModel DocSubj = item.Model;
                DocSubj.SUBJDOCLINK.DETAILLINEID = nDetailLineID;
                nDetailLineID++;
                dynamic matchingRecord = null;
                int startDetailRec = 0;
                // Records are expected to roughly follow the subject order. The search starts at
                // detailRecNum, and detailRecNum only moves forward when the match is the first
                // record scanned. A match further ahead leaves detailRecNum where it is, so
                // records that were skipped can still be matched by later subjects.
                for (int detailRec = detailRecNum; detailRec < docModelVM.DetailContent.Records.Count; detailRec++)
                {
                    startDetailRec++;
                    dynamic detailDoc = docModelVM.DetailContent.Records[detailRec];
                    // New links have SUBJECTDOCUMENTID <= 0. Their detail record has to carry the
                    // same non-positive LinkedIndex to be matched before the link gets its real
                    // ID.
                    if (detailDoc.LinkedIndex == item.SUBJDOCLINK.SUBJECTDOCUMENTID)
                    {
                        if (detailRecNum == detailRec)
                            detailRecNum++;
                        matchingRecord = detailDoc;
                        break;
                    }
                }
                // A converted document unloads every subject, even when it has no changed or
                // matching detail record. In that case matchingRecord may be null.
                if ((matchingRecord != null && ((ExpandoVM)matchingRecord).IsChanged) || GetCurrentDocument().WasConverted)
                {
                    if (!DataSvc.IsDbVersionMigration())
                    {
                        UnloadSubjectContent(item, matchingRecord);
                    }
                    UnloadDetailContent(item, matchingRecord, (ESubjectType)item.Subject.SUBJECTTYPE);
                }

                // Move details and links.
                if (item.DetailContentRecs.IsChanged)
                {
                    foreach (var detailItem in item.DetailContentRecs)
                    {
                        UpdateSubjDocLinkData(detailItem, item);
                    }
                }

                // Always update the event fields and save the associated detail record.
                if (DataSvc.IsDbVersionMigration())
                {
                    UpdateEventDateFields(item, docModelVM);
                }

                // Update the principal subject and the subject-document link
                if (!DataSvc.IsDbVersionMigration()) {
                    UpdateSubjectNameFields(item);
                    // When the document has no principal field, every subject saved here is marked
                    // as a principal subject.
                    if (docModelVM.HasPrimaryField == false && item.SUBJDOCLINK.ISPRINCIPALSUBJECT==false)
                        item.SUBJDOCLINK.ISPRINCIPALSUBJECT = true;
                }

                // We must have a document ID.
                if (item.SUBJDOCLINK.DOCUMENTID <= 0)
                    item.SUBJDOCLINK.DOCUMENTID = CurrentDocumentID();

                // Save the subject only if unlinked or changed.
                if (item.IsChanged || item.SUBJDOCLINK.SUBJECTDOCUMENTID<=0)
                {
                    if (!DataSvc.IsDbVersionMigration())
                    {
                        UpdateOtherSurnames(item.Subject, item.SUBJDOCLINK);
                        if (item.Subject.EVENT1DATEIsChanged)
                        {
                            var dt = new DateField(item.Subject.EVENT1DATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
                            item.Subject.EVENT1DATE = dt.GetFormatedText();
                        }
                        if (item.Subject.EVENT2DATEIsChanged)
                        {
                            var dt = new DateField(item.Subject.EVENT2DATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
                            item.Subject.EVENT2DATE = dt.GetFormatedText();
                        }
                        if (item.Subject.EVENT3DATEIsChanged)
                        {
                            var dt = new DateField(item.Subject.EVENT3DATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
                            item.Subject.EVENT3DATE = dt.GetFormatedText();
                        }

                        // Subjects with no stored ID yet (<= 0) are always inserted. Existing
                        // subjects are written only when they have changed.
                        if (DocSubj.Subject.SUBJECTID <= 0 || item.Subject.IsChanged)
                        {
                            SaveSubject(item.Subject);
                        }

                        // If we changed the Subject name fields and there other Subjects using the existing Name, we left
                        // the original entry intact, so just delete this now-unused entry.
                        if (item.Subject.IsChanged)
                        {
                            // The old name row is deleted only when nothing else still references
                            // it, which means its usage count for that name slot (1-4) is zero. A
                            // null original value means there was no name to release.
                            if (item.Subject.NAMEID1IsChanged)
                            {
                                var nameID = item.Subject.NAMEID1OriginalValue;
                                if (nameID != null && NameUsageCount(nameID.Value, 1) == 0)
                                    DeleteName(nameID.Value, 1);
                            }
                            if (item.Subject.NAMEID2IsChanged)
                            {
                                var nameID = item.Subject.NAMEID2OriginalValue;
                                if (nameID != null && NameUsageCount(nameID.Value, 2) == 0)
                                    DeleteName(nameID.Value, 2);
                            }
                            if (item.Subject.NAMEID3IsChanged)
                            {
                                var nameID = item.Subject.NAMEID3OriginalValue;
                                if (nameID != null && NameUsageCount(nameID.Value, 3) == 0)
                                    DeleteName(nameID.Value, 3);
                            }
                            if (item.Subject.NAMEID4IsChanged)
                            {
                                var nameID = item.Subject.NAMEID4OriginalValue;
                                if (nameID != null && NameUsageCount(nameID.Value, 4) == 0)
                                    DeleteName(nameID.Value, 4);
                            }
                            // The message is sent before AcceptChanges, so that receivers still
                            // see the subject as changed.
                            if (item.Subject.IsChanged)
                            {
                                var msg = new SubjectChangeMessage()
                                {
                                    Subject = item.Subject,
                                };
                                Messenger.Default.Send(msg);  //  Let Author update things
                            }
                            // AcceptChanges is called after the name checks and the message,
                            // because those depend on the IsChanged and OriginalValue state.
                            item.Subject.AcceptChanges();
                        }
                    }

                    // Save the Subject-Document link.
                    if (item.SUBJDOCLINK.SUBJECTDOCUMENTID <= 0)
                    {
                        // This copies the ID after SaveSubjectDocumentLink runs, so the record
                        // receives the link's new ID from the save. SaveDetailContent below
                        // runs after the save, using the same record.
                        SaveSubjectDocumentLink(DocSubj.SUBJDOCLINK, item.Subject.SUBJECTID);
                        if (matchingRecord != null)
                            matchingRecord.LinkedIndex = item.SUBJDOCLINK.SUBJECTDOCUMENTID;
                    }
                    else if (item.SUBJDOCLINK.IsChanged)
                    {
                        SaveSubjectDocumentLink(DocSubj.SUBJDOCLINK, item.Subject.SUBJECTID);
                    }

                    if (matchingRecord != null)
                    {
                        SaveDetailContent(item, matchingRecord);
                    }

                    item.AcceptChanges();
                }

                // Update progress on large file imports.
                if (nDetailCount > 40)
                {
                    nAttempt++;
                    nRecCtr++;
                    // Each time 41 subjects have been counted, the open transaction is committed.
                    // The loop opens a new one at the start of the next subject when closeTrans is
                    // set.
                    if (nAttempt > MAX_ATTEMPTS)
                    {
                        nAttempt = 0;
                        // If large number of Subjects to save, commit a transaction at intervals.
                        if (closeTrans && DataSvc.GetDataAccess().HasTransaction())
                        {
                            DataSvc.GetDataAccess().CloseTransaction(true);
                        }
                    }
                    DataSvc.UpdateLongDocConversion((int)(nRecCtr / nDetailCount * 100));
                }
            }
            // Accept the changes to the detail recordset.
            CurrentDocumentVM.DetailContent.Records.AcceptChanges();
            // Restore the current transaction if we were tracking one
            if (DataSvc.GetDataAccess().HasTransaction() && closeTrans)
            {
                DataSvc.GetDataAccess().CloseTransaction(true);
                if (inTransaction)
                    DataSvc.GetDataAccess().BeginTransaction();
            }
            else
            {
                if (inTransaction && closeTrans)
                    DataSvc.GetDataAccess().BeginTransaction();
            }

            // See if we have any orphan subjects to delete.
            if (bSubjectsDeleted)
            {
                CheckOrphansSubjectsMessage vm = new CheckOrphansSubjectsMessage()
                {
                    DocumentID = null,
                    SubjectType = ESubjectType.Document,
                    AllowDelete = true,
                    RemovedSubjectIDs = removedSubjectIDs,
                    DocumentDeleted = false
                };
                Messenger.Default.Send<CheckOrphansSubjectsMessage>(vm);
            }
            return;
        }

        // Delete the Subject-Document link of a subject in a Document.
        private void DeleteSubjDocumentLinks(long documentID, long subjectID)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteDocSubjects(documentID, subjectID);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                // A failed delete is logged and shown to the user but not rethrown.
                // SaveDocSubjects carries on and still counts the subject as removed.
                DataSvc.DialogService().ShowExceptionMessage("The subject-document link is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }

        }
        #endregion
    }
}
