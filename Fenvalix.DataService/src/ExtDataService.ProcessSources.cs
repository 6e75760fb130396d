/*
 * Copies four kinds of records (sources, information records, research tasks and source field
 * content) from `_fenvalix2DataService` into `_dataService`, page by page, rewriting each
 * reference field to its new ID before saving. For the first three kinds, each record either
 * updates the destination row already mapped in its transfer map, also stamping its external link,
 * or is added as a new row whose old ID is then mapped through `AddNewExtSyncLink`. The later
 * methods read source IDs from `_sourceTransfers`, which `ProcessSources` fills, so references to
 * sources added in the same run resolve only if sources were processed first. Every method catches
 * failures itself, posts an error message and log entry, and returns false; otherwise it returns
 * true.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;

#endregion

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        #region Private Methods

        /// <summary>
        /// Transfer Fenvalix2 SOURCE records. These records are the Archive Record parent comprising
        /// citation/rights information related to a single archive.
        /// </summary>
        /// <returns></returns>
        private bool ProcessSources()
        {
            // Everything below runs inside one try, so an exception outside the per-record link
            // catch abandons the remaining pages and records; nothing here undoes rows already
            // added or updated before the failure.
            try
            {
                // `itemIndex` is passed to the paged reader as a page number starting at 1 and
                // rises by one per page, while `rowTot` is the page size.
                var itemIndex = 1;
                var rowTot = 5000;
                // Seeding the count with the page size makes the loop run at least once.
                var nItemsTransferred = rowTot;

                // Paging stops at the first short page: 12000 rows at 5000 per page come back as
                // 5000, 5000 and 2000, ending after the third call; with exactly 10000 rows a
                // third call returns 0 and ends the loop.
                while (nItemsTransferred == rowTot)
                {
                    var srcCol = _fenvalix2DataService.GetFenvalixEntitiesPaged<SOURCE>(itemIndex, rowTot);
                    nItemsTransferred = srcCol.Count();
                    itemIndex++;

                    foreach (var item in srcCol)
                    {
                        // The old ID is captured before the record is changed; a null `SOURCEID`
                        // becomes 0 here.
                        var oldSourceID = item.SOURCEID.GetValueOrDefault();
                        // Each reference is rewritten only when it is set and positive, so null
                        // and zero pass through unchanged. Repositories go through their transfer
                        // map, and the other references go through the shared lookup dictionaries,
                        // indexed directly with no fallback for a missing old ID.
                        if (item.REPOSITORYID != null && item.REPOSITORYID > 0)
                            item.REPOSITORYID = _repositoryTransfers.GetCurrentID((long)item.REPOSITORYID);
                        if (item.DISPLAYONEDIT != null && item.DISPLAYONEDIT > 0)
                            item.DISPLAYONEDIT = MediaDict[(long)item.DISPLAYONEDIT];
                        if (item.PUBLISHERID != null && item.PUBLISHERID > 0)
                            item.PUBLISHERID = ListValueDict[(long)item.PUBLISHERID];
                        if (item.SOURCEAUTHORID != null && item.SOURCEAUTHORID > 0)
                            item.SOURCEAUTHORID = ListValueDict[(long)item.SOURCEAUTHORID];
                        if (item.WEBSITEOWNERID != null && item.WEBSITEOWNERID > 0)
                            item.WEBSITEOWNERID = ListValueDict[(long)item.WEBSITEOWNERID];
                        if (item.MEDIATYPEID != null && item.MEDIATYPEID > 0)
                            item.MEDIATYPEID = ListValueDict[(long)item.MEDIATYPEID];
                        if (item.CREATEDBYID != null && item.CREATEDBYID > 0)
                            item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID];
                        if (item.UPDATEDBYID != null && item.UPDATEDBYID > 0)
                            item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID];

                        // A non-null result means this old source already has a counterpart in the
                        // destination, so it is updated there instead of being added again.
                        var cur = _sourceTransfers.GetCurrentID(oldSourceID);
                        if (cur != null)
                        {
                            // Replacing the old key with the mapped ID makes the update target the
                            // existing destination row.
                            item.SOURCEID = cur;
                            _dataService.UpdateFenvalixEntity(item);
                            try
                            {
                                // `SingleOrDefault` throws when more than one external link
                                // carries this ID, which the catch below reports. When no link
                                // matches, it yields null and the next line's property access
                                // throws into the same catch.
                                var srcSynk = ExternalLinkModelVM.ExternalSourceLinks.SingleOrDefault(e =>
                                    e.CLOOZID == (long)cur);
                                // The matching external link is stamped with the current
                                // researcher and the current time converted to UTC.
                                srcSynk.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                srcSynk.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            }
                            catch (Exception e)
                            {
                                // A conflict is handled per record: the update above has already
                                // been made, the user sees a dialog, a warning and the exception
                                // are logged, and the loop moves on to the next record.
                                _dialogService.ShowErrorMessage(
                                    $"Source Record {cur} is linked to multiple sources in the external file.",
                                    "External Link Conflicts");
                                LogUtil.Log($"ProcessSources: Source Conflicts {cur}", ELogPriority.Warning);
                                LogUtil.LogException(e);
                            }
                        }
                        else if (item.SOURCEID > 0)
                        {
                            // This branch runs only for an unmapped source whose old ID is
                            // positive, so a source with a null or zero ID is neither updated nor
                            // added. The old ID is registered with a name chosen by
                            // `PickSourceName` from the title and label, and with the already
                            // remapped repository ID.
                            _sourceTransfers.AddObject(oldSourceID, false,
                                PickSourceName(item.SOURCETITLE, item.SOURCELABEL), item.REPOSITORYID.GetValueOrDefault());
                            // The key is cleared so the destination assigns a new one. The
                            // returned ID is passed to `AddNewExtSyncLink`, whose result replaces
                            // the mapping entry for the old ID.
                            item.SOURCEID = null;
                            var extID = _dataService.AddFenvalixEntity(item);
                            _sourceTransfers.UpdateID(oldSourceID, AddNewExtSyncLink(extID, ESyncType.Source,
                                oldSourceID.ToString(), oldSourceID.ToString()));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // A failure is published on the default messenger as an error-priority import log
                // message carrying the exception, then logged; returning false tells the caller
                // the source transfer did not complete.
                MessengerExtensions.Send(Messenger.Default,
                    new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = "An error occurred while transferring Source records.",
                        TechInfo = "", exception = e, TransferMode = EDataTransferType.Import
                    });
                LogUtil.LogException(e);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Transfer Fenvalix2 DOCUMENT records. These records are the Information Record parent
        /// comprising event/information type date and location data for a research record item.
        /// </summary>
        /// <returns></returns>
        private bool ProcessInfoRecs()
        {
            try
            {
                // The paging works as in `ProcessSources` but with 1500 rows per page: 4000
                // documents arrive as 1500, 1500 and 1000.
                var itemIndex = 1;
                var rowTot = 1500;
                var nItemsTransferred = rowTot;

                while (nItemsTransferred == rowTot)
                {
                    var docCol = _fenvalix2DataService.GetFenvalixEntitiesPaged<DOCUMENT>(itemIndex, rowTot);
                    nItemsTransferred = docCol.Count();
                    itemIndex++;

                    foreach (var item in docCol)
                    {
                        var oldDocumentID = item.DOCUMENTID.GetValueOrDefault();
                        // The source reference is resolved through `_sourceTransfers`, the map
                        // that `ProcessSources` fills and updates.
                        if (item.SOURCEID != null && item.SOURCEID > 0)
                            item.SOURCEID = _sourceTransfers.GetCurrentID((long)item.SOURCEID);
                        if (item.EVENTTYPECODE != null && item.EVENTTYPECODE > 0)
                            item.EVENTTYPECODE = EventTypeDict[(long)item.EVENTTYPECODE];
                        if (item.SUBEVENTID != null && item.SUBEVENTID > 0)
                            item.SUBEVENTID = ListValueDict[(long)item.SUBEVENTID];
                        // Each of the six administrative place levels is remapped independently
                        // through `PlacePartDict`, so a record may have any subset of them set.
                        if (item.ADM0PLACEPARTID != null && item.ADM0PLACEPARTID > 0)
                            item.ADM0PLACEPARTID = PlacePartDict[(long)item.ADM0PLACEPARTID];
                        if (item.ADM1PLACEPARTID != null && item.ADM1PLACEPARTID > 0)
                            item.ADM1PLACEPARTID = PlacePartDict[(long)item.ADM1PLACEPARTID];
                        if (item.ADM2PLACEPARTID != null && item.ADM2PLACEPARTID > 0)
                            item.ADM2PLACEPARTID = PlacePartDict[(long)item.ADM2PLACEPARTID];
                        if (item.ADM3PLACEPARTID != null && item.ADM3PLACEPARTID > 0)
                            item.ADM3PLACEPARTID = PlacePartDict[(long)item.ADM3PLACEPARTID];
                        if (item.ADM4PLACEPARTID != null && item.ADM4PLACEPARTID > 0)
                            item.ADM4PLACEPARTID = PlacePartDict[(long)item.ADM4PLACEPARTID];
                        if (item.ADM5PLACEPARTID != null && item.ADM5PLACEPARTID > 0)
                            item.ADM5PLACEPARTID = PlacePartDict[(long)item.ADM5PLACEPARTID];
                        if (item.VENUENAME1ID != null && item.VENUENAME1ID > 0)
                            item.VENUENAME1ID = ListValueDict[(long)item.VENUENAME1ID];
                        if (item.VENUENAME2ID != null && item.VENUENAME2ID > 0)
                            item.VENUENAME2ID = ListValueDict[(long)item.VENUENAME2ID];
                        if (item.PRIMARYMEDIAID != null && item.PRIMARYMEDIAID > 0)
                            item.PRIMARYMEDIAID = MediaDict[(long)item.PRIMARYMEDIAID];
                        if (item.DISPLAYONEDIT != null && item.DISPLAYONEDIT > 0)
                            item.DISPLAYONEDIT = MediaDict[(long)item.DISPLAYONEDIT];
                        if (item.CREATEDBYID != null && item.CREATEDBYID > 0)
                            item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID];
                        if (item.UPDATEDBYID != null && item.UPDATEDBYID > 0)
                            item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID];

                        // This follows the same update-or-add split as sources, keyed by the old
                        // document ID.
                        var cur = _documentTransfers.GetCurrentID(oldDocumentID);
                        if (cur != null)
                        {
                            item.DOCUMENTID = cur;
                            _dataService.UpdateFenvalixEntity(item);
                            try
                            {
                                // As for sources, several matching links throw here, and a missing
                                // link fails on the next line; both end in the conflict catch.
                                var syncItem = ExternalLinkModelVM.ExternalDocumentLinks.SingleOrDefault(e =>
                                    e.CLOOZID == (long)cur);
                                syncItem.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                syncItem.UPDATEDDATE = DateTime.Now.ToUniversalTime();

                            }
                            catch (Exception e)
                            {
                                _dialogService.ShowErrorMessage(
                                    $"Information Record {cur} is linked to multiple records in the external file.",
                                    "External Link Conflicts");
                                LogUtil.Log($"ProcessInfoRecs: InfoRec Conflicts {cur}", ELogPriority.Warning);
                                LogUtil.LogException(e);
                            }
                        }
                        else
                        {
                            // Unlike sources, the add branch has no positive-ID check. A document
                            // with a null ID is added and mapped under old ID 0, with an empty
                            // name.
                            _documentTransfers.AddObject(oldDocumentID, false, "");
                            item.DOCUMENTID = null;
                            var extID = _dataService.AddFenvalixEntity(item);
                            _documentTransfers.UpdateID(oldDocumentID, AddNewExtSyncLink(extID, ESyncType.InfoRecord,
                                oldDocumentID.ToString(), oldDocumentID.ToString()));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // The failure handling matches the source transfer except for the message text.
                MessengerExtensions.Send(Messenger.Default,
                    new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = "An error occurred while transferring Information Records.",
                        TechInfo = "", exception = e, TransferMode = EDataTransferType.Import
                    });
                LogUtil.LogException(e);
                return false;
            }

            return true;
        }
        /// <summary>
        /// Transfer Fenvalix2 RESEARCHTASK records. These records are the task/comment records related to an
        /// information record or to a source record.
        /// </summary>
        /// <returns></returns>
        private bool ProcessResearchTasks()
        {
            try
            {
                // This uses the same 5000-row paging as `ProcessSources`.
                var itemIndex = 1;
                var rowTot = 5000;
                var nItemsTransferred = rowTot;

                while (nItemsTransferred == rowTot)
                {
                    var taskCol = _fenvalix2DataService.GetFenvalixEntitiesPaged<RESEARCHTASK>(itemIndex, rowTot);
                    nItemsTransferred = taskCol.Count();
                    itemIndex++;

                    foreach (var item in taskCol)
                    {
                        var oldTaskID = item.TASKID.GetValueOrDefault();
                        // Source, objective and repository references resolve through their
                        // transfer maps, so those maps must already hold the old IDs used here;
                        // researcher references, including the assigned researcher, go through
                        // `ResearcherDict`.
                        if (item.SOURCEID != null && item.SOURCEID > 0)
                            item.SOURCEID = _sourceTransfers.GetCurrentID((long)item.SOURCEID);
                        if (item.RESEARCHOBJECTIVEID != null && item.RESEARCHOBJECTIVEID > 0)
                            item.RESEARCHOBJECTIVEID =
                                _objectiveTransfers.GetCurrentID((long)item.RESEARCHOBJECTIVEID);
                        if (item.REPOSITORYID != null && item.REPOSITORYID > 0)
                            item.REPOSITORYID = _repositoryTransfers.GetCurrentID((long)item.REPOSITORYID);
                        if (item.RESEARCHERID != null && item.RESEARCHERID > 0)
                            item.RESEARCHERID = ResearcherDict[(long)item.RESEARCHERID];
                        if (item.CREATEDBYID != null && item.CREATEDBYID > 0)
                            item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID];
                        if (item.UPDATEDBYID != null && item.UPDATEDBYID > 0)
                            item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID];

                        // The same update-or-add split applies, keyed by the old task ID.
                        var cur = _taskTransfers.GetCurrentID(oldTaskID);
                        if (cur != null)
                        {
                            item.TASKID = cur;
                            _dataService.UpdateFenvalixEntity(item);
                            try
                            {
                                // Duplicate or missing task links end in the conflict catch below,
                                // and the loop continues.
                                var syncItem = ExternalLinkModelVM.ExternalTaskLinks.SingleOrDefault(e =>
                                    e.CLOOZID == (long)cur);
                                syncItem.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                syncItem.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            }
                            catch (Exception e)
                            {
                                _dialogService.ShowErrorMessage(
                                    $"Research Task Record {cur} is linked to multiple tasks in the external file.",
                                    "External Link Conflicts");
                                LogUtil.Log($"ProcessResearchTasks: Task Conflicts {cur}", ELogPriority.Warning);
                                LogUtil.LogException(e);
                            }
                        }
                        else
                        {
                            // Every unmapped task is added, whatever its old ID, with an empty
                            // name in the transfer map.
                            _taskTransfers.AddObject(oldTaskID, false, "");
                            item.TASKID = null;
                            var extID = _dataService.AddFenvalixEntity(item);
                            _taskTransfers.UpdateID(oldTaskID, AddNewExtSyncLink(extID, ESyncType.Task,
                                oldTaskID.ToString(), oldTaskID.ToString()));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // The failure handling again matches the other transfers except for the message
                // text.
                MessengerExtensions.Send(Messenger.Default,
                    new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = "An error occurred while transferring Task records.",
                        TechInfo = "", exception = e, TransferMode = EDataTransferType.Import
                    });
                LogUtil.LogException(e);
                return false;
            }

            return true;
        }
        /// <summary>
        /// Transfer Fenvalix2 SOURCEFIELDCONTENT records. These records are the actual data value
        /// records related to the Source records attributes
        /// </summary>
        /// <returns></returns>
        private bool ProcessSourceContent()
        {
            try
            {
                var itemIndex = 1;
                var rowTot = 5000;
                var nItemsTransferred = rowTot;

                while (nItemsTransferred == rowTot)
                {
                    var srcCol = _fenvalix2DataService.GetFenvalixEntitiesPaged<SOURCEFIELDCONTENT>(itemIndex, rowTot);
                    nItemsTransferred = srcCol.Count();
                    itemIndex++;

                    foreach (var item in srcCol)
                    {
                        // The old field ID is kept as the key for `SrcContentDict`; it becomes 0
                        // when `FIELDID` is null.
                        var contentID = item.FIELDID.GetValueOrDefault();
                        if (item.SOURCEID != null && item.SOURCEID > 0)
                            item.SOURCEID = _sourceTransfers.GetCurrentID((long)item.SOURCEID);
                        // Clearing `FIELDID` makes every content row insert as a new destination
                        // row; unlike the other transfers, nothing checks for an existing
                        // counterpart.
                        item.FIELDID = null;
                        // The information type for the row's `INFOTYPECODE` decides, through its
                        // table ID, whether `FIELDVALUE` holds an old lookup ID that must be
                        // translated.
                        var infoType = _dataService.GetInformationType(item.INFOTYPECODE, 0, false, false);
                        switch ((EValueLookupTable)infoType.TABLENAMEID)
                        {
                            // For list-backed tables, the value is the old ID as text and is
                            // replaced with the new ID as text: with `ListValueDict` mapping 42 to
                            // 1007, "42" becomes "1007". A value that does not parse as a number
                            // is left as it is.
                            case EValueLookupTable.eHashList:
                                if (long.TryParse(item.FIELDVALUE, out var tempID))
                                    item.FIELDVALUE = ListValueDict[tempID].ToString();
                                break;

                            // Place part values are translated through `PlacePartDict` in the same
                            // way.
                            case EValueLookupTable.PLACEPARTS:
                                if (long.TryParse(item.FIELDVALUE, out var tempPartID))
                                    item.FIELDVALUE = PlacePartDict[tempPartID].ToString();
                                break;
                            // People-list values are translated through `RoleDict`.
                            case EValueLookupTable.ePeopleList:
                                if (long.TryParse(item.FIELDVALUE, out var tempRoleID))
                                    item.FIELDVALUE = RoleDict[tempRoleID].ToString();
                                break;
                            // Event type values are translated through `EventTypeDict`.
                            case EValueLookupTable.eEventTypeDefs:
                                if (long.TryParse(item.FIELDVALUE, out var tempEventTypeID))
                                    item.FIELDVALUE = EventTypeDict[tempEventTypeID].ToString();
                                break;
                            // Measure, repository, source title and cornerstone values are kept
                            // unchanged, as is any table ID not listed in this switch.
                            case EValueLookupTable.eMeasureList:
                                break;
                            case EValueLookupTable.eRepositoryList:
                                break;
                            case EValueLookupTable.eSourceTitleList:
                                break;
                            case EValueLookupTable.eCornerstoneCombo:
                                break;
                        }

                        // The new row's ID is recorded against the old field ID, one
                        // `SrcContentDict` entry per content row.
                        var extID = _dataService.AddFenvalixEntity(item);
                        SrcContentDict.Add(contentID, extID);
                    }
                }
            }
            catch (Exception e)
            {
                // A failure is reported like the other transfers and returns false.
                MessengerExtensions.Send(Messenger.Default,
                    new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = "An error occurred while transferring Source content records.",
                        TechInfo = "", exception = e, TransferMode = EDataTransferType.Import
                    });
                LogUtil.LogException(e);
                return false;
            }

            return true;
        }

        #endregion
    }
}
