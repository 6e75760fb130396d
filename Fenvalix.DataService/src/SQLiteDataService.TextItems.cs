/*
 * Merges, deletes and inserts the text values shown in content lists. Some values live in lookup
 * tables (name parts, list values, place parts, roles, event types, group types); others are text
 * stored directly in content records. A merge groups the selected items by table and picks one
 * target per table. For lookup rows it renames the target, repoints references from the other rows
 * to it and deletes those rows; text-only items are rewritten by matching their old text. Each
 * method opens a transaction only when none is active and commits or rolls back only the one it
 * opened, and failures are logged and shown through the dialog service instead of being thrown.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using EVENTTYPELOOKUP = Fenvalix.DataAccess.EVENTTYPELOOKUP;
using GROUPTYPELOOKUP = Fenvalix.Models.GROUPTYPELOOKUP;
using LISTVALUELOOKUP = Fenvalix.Models.LISTVALUELOOKUP;
using PLACEPART = Fenvalix.Models.PLACEPART;
using ROLELOOKUP = Fenvalix.DataAccess.ROLELOOKUP;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Merges every item in mergeItems into keyText, one table type at a time, using the shared
        /// data access and its transaction. Returns true on every path, including after a caught
        /// exception, so the result alone does not show whether the merge completed.
        /// </summary>
        private bool MergeContentListItems(IList<ListItemContentModel> mergeItems, string keyText)
        {
            // Maps each table type in the selection to a default target ID, which is the LookupID
            // of the first item of that type. For example, items (Name1, 10), (Name1, 12) and
            // (ListValue, 40) give {Name1: 10, ListValue: 40}, and later items of a table already
            // present are ignored here.
            Dictionary<EContentListTable, long> MergeLookupIDs = new Dictionary<EContentListTable, long>();
            bool hasLookupType = false;
            foreach (ListItemContentModel mergeItem in (IEnumerable<ListItemContentModel>)mergeItems)
            {
                if (!MergeLookupIDs.ContainsKey(mergeItem.TableType))
                    MergeLookupIDs.Add(mergeItem.TableType, mergeItem.LookupID);
                // Becomes true once any selected item is backed by a lookup table and stays true
                // after that.
                hasLookupType |= mergeItem.IsLookupTableType;
            }
            // The non-short-circuit & evaluates both sides. The notice appears only when two or
            // more table types are selected and at least one item is lookup-backed. It is
            // informational only, and the merge still goes ahead table by table.
            if (MergeLookupIDs.Count > 1 & hasLookupType)
                _dialogService.ShowInfoMessage("There are multiple list types involved in your merge selections.  Fenvalix will only merge items within the individual lists, so future searches may continue to show duplicate text items that actually come from different lists.", "Merge Information Notice", null);
            bool ownsTransaction = false;
            try
            {
                // A transaction opened by a caller is reused and left for that caller to close.
                // Only a transaction opened here is committed or rolled back by this method.
                if (!_SQLiteDataAccess.HasTransaction())
                {
                    _SQLiteDataAccess.BeginTransaction();
                    ownsTransaction = true;
                }
                // Each table gets a full pass over the whole selection. Items of other tables are
                // skipped further down, but they still update the sort-type cache below.
                foreach (KeyValuePair<EContentListTable, long> keyValuePair in MergeLookupIDs)
                {
                    EContentListTable key = keyValuePair.Key;
                    long targetLookupID = keyValuePair.Value;
                    // The first item of this table in the selection whose text equals
                    // keyText becomes the target for this table. The comparison is case-sensitive,
                    // so "smith" does not match "Smith". With no match, the default from the first
                    // pass stays.
                    foreach (ListItemContentModel mergeItem in (IEnumerable<ListItemContentModel>)mergeItems)
                    {
                        if (mergeItem.TableType == key && string.Compare(mergeItem.Text, keyText, false) == 0)
                        {
                            targetLookupID = mergeItem.LookupID;
                            break;
                        }
                    }
                    // The information-type cache is reset for each table pass, so the first
                    // positive InfoTypeCode in the selection always triggers a lookup.
                    long lastInfoTypeCode = 0;
                    ESortType sortType = default(ESortType);
                    foreach (ListItemContentModel mergeItem in (IEnumerable<ListItemContentModel>)mergeItems)
                    {
                        // The information type is fetched only when the code differs from the
                        // previous fetched code and is positive. Codes 5, 5, 7 therefore cause two
                        // lookups. An item with code 0 keeps whatever sort type the previous item
                        // set.
                        if (lastInfoTypeCode != mergeItem.InfoTypeCode && mergeItem.InfoTypeCode > 0L)
                        {
                            sortType = (ESortType)_SQLiteDataAccess.GetInformationTypeByCode(mergeItem.InfoTypeCode).SORTTYPE;
                            lastInfoTypeCode = mergeItem.InfoTypeCode;
                        }
                        string sortValue = "";
                        // The sort value is built from keyText, not from the item's own text. It
                        // stays empty when the sort type is the enum default, and it is passed on
                        // only to UpdateContentRecords.
                        if (sortType > default(ESortType))
                            sortValue = this.DataContentLib.GetSortValue(keyText, sortType);
                        if (mergeItem.TableType == key)
                        {
                            if (mergeItem.IsLookupTableType)
                            {
                                // The target row keeps its ID and only has its text changed to
                                // keyText. If its text already equals keyText, which is compared
                                // case-sensitively, nothing is written.
                                if (mergeItem.LookupID == targetLookupID)
                                {
                                    if (string.Compare(mergeItem.Text, keyText, false) != 0)
                                    {
                                        // Each case loads the row, overwrites its text column and
                                        // saves it. The continue moves on to the next selected
                                        // item, not the next table.
                                        switch (key)
                                        {
                                            case EContentListTable.Name1:
                                                NAME1LOOKUP record1 = _SQLiteDataAccess.GetRecord<NAME1LOOKUP>(mergeItem.LookupID);
                                                record1.NAMETEXT = keyText;
                                                _SQLiteDataAccess.UpdateRecord<NAME1LOOKUP>(record1);
                                                continue;
                                            case EContentListTable.Name2:
                                                NAME2LOOKUP record2 = _SQLiteDataAccess.GetRecord<NAME2LOOKUP>(mergeItem.LookupID);
                                                record2.NAMETEXT = keyText;
                                                _SQLiteDataAccess.UpdateRecord<NAME2LOOKUP>(record2);
                                                continue;
                                            case EContentListTable.Name3:
                                                NAME3LOOKUP record3 = _SQLiteDataAccess.GetRecord<NAME3LOOKUP>(mergeItem.LookupID);
                                                record3.NAMETEXT = keyText;
                                                _SQLiteDataAccess.UpdateRecord<NAME3LOOKUP>(record3);
                                                continue;
                                            case EContentListTable.Name4:
                                                NAME4LOOKUP record4 = _SQLiteDataAccess.GetRecord<NAME4LOOKUP>(mergeItem.LookupID);
                                                record4.NAMETEXT = keyText;
                                                _SQLiteDataAccess.UpdateRecord<NAME4LOOKUP>(record4);
                                                continue;
                                            case EContentListTable.ListValue:
                                                LISTVALUELOOKUP record5 = _SQLiteDataAccess.GetRecord<LISTVALUELOOKUP>(mergeItem.LookupID);
                                                record5.VALUE = keyText;
                                                _SQLiteDataAccess.UpdateRecord<LISTVALUELOOKUP>(record5);
                                                continue;
                                            case EContentListTable.PLACEPART:
                                                PLACEPART record6 = _SQLiteDataAccess.GetRecord<PLACEPART>(mergeItem.LookupID);
                                                record6.PLACENAME = keyText;
                                                _SQLiteDataAccess.UpdateRecord<PLACEPART>(record6);
                                                continue;
                                            case EContentListTable.Role:
                                                // Roles and event types are read by code through
                                                // dedicated methods rather than GetRecord, and are
                                                // then saved through UpdateRecord like the others.
                                                ROLELOOKUP roleByCode = _SQLiteDataAccess.GetRoleByCode(mergeItem.LookupID);
                                                roleByCode.ROLEDESCRIPTOR = keyText;
                                                _SQLiteDataAccess.UpdateRecord<ROLELOOKUP>(roleByCode);
                                                continue;
                                            case EContentListTable.EventType:
                                                EVENTTYPELOOKUP eventTypeByCode = _SQLiteDataAccess.GetEventTypeByCode(mergeItem.LookupID);
                                                eventTypeByCode.EVENTTYPENAME = keyText;
                                                _SQLiteDataAccess.UpdateRecord<EVENTTYPELOOKUP>(eventTypeByCode);
                                                continue;
                                            case EContentListTable.GroupType:
                                                GROUPTYPELOOKUP record7 = _SQLiteDataAccess.GetRecord<GROUPTYPELOOKUP>(mergeItem.LookupID);
                                                record7.GROUPTYPENAME = keyText;
                                                _SQLiteDataAccess.UpdateRecord<GROUPTYPELOOKUP>(record7);
                                                continue;
                                            // A lookup table type with no case here is logged and
                                            // left untouched, and the merge carries on with the
                                            // remaining items.
                                            default:
                                                LogUtil.Log("Unexpected table type found in merge of lookuptable values.", ELogPriority.Error);
                                                continue;
                                        }
                                    }
                                }
                                else
                                {
                                    // Every non-target row is repointed and then removed.
                                    // References are moved to targetLookupID before the delete, so
                                    // that no row is left referring to the deleted ID.
                                    switch (key)
                                    {
                                        case EContentListTable.Name1:
                                            // The last argument selects name part 1 to 4 to match
                                            // the table. The subject type limits the update to
                                            // subjects of the merged item's kind.
                                            _SQLiteDataAccess.UpdateSubjectNameID(mergeItem.LookupID, targetLookupID, (long)mergeItem.SubjectType, 1);
                                            _SQLiteDataAccess.DeleteRecord<NAME1LOOKUP>(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.Name2:
                                            _SQLiteDataAccess.UpdateSubjectNameID(mergeItem.LookupID, targetLookupID, (long)mergeItem.SubjectType, 2);
                                            _SQLiteDataAccess.DeleteRecord<NAME2LOOKUP>(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.Name3:
                                            _SQLiteDataAccess.UpdateSubjectNameID(mergeItem.LookupID, targetLookupID, (long)mergeItem.SubjectType, 3);
                                            _SQLiteDataAccess.DeleteRecord<NAME3LOOKUP>(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.Name4:
                                            _SQLiteDataAccess.UpdateSubjectNameID(mergeItem.LookupID, targetLookupID, (long)mergeItem.SubjectType, 4);
                                            _SQLiteDataAccess.DeleteRecord<NAME4LOOKUP>(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.ListValue:
                                            // List values are referenced from the SOURCE table's
                                            // author and publisher columns and from content
                                            // records. Content records receive the IDs as strings,
                                            // along with the recomputed sort value.
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "SOURCEAUTHORID", "SOURCE");
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "PUBLISHERID", "SOURCE");
                                            UpdateContentRecords(mergeItem.LookupID.ToString(), targetLookupID.ToString(), mergeItem.InfoTypeCode, sortValue);
                                            _SQLiteDataAccess.DeleteRecord<LISTVALUELOOKUP>(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.PLACEPART:
                                            // Place parts can sit in positions 0 to 5 of both
                                            // document and subject records. Each position is
                                            // repointed separately before content records are
                                            // updated and the row is deleted.
                                            _SQLiteDataAccess.UpdateDocumentPlPartID(mergeItem.LookupID, targetLookupID, 0);
                                            _SQLiteDataAccess.UpdateSubjectPlPartID(mergeItem.LookupID, targetLookupID, 0);
                                            _SQLiteDataAccess.UpdateDocumentPlPartID(mergeItem.LookupID, targetLookupID, 1);
                                            _SQLiteDataAccess.UpdateSubjectPlPartID(mergeItem.LookupID, targetLookupID, 1);
                                            _SQLiteDataAccess.UpdateDocumentPlPartID(mergeItem.LookupID, targetLookupID, 2);
                                            _SQLiteDataAccess.UpdateSubjectPlPartID(mergeItem.LookupID, targetLookupID, 2);
                                            _SQLiteDataAccess.UpdateDocumentPlPartID(mergeItem.LookupID, targetLookupID, 3);
                                            _SQLiteDataAccess.UpdateSubjectPlPartID(mergeItem.LookupID, targetLookupID, 3);
                                            _SQLiteDataAccess.UpdateDocumentPlPartID(mergeItem.LookupID, targetLookupID, 4);
                                            _SQLiteDataAccess.UpdateSubjectPlPartID(mergeItem.LookupID, targetLookupID, 4);
                                            _SQLiteDataAccess.UpdateDocumentPlPartID(mergeItem.LookupID, targetLookupID, 5);
                                            _SQLiteDataAccess.UpdateSubjectPlPartID(mergeItem.LookupID, targetLookupID, 5);
                                            UpdateContentRecords(mergeItem.LookupID.ToString(), targetLookupID.ToString(), mergeItem.InfoTypeCode, sortValue);
                                            _SQLiteDataAccess.DeleteRecord<PLACEPART>(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.Role:
                                            // The role code is replaced in all four tables shown
                                            // before the role itself is deleted by code.
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "ROLECODE", "EVENTASSERTION");
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "ROLECODE", "SUBJECTGROUPASSERTION");
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "ROLECODE", "SUBJECTDOCUMENTLINK");
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "ROLECODE", "INFORMATIONDESCRIPTOR");
                                            _SQLiteDataAccess.DeleteRoleByCode(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.EventType:
                                            // Event type codes are repointed in document and event
                                            // records, then the old event type is deleted by code.
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "EVENTTYPECODE", "DOCUMENT");
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "EVENTTYPECODE", "EVENT");
                                            _SQLiteDataAccess.DeleteEventTypeByCode(mergeItem.LookupID);
                                            continue;
                                        case EContentListTable.GroupType:
                                            // Group type codes are repointed in groups and group
                                            // assertions, then the old group type row is deleted.
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "GROUPTYPECODE", "SUBJECTGROUP");
                                            _SQLiteDataAccess.UpdateFieldValueInTable(mergeItem.LookupID, targetLookupID, "GROUPTYPECODE", "SUBJECTGROUPASSERTION");
                                            _SQLiteDataAccess.DeleteRecord<GROUPTYPELOOKUP>(mergeItem.LookupID);
                                            continue;
                                        default:
                                            LogUtil.Log("Unexpected table type found in merge of lookuptable values.", ELogPriority.Error);
                                            continue;
                                    }
                                }
                            }
                            else
                            {
                                // Items without a lookup table have no row to merge. Their stored
                                // text is replaced by keyText wherever it occurs, so
                                // targetLookupID plays no part in this branch.
                                switch (key)
                                {
                                    // For usage items the content text is replaced. When the info
                                    // type is the subject sex code, the subject's sex value is
                                    // also rewritten from the old text to keyText.
                                    case EContentListTable.NONE:
                                        if (mergeItem.ParentType == EUsageTableType.Usage)
                                        {
                                            UpdateContentRecords(mergeItem.Text, keyText, mergeItem.InfoTypeCode, sortValue);
                                            if (mergeItem.InfoTypeCode == Constants.SUBJ_DOC_SEX_INFOTYPECODE)
                                            {
                                                GetDataAccess().UpdateSubjectSex(mergeItem.Text, keyText);
                                                continue;
                                            }
                                            continue;
                                        }
                                        // Attribute-detail items only change the subject sex
                                        // value, and only for the sex info type. Every other
                                        // parent type or code leaves the data unchanged.
                                        if (mergeItem.ParentType == EUsageTableType.AttributeDetail && mergeItem.InfoTypeCode == Constants.SUBJ_DOC_SEX_INFOTYPECODE)
                                        {
                                            GetDataAccess().UpdateSubjectSex(mergeItem.Text, keyText);
                                            continue;
                                        }
                                        continue;
                                    // These three name forms are rewritten only in content
                                    // records, by matching their old text.
                                    case EContentListTable.FullName:
                                    case EContentListTable.NameLink:
                                    case EContentListTable.SortName:
                                        UpdateContentRecords(mergeItem.Text, keyText, mergeItem.InfoTypeCode, sortValue);
                                        continue;
                                    // Document text is held in numbered flex fields, and the info
                                    // type code picks field 1, 2 or 3. A code matching none of the
                                    // three leaves the document unchanged.
                                    case EContentListTable.DOCUMENT:
                                        if (mergeItem.InfoTypeCode == Constants.MEDIA_SUBJECT_INFOTYPECODE)
                                            _SQLiteDataAccess.UpdateDocumentFlexField(mergeItem.Text, keyText, 1);
                                        if (mergeItem.InfoTypeCode == Constants.DOC_NAME_INFORMANT_INFOTYPECODE)
                                            _SQLiteDataAccess.UpdateDocumentFlexField(mergeItem.Text, keyText, 2);
                                        if (mergeItem.InfoTypeCode == 110936921912337417L)
                                            _SQLiteDataAccess.UpdateDocumentFlexField(mergeItem.Text, keyText, 3);
                                        continue;
                                    // Other non-lookup table types are not changed by a merge.
                                    default:
                                        continue;
                                }
                            }
                        }
                    }
                }
                // The commit happens only after every table pass has finished, so an owned
                // transaction applies the whole merge at once or, on failure, none of it.
                if (ownsTransaction)
                    _SQLiteDataAccess.CloseTransaction(true);
            }
            catch (Exception ex)
            {
                // The exception is logged and shown, not rethrown. Without an owned transaction
                // the caller's transaction stays open and its outcome is left to that caller.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while merging text values.", "Contact Fenvalix support.", ex.Message, true, null);
                if (ownsTransaction)
                    _SQLiteDataAccess.CloseTransaction(false);
            }
            return true;
        }
        /// <summary>
        /// Deletes the lookup rows behind the given items in one transaction. Items not backed by a
        /// lookup table are skipped, and unlike the merge no repointing calls are made before each
        /// delete.
        /// </summary>
        public void DeleteTextItems(ObservableCollection<ListItemContentModelVM> deleteItems)
        {
            bool ownsTransaction = false;
            try
            {
                if (!_SQLiteDataAccess.HasTransaction())
                {
                    _SQLiteDataAccess.BeginTransaction();
                    ownsTransaction = true;
                }
                foreach (ListItemContentModelVM deleteItem in deleteItems)
                {
                    long lookupId = deleteItem.LookupID;
                    // Table types without a case, such as ContentOrigin, fall through the switch
                    // and nothing is deleted for them.
                    if (deleteItem.IsLookupTableType)
                    {
                        switch (deleteItem.TableType)
                        {
                            case EContentListTable.Name1:
                                _SQLiteDataAccess.DeleteRecord<NAME1LOOKUP>(lookupId);
                                break;
                            case EContentListTable.Name2:
                                _SQLiteDataAccess.DeleteRecord<NAME2LOOKUP>(lookupId);
                                break;
                            case EContentListTable.Name3:
                                _SQLiteDataAccess.DeleteRecord<NAME3LOOKUP>(lookupId);
                                break;
                            case EContentListTable.Name4:
                                _SQLiteDataAccess.DeleteRecord<NAME4LOOKUP>(lookupId);
                                break;
                            case EContentListTable.ListValue:
                                _SQLiteDataAccess.DeleteRecord<LISTVALUELOOKUP>(lookupId);
                                break;
                            case EContentListTable.PLACEPART:
                                _SQLiteDataAccess.DeleteRecord<PLACEPART>(lookupId);
                                break;
                            case EContentListTable.Role:
                                _SQLiteDataAccess.DeleteRoleByCode(lookupId);
                                break;
                            case EContentListTable.EventType:
                                _SQLiteDataAccess.DeleteEventTypeByCode(lookupId);
                                break;
                            case EContentListTable.GroupType:
                                _SQLiteDataAccess.DeleteRecord<GROUPTYPELOOKUP>(lookupId);
                                break;
                        }
                    }
                }
                // Rows deleted before a failure are kept only if a caller's transaction later
                // commits. An owned transaction is rolled back in the catch block.
                if (ownsTransaction)
                    _SQLiteDataAccess.CloseTransaction(true);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                // Errors are reported to the user and not rethrown, so the caller cannot tell
                // whether the deletion succeeded.
                _dialogService.ShowExceptionMessage("The value could not be deleted from the database.", "Contact Fenvalix support.", ex.Message, true, null);
                if (ownsTransaction)
                    _SQLiteDataAccess.CloseTransaction(false);
            }
        }
        /// <summary>
        /// Adds a new value for a list item and returns its ID, or null when the insert fails or
        /// the resulting ID is negative. Non-lookup items insert nothing and return their existing
        /// LookupID, unless it is negative.
        /// </summary>
        public long? InsertTextItems(ListItemContentModelVM addedItem)
        {
            bool ownsTransaction = false;
            long? ID = new long?();
            try
            {
                if (!_SQLiteDataAccess.HasTransaction())
                {
                    _SQLiteDataAccess.BeginTransaction();
                    ownsTransaction = true;
                }
                long infoTypeCode = addedItem.InfoTypeCode;
                // The item's own LookupID is the starting result. Each case below replaces it with
                // the ID of the row it creates, except the name cases, which pass it by reference.
                ID = new long?(addedItem.LookupID);
                string text = addedItem.Text;
                int subjectType = (int)addedItem.SubjectType;
                if (addedItem.IsLookupTableType)
                {
                    switch (addedItem.TableType)
                    {
                        case EContentListTable.Name1:
                            // The name cases hand the text, subject type and name part number to
                            // the content library. ID is passed by reference so that call can
                            // replace it.
                            DataContentLib.NameIndexIsChanging(text, subjectType, 1, ref ID);
                            break;
                        case EContentListTable.Name2:
                            DataContentLib.NameIndexIsChanging(text, subjectType, 2, ref ID);
                            break;
                        case EContentListTable.Name3:
                            DataContentLib.NameIndexIsChanging(text, subjectType, 3, ref ID);
                            break;
                        case EContentListTable.Name4:
                            DataContentLib.NameIndexIsChanging(text, subjectType, 4, ref ID);
                            break;
                        // ContentOrigin values are stored in the same list value table as
                        // ListValue, tagged with the item's information type code. The ID returned
                        // by InsertRecord becomes the result.
                        case EContentListTable.ListValue:
                        case EContentListTable.ContentOrigin:
                            LISTVALUELOOKUP record1 = new LISTVALUELOOKUP()
                            {
                                VALUE = text,
                                INFOTYPECODE = new long?(infoTypeCode)
                            };
                            ID = new long?(GetDataAccess().InsertRecord<LISTVALUELOOKUP>(record1));
                            break;
                        case EContentListTable.PLACEPART:
                            PLACEPART record2 = new PLACEPART()
                            {
                                PLACENAME = text,
                                INFOTYPECODE = new long?(infoTypeCode)
                            };
                            ID = new long?(GetDataAccess().InsertRecord<PLACEPART>(record2));
                            break;
                        case EContentListTable.Role:
                            // Roles, event types and group types get their key from
                            // UniqueID.NewID() before insert. The result is read back from the
                            // record's code, so the return value of InsertRecord is not used.
                            ROLELOOKUP record3 = new ROLELOOKUP()
                            {
                                ROLECODE = UniqueID.NewID(),
                                ROLEDESCRIPTOR = text,
                                INFOTYPECODE = infoTypeCode,
                                STANDARD = 0,
                                UPDATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime())
                            };
                            GetDataAccess().InsertRecord<ROLELOOKUP>(record3);
                            ID = new long?(record3.ROLECODE);
                            break;
                        case EContentListTable.EventType:
                            EVENTTYPELOOKUP record4 = new EVENTTYPELOOKUP()
                            {
                                EVENTTYPECODE = UniqueID.NewID(),
                                EVENTTYPENAME = text,
                                NUMPRINCIPALS = 99,
                                HIDDEN = 0,
                                USERDEFINED = 1,
                                UPDATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime())
                            };
                            GetDataAccess().InsertRecord<EVENTTYPELOOKUP>(record4);
                            ID = new long?(record4.EVENTTYPECODE);
                            break;
                        case EContentListTable.GroupType:
                            GROUPTYPELOOKUP record5 = new GROUPTYPELOOKUP()
                            {
                                GROUPTYPECODE = UniqueID.NewID(),
                                GROUPTYPENAME = text,
                                UPDATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime())
                            };
                            GetDataAccess().InsertRecord<GROUPTYPELOOKUP>(record5);
                            ID = new long?(record5.GROUPTYPECODE);
                            break;
                    }
                }
                // The commit comes before the activity entry, so the recorded activity follows a
                // completed insert when this method owns the transaction.
                if (ownsTransaction)
                    _SQLiteDataAccess.CloseTransaction(true);
                AddActivity(EActivityAction.Added, string.Format("List content ({0})", addedItem.InfoTypeLabel));
                // A negative ID is turned into null, while zero and positive IDs pass through. For
                // example, -1 becomes null and 0 stays 0. A null ID stays null because HasValue is
                // false.
                long? nullable = ID;
                long minimumID = 0;
                if (nullable.GetValueOrDefault() < minimumID & nullable.HasValue)
                    ID = new long?();
                return ID;
            }
            catch (Exception ex)
            {
                // Any failure returns null after logging, showing the error and rolling back a
                // transaction opened here.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("The new list value could not be added to the database.", "Contact Fenvalix support.", ex.Message, true, null);
                if (ownsTransaction)
                    _SQLiteDataAccess.CloseTransaction(false);
                return new long?();
            }
        }
    }
}
