/*
 * Merges, relinks and clones records between two working libraries, chosen by number 1 or 2. The
 * getters map a libNum to DataContentLib1/2 or TemplateLib1/2 and return null for any other
 * number. SaveMergeItem saves the target library's current item under the ID of the source
 * library's item. On success it records a Merged activity and deletes the source item, then
 * broadcasts refresh messages. The Relink methods chain data-access calls that stop at the first
 * failure. CloneSubject and CloneDocument call SetupCloneLibs, read the item from DataContentLib1,
 * insert copies through DataContentLib2 inside a transaction, and end with ShutDownMergeLibs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
using SUBJECT = Fenvalix.Models.SUBJECT;
using SUBJECTDOCUMENTLINK = Fenvalix.Models.SUBJECTDOCUMENTLINK;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Maps libNum 1 or 2 to that data library's current repository; any other value, including
        /// 0, yields null. SaveMergeItem reads REPOSITORYID from this result, so it expects
        /// srcLibNum to be 1 or 2.
        /// </summary>
        public REPOSITORYVM GetMergeRepository(int libNum)
        {
            if (libNum == 1)
                return DataContentLib1.GetCurrentRepository();
            else if (libNum == 2)
                return DataContentLib2.GetCurrentRepository();
            else
                return null;
        }

        /// <summary>
        /// Same routing as GetMergeRepository but for documents. Unlike the layout getters below,
        /// there is no database-ready check; the libraries are asked directly.
        /// </summary>
        public DocumentDataModelVM GetMergeDocument(int libNum)
        {
            if (libNum == 1)
                return DataContentLib1.GetCurrentDocument();
            else if (libNum == 2)
                return DataContentLib2.GetCurrentDocument();

            return null;
        }

        /// <summary>
        /// Returns null in two cases: when the database is not ready (which is logged with the
        /// database path) and when libNum is neither 1 nor 2 (which is not logged).
        /// </summary>
        public FieldSetModelVM GetMergeSourceLayout(int libNum)
        {
            FieldSetModelVM returnItem = null;
            if (FenvalixDBReady())
            {
                if (libNum == 1)
                    returnItem = TemplateLib1.GetSourceLayout();
                else if (libNum == 2)
                    returnItem = TemplateLib2.GetSourceLayout();
            }
            else
                LogUtil.Log("DataService.GetMergeSourceLayout: Database not available. ", GetDbPath());

            return returnItem;
        }

        /// <summary>
        /// Same guard and routing as GetMergeSourceLayout, asking the template library for its
        /// common layout.
        /// </summary>
        public FieldSetModelVM GetCommonLayout(int libNum)
        {
            FieldSetModelVM returnItem = null;
            if (FenvalixDBReady())
            {
                if (libNum == 1)
                    returnItem = TemplateLib1.GetCommonLayout();
                else if (libNum == 2)
                    returnItem = TemplateLib2.GetCommonLayout();
            }
            else
                LogUtil.Log("DataService.GetCommonLayout: Database not available. ", GetDbPath());

            return returnItem;
        }

        /// <summary>
        /// Same guard and routing again, but the result is the multi-page details layout type
        /// rather than a single field set.
        /// </summary>
        public FieldPagesSetModelVM GetDetailsLayout(int libNum)
        {
            FieldPagesSetModelVM returnItem = null;
            if (FenvalixDBReady())
            {
                if (libNum == 1)
                    returnItem = TemplateLib1.GetDetailsLayout();
                else if (libNum == 2)
                    returnItem = TemplateLib2.GetDetailsLayout();
            }
            else
                LogUtil.Log("DataService.GetDetailsLayout: Database not available. ", GetDbPath());

            return returnItem;
        }

        /// <summary>
        /// Deletes the current item of the given kind in one library. Enum values without a case,
        /// and libNum values other than 1 or 2, do nothing.
        /// </summary>
        public void DeleteMergeItem(int libNum, ENavigation_Class navClass)
        {
            switch (navClass)
            {
                case ENavigation_Class.ncDocument:
                    if (libNum == 1)
                        DataContentLib1.DeleteCurrentDocument();
                    else if (libNum == 2)
                        DataContentLib2.DeleteCurrentDocument();
                    break;
                case ENavigation_Class.ncSubject:
                    if (libNum == 1)
                        DataContentLib1.DeleteCurrentSubject();
                    else if (libNum == 2)
                        DataContentLib2.DeleteCurrentSubject();
                    break;
                // The Source deletion needs the source object, so the library's own current source
                // is fetched and passed back to it; the other kinds take no argument.
                case ENavigation_Class.Source:
                    if (libNum == 1)
                        DataContentLib1.DeleteCurrentSource(DataContentLib1.GetCurrentSource());
                    else if (libNum == 2)
                        DataContentLib2.DeleteCurrentSource(DataContentLib2.GetCurrentSource());
                    break;
                case ENavigation_Class.ncRepository:
                    if (libNum == 1)
                        DataContentLib1.DeleteCurrentRepository();
                    else if (libNum == 2)
                        DataContentLib2.DeleteCurrentRepository();
                    break;
            }
        }

        /// <summary>
        /// libNum is the library whose current item is kept, and srcLibNum is the library whose
        /// item supplies the ID and is then removed. Example with libNum 1, srcLibNum 2,
        /// ncDocument: origItem is library 1's document. mergeItemID is library 2's DocumentID, and
        /// library 1 saves its document with that ID. If the save reports true, the activity is
        /// logged and library 2's current document is deleted.
        /// </summary>
        public bool SaveMergeItem(int libNum, ENavigation_Class navClass, int srcLibNum)
        {
            // If libNum is neither 1 nor 2, mergeItemID stays 0 and the ok flag stays false. No
            // activity or delete happens, but the refresh message is still sent.
            long mergeItemID = 0;
            object origItem = null;
            switch (navClass)
            {
                case ENavigation_Class.ncDocument:
                    bool okDocAdd = false;
                    if (libNum == 1)
                    {
                        // The original item is captured before the save so the activity entry
                        // refers to the item as the target library held it.
                        origItem = DataContentLib1.GetCurrentDocument(); 
                        mergeItemID = GetMergeDocument(srcLibNum).DocumentID;
                        okDocAdd = DataContentLib1.SaveCurrentDocument(mergeItemID);
                    }
                    else if (libNum == 2)
                    {
                        origItem = DataContentLib2.GetCurrentDocument(); 
                        mergeItemID = GetMergeDocument(srcLibNum).DocumentID;
                        okDocAdd = DataContentLib2.SaveCurrentDocument(mergeItemID);
                    }
                    if (okDocAdd)
                     {
                        // The delete runs only after the save succeeded and the activity was
                        // recorded. A failed save leaves the source item in place.
                        AddActivity(EActivityAction.Merged, origItem, mergeItemID);
                        DeleteMergeItem(srcLibNum, ENavigation_Class.ncDocument);
                    }

                    // Sent whether or not the merge succeeded, so the list is refreshed even after
                    // a failed save.
                    Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
                    return okDocAdd;
                case ENavigation_Class.ncSubject:
                    bool okSubjAdd = false;
                    if (libNum == 1)
                    {
                        origItem = DataContentLib1.GetCurrentSubject();
                        // The subject ID is reached through the SUBJECT member of the merge
                        // subject, while documents, sources and repositories expose their ID
                        // directly.
                        mergeItemID = GetMergeSubject(srcLibNum).SUBJECT.SUBJECTID;
                        // The first argument is passed as null; the merge ID is the second
                        // argument.
                        okSubjAdd = DataContentLib1.SaveCurrentSubject(null, mergeItemID);
                    }
                    else if (libNum == 2)
                    {
                        origItem = DataContentLib2.GetCurrentSubject();
                        mergeItemID = GetMergeSubject(srcLibNum).SUBJECT.SUBJECTID;
                        okSubjAdd = DataContentLib2.SaveCurrentSubject(null, mergeItemID);
                    }
                    if (okSubjAdd)
                    {
                        AddActivity(EActivityAction.Merged, origItem, mergeItemID);
                        DeleteMergeItem(srcLibNum, ENavigation_Class.ncSubject);
                    }

                    // A subject merge refreshes the documents list, not a subjects list.
                    Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
                    return okSubjAdd;
                case ENavigation_Class.Source:
                    bool okSourceAdd = false;
                    if (libNum == 1)
                    {
                        origItem = DataContentLib1.GetCurrentSource();
                        mergeItemID = GetMergeSource(srcLibNum).SOURCEID;
                        okSourceAdd = DataContentLib1.SaveCurrentSource(mergeItemID);
                    }
                    else if (libNum == 2)
                    {
                        origItem = DataContentLib2.GetCurrentSource();
                        mergeItemID = GetMergeSource(srcLibNum).SOURCEID;
                        okSourceAdd = DataContentLib2.SaveCurrentSource(mergeItemID);
                    }
                    if (okSourceAdd)
                    {
                        AddActivity(EActivityAction.Merged, origItem, mergeItemID);
                        DeleteMergeItem(srcLibNum, ENavigation_Class.Source);
                    }

                    // Source merges refresh both the documents and the repositories lists.
                    Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
                    Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
                    return okSourceAdd;
                case ENavigation_Class.ncRepository:
                    bool okReposAdd = false;
                    if (libNum == 1)
                    {
                        origItem = DataContentLib1.GetCurrentRepository();
                        mergeItemID = GetMergeRepository(srcLibNum).REPOSITORYID;
                        okReposAdd = DataContentLib1.SaveCurrentRepository(mergeItemID);
                    }
                    else if (libNum == 2)
                    {
                        origItem = DataContentLib2.GetCurrentRepository();
                        mergeItemID = GetMergeRepository(srcLibNum).REPOSITORYID;
                        okReposAdd = DataContentLib2.SaveCurrentRepository(mergeItemID);
                    }
                    if (okReposAdd)
                    {
                        AddActivity(EActivityAction.Merged, origItem, mergeItemID);
                        DeleteMergeItem(srcLibNum, ENavigation_Class.ncRepository);
                    }

                    // Repository merges refresh the sources and repositories lists.
                    Messenger.Default.Send("REFRESH THE SOURCES LIST");
                    Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
                    return okReposAdd;
            }
            // Reached only for navClass values with no case. It returns false without sending any
            // refresh message.
            return false;
        }

        /// <summary>
        /// Moves everything tied to oldSubjectID over to newSubjectID. The steps run in order:
        /// subject-document links, assertions, external syncs, then research links. Each step runs
        /// only if all earlier ones returned true, so a failure skips the rest and returns false.
        /// Nothing here undoes the steps that already ran.
        /// </summary>
        public bool RelinkSubject(long oldSubjectID, long newSubjectID, ESubjectType subjType)
        {
            bool okSubjDocLink = _SQLiteDataAccess.RelinkSubjDocLinks(oldSubjectID, newSubjectID);
            // The research-link target type defaults to Subject. None and Person map to it
            // explicitly, and any subject type without a case also keeps this default.
            EResearchTargetType rTType = EResearchTargetType.Subject;
            switch (subjType)
            {
                case ESubjectType.None:
                case ESubjectType.Person:
                    rTType = EResearchTargetType.Subject;
                    break;
                case ESubjectType.Family:
                    rTType = EResearchTargetType.Family;
                    break;
                case ESubjectType.Group:
                    rTType = EResearchTargetType.Group;
                    break;
                case ESubjectType.Location:
                    rTType = EResearchTargetType.Location;
                    break;
                case ESubjectType.Event:
                    rTType = EResearchTargetType.Event;
                    break;
                case ESubjectType.Business:
                    rTType = EResearchTargetType.Business;
                    break;
                case ESubjectType.Ship:
                    rTType = EResearchTargetType.Ship;
                    break;
                case ESubjectType.Artifact:
                    rTType = EResearchTargetType.Artifact;
                    break;
            }

            // The research-type mapping above runs even when the first relink failed; it is used
            // only by the final step.
            if (okSubjDocLink)
                okSubjDocLink &= _SQLiteDataAccess.RelinkAssertions(oldSubjectID, newSubjectID);
            if (okSubjDocLink)
                okSubjDocLink &= _SQLiteDataAccess.RelinkExtSyncs(oldSubjectID, newSubjectID, ESyncType.Subject);
            if (okSubjDocLink)
                okSubjDocLink &= _SQLiteDataAccess.RelinkResearchLinks(oldSubjectID, newSubjectID, rTType);
            return okSubjDocLink;
        }

        public bool RelinkSourceLinks(long oldSourceID, long newSourceID)
        {
            // Relink media links, document-source links & transcriptions, and external syncs
            bool okSrcLinks = _SQLiteDataAccess.RelinkMediaLinks(oldSourceID, newSourceID, EMediaOwnerType.SOURCE);
            // Each `&=` runs only behind the guard, so the result is true only when every call
            // returned true. The first false stops the chain.
            if (okSrcLinks)
                okSrcLinks &= _SQLiteDataAccess.RelinkDocumentSourceLinks(oldSourceID, newSourceID);
            if (okSrcLinks)
                okSrcLinks &= _SQLiteDataAccess.RelinkExtSyncs(oldSourceID, newSourceID, ESyncType.Source);
            return okSrcLinks;
        }

        /// <summary>
        /// Four relinks in order: subject links, assertions, search results, then media links owned
        /// by the document. The first failure skips the remaining steps.
        /// </summary>
        public bool RelinkDocumentLinks(long oldDocumentID, long newDocumentID)
        {
            // Relink doc-subject links, assertions, search results associated with a document
            bool OkDocLinks = _SQLiteDataAccess.RelinkDocSubjectDocumentLinks(oldDocumentID, newDocumentID);
            // The same guarded `&=` chain as the other Relink methods. A later step never runs
            // after an earlier one returns false.
            if (OkDocLinks)
                OkDocLinks &= _SQLiteDataAccess.RelinkDocAssertions(oldDocumentID, newDocumentID);
            if (OkDocLinks)
                OkDocLinks &= _SQLiteDataAccess.RelinkDocSearchResultLinks(oldDocumentID, newDocumentID);
            if (OkDocLinks)
                OkDocLinks &= _SQLiteDataAccess.RelinkMediaLinks(oldDocumentID, newDocumentID, EMediaOwnerType.DOCUMENT);
            return OkDocLinks;
        }

        /// <summary>
        /// Media links, source links, document links and external syncs are moved from the old
        /// repository ID to the new one, in that order, stopping at the first failure.
        /// </summary>
        public bool RelinkReposLinks(long oldReposID, long newReposID)
        {
            // Relink the repeatable elements in a repository.
            bool okReposLinks = _SQLiteDataAccess.RelinkMediaLinks(oldReposID, newReposID, EMediaOwnerType.REPOSITORY);
            if (okReposLinks)
                okReposLinks &= _SQLiteDataAccess.RelinkSourceReposLinks(oldReposID, newReposID);
            if (okReposLinks)
                okReposLinks &= _SQLiteDataAccess.RelinkDocumentReposLinks(oldReposID, newReposID);
            if (okReposLinks)
                okReposLinks &= _SQLiteDataAccess.RelinkExtSyncs(oldReposID, newReposID, ESyncType.Repository);
            return okReposLinks;
        }

        // Clone an existing subject. This amounts to creating a new cubject from SQL INSERT commands, then 
        // adding clones of all the links associated with the new entry.
        public bool CloneSubject(long subjectID)
        {
            // SetupCloneLibs runs before any transaction is checked. The subject collections below
            // are then read from DataContentLib1, while every insert goes through DataContentLib2.
            SetupCloneLibs(subjectID, ENavigation_Class.ncSubject);
            // A transaction is only opened when none is active, so a caller's transaction is
            // joined; the commit or rollback below depends on okClone and is left to that caller
            // when it owns the transaction.
            bool transactionStarted = false;
            if (!GetDataAccess().HasTransaction())
            {
                GetDataAccess().BeginTransaction();
                transactionStarted = true;
            }

            // okClone starts false, so a failed record insert (newSubjID null) passes false to
            // CloseTransaction when this method owns the transaction.
            bool okClone = false;
            // A null result means the subject record insert threw and the error was already
            // reported to the user.
            long? newSubjID = CloneSubjectRec(subjectID);
            if (newSubjID != null)
            {
                // Twelve document-category link collections are copied first, then the Events,
                // Families and Groups assertions. Each call is guarded by okClone, so the first
                // helper returning false stops all later copies.
                okClone = CloneSubDocLinks(DataContentLib1.GetCurrentSubject().GenericRecs, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().CensusDocuments, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().Directories, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().CivilRecs, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().ReligiousRecs, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().LandRecords, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().NewsRecords, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().CommunicationRecs, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().BusinessRecs, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().HistoricalRecs, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().OtherRecords, (long)newSubjID);
                if (okClone)
                    okClone &= CloneSubDocLinks(DataContentLib1.GetCurrentSubject().ImageDocuments, (long)newSubjID);
                // Handle the assertions
                if (okClone)
                    okClone &= CloneAssertions(DataContentLib1.GetCurrentSubject().Events, subjectID, (long)newSubjID);
                if (okClone)
                    okClone &= CloneAssertions(DataContentLib1.GetCurrentSubject().Families, subjectID, (long)newSubjID);
                if (okClone)
                    okClone &= CloneAssertions(DataContentLib1.GetCurrentSubject().Groups, subjectID, (long)newSubjID);

                // The activity records the original subject object together with the ID of the new
                // clone.
                if (okClone)
                    AddActivity(EActivityAction.Cloned, DataContentLib1.GetCurrentSubject(), (long)newSubjID);
            }

            // The transaction is closed before the libraries are shut down, because the shutdown
            // clears the library objects.
            if (transactionStarted)
                GetDataAccess().CloseTransaction(okClone);

            // Runs on success and on failure, so the libraries set up for the clone do not stay
            // loaded.
            ShutDownMergeLibs();
            return okClone;
        }

        /// <summary>
        /// Reads the stored subject fresh from DataContentLib2 rather than copying the view model.
        /// Its ID is reset to -1 and UIDLIST is cleared before the insert. The returned ID is read
        /// from the same object after InsertSubject, so it depends on the insert writing the
        /// assigned ID back; otherwise -1 would be returned. Any exception is logged and shown to
        /// the user, and null is returned.
        /// </summary>
        private long? CloneSubjectRec(long subjectID)
        {
            long? returnID = null;
            try
            {
                // Get a clone of the record to clone.
                SUBJECT codSubject = DataContentLib2.GetSubject(subjectID, 0);
                codSubject.SUBJECTID = -1;              // Insert will assign a new ID.
                codSubject.UIDLIST = string.Empty;      // This clone still has not UID
                DataContentLib2.InsertSubject(codSubject);
                returnID = codSubject.SUBJECTID; 
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning the Subject record.", "Contact Fenvalix support.", ex.Message);
            }
            return returnID;
        }

        // Clone all the links associated with the subject.
        private bool CloneSubDocLinks(ChangeTrackingCollection<SubjectDocDataModelVM> subjDocLinks, long newSubjectID)
        {
            if (subjDocLinks == null)
                return true;

            try
            {
                foreach (SubjectDocDataModelVM subjDocLink in subjDocLinks)
                {
                    // Clone the subject-document link record
                    SUBJECTDOCUMENTLINK dbEntry = DataContentLib2.GetSubjectDocumentLink(subjDocLink.SUBJECTDOCUMENTID);
                    // -1 makes the save insert a new link row instead of overwriting the original
                    // link.
                    dbEntry.SUBJECTDOCUMENTID = -1;
                    dbEntry.SUBJECTID = newSubjectID;
                    DataContentLib2.SaveSubjectDocumentLink(dbEntry, newSubjectID);

                    // Tuen on to change-tracking on the details records. Not sure of the need
                    // for this shortly after instantiation, but is was there when this code
                    // was first used to transfer details after a move and SaveCurrentSubject
                    // got called once for every detail record (which when there were 1000s of
                    // them in a repository transfer, got really slow).
                    ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM> detailRecs = new ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM>(
                        DataContentLib2.GetDetailContentRecs(subjDocLink.SUBJECTDOCUMENTID).Select(e => new DOCUMENTDETAILSCONTENTVM(e)));
                    // Details are loaded using the original link's ID, and each copy is then
                    // pointed at the new link.
                    foreach (DOCUMENTDETAILSCONTENTVM detailRec in detailRecs)
                    {
                        detailRec.CONTENTID = -1;
                        // dbEntry.SUBJECTDOCUMENTID is read after the save above, so it holds
                        // whatever ID that save left on the entry, expected to be the newly
                        // assigned one.
                        detailRec.SUBJECTDOCUMENTID = dbEntry.SUBJECTDOCUMENTID;
                    }
                    DataContentLib2.SaveDetailContentRecs(detailRecs, dbEntry.SUBJECTDOCUMENTID);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning the Subject-Document link record.", "Contact Fenvalix support.", ex.Message);
            }
            return false;
        }

        // Clone assertions where this subject is the secondary subject.
        private bool CloneAssertions(ChangeTrackingCollection<AssertedTargetModelVM> assertedTargets, long origSubjectID, long newSubjectID)
        {
            if (assertedTargets == null)
                return true;

            try
            {
                foreach (AssertedTargetModelVM assertedTarget in assertedTargets)
                {
                    // In all cases, the object retrieved from SQLite is a master item group. If this is a single subject asserted
                    // target then the SUBJECT2ID field is null.
                    if (assertedTarget.IsTargetItem && assertedTarget.SubGroups != null)
                    {
                        foreach (AssertedTargetModelVM assertedSubj in assertedTarget.SubGroups)
                        {
                            if (!assertedSubj.IsTargetItem)
                            {
                                // Entries that name the original subject only in another field are
                                // not matched by this test and are not cloned.
                                if (assertedSubj.SUBJECT1ID == origSubjectID)
                                {
                                    assertedSubj.SUBJECT1ID = newSubjectID;
                                    assertedSubj.ItemID = -1;
                                    DataContentLib2.SaveAssertion(assertedSubj);
                                }
                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning an assertion record.", "Contact Fenvalix support.", ex.Message);
            }
            return false;
        }

        // Clone an existing document. This amounts to creating a new document from SQL INSERT commands, then 
        // adding clones of all the links associated with the new entry.
        public bool CloneDocument(long documentID)
        {
            // Uses the same transaction ownership pattern as CloneSubject: open one only when none
            // is active, and close it only if it was opened here.
            SetupCloneLibs(documentID, ENavigation_Class.ncDocument);
            bool transactionStarted = false;
            if (!GetDataAccess().HasTransaction())
            {
                GetDataAccess().BeginTransaction();
                transactionStarted = true;
            }

            // The document view model is shared with the library and is changed in place by the
            // helpers below (IDs reset, links repointed).
            DocumentDataModelVM docDataVM = DataContentLib1.GetCurrentDocument();
            long? newDocID = CloneDocumentRec(docDataVM);
            bool okClone = false;
            if (newDocID != null)
            {
                okClone = CloneDocSubDocLinks(docDataVM.DocSubjects, (long)newDocID);
                if (okClone)
                    okClone &= CloneMediaLinks(docDataVM.MediaLinks, (long)newDocID);
                if (okClone)
                    okClone &= CloneDocAssertions(docDataVM.Events, (long)newDocID);
                if (okClone)
                    okClone &= CloneDocAssertions(docDataVM.Families, (long)newDocID);
                if (okClone)
                    okClone &= CloneDocAssertions(docDataVM.Groups, (long)newDocID);

                if (okClone)
                {
                    // CloneDocumentRec set DocumentID to -1 on this same object, so the original
                    // ID is put back to make the activity entry refer to the source document.
                    docDataVM.DocumentID = documentID;
                    // newDocID is non-null inside this branch, so the 0 fallback is never used
                    // here.
                    AddActivity(EActivityAction.Cloned, docDataVM, newDocID??0);
                }
            }

            if (transactionStarted)
                GetDataAccess().CloseTransaction(okClone);

            // Runs whether or not the clone succeeded, after the transaction is closed.
            ShutDownMergeLibs();
            return okClone;
        }

        /// <summary>
        /// Inserts the document with ID -1 through DataContentLib2, then reads the assigned ID from
        /// docDataVM.Model.DocumentID. Each common content record is copied under that ID with
        /// CONTENTID -1. The caller's view model is modified, which CloneDocument later undoes for
        /// DocumentID. An exception is logged and shown, and null is returned.
        /// </summary>
        private long? CloneDocumentRec(DocumentDataModelVM docDataVM)
        {
            long? returnID = null;
            try
            {
                docDataVM.DocumentID = -1;              // Insert will assign a new ID.
                DataContentLib2.InsertDocumentRec(docDataVM);
                foreach(DOCUMENTCOMMONCONTENTVM commonRec in docDataVM.CommonContentRecs)
                {
                    commonRec.DOCUMENTID = docDataVM.Model.DocumentID;
                    commonRec.CONTENTID = -1;                           // Allow SQLite to assign a new ID.
                    DataContentLib2.SaveCommonContentRec(commonRec, docDataVM.Model.DocumentID);
                }
                returnID = docDataVM.Model.DocumentID;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning the Subject record.", "Contact Fenvalix support.", ex.Message);
            }
            return returnID;
        }

        // Clone all the links associated with the document.
        private bool CloneDocSubDocLinks(ChangeTrackingCollection<DocumentSubjectModelVM> subjDocLinks, long newDocumentID)
        {
            if (subjDocLinks == null)
                return true;

            try
            {
                foreach (DocumentSubjectModelVM subjDocLink in subjDocLinks)
                {
                    // Clone the subject-document link record
                    subjDocLink.SUBJDOCLINK.SUBJECTDOCUMENTID = -1;
                    // The SUBJECTID is kept, so the copied link joins the same subject to the new
                    // document. A null SUBJECTID is passed as 0.
                    subjDocLink.SUBJDOCLINK.DOCUMENTID = newDocumentID;
                    DataContentLib2.SaveSubjectDocumentLink(subjDocLink.SUBJDOCLINK.Model, subjDocLink.SUBJDOCLINK.Model.SUBJECTID.GetValueOrDefault());

                    // Clone the details content. Note that the detail records in the SubjDocLink object are
                    // DOCUMENTDETAILSCONTENTVM items, and simply clone the model data in these objects
                    // to Model objects to hand over to DataContentLib.
                    List<DOCUMENTDETAILSCONTENT> detailRecs = new List<DOCUMENTDETAILSCONTENT>();
                    foreach (DOCUMENTDETAILSCONTENTVM detailRec in subjDocLink.DetailContentRecs)
                        detailRecs.Add(detailRec.Model);

                    // New view-model wrappers are built over the detail Model objects, so
                    // CONTENTID and SUBJECTDOCUMENTID can be reset before the save.
                    ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM> cloneDetailRecs = 
                        new ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM>(
                            detailRecs.Select(e => new DOCUMENTDETAILSCONTENTVM(e)));
                    foreach (DOCUMENTDETAILSCONTENTVM detailRec in cloneDetailRecs)
                    {
                        detailRec.CONTENTID = -1;
                        // Read after the link save above, so it is expected to hold the link's new
                        // ID rather than -1.
                        detailRec.SUBJECTDOCUMENTID = subjDocLink.SUBJDOCLINK.SUBJECTDOCUMENTID;
                    }
                    DataContentLib2.SaveDetailContentRecs(cloneDetailRecs, subjDocLink.SUBJDOCLINK.SUBJECTDOCUMENTID);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning the Subject-Document link record.", "Contact Fenvalix support.", ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Reuses each in-memory media link. ATTACHID is pointed at the new document and LINKID is
        /// set to -1 so the save inserts a new row. An exception is logged and shown, and false is
        /// returned.
        /// </summary>
        private bool CloneMediaLinks(ChangeTrackingCollection<MediaLinkModelVM> mediaLinkModels, long documentID)
        {
            try
            {
                foreach (MediaLinkModelVM mediaLinkModel in mediaLinkModels)
                {
                    mediaLinkModel.MediaLink.ATTACHID = documentID;
                    mediaLinkModel.MediaLink.LINKID = -1;
                    DataContentLib2.SaveMediaLink(mediaLinkModel.MediaLink);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning the media links.", "Contact Fenvalix support.", ex.Message);
                return false;
            }
        }

        // Clone assertions associated with a document (either the primary or secondary subjects).
        private bool CloneDocAssertions(ChangeTrackingCollection<AssertedTargetModelVM> assertedTargets, long newDocumentID)
        {
            if (assertedTargets == null)
                return true;

            try
            {
                foreach (AssertedTargetModelVM assertedTarget in assertedTargets)
                {
                    // In all cases, the object retrieved from SQLite is a master item group. If this is a single subject asserted
                    // target then the SUBJECT2ID field is null.
                    if (assertedTarget.IsTargetItem)
                    {
                        assertedTarget.ItemID = -1;
                        assertedTarget.DOCUMENTID = newDocumentID;
                        if (assertedTarget.SubGroups != null)
                        {
                            foreach (AssertedTargetModelVM assertedSubj in assertedTarget.SubGroups)
                            {
                                if (!assertedSubj.IsTargetItem)
                                {
                                    assertedSubj.ItemID = -1;
                                    assertedSubj.DOCUMENTID = newDocumentID;
                                }
                            }
                        }
                    }
                }
                // Each master is saved before its own subgroup entries, and masters without
                // SubGroups are still saved.
                foreach (AssertedTargetModelVM assertedTarget in assertedTargets)
                {
                    if (assertedTarget.IsTargetItem)
                    {
                        DataContentLib2.SaveAssertedTarget(assertedTarget);
                        if (assertedTarget.SubGroups != null)
                        {
                            foreach (AssertedTargetModelVM assertedSubj in assertedTarget.SubGroups)
                            {
                                if (!assertedSubj.IsTargetItem)
                                    DataContentLib2.SaveAssertion(assertedSubj);
                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while cloning an assertion record.", "Contact Fenvalix support.", ex.Message);
            }
            return false;
        }

        // Common function to close up all merge-related objects
        public void ShutDownMergeLibs()
        {
            if (null != TemplateLib1)
            {
                TemplateLib1.ClearTemplate();
                TemplateLib1 = null;
            }
            if (null != TemplateLib2)
            {
                TemplateLib2.ClearTemplate();
                TemplateLib2 = null;
            }
            if (null != DataContentLib1)
            {
                DataContentLib1.ClearCurrentDocument();
                DataContentLib1.ClearCurrentSubject();
                DataContentLib1.ClearCurrentSource();
                DataContentLib1.ClearCurrentRepository();
                DataContentLib1 = null;
            }
            if (null != DataContentLib2)
            {
                DataContentLib2.ClearCurrentDocument();
                DataContentLib2.ClearCurrentSubject();
                DataContentLib2.ClearCurrentSource();
                DataContentLib2.ClearCurrentRepository();
                DataContentLib2 = null;
            }
        }

        public string Vers4DbPath { get; set; }

        public Guid DataSvcGuid { get; set; }

        public bool EditingMasterDB { get; set; }

        /// <summary>
        /// Static and publicly settable, so any code can replace the shared instance; the property
        /// does not create one itself.
        /// </summary>
        public static SQLiteDataService Instance { get; set; }
    }
}
