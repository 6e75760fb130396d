/*
 * Manages the one open document and its asserted targets (events, families and subject groups),
 * each holding child assertion items or nested targets. A document is built from a template or
 * loaded by ID and kept in CurrentDocumentVM until cleared. The change check reads the document's
 * header, content records and source records. Saving assertions walks a change-tracking list: it
 * deletes removed targets and their children, saves added and modified ones, then accepts the
 * changes. Recursive walks over the target trees rewrite or remove subject IDs and fill in missing
 * document IDs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;

using DevExpress.Mvvm;

using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using EVENT = Fenvalix.Models.EVENT;
using EVENTASSERTION = Fenvalix.Models.EVENTASSERTION;
using FAMILYASSERTION = Fenvalix.Models.FAMILYASSERTION;
using FAMILYGROUP = Fenvalix.Models.FAMILYGROUP;
using SUBJECTGROUP = Fenvalix.Models.SUBJECTGROUP;
using SUBJECTGROUPASSERTION = Fenvalix.Models.SUBJECTGROUPASSERTION;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// The service this class gets its data access, readiness check, database path and dialogs
        /// from; it is set once in the constructor.
        /// </summary>
        private IDataService DataSvc { get; set; }

        protected bool? SaveFenvalixDBTransaction { get; set; }

        /// <summary>
        /// Stores both services and subscribes to the shutdown confirmation message, so this
        /// instance answers shutdown requests for as long as the default messenger keeps the
        /// registration.
        /// </summary>
        internal DataContentLib(IDataService dataSvc, ITemplateLib templateLib)
        {
            DataSvc = dataSvc;
            _TemplateLib = templateLib;
            Messenger.Default.Register<Action<Boolean>>(this,
                                                        "CONFIRMING SHUTDOWN",
                                                        ShutdownActionMessageMonitor);
        }

        /// <summary>
        /// Answers a shutdown request by invoking the sender's callback with the result of
        /// CancelDocumentSave, true or false, so the sender decides whether to go on.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<Boolean> nMsg)
        {
            if (CancelDocumentSave())
                nMsg.Invoke(true);
            else
                nMsg.Invoke(false);
        }

        private SQLiteDataAccess GetDataAccess()
        {
            return DataSvc.GetDataAccess();
        }

        /// <summary>
        /// Returns null rather than an ID when no document is open.
        /// </summary>
        public long? CurrentDocumentID()
        {
            if (CurrentDocumentVM != null)
                return CurrentDocumentVM.DocumentID;
            return null;
        }

        public bool HasDocument()
        {
            if (CurrentDocumentVM != null)
                return true;
            return false;
        }

        /// <summary>
        /// Releases the open document's content, media links and source before dropping the
        /// reference, and resets the cached name and sex descriptions. It also works when nothing
        /// is open; CreateNewDocument and LoadCurrentDocument both call it first.
        /// </summary>
        public void ClearCurrentDocument()
        {
            if (CurrentDocumentVM != null)
            {
                CurrentDocumentVM.CommonContent = null;
                CurrentDocumentVM.DetailContent = null;
                if (CurrentDocumentVM.MediaLinks != null)
                {
                    CurrentDocumentVM.MediaLinks.Clear();
                }
                CurrentDocumentVM.MediaLinks = null;
                CurrentDocumentVM.SOURCE = null;
            }
            CurrentDocumentVM = null;
            if (_nameInfoDescs != null)
            {
                _nameInfoDescs.Clear();
                _nameInfoDescs = null;
            }
            _sexInfoDesc = "";
        }

        /// <summary>
        /// ORs the document's own flag with the change flags of its common, detail and source
        /// records, so a single true anywhere makes the result true.
        /// </summary>
        public bool CurrentDocumentIsChanged()
        {
            Boolean isChanged = false;
            if (CurrentDocumentVM != null)
            {
                if (CurrentDocumentVM.CUSTOMCOLUMNSIsChanged)
                {
                    // need to revert CUSTOMCOLUMNS, check, then reset (to avoid sending validation messages).
                    String revCC = CurrentDocumentVM.CUSTOMCOLUMNS;
                    CurrentDocumentVM.CUSTOMCOLUMNS = CurrentDocumentVM.CUSTOMCOLUMNSOriginalValue;
                    isChanged = CurrentDocumentVM.IsChanged;
                    CurrentDocumentVM.CUSTOMCOLUMNS = revCC;
                }
                else
                    isChanged = CurrentDocumentVM.IsChanged;

                // For common and source content, only the list flag and the first record's own
                // flag are read; detail content checks every record.
                if (CurrentDocumentVM.CommonContent != null)
                {
                    isChanged = isChanged || CurrentDocumentVM.CommonContent.Records.IsChanged;
                    if (CurrentDocumentVM.CommonContent.Records.Count > 0)
                        isChanged = isChanged || ((ExpandoVM)CurrentDocumentVM.CommonContent.Records[0]).IsChanged;  // first record could be a trigger record.
                }
                if (CurrentDocumentVM.DetailContent != null)
                {
                    isChanged = isChanged || CurrentDocumentVM.DetailContent.Records.IsChanged;
                    // Detail records are dynamic, so IsChanged is resolved at run time on each
                    // record.
                    foreach (dynamic dRec in CurrentDocumentVM.DetailContent.Records)
                        isChanged = isChanged || dRec.IsChanged;
                }
                if (CurrentDocumentVM.SOURCE != null)
                {
                    isChanged = isChanged || CurrentDocumentVM.SOURCE.SourceContent.Records.IsChanged;
                    if (CurrentDocumentVM.SOURCE.SourceContent.Records.Count > 0)
                        isChanged = isChanged || ((ExpandoVM)CurrentDocumentVM.SOURCE.SourceContent.Records[0]).IsChanged;  // first record could be a trigger record.
                }
            }
            return isChanged;
        }

        public DocumentDataModelVM GetCurrentDocument()
        {
            return CurrentDocumentVM; 
        }

        /// <summary>
        /// A template code of zero or less logs a warning and returns null, because the previous
        /// document has already been cleared.
        /// </summary>
        public DocumentDataModelVM CreateNewDocument(Int64 templateCode)
        {
            ClearCurrentDocument();
            if (templateCode > 0)
            {
                // Passing a null document ID makes GetDocumentModel build from the template; IsNew
                // is set only when a model comes back.
                CurrentDocumentVM = GetDocumentModel(templateCode,null);
                if(CurrentDocumentVM != null)
                    CurrentDocumentVM.IsNew = true;
            }
            else
                LogUtil.Log("DataService.CreateNewDocument:  No templateCode was specified.", ELogPriority.Warning);

            return CurrentDocumentVM;
        }

        /// <summary>
        /// The status message has to be sent on the UI thread. From a worker thread,
        /// Dispatcher.Invoke blocks until the UI thread has sent it, so the message goes out before
        /// loading starts.
        /// </summary>
        public DocumentDataModelVM LoadCurrentDocument(Int64 documentID)
        {
            if (Thread.CurrentThread == System.Windows.Application.Current.Dispatcher.Thread)
            {
                Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Loading Document" });
            }
            else
            {
                System.Windows.Application.Current.Dispatcher.Invoke(new System.Action(delegate
                {
                    Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Loading Document" });
                }));
            }
            // The previous document is cleared even when the database is not ready; in that case
            // null is returned after a warning that includes the database path.
            ClearCurrentDocument();

            if (DataSvc.FenvalixDBReady())
                CurrentDocumentVM = GetDocumentModel(null, documentID);
            else
                LogUtil.Log("DataService.LoadCurrentDocument: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Warning);
            return CurrentDocumentVM;
        }

        /// <summary>
        /// Does nothing for a null or unchanged list. Removed targets are handled first, then added
        /// ones, then modified ones. AcceptChanges runs last, so the next call sees only later
        /// edits.
        /// </summary>
        public void SaveAssertions(ChangeTrackingCollection<AssertedTargetModelVM> assertedTargetList)
        {
            if (assertedTargetList == null || !assertedTargetList.IsChanged)
                return;

            foreach (AssertedTargetModelVM deleteModel in assertedTargetList.RemovedItems)
            {
                // If the removed target's subgroups track removed children, only those children
                // are deleted; otherwise every current child is deleted. For example, a target
                // with three children, one of them removed, deletes just that one before the
                // target itself.
                if (deleteModel.SubGroups != null && deleteModel.SubGroups.RemovedItems.Count > 0)
                {
                    foreach (AssertedTargetModelVM subModel in deleteModel.SubGroups.RemovedItems)
                    {
                        DeleteAssertion(subModel.AssertType, subModel.ItemID);
                    }
                }
                else if (deleteModel.SubGroups != null && deleteModel.SubGroups.Count > 0)
                {
                    foreach (AssertedTargetModelVM subModel in deleteModel.SubGroups)
                    {
                        DeleteAssertion(subModel.AssertType, subModel.ItemID);
                    }
                }

                // With SubGroups cleared, DeleteAssertedTarget skips its child-unlinking loop for
                // these targets.
                deleteModel.SubGroups = null;
                DeleteAssertedTarget(deleteModel);
            }

            foreach (AssertedTargetModelVM addModel in assertedTargetList.AddedItems)
            {
                SaveAssertedTarget(addModel);
            }

            foreach (AssertedTargetModelVM modModel in assertedTargetList.ModifiedItems)
            {
                SaveAssertedTarget(modModel);
            }
            assertedTargetList.AcceptChanges();
        }

        /// <summary>
        /// Negative IDs, or a database that is not ready, return without any database call; zero
        /// and positive IDs go on to the delete.
        /// </summary>
        private void DeleteAssertion(EAssertionSubjType targetType, Int64 assertionID)
        {
            if (!DataSvc.FenvalixDBReady() || assertionID < 0)
                return;

            try
            {
                switch (targetType)
                {
                    // For each type, the research links to the assertion are deleted before the
                    // assertion record, and each type passes its own target type code to the link
                    // delete.
                    case EAssertionSubjType.Event:
                        DataSvc.GetDataAccess().DeleteResearchLinksToTarget(assertionID, 4L);
                        DataSvc.GetDataAccess().DeleteRecord<EVENTASSERTION>(assertionID);
                        break;
                    case EAssertionSubjType.Family:
                        DataSvc.GetDataAccess().DeleteResearchLinksToTarget(assertionID, 5L);
                        DataSvc.GetDataAccess().DeleteRecord<FAMILYASSERTION>(assertionID);
                        break;
                    case EAssertionSubjType.Group:
                        DataSvc.GetDataAccess().DeleteResearchLinksToTarget(assertionID, 6L);
                        DataSvc.GetDataAccess().DeleteRecord<SUBJECTGROUPASSERTION>(assertionID);
                        break;
                }
            }
            catch (Exception ex)
            {
                // A failed delete is logged and shown in a dialog instead of being rethrown, so
                // SaveAssertions carries on with the remaining items.
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The assertion item to be deleted is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }


        /// <summary>
        /// Deletes a target record (event, family group or subject group) after unlinking its child
        /// targets in memory; children that are plain assertion items keep their parent ID.
        /// </summary>
        private void DeleteAssertedTarget(AssertedTargetModelVM target)
        {
            // The ID and parent ID are read up front, and the database work below uses these
            // copies.
            Int64 tID = target.ItemID;
            long? pID = target.ParentItemID;

            // Can't have child subject groups linked to parent.
            if (target.IsTargetItem && target.SubGroups != null)
            {
                foreach (AssertedTargetModelVM stvm in target.SubGroups)
                {
                    if (stvm.IsTargetItem)
                        stvm.ParentItemID = null;
                }
            }

            // A negative ID or an unavailable database skips all database work, but the child
            // unlinking above has already happened by then.
            if (DataSvc.FenvalixDBReady() && tID >= 0)
            {
                try
                {
                    switch (target.AssertType)
                    {
                        case EAssertionSubjType.Event:
                            DataSvc.GetDataAccess().DeleteResearchLinksToTarget(tID, 4L);
                            DataSvc.GetDataAccess().DeleteRecord<EVENT>(tID);
                            break;
                        case EAssertionSubjType.Family:
                            DataSvc.GetDataAccess().DeleteResearchLinksToTarget(tID, 5L);
                            DataSvc.GetDataAccess().DeleteRecord<FAMILYGROUP>(tID);
                            break;
                        case EAssertionSubjType.Group:
                            DataSvc.GetDataAccess().DeleteResearchLinksToTarget(tID, 6L);
                            DataSvc.GetDataAccess().DeleteRecord<SUBJECTGROUP>(tID);
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // The error is logged and shown, and execution then continues to the parent
                    // check below.
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage(string.Format("The target item ({0}) to be deleted is missing from the database.",tID.ToString()),
                                                                 "Contact Fenvalix support.", ex);
                }
                if (pID != null && pID > 0)
                {
                    DataSvc.GetDataAccess().GetChildTargetCount((long)pID, target.AssertType);
                }
            }

        }

        private void AddNewConclusion(EAssertionSubjType targetType, List<AssertedTargetModel> modelList)
        {
        }

        private List<AssertedTargetModel> LoadConclusions(EAssertionSubjType targetType)
        {
            return null;
        }

        /// <summary>
        /// Saves each top-level target and those of its direct subgroups that are themselves
        /// targets. Plain assertion items at either level are logged as warnings and not saved
        /// here.
        /// </summary>
        private void SaveConclusions(EAssertionSubjType targetType, ChangeTrackingCollection<AssertedTargetModelVM> modelList)
        {
            foreach (AssertedTargetModelVM item in modelList)
            {
                if (item.IsTargetItem)
                {
                    SaveAssertedTarget(item);
                    foreach (AssertedTargetModelVM target in item.SubGroups)
                    {
                        if (target.IsTargetItem)
                            SaveAssertedTarget(target);
                        else
                            LogUtil.Log("DataService.AssertionsData: Conclusional target has wrong subgroup type.", ELogPriority.Warning);
                    }
                }
                else
                    LogUtil.Log("DataService.AssertionsData: Unattached asserted item was found.", ELogPriority.Warning);
            }
        }

        /// <summary>
        /// Refuses a child whose ItemID is zero or less and logs a warning. Otherwise the link is
        /// made by setting the child's ParentItemID and adding the child to the parent's SubGroups.
        /// </summary>
        private void ConnectTargets(AssertedTargetModelVM ParentTarget, AssertedTargetModelVM ChildTarget)
        {
            if (ChildTarget.ItemID <= 0)
            {
                LogUtil.Log("DataService.AssertionsData: Cannot connect a new child target to a conclusion.", ELogPriority.Warning);
                return;
            }
            ChildTarget.ParentItemID = ParentTarget.ItemID;
            ParentTarget.SubGroups.Add(ChildTarget);
            // Don't save here - save will occur when the document is saved.
        }

        /// <summary>
        /// Reverses ConnectTargets in memory: the child's parent ID is cleared and the child leaves
        /// the parent's SubGroups.
        /// </summary>
        private void DisconnectTargets(AssertedTargetModelVM ParentTarget, AssertedTargetModelVM ChildTarget)
        {
            ChildTarget.ParentItemID = null;
            ParentTarget.SubGroups.Remove(ChildTarget);
        }

        /// <summary>
        /// Walks the tree below ParentTarget: nested targets are recursed into, and assertion items
        /// whose SUBJECT1ID equals origSubjID get newSubjID. For example, with 7 and 12, every item
        /// at any depth that holds subject 7 ends up holding 12; the target objects themselves are
        /// not changed.
        /// </summary>
        private void UpdateSubjectIDs(AssertedTargetModelVM ParentTarget, Int64 origSubjID, Int64 newSubjID)
        {
            foreach (AssertedTargetModelVM atm in ParentTarget.SubGroups)
            {
                if (atm.IsTargetItem)
                    UpdateSubjectIDs(atm, origSubjID, newSubjID);
                else if (atm.SUBJECT1ID == origSubjID)
                    atm.SUBJECT1ID = newSubjID;
            }
        }

        /// <summary>
        /// Applies UpdateSubjectIDs to every top-level target of the chosen class in the open
        /// document, so CurrentDocumentVM must be set.
        /// </summary>
        private void UpdateAssertedSubjectIDs(EAssertedTargetClass tClass, Int64 origSubjID, Int64 newSubjID)
        {
            switch (tClass)
            {
                case EAssertedTargetClass.Events:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Events)
                        UpdateSubjectIDs(atm, origSubjID, newSubjID);
                    break;
                case EAssertedTargetClass.Families:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Families)
                        UpdateSubjectIDs(atm, origSubjID, newSubjID);
                    break;
                case EAssertedTargetClass.Groups:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Groups)
                        UpdateSubjectIDs(atm, origSubjID, newSubjID);
                    break;
            }
        }

        /// <summary>
        /// Recursively gives each nested assertion item whose DOCUMENTID is null, zero or negative
        /// the given ID; items that already have a positive ID keep it.
        /// </summary>
        private void UpdateDocumentIDs(AssertedTargetModelVM ParentTarget, Int64 docID)
        {
            foreach (AssertedTargetModelVM atm in ParentTarget.SubGroups)
            {
                if (atm.IsTargetItem)
                    UpdateDocumentIDs(atm, docID);
                else if (atm.DOCUMENTID == null || atm.DOCUMENTID <= 0)
                    atm.DOCUMENTID = docID;
            }
        }

        /// <summary>
        /// Fills missing document IDs on each top-level target of the chosen class, then on
        /// everything below it. For example, with docID 15, a target whose DOCUMENTID is null or -1
        /// becomes 15, while one already set to 9 stays 9.
        /// </summary>
        private void UpdateATMDocumentID(EAssertedTargetClass tClass, Int64 docID)
        {
            switch (tClass)
            {
                case EAssertedTargetClass.Events:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Events)
                    {
                        if (atm.DOCUMENTID == null || atm.DOCUMENTID <= 0)
                            atm.DOCUMENTID = docID;
                        UpdateDocumentIDs(atm, docID);
                    }
                    break;
                case EAssertedTargetClass.Families:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Families)
                    {
                        if (atm.DOCUMENTID == null || atm.DOCUMENTID <= 0)
                            atm.DOCUMENTID = docID;
                        UpdateDocumentIDs(atm, docID);
                    }
                    break;
                case EAssertedTargetClass.Groups:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Groups)
                    {
                        if (atm.DOCUMENTID == null || atm.DOCUMENTID <= 0)
                            atm.DOCUMENTID = docID;
                        UpdateDocumentIDs(atm, docID);
                    }
                    break;
            }
        }

        /// <summary>
        /// Scans SubGroups from the end so that RemoveAt does not shift items not yet visited.
        /// Nested targets are searched recursively. At this level, the first matching assertion
        /// item found is removed and the scan stops, so lower indices are not checked.
        /// </summary>
        private void RemoveSubjectIDs(AssertedTargetModelVM ParentTarget, Int64 SubjID)
        {
            for (Int32 i = ParentTarget.SubGroups.Count - 1; i >= 0; i--)
            {
                AssertedTargetModelVM atm = ParentTarget.SubGroups[i];
                if (atm.IsTargetItem)
                    RemoveSubjectIDs(atm, SubjID);
                else if (atm.SUBJECT1ID == SubjID)
                {
                    ParentTarget.SubGroups.RemoveAt(i);
                    return;
                }
            }
        }

        /// <summary>
        /// Removes assertion items for SubjID from the chosen class and drops any top-level target
        /// that had subgroups before the call and has none after it. Iterating the buffered
        /// reversed sequence lets the collection be changed inside the loop.
        /// </summary>
        public void RemoveAssertedSubjectIDs(EAssertedTargetClass tClass, Int64 SubjID)
        {
            switch (tClass)
            {
                case EAssertedTargetClass.Events:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Events.Reverse())
                    {
                        // The count taken before removal spares targets that were already empty.
                        // For example, a target whose single child holds SubjID goes from 1 to 0
                        // and is dropped, while a target that started at 0 stays.
                        Int32 sgCnt = atm.SubGroups.Count;
                        RemoveSubjectIDs(atm, SubjID);
                        if (atm.SubGroups.Count == 0 && atm.IsTargetItem && sgCnt > 0)
                            CurrentDocumentVM.Events.Remove(atm);
                    }
                    // Tells listening views to rebuild their event trees after the removals.
                    Messenger.Default.Send<RefreshAssertedTreesMessage>(new RefreshAssertedTreesMessage() { TargetClass = EAssertedTargetClass.Events});
                    break;
                case EAssertedTargetClass.Families:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Families.Reverse())
                    {
                        Int32 sgCnt = atm.SubGroups.Count;
                        RemoveSubjectIDs(atm, SubjID);
                        if (atm.SubGroups.Count == 0 && atm.IsTargetItem && sgCnt > 0)
                            CurrentDocumentVM.Families.Remove(atm);
                    }
                    Messenger.Default.Send<RefreshAssertedTreesMessage>(new RefreshAssertedTreesMessage() { TargetClass = EAssertedTargetClass.Families });
                    break;
                case EAssertedTargetClass.Groups:
                    foreach (AssertedTargetModelVM atm in CurrentDocumentVM.Groups.Reverse())
                    {
                        Int32 sgCnt = atm.SubGroups.Count;
                        RemoveSubjectIDs(atm, SubjID);
                        if (atm.SubGroups.Count == 0 && atm.IsTargetItem && sgCnt > 0)
                            CurrentDocumentVM.Groups.Remove(atm);
                    }
                    break;
            }
        }
    }
}
