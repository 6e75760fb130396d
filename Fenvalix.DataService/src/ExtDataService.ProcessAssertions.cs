/*
 * Copies research targets, group, family and event assertions, owner media links and external
 * syncs from `_fenvalix2DataService` into `_dataService`, and builds the set of items to transfer
 * from a grid selection. The copy methods all read the source in pages of 5000 and rewrite each
 * record's foreign keys to IDs already assigned in the destination, using the `*Transfers` objects
 * or the `*Dict` maps. They then clear the record's own key, insert it, and store the old-to-new
 * key pair in that kind's dictionary. The maps they read must be filled before they run, and
 * `ProcessOwnerMediaLinks` reads `ResearchTargetDict`, which `ProcessResearchTargets` fills.
 * `SetupTransferOfSelectedFenvalixItems` registers the selected rows and, following the checked
 * rules, pulls in linked documents, subjects, sources, repositories, objectives and tasks, and
 * sets the event and family flags.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using DevExpress.Mvvm;
using Fenvalix.DataService.Wrappers;
using System.ComponentModel;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// Copies every research target link, remapping the objective through `_objectiveTransfers`
        /// and the target through the map that fits its target type. Returns false, after logging,
        /// as soon as any step throws, so later pages are not read.
        /// </summary>
        private bool ProcessResearchTargets()
        {
            try
            {
                // Process research targets
                int currentPage = 1;
                // Paging stops on the first page shorter than `pageSize`: with 12000 source rows,
                // pages 1 to 3 return 5000, 5000 and 2000 and the loop ends after page 3. With
                // exactly 10000 rows, a fourth page is fetched, comes back empty and ends the
                // loop.
                int pageSize = 5000;
                bool hasMore = true;

                while (hasMore)
                {
                    IEnumerable<RESEARCHTARGETLINK> records =
                         _fenvalix2DataService.GetFenvalixEntitiesPaged<RESEARCHTARGETLINK>(currentPage, pageSize);
                    // A page of exactly `pageSize` rows can't be told apart from a full page with
                    // more behind it, so one more fetch is needed to find the end.
                    hasMore = records.Count() == pageSize;
                    currentPage = currentPage + 1;

                    foreach (RESEARCHTARGETLINK entity in records)
                    {
                        // The source key is read before it is nulled below; a record with no key
                        // is mapped under 0.
                        long oldID = entity.RESEARCHTARGETID ?? 0;

                        // Null, zero or negative objective IDs are left untouched; only positive
                        // IDs are treated as references to remap.
                        if (entity.RESEARCHOBJECTIVEID != null && (entity.RESEARCHOBJECTIVEID ?? 0) > 0)
                            entity.RESEARCHOBJECTIVEID = _objectiveTransfers.GetCurrentID(entity.RESEARCHOBJECTIVEID ?? 0);

                        if (entity.TARGETID != null && (entity.TARGETID ?? 0) > 0) 
                        { 
                            // `TARGETTYPE` decides which map translates `TARGETID`: the four
                            // subject-like kinds use `_subjectTransfers`, and events, families and
                            // groups use their dictionaries. Any other target type keeps its
                            // source ID unchanged.
                            switch((EResearchTargetType)entity.TARGETTYPE)
                            {
                                case EResearchTargetType.Subject:
                                case EResearchTargetType.DocumentSubject:
                                case EResearchTargetType.SourceSubject:
                                case EResearchTargetType.RepositorySubject:
                                    entity.TARGETID = _subjectTransfers.GetCurrentID(entity.TARGETID ?? 0);
                                    break;
                                case EResearchTargetType.Event:
                                    // The indexer lookup expects the old event ID to be present in
                                    // `EventDict`; if the lookup throws, the catch below ends the
                                    // whole research target pass.
                                    entity.TARGETID = EventDict[entity.TARGETID ?? 0];
                                    break;
                                case EResearchTargetType.Family:
                                    entity.TARGETID = FamilyDict[entity.TARGETID ?? 0];
                                    break;
                                case EResearchTargetType.Group:
                                    entity.TARGETID = GroupDict[entity.TARGETID ?? 0];
                                    break;
                            }
                        }
                        // The inserted copy always carries empty detail notes, whatever the source
                        // record held.
                        entity.DETAILNOTES = "";


                        // Clearing the primary key lets the destination assign a new one, which
                        // `AddFenvalixEntity` returns.
                        entity.RESEARCHTARGETID = null;
                        long? newID = _dataService.AddFenvalixEntity(entity);
                        if (newID != null)
                        {
                            // Only inserts that return an ID are recorded; a null result leaves
                            // the record out of `ResearchTargetDict`, and later lookups such as
                            // the one in `ProcessOwnerMediaLinks` then see no entry for it.
                            ResearchTargetDict.Add(oldID, ((long)newID));
                        }
                    }
                }
            }
            catch (Exception eAll)
            {
                // Failures are reported twice: as an error message to the import/export log
                // listeners and through `LogUtil`. The bool result tells the caller that this kind
                // of record did not finish.
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Research Target records.",
                    TechInfo = "",
                    exception = eAll,
                    TransferMode = EDataTransferType.AllData
                });
                LogUtil.LogException(eAll);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copies group assertions, remapping document and subject through their transfer objects
        /// and group type, group and role through `GroupTypeDict`, `GroupDict` and `RoleDict`.
        /// Old-to-new assertion keys go into `GroupAssertionDict`.
        /// </summary>
        private bool ProcessGroupAssertions()
        {
            try
            {
                // Process group assertions
                int currentPage = 1;
                int pageSize = 5000;
                bool hasMore = true;

                while (hasMore)
                {
                    IEnumerable<SUBJECTGROUPASSERTION> records =
                         _fenvalix2DataService.GetFenvalixEntitiesPaged<SUBJECTGROUPASSERTION>(currentPage, pageSize);
                    hasMore = records.Count() == pageSize;
                    currentPage = currentPage + 1;

                    foreach (SUBJECTGROUPASSERTION entity in records)
                    {
                        long oldID = entity.ASSERTIONID ?? 0;

                        // Each reference is remapped only when positive, so a missing link stays
                        // null or zero in the copy.
                        if (entity.DOCUMENTID != null && (entity.DOCUMENTID ?? 0) > 0) entity.DOCUMENTID = _documentTransfers.GetCurrentID(entity.DOCUMENTID ?? 0);
                        if (entity.SUBJECTID != null && (entity.SUBJECTID ?? 0) > 0) entity.SUBJECTID = _subjectTransfers.GetCurrentID(entity.SUBJECTID ?? 0);
                        // `GROUPTYPECODE` and `ROLECODE` are codes, yet they are remapped like
                        // IDs, so their dictionaries must hold every positive code used by the
                        // source rows.
                        if (entity.GROUPTYPECODE != null && (entity.GROUPTYPECODE ?? 0) > 0) entity.GROUPTYPECODE = GroupTypeDict[entity.GROUPTYPECODE ?? 0];
                        if (entity.GROUPID != null && (entity.GROUPID ?? 0) > 0) entity.GROUPID = GroupDict[entity.GROUPID ?? 0];
                        if (entity.ROLECODE != null && (entity.ROLECODE ?? 0) > 0) entity.ROLECODE = RoleDict[entity.ROLECODE ?? 0];

                        // The key is cleared after the old value was saved in `oldID` so that the
                        // map can pair it with the new key.
                        entity.ASSERTIONID = null;
                        long? newID = _dataService.AddFenvalixEntity(entity);
                        if (newID != null)
                        {
                            GroupAssertionDict.Add(oldID, ((long)newID));
                        }
                    }
                }
            }
            catch (Exception eAll)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Group Assertion records.",
                    TechInfo = "",
                    exception = eAll,
                    TransferMode = EDataTransferType.AllData
                });
                LogUtil.LogException(eAll);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copies family assertions, remapping document and subject through their transfer objects
        /// and the family group through `FamilyDict`, and records old-to-new keys in
        /// `FamilyAssertionDict`.
        /// </summary>
        private bool ProcessFamilyAssertions()
        {
            try
            {
                // Process family assertions
                int currentPage = 1;
                int pageSize = 5000;
                bool hasMore = true;

                while (hasMore)
                {
                    IEnumerable<FAMILYASSERTION> records =
                         _fenvalix2DataService.GetFenvalixEntitiesPaged<FAMILYASSERTION>(currentPage, pageSize);
                    hasMore = records.Count() == pageSize;
                    currentPage = currentPage + 1;

                    foreach (FAMILYASSERTION entity in records)
                    {
                        long oldID = entity.ASSERTIONID ?? 0;

                        if (entity.DOCUMENTID != null && (entity.DOCUMENTID ?? 0) > 0) entity.DOCUMENTID = _documentTransfers.GetCurrentID(entity.DOCUMENTID ?? 0);
                        if (entity.SUBJECTID != null && (entity.SUBJECTID ?? 0) > 0) entity.SUBJECTID = _subjectTransfers.GetCurrentID(entity.SUBJECTID ?? 0);
                        // `FAMILYGROUPID` is looked up in `FamilyDict`, so families must be
                        // transferred before this runs.
                        if (entity.FAMILYGROUPID != null && (entity.FAMILYGROUPID ?? 0) > 0) entity.FAMILYGROUPID = FamilyDict[entity.FAMILYGROUPID ?? 0];

                        entity.ASSERTIONID = null;
                        long? newID = _dataService.AddFenvalixEntity(entity);
                        if (newID != null)
                        {
                            FamilyAssertionDict.Add(oldID, ((long)newID));
                        }
                    }
                }
            }
            catch (Exception eAll)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Family Assertion records.",
                    TechInfo = "",
                    exception = eAll,
                    TransferMode = EDataTransferType.AllData
                });
                LogUtil.LogException(eAll);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copies event assertions, remapping document, subject, event and role, and records
        /// old-to-new keys in `EventAssertionDict`. It follows the same paging and error rules as
        /// the other copy methods.
        /// </summary>
        private bool ProcessEventAssertions()
        {
            try
            {
                // Process event assertions
                int currentPage = 1;
                int pageSize = 5000;
                bool hasMore = true;

                while (hasMore)
                {
                    IEnumerable<EVENTASSERTION> records =
                         _fenvalix2DataService.GetFenvalixEntitiesPaged<EVENTASSERTION>(currentPage, pageSize);
                    hasMore = records.Count() == pageSize;
                    currentPage = currentPage + 1;

                    foreach (EVENTASSERTION entity in records)
                    {
                        long oldID = entity.ASSERTIONID ?? 0;

                        if (entity.DOCUMENTID != null && (entity.DOCUMENTID ?? 0) > 0) entity.DOCUMENTID = _documentTransfers.GetCurrentID(entity.DOCUMENTID ?? 0);
                        if (entity.SUBJECTID != null && (entity.SUBJECTID ?? 0) > 0) entity.SUBJECTID = _subjectTransfers.GetCurrentID(entity.SUBJECTID ?? 0);
                        // Events and roles must already be in `EventDict` and `RoleDict`; a failed
                        // lookup aborts the pass through the catch.
                        if (entity.EVENTID != null && (entity.EVENTID ?? 0) > 0) entity.EVENTID = EventDict[entity.EVENTID ?? 0];
                        if (entity.ROLECODE != null && (entity.ROLECODE ?? 0) > 0) entity.ROLECODE = RoleDict[entity.ROLECODE ?? 0];

                        entity.ASSERTIONID = null;
                        long? newID = _dataService.AddFenvalixEntity(entity);
                        if (newID != null)
                        {
                            EventAssertionDict.Add(oldID, ((long)newID));
                        }
                    }
                }
            }
            catch (Exception eAll)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Event Assertion records.",
                    TechInfo = "",
                    exception = eAll,
                    TransferMode = EDataTransferType.AllData
                });
                LogUtil.LogException(eAll);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copies media-to-owner links: the media ID goes through `MediaDict`, the owner ID through
        /// the map chosen by `ATTACHTYPE`, and creator and updater through `ResearcherDict`.
        /// </summary>
        private bool ProcessOwnerMediaLinks()
        {
            try 
            { 
                // Process owner media links
                int currentPage = 1;
                int pageSize = 5000;
                bool hasMore = true;

                while (hasMore)
                {
                    IEnumerable<OWNERMEDIALINK> records =
                         _fenvalix2DataService.GetFenvalixEntitiesPaged<OWNERMEDIALINK>(currentPage, pageSize);
                    hasMore = records.Count() == pageSize;
                    currentPage = currentPage + 1;

                    foreach (OWNERMEDIALINK entity in records)
                    {
                        long oldID = entity.LINKID ?? 0;

                        // Media must already be transferred so that `MediaDict` holds every
                        // positive source media ID.
                        if(entity.MEDIAID != null && (entity.MEDIAID ?? 0) > 0)
                            entity.MEDIAID = MediaDict[entity.MEDIAID ?? 0];

                        if(entity.ATTACHID != null && (entity.ATTACHID ?? 0) > 0)
                        {
                            // An owner type not listed here keeps its source `ATTACHID` unchanged.
                            switch((EMediaOwnerType)entity.ATTACHTYPE)
                            {
                                case EMediaOwnerType.SUBJECT: entity.ATTACHID = _subjectTransfers.GetCurrentID(entity.ATTACHID ?? 0); break;
                                case EMediaOwnerType.DOCUMENT: entity.ATTACHID = _documentTransfers.GetCurrentID(entity.ATTACHID ?? 0); break;
                                case EMediaOwnerType.SOURCE: entity.ATTACHID = _sourceTransfers.GetCurrentID(entity.ATTACHID ?? 0); break;
                                case EMediaOwnerType.REPOSITORY: entity.ATTACHID = _repositoryTransfers.GetCurrentID(entity.ATTACHID ?? 0); break;
                                // A ResearchTarget owner is remapped through ResearchTargetDict,
                                // which ProcessResearchTargets filled before this step.
                                case EMediaOwnerType.ResearchTarget: 
                                    // Unlike the indexer lookups elsewhere, a research target
                                    // missing from the map gives a null owner instead of an
                                    // exception, so the link is still inserted.
                                    entity.ATTACHID = ResearchTargetDict.TryGetValue(entity.ATTACHID ?? 0, out var targetId) ? targetId : null;
                                    break;
                            }
                        }

                        // Researchers are remapped for both audit columns, and `ResearcherDict`
                        // must already hold each positive researcher ID.
                        if (entity.CREATEDBYID != null && (entity.CREATEDBYID ?? 0) > 0)
                            entity.CREATEDBYID = ResearcherDict[entity.CREATEDBYID ?? 0];

                        if (entity.UPDATEDBYID != null && (entity.UPDATEDBYID ?? 0) > 0)
                            entity.UPDATEDBYID = ResearcherDict[entity.UPDATEDBYID ?? 0];

                        entity.LINKID = null;
                        long? newID = _dataService.AddFenvalixEntity(entity);
                        if (newID != null)
                        {
                            OwnerMediaLinkDict.Add(oldID, ((long)newID));
                        }
                    }
                }
            }
            catch (Exception eAll)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Media Link records.",
                    TechInfo = "",
                    exception = eAll,
                    TransferMode = EDataTransferType.AllData
                });
                LogUtil.LogException(eAll);
                return false;
            }
            return true;
        }


        /// <summary>
        /// Copies external sync records, remapping only the creator and updater researcher IDs, and
        /// records old-to-new sync keys in `ExtSyncDict`.
        /// </summary>
        private bool ProcessExternalSyncs()
        {
            try
            {
                // Process external syncs
                int currentPage = 1;
                int pageSize = 5000;
                bool hasMore = true;

                while (hasMore)
                {
                    IEnumerable<EXTERNALSYNC> records =
                         _fenvalix2DataService.GetFenvalixEntitiesPaged<EXTERNALSYNC>(currentPage, pageSize);
                    hasMore = records.Count() == pageSize;
                    currentPage = currentPage + 1;

                    foreach (EXTERNALSYNC entity in records)
                    {
                        long oldID = entity.SYNCID ?? 0;

                        // The key is cleared before remapping here, unlike the other methods; the
                        // order makes no difference, because `oldID` already holds the source
                        // value.
                        entity.SYNCID = null;

                        if (entity.CREATEDBYID != null && (entity.CREATEDBYID ?? 0) > 0)
                            entity.CREATEDBYID = ResearcherDict[entity.CREATEDBYID ?? 0];

                        if (entity.UPDATEDBYID != null && (entity.UPDATEDBYID ?? 0) > 0)
                            entity.UPDATEDBYID = ResearcherDict[entity.UPDATEDBYID ?? 0];

                        long? newID = _dataService.AddFenvalixEntity(entity);
                        if (newID != null)
                        {
                            ExtSyncDict.Add(oldID, ((long)newID));
                        }
                    }
                }
            }
            catch (Exception eAll)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring External Sync records.",
                    TechInfo = "",
                    exception = eAll,
                    TransferMode = EDataTransferType.AllData
                });
                LogUtil.LogException(eAll);
                return false;
            }
            return true;
        }


        /// <summary>
        /// Turns a grid selection into transfer entries for the chosen `SelectingType`, then
        /// follows the rules checked in `rules.RuleSet` for that type. The meaning of each
        /// `RuleSet` index depends on the case, and the method always returns true.
        /// </summary>
        public bool SetupTransferOfSelectedFenvalixItems(TransferRules rules, ObservableCollection<object> selectedOtherGridItems)
        {
            // The event, family and group flags are reset on every call so that choices from an
            // earlier selection don't carry over; only some cases set them again.
            _transferEvents = false;    
            _transferFamilies = false;  
            _transferGroups = false;


            switch (rules.SelectingType)
            {
                case ESyncType.Subject:
                    // Selected rows are added with the second argument true, while items pulled in
                    // by expansion use false. Each row is read as a `DTMGridModelVM` to get its
                    // ID.
                    foreach(object subject in selectedOtherGridItems) { DTMGridModelVM item = subject as DTMGridModelVM; _subjectTransfers.AddObject(item.ID, true, "", 0); }
                    // With the first rule checked, each subject is expanded with `iterate` true:
                    // subject, then its linked documents, then the subjects linked to those
                    // documents. The chain stops there, because the inner call passes no
                    // `iterate`.
                    if (rules.RuleSet[0].IsChecked)
                        foreach (object subject in selectedOtherGridItems) { DTMGridModelVM item = subject as DTMGridModelVM; ExpandSubjectWithInfoRecords(rules, item.ID, true); }
                    // For subjects, the first rule's two sub-rules decide whether events and
                    // families are transferred, even when that rule itself is unchecked.
                    _transferEvents = rules.RuleSet[0].SubRules[0].IsChecked;
                    _transferFamilies = rules.RuleSet[0].SubRules[1].IsChecked;
                    break;
                case ESyncType.Source:
                    // Only the source case passes the row's `NameCol1` as the third argument; the
                    // other cases pass an empty string.
                    foreach (object source in selectedOtherGridItems) { DTMGridModelVM item = source as DTMGridModelVM; _sourceTransfers.AddObject(item.ID, true, item.NameCol1, 0); }
                    if (rules.RuleSet[0].IsChecked) foreach(object source in selectedOtherGridItems) { DTMGridModelVM item = source as DTMGridModelVM; ExpandSourcewithRepository(rules, item.ID); }
                    break;
                case ESyncType.Document:
                    foreach (object doc in selectedOtherGridItems) { DTMGridModelVM item = doc as DTMGridModelVM; _documentTransfers.AddObject(item.ID, true, "", 0); }
                    // The first rule pulls in linked subjects for each document. The loop also
                    // runs when only the second rule is checked, and then it only adds each
                    // document's source if `AlwaysIncludeSourcesForInfoRecs` is set.
                    if (rules.RuleSet[0].IsChecked || rules.RuleSet[1].IsChecked)
                    {
                        foreach (object doc in selectedOtherGridItems)
                        {
                            if (rules.AlwaysIncludeSourcesForInfoRecs) ExpandInfoRecwithSource(rules, (doc as DTMGridModelVM).ID);
                            if (rules.RuleSet[0].IsChecked) 
                            { 
                              // `ExpandInfoRecwithSubjects` runs without `iterate` here, so only
                              // subjects directly linked to the document are added, not their
                              // other documents.
                              ExpandInfoRecwithSubjects(rules, (doc as DTMGridModelVM).ID);
                              _transferEvents = rules.RuleSet[0].SubRules[0].IsChecked;
                              _transferFamilies = rules.RuleSet[0].SubRules[1].IsChecked;
                            }
                        }
                    }
                    break;
                case ESyncType.Repository:
                    // With the first rule checked, each selected repository is expanded with its
                    // sources.
                    foreach (object repo in selectedOtherGridItems) { DTMGridModelVM item = repo as DTMGridModelVM; _repositoryTransfers.AddObject(item.ID, true, "", 0); }
                    if (rules.RuleSet[0].IsChecked) foreach (object repo in selectedOtherGridItems) { DTMGridModelVM item = repo as DTMGridModelVM; ExpandRepositorywithSources(rules, item.ID); }
                    break;
                case ESyncType.Project:
                    // Projects are expanded with their objectives when the first rule is checked.
                    foreach (object proj in selectedOtherGridItems) { DTMGridModelVM item = proj as DTMGridModelVM; _projectTransfers.AddObject(item.ID, true, "", 0); }
                    if (rules.RuleSet[0].IsChecked)
                        foreach (object proj in selectedOtherGridItems) 
                        { 
                            DTMGridModelVM item = proj as DTMGridModelVM; 
                            if (rules.RuleSet[0].IsChecked) ExpandProjectwithObjectives(rules, item.ID); 
                        }
                    break;
                case ESyncType.Objective:
                    // The first rule adds subjects and the second adds tasks for each selected
                    // objective; the two are checked separately.
                    foreach (object objective in selectedOtherGridItems) { DTMGridModelVM item = objective as DTMGridModelVM; _objectiveTransfers.AddObject(item.ID, true, "", 0); }
                    if (rules.RuleSet[0].IsChecked || rules.RuleSet[1].IsChecked)
                    {
                        foreach (object objective in selectedOtherGridItems)
                        {
                            DTMGridModelVM item = objective as DTMGridModelVM;
                            if (rules.RuleSet[0].IsChecked) ExpandObjectivewithSubjects(rules, item.ID);
                            if (rules.RuleSet[1].IsChecked) ExpandObjectivewithTasks(rules, item.ID);
                        }
                    }
                    break;
                case ESyncType.Task:
                    // For tasks, the three rules add repositories, sources and info records in
                    // that order, each one independently.
                    foreach (object task in selectedOtherGridItems) { DTMGridModelVM item = task as DTMGridModelVM; _taskTransfers.AddObject(item.ID, true, "", 0); }
                    if (rules.RuleSet[0].IsChecked || rules.RuleSet[1].IsChecked || rules.RuleSet[2].IsChecked)
                    {
                        foreach (object task in selectedOtherGridItems)
                        {
                            DTMGridModelVM item = task as DTMGridModelVM;
                            if (rules.RuleSet[0].IsChecked) ExpandTaskwithRepository(rules, item.ID);
                            if (rules.RuleSet[1].IsChecked) ExpandTaskwithSource(rules, item.ID);
                            if (rules.RuleSet[2].IsChecked)
                            {
                                ExpandTaskwithInfoRecs(rules, item.ID);
                                // The task case takes the event and family flags from the third
                                // rule's sub-rules, and sets them only when that rule is checked.
                                _transferEvents = rules.RuleSet[2].SubRules[0].IsChecked;
                                _transferFamilies = rules.RuleSet[2].SubRules[1].IsChecked;
                            }
                        }
                    }
                    break;
            }

            return true;
        }

        /// <summary>
        /// Adds every document linked to the subject through `SUBJECTDOCUMENTLINK` as a
        /// non-selected transfer. Optionally it adds each document's source and, when `iterate` is
        /// true, the other subjects linked to that document.
        /// </summary>
        private void ExpandSubjectWithInfoRecords(TransferRules rules, long subjectID, bool iterate = false)
        {
            IEnumerable<SUBJECTDOCUMENTLINK> links = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SUBJECTDOCUMENTLINK>(subjectID, "SUBJECTID");

            // Transfers setup for info records
            if (links != null)
            {
                foreach (SUBJECTDOCUMENTLINK l in links)
                {
                    if (l.DOCUMENTID.HasValue)
                    {
                        // Links with a null document ID are skipped; the rest are registered with
                        // false, which marks them as pulled in rather than selected.
                        this._documentTransfers.AddObject(l.DOCUMENTID.GetValueOrDefault(), false, "", 0);
                        if(rules.AlwaysIncludeSourcesForInfoRecs) ExpandInfoRecwithSource(rules, l.DOCUMENTID.GetValueOrDefault());
                        // The reverse expansion is called without `iterate`, which bounds the walk
                        // at subject, documents, subjects and prevents endless recursion between
                        // the two methods.
                        if (iterate) ExpandInfoRecwithSubjects(rules, l.DOCUMENTID.GetValueOrDefault());
                    }
                }
            }
        }

        /// <summary>
        /// Adds every subject linked to the document as a non-selected transfer. With `iterate`
        /// true it also adds those subjects' documents, passing false so the walk stops there.
        /// </summary>
        private void ExpandInfoRecwithSubjects(TransferRules rules, long docID, bool iterate = false)
        {
            IEnumerable<SUBJECTDOCUMENTLINK> links = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SUBJECTDOCUMENTLINK>(docID, "DOCUMENTID");

            // Transfers setup for subjects
            if (links != null)
            {
                foreach (SUBJECTDOCUMENTLINK l in links)
                {
                    if (l.SUBJECTID.HasValue)
                    {
                        this._subjectTransfers.AddObject(l.SUBJECTID.GetValueOrDefault(), false, "", 0);
                        // Passing false keeps the mutual recursion with
                        // `ExpandSubjectWithInfoRecords` to one extra level.
                        if (iterate) ExpandSubjectWithInfoRecords(rules, l.SUBJECTID.GetValueOrDefault(), false);
                    }
                }
            }
        }

        /// <summary>
        /// Adds the document's source, if it has one, and optionally that source's repository, as
        /// non-selected transfers.
        /// </summary>
        private void ExpandInfoRecwithSource(TransferRules rules, long docID)
        {
            DOCUMENT doc = _fenvalix2DataService.GetDataAccess().GetRecord<DOCUMENT>(docID);
            // `GetRecord` is dereferenced directly, so a document ID with no record reaches this
            // line with a null `doc`. A `SOURCEID` that is zero or negative counts as no source.
            if (doc.SOURCEID != null && (doc.SOURCEID ?? 0) > 0)
            {
                this._sourceTransfers.AddObject(doc.SOURCEID ?? 0, false, "", 0);
                // Repositories follow sources only when `AlwaysIncludeReposForSources` is set,
                // giving the chain document, source, repository.
                if (rules.AlwaysIncludeReposForSources) ExpandSourcewithRepository(rules, doc.SOURCEID ?? 0);
            }
        }
    }
}
