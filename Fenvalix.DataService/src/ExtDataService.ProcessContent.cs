/*
 * Copies several kinds of records from the `_fenvalix2DataService` source into the store behind
 * `_dataService`, reading them in pages of 5000. Each record's foreign keys are rewritten to new
 * IDs, using old-to-new dictionaries and the `GetCurrentID` lookups that hold the results of other
 * transfers. The record's own key is then cleared so the add creates a new row, and the old-to-new
 * pair is saved in this type's own dictionary. `ProcessDetailContent` reads `SubjDocLinkDict`,
 * which only `ProcessSubjDocLinks` fills here, so that method must run first. On an exception a
 * method logs it, sends an import error message and returns false; rows already added stay in
 * place.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Devart.Data.SQLite;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// Transfers common content rows, mapping the document ID and, for info types backed by a
        /// lookup table, the old lookup ID held as text in VALUE. Returns true once every page is
        /// processed, false if any step throws.
        /// </summary>
        private Boolean ProcessCommonContent()
        {
            try
            {
                // `currIndex` is the page number passed to the paged read, starting at 1.
                // `skipCount` is the number of records per page.
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<DOCUMENTCOMMONCONTENT>(currIndex, skipCount);
                    // A full page means more records may follow. If the pages return 5000, 5000
                    // and 2000 records, the loop makes three calls. If they return 5000 and then
                    // 5000, a third call returns 0 and ends the loop.
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        // The old key is saved before it is cleared further down. A null key
                        // becomes 0, so a second record with a null key would make
                        // `CommonContentDict.Add` throw on the duplicate key and end the whole
                        // method.
                        long OldRecordID = item.CONTENTID.GetValueOrDefault();
                        // Only positive document IDs are remapped. A null or 0 value is copied
                        // unchanged.
                        if (item.DOCUMENTID is not null && item.DOCUMENTID > 0)
                        {
                            item.DOCUMENTID = _documentTransfers.GetCurrentID((long)item.DOCUMENTID);
                        }
                        // Clearing the key makes the add insert a new row and get a fresh ID,
                        // rather than reuse the source ID.
                        item.CONTENTID = null;

                        // The info type's `TABLENAMEID` decides whether VALUE holds an ID from a
                        // lookup table. Only the four mapped tables change VALUE. Any other table
                        // value, listed here or not, leaves VALUE as it is.
                        switch ((EValueLookupTable)_dataService.GetInformationType(item.INFOTYPECODE, 0, false, false).TABLENAMEID)
                        {
                            case EValueLookupTable.DetailPerLobby:
                                // VALUE holds the old ID as text. For example, "42" with
                                // `ListValueDict[42] = 917` becomes "917". Text that does not
                                // parse is kept. A parsed ID with no entry in the dictionary
                                // throws `KeyNotFoundException`, which aborts the method.
                                if (Int64.TryParse(item.VALUE, out long OldTableIndex))
                                {
                                    item.VALUE = ListValueDict[OldTableIndex].ToString();
                                }
                                break;

                            case EValueLookupTable.HousePart:
                                if (Int64.TryParse(item.VALUE, out long OldIndex))
                                {
                                    item.VALUE = PlacePartDict[OldIndex].ToString();
                                }
                                break;

                            case EValueLookupTable.Role:
                                if (Int64.TryParse(item.VALUE, out long OldRole))
                                {
                                    item.VALUE = RoleDict[OldRole].ToString();
                                }
                                break;

                            case EValueLookupTable.EventType:
                                if (Int64.TryParse(item.VALUE, out long OldEvent))
                                {
                                    item.VALUE = EventTypeDict[OldEvent].ToString();
                                }
                                break;

                            // For these tables VALUE is copied without translation.
                            case EValueLookupTable.None:
                                break;

                            case EValueLookupTable.Subject:
                                break;

                            case EValueLookupTable.Document:
                                break;

                            case EValueLookupTable.Event:
                                break;
                        }
                        // A null result means no new ID came back, so no mapping is recorded for
                        // this record. Later lookups by its old ID will then fail.
                        long? newID = _dataService.AddFenvalixEntity<DOCUMENTCOMMONCONTENT>(item);
                        if (newID is not null)
                        {
                            CommonContentDict.Add(OldRecordID, (long)newID);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // This runs for a failure on any record or page, so processing stops at the first
                // error. Rows added so far, and their dictionary entries, are kept.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Common Content records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Transfers subject groups in two passes. The first inserts every group with its other
        /// foreign keys remapped. The second rewrites the parent links, because a parent may be
        /// inserted after its child.
        /// </summary>
        private Boolean ProcessGroups()
        {
            try
            {
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<SUBJECTGROUP>(currIndex, skipCount);
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        long OldRecordID = item.GROUPID.GetValueOrDefault();
                        // Each of these lookups throws `KeyNotFoundException` if the old ID was
                        // not transferred earlier, and that aborts the method. Null and
                        // non-positive values are left as they are.
                        if (item.GROUPTYPECODE is not null && item.GROUPTYPECODE > 0) { item.GROUPTYPECODE = GroupTypeDict[(long)item.GROUPTYPECODE]; }
                        if (item.DOCUMENTID is not null && item.DOCUMENTID > 0) { item.DOCUMENTID = _documentTransfers.GetCurrentID((long)item.DOCUMENTID); }
                        if (item.CREATEDBYID is not null && item.CREATEDBYID > 0) { item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID]; }
                        if (item.UPDATEDBYID is not null && item.UPDATEDBYID > 0) { item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID]; }

                        // `HIGHERGROUPID` is still the source ID when this row is added. The
                        // second pass below corrects it.
                        item.GROUPID = null;        // set to null to create a new record
                        long? newID = _dataService.AddFenvalixEntity<SUBJECTGROUP>(item);
                        if (newID is not null)
                        {
                            GroupDict.Add(OldRecordID, (long)newID);
                        }
                    }
                }
                // Go back and process Higher Groups
                foreach (KeyValuePair<long, long> delItem in GroupDict)
                {
                    long ignore = delItem.Key;
                    long newID = delItem.Value;
                    // The group is read back from the target store, so the parent ID it holds is
                    // the unmapped source value saved in the first pass.
                    SUBJECTGROUP record = _dataService.GetFenvalixEntity<SUBJECTGROUP>(newID);
                    if (record.HIGHERGROUPID is not null && record.HIGHERGROUPID > 0)               // has a higher group
                    {
                        record.HIGHERGROUPID = GroupDict[(long)record.HIGHERGROUPID];             // set child group to new value
                        // Only groups with a positive parent ID are updated. If a parent's old ID
                        // is missing from `GroupDict`, the lookup above throws, and every later
                        // group keeps its source parent ID.
                        _dataService.UpdateFenvalixEntity<SUBJECTGROUP>(record);
                    }
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Group records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Transfers family groups, mapping the document ID and the creating and updating
        /// researcher IDs. Old-to-new pairs go into `FamilyDict`.
        /// </summary>
        private Boolean ProcessFamilies()
        {
            try
            {
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<FAMILYGROUP>(currIndex, skipCount);
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        long OldRecordID = item.FAMILYGROUPID.GetValueOrDefault();
                        if (item.DOCUMENTID is not null && item.DOCUMENTID > 0) { item.DOCUMENTID = _documentTransfers.GetCurrentID((long)item.DOCUMENTID); }
                        item.FAMILYGROUPID = null;        // set to null to create a new record
                        if (item.CREATEDBYID is not null && item.CREATEDBYID > 0) { item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID]; }
                        if (item.UPDATEDBYID is not null && item.UPDATEDBYID > 0) { item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID]; }

                        long? newID = _dataService.AddFenvalixEntity<FAMILYGROUP>(item);
                        if (newID is not null)
                        {
                            // A duplicate old key, including two null keys that both read as 0,
                            // makes `Add` throw and ends the transfer with false.
                            FamilyDict.Add(OldRecordID, (long)newID);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Family records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Transfers events, mapping document, researcher and event type IDs. Old-to-new pairs go
        /// into `EventDict`.
        /// </summary>
        private Boolean ProcessEvents()
        {
            try
            {
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<EVENT>(currIndex, skipCount);
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        long OldRecordID = item.EVENTID.GetValueOrDefault();
                        if (item.DOCUMENTID is not null && item.DOCUMENTID > 0)
                        {
                            item.DOCUMENTID = _documentTransfers.GetCurrentID((long)item.DOCUMENTID);
                        }
                        item.EVENTID = null;        // set to null to create a new record
                        if (item.CREATEDBYID is not null && item.CREATEDBYID > 0) { item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID]; }
                        if (item.UPDATEDBYID is not null && item.UPDATEDBYID > 0) { item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID]; }

                        // The event type code is read into a local before the null and positive
                        // test. For example, a code of 3 with `EventTypeDict[3] = 12` is stored as
                        // 12.
                        long? tl = item.EVENTTYPECODE;
                        if (tl is not null && tl > 0)
                        {
                            item.EVENTTYPECODE = EventTypeDict[(Int64)tl];
                        }

                        long? newID = _dataService.AddFenvalixEntity<EVENT>(item);
                        if (newID is not null)
                        {
                            EventDict.Add(OldRecordID, (long)newID);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Event records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Transfers search result links, mapping the task ID through `_taskTransfers` and the
        /// document ID through `_documentTransfers`. Old-to-new pairs go into `SearchResultDict`.
        /// </summary>
        private Boolean ProcessSearchResults()
        {
            try
            {
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<SEARCHRESULTLINK>(currIndex, skipCount);
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        long OldRecordID = item.SEARCHRESULTID.GetValueOrDefault();
                        // Task and document IDs are looked up through their transfer objects, not
                        // through this class's dictionaries. Null and non-positive IDs are copied
                        // unchanged.
                        if (item.TASKID is not null && item.TASKID > 0)
                        {
                            item.TASKID = _taskTransfers.GetCurrentID((long)item.TASKID);
                        }
                        if (item.DocumentID is not null && item.DocumentID > 0)
                        {
                            item.DocumentID = _documentTransfers.GetCurrentID((long)item.DocumentID);
                        }

                        item.SEARCHRESULTID = null;        // set to null to create a new record
                        long? newID = _dataService.AddFenvalixEntity<SEARCHRESULTLINK>(item);
                        if (newID is not null)
                        {
                            SearchResultDict.Add(OldRecordID, (long)newID);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Search Result records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Transfers subject-document links, mapping their keys and role codes. For some subject
        /// types it also moves the list values named in `ACTUALNAME1` to `ACTUALNAME4` and stores
        /// their new IDs. Old-to-new pairs go into `SubjDocLinkDict`, which `ProcessDetailContent`
        /// needs.
        /// </summary>
        private Boolean ProcessSubjDocLinks()
        {
            try
            {
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<SUBJECTDOCUMENTLINK>(currIndex, skipCount);
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        long OldRecordID = item.SUBJECTDOCUMENTID.GetValueOrDefault();
                        if (item.DOCUMENTID is not null && item.DOCUMENTID > 0) { item.DOCUMENTID = _documentTransfers.GetCurrentID((long)item.DOCUMENTID); }
                        if (item.SUBJECTID is not null && item.SUBJECTID > 0) { item.SUBJECTID = _subjectTransfers.GetCurrentID((long)item.SUBJECTID); }
                        // Both role codes use the same `RoleDict`. A code with no entry throws and
                        // aborts the method.
                        if (item.ROLECODE is not null && item.ROLECODE > 0) { item.ROLECODE = RoleDict[(long)item.ROLECODE]; }
                        if (item.ROLECODE2 is not null && item.ROLECODE2 > 0) { item.ROLECODE2 = RoleDict[(long)item.ROLECODE2]; }
                        if (item.CREATEDBYID is not null && item.CREATEDBYID > 0) { item.CREATEDBYID = ResearcherDict[(long)item.CREATEDBYID]; }
                        if (item.UPDATEDBYID is not null && item.UPDATEDBYID > 0) { item.UPDATEDBYID = ResearcherDict[(long)item.UPDATEDBYID]; }

                        item.SUBJECTDOCUMENTID = null;        // set to null to create a new record

                        // The subject is fetched by the already-mapped `SUBJECTID`, so it must
                        // exist in the target store by now. A null subject ID is looked up as 0.
                        SUBJECT subject = _dataService.GetDataAccess().GetRecord<SUBJECT>(item.SUBJECTID.GetValueOrDefault());
                        // Only subject types above `BalanceSheet` treat the name fields as list
                        // value IDs. For all other types the name fields are stored unchanged.
                        if (subject.SUBJECTTYPE > (int)SubjectType.BalanceSheet)
                        {
                            long? currValue = Int64.TryParse(item.ACTUALNAME1, out long newValue1) ? newValue1 : null;
                            long? currValue2 = Int64.TryParse(item.ACTUALNAME2, out long newValue2) ? newValue2 : null;
                            long? currValue3 = Int64.TryParse(item.ACTUALNAME3, out long newValue3) ? newValue3 : null;
                            long? currValue4 = Int64.TryParse(item.ACTUALNAME4, out long newValue4) ? newValue4 : null;
                            long? newID;

                            // Each name field that parses as an integer is passed to
                            // `XferInListValue`. For example, "15" becomes "88" if 88 is returned,
                            // or an empty string if null is returned. Text that does not parse is
                            // kept.
                            if (!String.IsNullOrEmpty(item.ACTUALNAME1) && Int64.TryParse(item.ACTUALNAME1, out newValue1))
                            {
                                currValue = newValue1;
                                newID = XferInListValue((long)currValue, 0, "");
                                if (newID != null)
                                {
                                    item.ACTUALNAME1 = newID.ToString();
                                }
                                else
                                {
                                    item.ACTUALNAME1 = String.Empty;
                                }
                            }
                            // For `Nobility` subjects the second name field is never translated.
                            if (subject.SUBJECTTYPE != SubjectType.Nobility && !String.IsNullOrEmpty(item.ACTUALNAME2))
                            {
                                if (Int64.TryParse(item.ACTUALNAME2, out newValue2))
                                {
                                    currValue2 = newValue2;
                                    newID = XferInListValue((long)currValue2, 0, "");
                                    if (newID != null)
                                    {
                                        item.ACTUALNAME2 = newID.ToString();
                                    }
                                    else
                                    {
                                        item.ACTUALNAME2 = String.Empty;
                                    }

                                }
                            }
                            // For `CASenate` subjects the third name field is never translated.
                            if (subject.SUBJECTTYPE != SubjectType.CASenate && !String.IsNullOrEmpty(item.ACTUALNAME3))
                            {
                                if (Int64.TryParse(item.ACTUALNAME3, out newValue3))
                                {
                                    currValue3 = newValue3;
                                    newID = XferInListValue((long)currValue3, 0, "");
                                    if (newID != null)
                                    {
                                        item.ACTUALNAME3 = newID.ToString();
                                    }
                                    else
                                    {
                                        item.ACTUALNAME3 = String.Empty;
                                    }

                                }
                            }
                            // The fourth name field is translated for every subject type that
                            // passed the outer test.
                            if (!String.IsNullOrEmpty(item.ACTUALNAME4))
                            {
                                if (Int64.TryParse(item.ACTUALNAME4, out newValue4))
                                {
                                    currValue4 = newValue4;
                                    newID = XferInListValue((long)currValue4, 0, "");
                                    if (newID != null)
                                    {
                                        item.ACTUALNAME4 = newID.ToString();
                                    }
                                    else
                                    {
                                        item.ACTUALNAME4 = String.Empty;
                                    }

                                }
                            }
                        }



                        // The link is added with its name fields already rewritten. A null ID adds
                        // no mapping, so detail content that points to this link will fail its
                        // lookup.
                        long? newLinkID = _dataService.AddFenvalixEntity<SUBJECTDOCUMENTLINK>(item);
                        if (newLinkID is not null)
                        {
                            SubjDocLinkDict.Add(OldRecordID, (long)newLinkID);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Subject-InfoRec Link records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Transfers detail content rows, pointing each one at its new subject-document link and
        /// translating lookup VALUEs in the same way as common content. A single failing row is
        /// skipped with a warning instead of ending the transfer.
        /// </summary>
        private Boolean ProcessDetailContent()
        {
            try
            {
                int currIndex = 1;
                int skipCount = 5000;
                bool recordsRemaining = true;
                while (recordsRemaining)
                {
                    var records = _fenvalix2DataService.GetFenvalixEntitiesPaged<DOCUMENTDETAILSCONTENT>(currIndex, skipCount);
                    recordsRemaining = (records.Count() == skipCount);
                    currIndex = currIndex + 1;
                    foreach (var item in records)
                    {
                        long OldRecordID = item.CONTENTID.GetValueOrDefault();
                        if (item.SUBJECTDOCUMENTID is not null && item.SUBJECTDOCUMENTID > 0)
                        {
                            // The `SubjDocLinkDict` lookup sits outside the inner try. A link ID
                            // missing from the map throws here and aborts the whole method, not
                            // just this row.
                            item.SUBJECTDOCUMENTID = SubjDocLinkDict[(long)item.SUBJECTDOCUMENTID];     // do NOT use service as we don't want to VALIDATE new links
                        }
                        item.CONTENTID = null;        // set to null to create a new record
                        long? newID = null;
                        // Failures in the info type lookup, the VALUE translation or the add are
                        // caught per row. The row is then skipped, and `newID` stays null.
                        try
                        {
                            switch ((EValueLookupTable)_dataService.GetInformationType(item.INFOTYPECODE, 0, false, false).TABLENAMEID)
                            {
                                case EValueLookupTable.DetailPerLobby:
                                    if (Int64.TryParse(item.VALUE, out long OldTableIndex))
                                    {
                                        item.VALUE = ListValueDict[OldTableIndex].ToString();
                                    }
                                    break;

                                case EValueLookupTable.HousePart:
                                    if (Int64.TryParse(item.VALUE, out long OldIndex))
                                    {
                                        item.VALUE = PlacePartDict[OldIndex].ToString();
                                    }
                                    break;

                                case EValueLookupTable.Role:
                                    if (Int64.TryParse(item.VALUE, out long OldRole))
                                    {
                                        item.VALUE = RoleDict[OldRole].ToString();
                                    }
                                    break;

                                case EValueLookupTable.EventType:
                                    if (Int64.TryParse(item.VALUE, out long OldEvent))
                                    {
                                        item.VALUE = EventTypeDict[OldEvent].ToString();
                                    }
                                    break;

                                case EValueLookupTable.None:
                                    break;

                                case EValueLookupTable.Subject:
                                    break;

                                case EValueLookupTable.Document:
                                    break;

                                case EValueLookupTable.Event:
                                    break;
                            }
                            newID = _dataService.AddFenvalixEntity<DOCUMENTDETAILSCONTENT>(item);

                        }
                        catch (Exception ex)
                        {
                            // By this point `SUBJECTDOCUMENTID` already holds the new link ID, so
                            // the warning shows the mapped value, not the source one.
                            string s = $"Doc DetailContent Issue: {ex.Message} InfoDesc {item.INFODESCCODE.ToString()}   InfoType {item.INFOTYPECODE.ToString()}   SubDocID  {item.SUBJECTDOCUMENTID.ToString()} ";
                            LogUtil.XLog(s, ELogPriority.Warning);
                            LogUtil.XLog($"Import of Document detail item has been skipped.");
                        }

                        // Skipped rows and adds that return null leave no entry in
                        // `DetailContentDict`.
                        if (newID is not null)
                        {
                            DetailContentDict.Add(OldRecordID, (long)newID);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // This is reached only for errors outside the per-row try, such as a failed page
                // read, a missing link mapping or a duplicate key in `DetailContentDict`.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "An error occurred while transferring Content Detail records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Import
                });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
    }
}
