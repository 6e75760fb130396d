/*
 * Applies edits made in content-list editors to the SQLite store and builds the suggestion lists
 * that autocomplete fields draw from. EditTextItems walks the edited items inside one transaction.
 * For each item it either renames a lookup row and merges lookup entries that now share the same
 * text, or rewrites matching content text in the common, detail and source records through
 * UpdateContentRecords. GetSubjectAutoFillLists asks SetupLookupList for each field's strings, and
 * SetupLookupList flattens GetAutoCompletionSource. That method routes an infotype code and
 * lookup-table kind to GetNameList, RoleList, FamilyRelationshipList, GetTaskTypes or other list
 * builders. The role and relationship builders return null when the database is not ready, so
 * callers of GetAutoCompletionSource must allow for a null list.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using EVENTTYPELOOKUP = Fenvalix.DataAccess.EVENTTYPELOOKUP;
using GROUPTYPELOOKUP = Fenvalix.Models.GROUPTYPELOOKUP;
using LISTVALUELOOKUP = Fenvalix.DataAccess.LISTVALUELOOKUP;
using PLACEPART = Fenvalix.DataAccess.PLACEPART;
using ROLELOOKUP = Fenvalix.DataAccess.ROLELOOKUP;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Returns true when the caller should reload its list. The flag is set by merges of
        /// duplicate lookup entries, by edits to document, accession and object numbers, and by
        /// edits to the three document flex fields. Errors are logged and shown in a dialog rather
        /// than thrown, so after a failure the return value reflects only the items handled before
        /// it.
        /// </summary>
        public bool EditTextItems(ReadOnlyObservableCollection<ListItemContentModelVM> modifiedItems)
        {
            // Cache of the last infotype code seen and its sort type, so the information-type
            // record is read once per run of items sharing a code rather than once per item.
            long currentInfotypeCode = 0;
            ESortType currentInfotypeSortType = ESortType.stNone;
            bool isReloadNeeded = false;
            // Records whether this call owns the transaction; when a caller already opened one,
            // this method neither commits nor rolls back, leaving that to the caller.
            bool transactionStarted = false;
            try
            {
                // Joining an existing transaction lets a larger operation commit or roll back
                // these edits together with its own.
                if (!_SQLiteDataAccess.HasTransaction())
                {
                    _SQLiteDataAccess.BeginTransaction();
                    transactionStarted = true;
                }

                // Holds the label of the first item that has a non-empty one; it is used only in
                // the activity entry written after a successful run.
                string ContentListTitle = string.Empty;
                foreach (ListItemContentModelVM item in modifiedItems)
                {
                    long infotypecode = item.InfoTypeCode;
                    long? lookupid = item.LookupID;
                    // The subject type is stored as its integer in the name lookup rows and passed
                    // as that integer to the duplicate search.
                    int subjectType = (int)item.SubjectType;
                    string newText = item.Text;
                    string sortvalue = "";

                    if (string.IsNullOrEmpty(ContentListTitle))
                    {
                        ContentListTitle = item.InfoTypeLabel;
                    }

                    // Codes of zero or less never refresh the cache, so such an item keeps the
                    // sort type of the item before it. The first item with a positive code always
                    // triggers the read, because the cache starts at 0.
                    if (currentInfotypeCode != item.InfoTypeCode && item.InfoTypeCode > 0)
                    {
                        currentInfotypeSortType = (ESortType)_SQLiteDataAccess.GetInformationTypeByCode(item.InfoTypeCode).SORTTYPE;
                        currentInfotypeCode = item.InfoTypeCode;
                    }

                    // When the cached sort type is not above zero, sortvalue stays an empty
                    // string. The sort value is consumed only by UpdateContentRecords, so the
                    // lookup-table cases compute it without using it.
                    if (currentInfotypeSortType > 0)
                    {
                        sortvalue = DataContentLib.GetSortValue(newText, currentInfotypeSortType);
                    }

                    #region IsLookupTableType

                    // Lookup edits rename a single lookup row, then search that table for rows
                    // whose text now equals the new text. MergeContentListItems folds any
                    // duplicates together, and its result becomes the reload flag.
                    if (item.IsLookupTableType)
                    {
                        switch (item.TableType)
                        {  
                            case EContentListTable.NAME1LOOKUP:
                                // The four name tables share this pattern: a fresh record carrying
                                // only the id, new text and subject type is written. The number
                                // passed to GetNameListFromText (1 to 4) selects the same name
                                // table for the duplicate search.
                                NAME1LOOKUP name1LookupItem = new NAME1LOOKUP()
                                {
                                    NAMEID = lookupid,
                                    NAMETEXT = newText,
                                    SUBJECTTYPE = subjectType
                                };
                                _SQLiteDataAccess.UpdateRecord(name1LookupItem);
                                // The search runs after the update, so the renamed row is itself
                                // among the matches; a count above one therefore means at least
                                // one other row already held the new text.
                                IList<ListItemContentModel> nameList = _SQLiteDataAccess.GetNameListFromText(newText, subjectType, 1, infotypecode);
                                if (nameList != null && nameList.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(nameList, newText);
                                }
                                break;

                            case EContentListTable.NAME2LOOKUP:
                                NAME2LOOKUP name2LookupItem = new NAME2LOOKUP()
                                {
                                    NAMEID = lookupid,
                                    NAMETEXT = newText,
                                    SUBJECTTYPE = subjectType
                                };
                                _SQLiteDataAccess.UpdateRecord(name2LookupItem);
                                IList<ListItemContentModel> nameList2 = _SQLiteDataAccess.GetNameListFromText(newText, subjectType, 2, infotypecode);
                                if (nameList2 != null && nameList2.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(nameList2, newText);
                                }
                                break;

                            case EContentListTable.NAME3LOOKUP:
                                NAME3LOOKUP name3LookupItem = new NAME3LOOKUP()
                                {
                                    NAMEID = lookupid,
                                    NAMETEXT = newText,
                                    SUBJECTTYPE = subjectType
                                };
                                _SQLiteDataAccess.UpdateRecord(name3LookupItem);
                                IList<ListItemContentModel> nameList3 = _SQLiteDataAccess.GetNameListFromText(newText, subjectType, 3, infotypecode);
                                if (nameList3 != null && nameList3.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(nameList3, newText);
                                }
                                break;

                            case EContentListTable.NAME4LOOKUP:
                                NAME4LOOKUP name4LookupItem = new NAME4LOOKUP()
                                {
                                    NAMEID = lookupid,
                                    NAMETEXT = newText,
                                    SUBJECTTYPE = subjectType
                                };
                                _SQLiteDataAccess.UpdateRecord(name4LookupItem);
                                IList<ListItemContentModel> nameList4 = _SQLiteDataAccess.GetNameListFromText(newText, subjectType, 4, infotypecode);
                                if (nameList4 != null && nameList4.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(nameList4, newText);
                                }
                                break;

                            case EContentListTable.LISTVALUELOOKUP:
                                // List values and place parts are keyed by id and infotype code
                                // rather than subject type, so their duplicate search is scoped to
                                // the item's infotype code.
                                LISTVALUELOOKUP listValueLookupItem = new LISTVALUELOOKUP()
                                {
                                    LISTVALUEID = lookupid,
                                    VALUE = newText,
                                    INFOTYPECODE = infotypecode
                                };
                                _SQLiteDataAccess.UpdateRecord(listValueLookupItem);
                                IList<ListItemContentModel> listValues = _SQLiteDataAccess.GetListValuesFromText(newText, infotypecode);
                                if (listValues != null && listValues.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(listValues, newText);
                                }
                                break;

                            case EContentListTable.PLACEPART:
                                PLACEPART placepart = new PLACEPART()
                                {
                                    PLACEPARTID = lookupid,
                                    PLACENAME = newText,
                                    INFOTYPECODE = infotypecode
                                };
                                _SQLiteDataAccess.UpdateRecord(placepart);
                                IList<ListItemContentModel> placeparts = _SQLiteDataAccess.GetPlacePartsFromText(newText, infotypecode);
                                if (placeparts != null && placeparts.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(placeparts, newText);
                                }
                                break;

                            case EContentListTable.ROLELOOKUP:
                                // Role, event-type and group-type rows are read first and only
                                // their name column is changed, so their other columns are written
                                // back as read. A null LookupID becomes 0 through
                                // GetValueOrDefault.
                                ROLELOOKUP rolelookup = _SQLiteDataAccess.GetRoleByCode(lookupid.GetValueOrDefault());
                                rolelookup.ROLEDESCRIPTOR = newText;
                                _SQLiteDataAccess.UpdateRecord(rolelookup);
                                IList<ListItemContentModel> roles = _SQLiteDataAccess.GetRolesFromText(newText, infotypecode, false);
                                if (roles != null && roles.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(roles, newText);
                                }
                                break;

                            case EContentListTable.EVENTTYPELOOKUP:
                                EVENTTYPELOOKUP eventTypeLookup = _SQLiteDataAccess.GetEventTypeByCode(lookupid.GetValueOrDefault());
                                eventTypeLookup.EVENTTYPENAME = newText;
                                _SQLiteDataAccess.UpdateRecord(eventTypeLookup);
                                // The event-type duplicate search passes the fixed arguments 1 and
                                // 0 instead of the item's subject type or infotype code.
                                IList<ListItemContentModel> eventTypes = _SQLiteDataAccess.GetEventTypesFromText(newText, 1, 0);
                                if (eventTypes != null && eventTypes.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(eventTypes, newText);
                                }
                                break;

                            case EContentListTable.GROUPTYPELOOKUP:
                                // Group types are fetched by filtering on the GROUPTYPECODE column
                                // and taking the first match.
                                GROUPTYPELOOKUP grouplookup = _SQLiteDataAccess.GetFilteredRecords<GROUPTYPELOOKUP>(lookupid.GetValueOrDefault(), "GROUPTYPECODE").FirstOrDefault();
                                grouplookup.GROUPTYPENAME = newText;
                                _SQLiteDataAccess.UpdateRecord(grouplookup);
                                // The duplicate search for group types goes through
                                // GetListValuesFromText with the item's infotype code.
                                IList<ListItemContentModel> grouptypes = _SQLiteDataAccess.GetListValuesFromText(newText, infotypecode);
                                if (grouptypes != null && grouptypes.Count() > 1)
                                {
                                    isReloadNeeded = MergeContentListItems(grouptypes, newText);
                                }
                                break;
                        }
                    }
                    #endregion

                    else
                    {
                        switch (item.TableType)
                        {
                            // Items not backed by a lookup table change content text directly: the
                            // old text is replaced by the new text wherever it occurs for this
                            // infotype code.
                            case EContentListTable.NONE:
                                // For the NONE table, the parent type decides the target. Common
                                // content goes through UpdateContentRecords with the computed sort
                                // value, and the subject sex code goes to UpdateSubjectSex. Any
                                // other combination is logged as a warning and skipped.
                                if (item.ParentType == EUsageTableType.COMMON)
                                {
                                    UpdateContentRecords(item.TextOriginalValue, item.Text, item.InfoTypeCode, sortvalue);
                                }
                                else if (item.ParentType == EUsageTableType.SUBJECT && item.InfoTypeCode == Constants.SUBJ_DOC_SEX_INFOTYPECODE)
                                {
                                    GetDataAccess().UpdateSubjectSex(item.TextOriginalValue, item.Text);
                                }
                                else
                                {
                                    LogUtil.Log("Unexpected value of tabletype as NONE applying edits to ContentTextList", ELogPriority.Warning);
                                }
                                break;

                            // Do not update Lookup tables, but update the records that match on text.
                            case EContentListTable.DOCUMENTNUMBER:
                            case EContentListTable.ACCESSIONNUMBER:
                            case EContentListTable.OBJECTNUMBER:
                                // These cases always set the reload flag, even when no record held
                                // the old text, since UpdateContentRecords reports nothing back.
                                UpdateContentRecords(item.TextOriginalValue, item.Text, item.InfoTypeCode, sortvalue);
                                isReloadNeeded = true;
                                break;

                            // Source and repository edits are not applied here; they are only
                            // logged as warnings and leave the flag unchanged.
                            case EContentListTable.SOURCE:
                                LogUtil.Log("Unexpected value of tabletype as SOURCE applying edits to ContentTextList", ELogPriority.Warning);
                                break;

                            case EContentListTable.REPOSITORY:
                                LogUtil.Log("Unexpected value of tabletype as REPOSITORY applying edits to ContentTextList", ELogPriority.Warning);
                                break;

                            case EContentListTable.DOCUMENTINFO:
                                // Each of three document infotype codes maps to one flex-field
                                // slot: 1, 2 or 3. The checks are separate ifs, so an item
                                // matching none of them changes nothing and leaves the flag as it
                                // was.
                                if (item.InfoTypeCode == Constants.MEDIA_SUBJECT_INFOTYPECODE)
                                {
                                    _SQLiteDataAccess.UpdateDocumentFlexField(item.TextOriginalValue, item.Text, 1);
                                    isReloadNeeded = true;
                                }
                                if (item.InfoTypeCode == Constants.DOC_NAME_INFORMANT_INFOTYPECODE)
                                {
                                    _SQLiteDataAccess.UpdateDocumentFlexField(item.TextOriginalValue, item.Text, 2);
                                    isReloadNeeded = true;
                                }
                                // The third slot is tied to a literal infotype code rather than a
                                // named constant.
                                if (item.InfoTypeCode == 110936921912337417L)
                                {
                                    _SQLiteDataAccess.UpdateDocumentFlexField(item.TextOriginalValue, item.Text, 3);
                                    isReloadNeeded = true;
                                }
                                break;
                        };
                    };
                }

                // Only a transaction opened by this call is closed here, and it is closed before
                // the activity entry is added.
                if (transactionStarted)
                {
                    _SQLiteDataAccess.CloseTransaction();
                }
                // One activity entry is recorded per call, however many items were edited. An
                // empty collection skips the loop but still records an entry with an empty title.
                AddActivity(EActivityAction.UPDATE_TEXT_ITEMS, string.Format("List content ({0})", ContentListTitle));
            }
            catch (Exception exc)
            {
                // An exception from any item ends the loop, so the items after the failing one are
                // not processed.
                LogUtil.LogException(exc);
                _dialogService.ShowExceptionMessage("A database error occurred while editing text items.", "Contact Fenvalix support.", exc.Message);
                // The failure path passes false to CloseTransaction; a transaction opened by a
                // caller is left open for that caller to resolve.
                if (transactionStarted)
                {
                    _SQLiteDataAccess.CloseTransaction(false);
                }
            }

            return isReloadNeeded;
        }


        /// <summary>
        /// Replaces oldValue with newValue for one infotype code in the common, detail and source
        /// content tables in turn, passing sortValue to each. All three run inside whatever
        /// transaction the caller holds.
        /// </summary>
        private void UpdateContentRecords(string oldValue, string newValue, long infotypecode, string sortValue)
        {
            _SQLiteDataAccess.UpdateDocCommonContentText(oldValue, newValue, infotypecode, sortValue);
            _SQLiteDataAccess.UpdateDocDetailsContentText(oldValue, newValue, infotypecode, sortValue);
            _SQLiteDataAccess.UpdateSourceContentText(oldValue, newValue, infotypecode, sortValue);
        }


        /// <summary>
        /// Builds a fixed-position list of 24 string lists for subject autofill. Every slot always
        /// exists: it holds real suggestions when its subject type (or ALL) is requested, and an
        /// empty list otherwise, so consumers can index slots by position. Layout: 0-3 people
        /// names, 4-5 places, 6-14 the EVENTS block, 15-16 groups, 17-20 topics, 21 groups again,
        /// 22 people sex, 23 EVENTS again. Passing only PLACES, for example, fills slots 4 and 5
        /// and leaves the other 22 empty.
        /// </summary>
        public ObservableCollection<List<string>> GetSubjectAutoFillLists(List<ESubjectType> subjectTypes)
        {
            ObservableCollection<List<string>> autofillList = new ObservableCollection<List<string>>();
            bool peopleIncl = subjectTypes.Contains(ESubjectType.PEOPLE) || subjectTypes.Contains(ESubjectType.ALL);
            bool placesIncl = subjectTypes.Contains(ESubjectType.PLACES) || subjectTypes.Contains(ESubjectType.ALL);
            // This flag governs the street, former-name, place-part and building-type slots below,
            // and the last slot.
            bool eventInclLegacy = subjectTypes.Contains(ESubjectType.EVENTS) || subjectTypes.Contains(ESubjectType.ALL);
            bool groupIncl = subjectTypes.Contains(ESubjectType.GROUPS) || subjectTypes.Contains(ESubjectType.ALL);
            bool ideasIncl = subjectTypes.Contains(ESubjectType.TOPICS) || subjectTypes.Contains(ESubjectType.ALL);

            // fill out list of string lists for auto fills from name tables (reducible lookup lists)

            if (peopleIncl)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_SURNAME_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE, EValueLookupTable.None, false, false));
            }
            else
            {
                // The number of placeholders in each else branch must equal the number of lists in
                // its if branch, or every later slot shifts.
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
            }

            if (placesIncl)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE, EValueLookupTable.ListValue, false, false));
            }
            else
            {
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist
                autofillList.Add(new List<string>());
            }

            if (eventInclLegacy)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_STREET_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE, EValueLookupTable.None, false, false));
                // Six place-part lists are fetched through the PLACEPARTS table by literal
                // infotype codes.
                autofillList.Add(SetupLookupList(50922524710717917L, EValueLookupTable.PLACEPARTS, false, false));
                autofillList.Add(SetupLookupList(50922524721441076L, EValueLookupTable.PLACEPARTS, false, false));
                autofillList.Add(SetupLookupList(50922524721093122L, EValueLookupTable.PLACEPARTS, false, false));
                autofillList.Add(SetupLookupList(50922524713265689L, EValueLookupTable.PLACEPARTS, false, false));
                autofillList.Add(SetupLookupList(50922524713647603L, EValueLookupTable.PLACEPARTS, false, false));
                autofillList.Add(SetupLookupList(50922524713571722L, EValueLookupTable.PLACEPARTS, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE, EValueLookupTable.ListValue, false, false));
            }
            else
            {
                // placeholders for correct list indexes if list doesn't exist
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
            }

            if (groupIncl)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_SHIPTYPE_INFOTYPECODE, EValueLookupTable.ListValue, false, false));
            }
            else
            {
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist
                autofillList.Add(new List<string>());
            }

            if (ideasIncl)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE, EValueLookupTable.None, false, false));
                autofillList.Add(SetupLookupList(Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE, EValueLookupTable.ListValue, false, false));
            }
            else
            {
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
                autofillList.Add(new List<string>());
            }

            // Groups and people each add a second slot here, after the topic slots, so these
            // positions follow the order of the blocks rather than grouping by subject type.
            if (groupIncl)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE, EValueLookupTable.None, false, false));
            }
            else
            {
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist 
            }

            if (peopleIncl)
            {
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_SEX_INFOTYPECODE, EValueLookupTable.None, false, false));
            }
            else
            {
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist
            }

            if (eventInclLegacy)
            {
                // This is the only list built with isDetail true. In GetAutoCompletionSource, that
                // lets a name-table code merge in actual detail values when suggestions are not
                // limited, and sends any other code to DetailContentList.
                autofillList.Add(SetupLookupList(Constants.SUBJ_DOC_BLDG_OWNERNAME_INFOTYPECODE, EValueLookupTable.None, true, false));
            }
            else
            {
                autofillList.Add(new List<string>()); // placeholders for correct list index if list doesn't exist
            }

            return autofillList;
        }

        /// <summary>
        /// Flattens GetAutoCompletionSource to the Name of each item, keeping the order and
        /// dropping the IDs.
        /// </summary>
        private List<string> SetupLookupList(long infoTypeCode, EValueLookupTable LupTable, bool isDetail, bool isSourceField)
        {
            List<string> list = new List<string>();

            foreach (IndexedNameListItem item in GetAutoCompletionSource(infoTypeCode, LupTable, isDetail, isSourceField))
            {
                list.Add(item.Name);
            }

            return list;
        }

        /// <summary>
        /// Chooses the source of suggestions from the lookup-table kind and, for None and the four
        /// NAMEOSLIST kinds, also from the infotype code. Name-like codes resolve to a subject type
        /// and a name table 1 to 4 and go to GetNameList; the sex code returns early; other codes
        /// fall to detail, source or common content lists. LUTable values with no case return an
        /// empty collection.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetAutoCompletionSource(Int64 infoTypeCode, EValueLookupTable LUTable, bool isDetail, bool isSource)
        {
            ObservableCollection<IndexedNameListItem> result = new ObservableCollection<IndexedNameListItem>();

            // Zero means the code matched no name table; subjectType stays ALL unless a case below
            // sets it.
            int nameListTable = 0;
            ESubjectType subjectType = ESubjectType.ALL;
            switch (LUTable)
            {
                case EValueLookupTable.None:
                case EValueLookupTable.NAMEOSLIST1:
                case EValueLookupTable.NAMEOSLIST2:
                case EValueLookupTable.NAMEOSLIST3:
                case EValueLookupTable.NAMEOSLIST4:
                    // Each case pairs a code with a subject type and one of four name tables. The
                    // given-name code, for example, gives PEOPLE and table 2, so GetNameList reads
                    // people names from table 2.
                    switch (infoTypeCode)
                    {
                        case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                            subjectType = ESubjectType.PEOPLE;
                            nameListTable = 1;
                            break;
                        case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                            subjectType = ESubjectType.ALL;
                            nameListTable = 1;
                            break;
                        case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                            subjectType = ESubjectType.PLACES;
                            nameListTable = 1;
                            break;
                        case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                            subjectType = ESubjectType.EVENTS;
                            nameListTable = 1;
                            break;
                        case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                            subjectType = ESubjectType.PEOPLE;
                            nameListTable = 2;
                            break;
                        case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                            subjectType = ESubjectType.PLACES;
                            nameListTable = 2;
                            break;
                        case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                            subjectType = ESubjectType.PEOPLE;
                            nameListTable = 3;
                            break;
                        case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                            subjectType = ESubjectType.EVENTS;
                            nameListTable = 3;
                            break;
                        case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                            subjectType = ESubjectType.PEOPLE;
                            nameListTable = 4;
                            break;
                        case Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE:
                            subjectType = ESubjectType.EVENTS;
                            nameListTable = 4;
                            break;
                        case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                            subjectType = ESubjectType.TOPICS;
                            nameListTable = 1;
                            break;
                        case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                            subjectType = ESubjectType.TOPICS;
                            nameListTable = 2;
                            break;
                        case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                            subjectType = ESubjectType.TOPICS;
                            nameListTable = 3;
                            break;
                        case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                            subjectType = ESubjectType.TOPICS;
                            nameListTable = 4;
                            break;
                        case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                            subjectType = ESubjectType.GROUPS;
                            nameListTable = 1;
                            break;
                        case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                            subjectType = ESubjectType.GROUPS;
                            nameListTable = 2;
                            break;
                        case Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE:
                            subjectType = ESubjectType.GROUPS;
                            nameListTable = 3;
                            break;
                        case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                            subjectType = ESubjectType.GROUPS;
                            nameListTable = 4;
                            break;

                        case Constants.SUBJ_DOC_SEX_INFOTYPECODE:
                            // The sex code bypasses the name-table path and returns a list derived
                            // from the detail content for that code.
                            var relationNameList = DetailContentList(infoTypeCode);
                            return GetSubjectSexList(relationNameList);
                    }
                    if (nameListTable > 0)
                    {
                        Int64 SubjectId = 0;
                        // With LUTable None, isDetail true and LimitActualNameSuggestions off, the
                        // infotype code goes to GetNameList so that actual detail values for it
                        // are merged into the lookup names. With a NAMEOSLIST kind, or with that
                        // option on, only lookup names come back.
                        if (LUTable == EValueLookupTable.None & isDetail && !_configService.GetOptions().LimitActualNameSuggestions)
                            SubjectId = infoTypeCode;

                        result = GetNameList(((int)subjectType), nameListTable, SubjectId);
                    }
                    else
                    {
                        // For codes without a name table, isDetail takes precedence over isSource.
                        // Source fields then split between title-style codes, read through
                        // SourceTitlesList, and all other source content.
                        if (isDetail)
                        {
                            result = DetailContentList(infoTypeCode);
                        }
                        else
                        {
                            if (isSource)
                            {
                                switch (infoTypeCode)
                                {
                                    case Constants.SOURCE_TITLE_INFOTYPECODE:
                                    case Constants.SOURCE_SRCURL_INFOTYPECODE:
                                    case Constants.SOURCE_LABEL_INFOTYPECODE:
                                    case Constants.SOURCE_FILEORCOLLECTIONNAME_INFOTYPECODE:
                                    case Constants.SOURCE_QUICKCAPTUREURL_INFOTYPECODE:
                                        result = SourceTitlesList(infoTypeCode);
                                        break;
                                    default:
                                        result = SourceContentList(infoTypeCode);
                                        break;
                                };
                            }
                            else
                            {
                                result = CommonContentList(infoTypeCode);
                            }
                        };
                    }
                    break;
                case EValueLookupTable.ListValue:
                    result = ListValueList(infoTypeCode);
                    break;
                case EValueLookupTable.PLACEPARTS:
                    result = PlacePartsList(infoTypeCode);
                    break;
                case EValueLookupTable.Role:
                    result = RoleList(infoTypeCode);
                    break;
                case EValueLookupTable.FAMILYWORD:
                    result = FamilyRelationshipList(false);
                    break;
                case EValueLookupTable.MONTH:
                    // Month names are capitalised when the option asks for date format, and always
                    // for detail fields under a template whose FORMATTYPE is 1; the template's
                    // LANGUAGE selects the language.
                    bool capMonth = _configService.GetOptions().MonthNameFormat == EDateNameFormat.DateFormat; // true/false
                    bool allCaps = _configService.GetOptions().ShowMonthAllCaps;
                    if (GetCurrentTemplate().FORMATTYPE == 1 & isDetail)
                    {
                        capMonth = true;
                    }
                    ELangType language = (ELangType)GetCurrentTemplate().LANGUAGE;
                    ObservableCollection<IndexedNameListItem> monthlist = new ObservableCollection<IndexedNameListItem>();
                    // IDs are zero-based positions in the sequence from MonthLookup: the first
                    // string gets ID 0, the second 1, and so on.
                    int index = 0;
                    foreach (string s in Constants.MonthLookup(language, capMonth, allCaps))
                    {
                        monthlist.Add(new IndexedNameListItem() { ID = index, Name = s });
                        index++;
                    }
                    result = monthlist;
                    break;
                case EValueLookupTable.EventType:
                    ObservableCollection<IndexedNameListItem> eventlist = new ObservableCollection<IndexedNameListItem>();
                    // Event types keep their database code as ID, unlike the positional month IDs.
                    foreach (EVENTTYPELOOKUPVM item in GetEventTypes().EventTypes)
                    {
                        eventlist.Add(new IndexedNameListItem() { ID = item.EVENTTYPECODE, Name = item.EVENTTYPENAME });
                    }
                    result = eventlist;
                    break;
                case EValueLookupTable.RESEARCHER:
                    result = DataContentLib.ResearcherNameList();
                    break;
                case EValueLookupTable.TASKTABLE:
                    result = GetTaskTypes();
                    break;
            };

            return result;
        }                

        /// <summary>
        /// Builds the task list from the EResearchTaskType enum through EnumBindingExt, using each
        /// value's integer as ID and its description as Name, in the order the helper yields them.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetTaskTypes()
        {
            var taskTypes = EnumBindingExt.GetEnumList<EResearchTaskType>();
            List<IndexedNameListItem> result = new List<IndexedNameListItem>();

            foreach (var t in taskTypes)
            {
                IndexedNameListItem li = new IndexedNameListItem()
                {
                    ID = t.IntValue,
                    Name = t.Desc
                };
                result.Add(li);
            }

            return new ObservableCollection<IndexedNameListItem>(result);
        }

        /// <summary>
        /// Returns lookup names for one subject type and name table, optionally widened with actual
        /// content values for addtlInfoTypeCode, deduplicated ignoring case and sorted by Name. Any
        /// error is logged and shown in a dialog, and the method then returns an empty collection.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetNameList(int subjType, int nameTable, long addtlInfoTypeCode = 0)
        {
            try
            {
                // 1. Get all lookup names for the table
                List<IndexedNameListItem> nameListSource = _SQLiteDataAccess.GetNameList(subjType, nameTable).ToList();
                if (nameListSource == null)
                    return null;

                List<IndexedNameListItem> nameListDeduped = new List<IndexedNameListItem>();
                // Ordinal, case-insensitive comparison decides which names count as duplicates.
                HashSet<string> seenNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                // 2. If there's an additional infotypecode, add the distinct content list for that infotypecode,
                //    to pick up any unique content for the identified infotypecode, even if it's not a lookup
                if (addtlInfoTypeCode > 0)
                {
                    var additionalList = DataContentLib.ActualNameList(addtlInfoTypeCode);
                    if (additionalList != null)
                    {
                        // Additional names are appended after the lookup names, so when both hold
                        // the same text, the lookup entry and its ID are the ones kept.
                        nameListSource.AddRange(additionalList);
                    }
                }

                // 3. Merge lists into a single list limited to entries with unique values, ignoring case.

                foreach (var item in nameListSource)
                {
                    // HashSet.Add returns false for a name already seen. Given "Smith" then
                    // "SMITH", only the first is kept with its ID; the later OrderBy then sorts
                    // the survivors by the default string comparer.
                    if (seenNames.Add(item.Name))
                    {
                        nameListDeduped.Add(item);
                    }
                }

                // 4. Sort list by name and return observable collection
                return new ObservableCollection<IndexedNameListItem>(nameListDeduped.OrderBy(x => x.Name).ToList());
            }
            catch (Exception exc)
            {
                LogUtil.LogException(exc);
                DialogService().ShowExceptionMessage("Error while generating the list of Names.", "Contact Fenvalix support.", exc.Message);
            }

            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Returns the roles for one infotype code. It returns null when the database is not ready,
        /// which is logged with the database path, or when the data layer returns null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> RoleList(long infotypecode)
        {
            ObservableCollection<IndexedNameListItem> result = null;
            if (FenvalixDBReady())
            {
                var roleList = _SQLiteDataAccess.GetIndexedListRoles(infotypecode);
                if (roleList == null)
                    return null;
                result = new ObservableCollection<IndexedNameListItem>(roleList.ToList());
            }
            else
            {
                LogUtil.Log("DataService.RoleList: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return result;
        }

        /// <summary>
        /// Works like RoleList but for the standard roles, takes no infotype code, and returns null
        /// in the same two cases.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> StandardRoleList()
        {
            ObservableCollection<IndexedNameListItem> result = null;
            if (FenvalixDBReady())
            {
                var stdRoleList = _SQLiteDataAccess.GetIndexedListStdRoles();
                if (stdRoleList == null)
                    return null;
                result = new ObservableCollection<IndexedNameListItem>(stdRoleList.ToList());
            }
            else
            {
                LogUtil.Log("DataService.RoleList: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }

            return result;
        }

        /// <summary>
        /// Returns the parent or child relationship words selected by isParent;
        /// GetAutoCompletionSource asks for isParent false. It returns null in the same two cases
        /// as RoleList.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> FamilyRelationshipList(bool isParent)
        {
            ObservableCollection<IndexedNameListItem> result = null;
            if (FenvalixDBReady())
            {
                var parentList = _SQLiteDataAccess.GetIndexedParentChildRelationshipList(isParent);
                if (parentList == null)
                    return null;
                result = new ObservableCollection<IndexedNameListItem>(parentList.ToList());
            }
            else
            {
                LogUtil.Log("DataService.RoleList: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return result;
        }

    }
}
