/*
 * Turns a document's common content items into saved database rows and derived place data.
 * UpdateLookupIndex resolves a typed field value to a lookup key (place part, list value, event
 * type or month index) and writes that key into the item's LOOKUPID and VALUE.
 * UpdateDocAdminPlaces scans the place-typed items, keeps one winner per admin level 0–5, and
 * fills the document's ADM0–ADM5 part ids and its PLACESUMMARY text. SaveCommonContent first
 * deletes removed items, then hands every remaining item to SaveCommonContentRec, which inserts,
 * updates or deletes one row. Every database failure is logged, clears SaveFenvalixDBTransaction
 * and shows a message instead of throwing, so callers must check that flag.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using DOCUMENTCOMMONCONTENT = Fenvalix.Models.DOCUMENTCOMMONCONTENT;
using PLACEFORMATINFOTYPELINK = Fenvalix.Models.PLACEFORMATINFOTYPELINK;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        #region CLASS METHODS

            /// <summary>
            /// Resolves fieldValue into a lookup key for one item and stores it in both LOOKUPID
            /// and VALUE, with VALUE holding the key as text. Items without a table id, or whose
            /// value type is not LookupIndex, are left untouched.
            /// </summary>
            private void UpdateLookupIndex(string fieldValue, DOCUMENTCOMMONCONTENTVM contentItem)
            {
                if (contentItem.TABLENAMEID > 0 && contentItem.VALUETYPE == EInfoValueType.LookupIndex)
                {
                    // An empty string with no existing lookup means there is nothing to resolve
                    // and nothing to clear. A null fieldValue does not take this exit; it falls
                    // through to the branches, where IsNullOrEmpty treats it as empty.
                    if (fieldValue == "" && contentItem.LOOKUPID == null)
                    {
                        return;
                    }

                    EValueLookupTable tableNameID = (EValueLookupTable)contentItem.TABLENAMEID;
                    
                    // Place lookups need both the ISPLACETYPE flag and the Places table; a Places
                    // table id without the flag falls through to the later branches and matches
                    // none of them.
                    if (contentItem.ISPLACETYPE && tableNameID == EValueLookupTable.Places)
                    {
                        long? placeKey = null;

                        if (!string.IsNullOrEmpty(fieldValue))
                        {
                            // SavePlacePart receives the text and the item's INFOTYPECODE and
                            // returns a key, or null when it yields none.
                            placeKey = SavePlacePart(fieldValue, contentItem.INFOTYPECODE);
                        }

                        if (placeKey != null)
                        {
                            contentItem.LOOKUPID = placeKey;
                            contentItem.VALUE = placeKey.ToString();
                        }
                        else
                        {
                            // With no key, both fields are cleared so that an emptied field also
                            // drops any earlier place link rather than keeping a stale LOOKUPID.
                            contentItem.VALUE = "";
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableNameID == EValueLookupTable.SimpleLists)
                    {
                        long? listKey = null;

                        if (!string.IsNullOrEmpty(fieldValue))
                        {
                            // Same pattern as the place branch: the list value is saved under the
                            // item's info type, and a null key clears VALUE and LOOKUPID.
                            listKey = SaveListValue(fieldValue, contentItem.INFOTYPECODE);
                        }

                        if (listKey != null)
                        {
                            contentItem.LOOKUPID = listKey;
                            contentItem.VALUE = listKey.ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";
                            contentItem.LOOKUPID = null;
                        }                   
                    }
                    else if (tableNameID == EValueLookupTable.EventTypes)
                    {
                        long? eventKey = null;

                        if (!string.IsNullOrEmpty(fieldValue))
                        {
                            // Event types are resolved by name alone; INFOTYPECODE is not passed
                            // here.
                            eventKey = SaveEventTypeByName(fieldValue);
                        }

                        if (eventKey != null)
                        {
                            contentItem.LOOKUPID = eventKey;
                            contentItem.VALUE = eventKey.ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableNameID == EValueLookupTable.DateMonths)
                    {
                        // The month table depends on the spelled or abbreviated setting, the
                        // all-caps option and the current template's language, so a change to any
                        // of these changes which text matches.
                        bool useSpelledDateMonths = DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.Spelled;
                        bool capitalizeMonthNames = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;
                        ELangType langtype = (ELangType)DataSvc.GetCurrentTemplate().LANGUAGE;
                        // Month names are matched against the table of the template's language.
                        string[] monthLookup = Constants.MonthLookup(langtype, useSpelledDateMonths,  capitalizeMonthNames );

                        // All 13 entries (indexes 0 to 12) are compared without regard to case.
                        // LOOKUPID is reset to 0 on every pass, so 0 means no match. A match at
                        // index i stores i in LOOKUPID and i as text in VALUE. Without a match
                        // VALUE keeps its previous contents.
                        for (int i = 0; i < 13; i++)
                        {
                            contentItem.LOOKUPID = 0;
                            if (string.Compare(fieldValue, monthLookup[i], true) == 0)
                            {
                                contentItem.LOOKUPID = i;
                                contentItem.VALUE = i.ToString();
                                break;
                            }
                        }

                        // if value is some other form, this looks for the other type of value
                        if (!string.IsNullOrEmpty( fieldValue ) && contentItem.LOOKUPID == 0)
                        {
                            // The second table uses the opposite spelled setting and no capitals.
                            // The comparison ignores case anyway, so typed text in either form
                            // still resolves to the same index.
                            monthLookup = Constants.MonthLookup(langtype, !useSpelledDateMonths, false);

                            for (int i = 0; i < 13; i++)
                            {
                                contentItem.LOOKUPID = 0;
                                if (string.Compare(fieldValue, monthLookup[i], true) == 0)
                                {
                                    contentItem.LOOKUPID = i;
                                    contentItem.VALUE = i.ToString();
                                    break;
                                }
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Builds the document's per-level place ids and summary from the place-typed content
            /// items already resolved by UpdateLookupIndex.
            /// </summary>
            private void UpdateDocAdminPlaces(DocumentDataModelVM docModelVM)
            {
                string sums = "";
                // The template's place format decides each info type's level and priority;
                // templates without one use the classic format code.
                long placeFormatCode = _TemplateLib.GetTemplateVM().PLACEFORMATCODE ?? Constants.CLASSIC_PLACEFORMATCODE;

                // One placeInfo object is reused for every record. Only its format code and info
                // type are set here before GetPlaceFormatLevel, and LEVEL and PRIORITY are then
                // read from it.
                PLACEFORMATINFOTYPELINK placeInfo = new PLACEFORMATINFOTYPELINK();
                List<PLACEFORMATINFOTYPELINK> admnPlaceList = new List<PLACEFORMATINFOTYPELINK>();

                // Six slots, one per admin level 0–5, start with no name and priority 99. Any
                // record whose priority number is below 99 can claim a slot.
                for (int i = 0; i < 6; i++)
                {
                    admnPlaceList.Add(new PLACEFORMATINFOTYPELINK()
                    {
                        PLACEFORMATCODE = null,
                        INFOTYPECODE = null,
                        InfoTypeName = "",
                        LEVEL = i,
                        PRIORITY = 99,
                    });
                }

                // NOTE: The user has selected a Place INFO Type in the
                // template's PlaceFormat. Therefore, all Place    INFO Types are returned here.
                foreach (DOCUMENTCOMMONCONTENTVM cRec in docModelVM.CommonContentRecs)
                {
                    if (cRec.TABLENAMEID > 0 && cRec.VALUETYPE == EInfoValueType.LookupIndex)
                    {
                        EValueLookupTable tableNameID = (EValueLookupTable)cRec.TABLENAMEID;

                        if (cRec.ISPLACETYPE && tableNameID == EValueLookupTable.Places)
                        {
                            // A missing lookup id is stored as link 0.
                            long placeKey = cRec.LOOKUPID ?? 0;

                            placeInfo.PLACEFORMATCODE = placeFormatCode;
                            placeInfo.INFOTYPECODE = cRec.INFOTYPECODE;
                            this.GetPlaceFormatLevel(placeInfo);

                            // Levels outside 0–5 are ignored, and LEVEL.Value is only read once
                            // this range check has passed.
                            if (placeInfo.LEVEL >= 0 && placeInfo.LEVEL < 6)
                            {
                                // Since this content rec could be overwritten by a higher priority value
                                // we need to save the highest priority value
                                if (placeInfo.PRIORITY < admnPlaceList[placeInfo.LEVEL.Value].PRIORITY)
                                {
                                    // An item with an empty VALUESTRING never claims a slot, even
                                    // when its priority is lower.
                                    if (!string.IsNullOrEmpty(cRec.VALUESTRING))
                                    {
                                        admnPlaceList[placeInfo.LEVEL.Value].InfoTypeName = cRec.VALUESTRING;
                                        admnPlaceList[placeInfo.LEVEL.Value].PRIORITY = placeInfo.PRIORITY;
                                        admnPlaceList[placeInfo.LEVEL.Value].LINKID = placeKey;
                                    }
                                }
                            }
                        }
                    }
                }

                StringBuilder sb = new StringBuilder("");

                // NOTE: We iterate the ADMN list backwards to save the key
                // to the PlacePart from the highest overriding priority
                // in the ADMN level order
                for (int i = 5; i >= 0; i--)
                {
                    // Each ADM id is cleared before it is set, so a level with no named winner
                    // ends up null rather than keeping an old id.
                    switch (i)
                    {
                        case 0: docModelVM.ADM0PLACEPARTID = null; break;
                        case 1: docModelVM.ADM1PLACEPARTID = null; break;
                        case 2: docModelVM.ADM2PLACEPARTID = null; break;
                        case 3: docModelVM.ADM3PLACEPARTID = null; break;
                        case 4: docModelVM.ADM4PLACEPARTID = null; break;
                        case 5: docModelVM.ADM5PLACEPARTID = null; break;
                    }

                    if (!string.IsNullOrEmpty(admnPlaceList[i].InfoTypeName))
                    {
                        switch (i)
                        {
                            case 0: docModelVM.ADM0PLACEPARTID = admnPlaceList[i].LINKID; break;
                            case 1: docModelVM.ADM1PLACEPARTID = admnPlaceList[i].LINKID; break;
                            case 2: docModelVM.ADM2PLACEPARTID = admnPlaceList[i].LINKID; break;
                            case 3: docModelVM.ADM3PLACEPARTID = admnPlaceList[i].LINKID; break;
                            case 4: docModelVM.ADM4PLACEPARTID = admnPlaceList[i].LINKID; break;
                            case 5: docModelVM.ADM5PLACEPARTID = admnPlaceList[i].LINKID; break;
                        }

                        // Names are appended from level 5 down to level 0. Example: winners "A" at
                        // level 0 and "C" at level 2 give "C, A".
                        sb.Append( admnPlaceList[i].InfoTypeName );
                        sb.Append( ", " );
                    }
                }

                sums = sb.ToString();

                // Drops the trailing separator. With no named levels the summary is the empty
                // string.
                if (sums.EndsWith(", "))
                {
                    sums = sums.Remove(sums.Length - 2, 2);
                }

                docModelVM.PLACESUMMARY = sums;                

                // NOTE: This value is added to the Document's UserData 
                // so operations on this Document don't require another iterative Place lookup
                docModelVM.AdmnPlaceList = admnPlaceList;
            }


            /// <summary>
            /// Writes one item to the database. New items are inserted, emptied items are deleted,
            /// and changed items are updated. Items not flagged ISCONTENT are skipped.
            /// </summary>
            internal void SaveCommonContentRec(DOCUMENTCOMMONCONTENTVM contentItem, long documentID)
            {
                string contentValue = contentItem.VALUE;

                if (contentItem.ISCONTENT)
                {
                    // A CONTENTID of zero or less means no row exists yet.
                    if (contentItem.CONTENTID <= 0)
                    {
                        if (!string.IsNullOrEmpty(contentValue))
                        {
                            // A Boolean "0" is never inserted; false is represented by having no
                            // row at all.
                            if (contentItem.VALUETYPE == EInfoValueType.Boolean && contentItem.VALUE == "0") { }
                            else
                            {
                                try
                                {
                                    DOCUMENTCOMMONCONTENT content = new DOCUMENTCOMMONCONTENT();
                                    content.DOCUMENTID = documentID;
                                    content.INFODESCCODE = contentItem.INFODESCCODE;
                                    content.INFOTYPECODE = contentItem.INFOTYPECODE;
                                    content.PRIMARYCLASSIFICATION = contentItem.PRIMARYCLASSIFICATION;
                                    content.SORTVALUE = contentItem.SORTVALUE;
                                    content.VALUE = contentValue;

                                    // The id returned by the insert goes into the underlying
                                    // Model, so the next save sees an existing row and updates it
                                    // instead of inserting again.
                                    contentItem.Model.CONTENTID = DataSvc.GetDataAccess().InsertRecord(content);
                                    
                                    contentItem.Model.DOCUMENTID = documentID;
                                }
                                catch (Exception ex)
                                {
                                    LogUtil.LogException(ex);
                                    // Failures clear SaveFenvalixDBTransaction so the caller can
                                    // tell that the save did not fully succeed. The error is shown
                                    // to the user instead of being rethrown.
                                    this.SaveFenvalixDBTransaction = false;
                                    this.DataSvc.DialogService().ShowExceptionMessage("The new Document content could not be added to the database.", "Contact Fenvalix support.", ex.Message, true);
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        // An existing row whose value is now empty is deleted. CONTENTID becomes
                        // -1 so that a later non-empty value is inserted as a new row.
                        if (string.IsNullOrEmpty(contentValue))
                        {
                            DeleteCommonContent(contentItem.CONTENTID);
                            contentItem.Model.CONTENTID = -1;
                            return;
                        }

                        // A Boolean switched to "0" is deleted in the same way, which keeps the
                        // no-row-means-false rule for values already stored.
                        if (contentItem.VALUETYPE == EInfoValueType.Boolean && contentItem.VALUE == "0")
                        {
                            DeleteCommonContent(contentItem.CONTENTID);
                            contentItem.Model.CONTENTID = -1;
                            return;
                        }

                        // The delete checks above run whether or not the item changed; only the
                        // update itself depends on IsChanged.
                        if (contentItem.IsChanged)
                        {
                            try
                            {
                                DOCUMENTCOMMONCONTENT content = new DOCUMENTCOMMONCONTENT();
                                content.CONTENTID = contentItem.CONTENTID;
                                content.DOCUMENTID = documentID;
                                content.INFODESCCODE = contentItem.INFODESCCODE;
                                content.INFOTYPECODE = contentItem.INFOTYPECODE;
                                content.PRIMARYCLASSIFICATION = contentItem.PRIMARYCLASSIFICATION;
                                content.SORTVALUE = contentItem.SORTVALUE;
                                content.VALUE = contentValue;

                                // The update carries the existing CONTENTID and rewrites every
                                // stored column from the item, not just the changed ones.
                                DataSvc.GetDataAccess().UpdateRecord(content);
                            }
                            catch (Exception ex)
                            {
                                LogUtil.LogException(ex);
                                this.SaveFenvalixDBTransaction = false;
                                this.DataSvc.DialogService().ShowExceptionMessage("The modified Document content is missing from the database.", "Contact Fenvalix support.", ex.Message, true);
                                return;
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Must run after the content items are resolved. Removed items are deleted first, then
            /// each current item is saved and its change tracking reset.
            /// </summary>
            private void SaveCommonContent(DocumentDataModelVM docModelVM)
            {
                // NOTE: The docModelVM.CommonContentRecs returns all available INFOTYPE content
                // belonging to this Document. Here we only save content
                // which has been changed. 

                // Process any removed content
                foreach (DOCUMENTCOMMONCONTENTVM removeCrec in docModelVM.CommonContentRecs.RemovedItems)
                {
                    try
                    {
                        // A failed delete is reported and the loop goes on with the remaining
                        // removed items.
                        this.DataSvc.GetDataAccess().DeleteRecord<DOCUMENTCOMMONCONTENT>(removeCrec.CONTENTID);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        this.SaveFenvalixDBTransaction = false;
                        this.DataSvc.DialogService().ShowExceptionMessage("The deletion of the common data content failed.", "Contact Fenvalix support.", ex.Message, true);
                    }
                }

                // Process any changed content
                foreach (DOCUMENTCOMMONCONTENTVM contentItem in docModelVM.CommonContentRecs)
                {                    
                    // Each item is saved with the document's id, so a new row is linked to this
                    // document even if the item's own DOCUMENTID is still unset.
                    SaveCommonContentRec(contentItem, docModelVM.DocumentID);
                    // Changes are accepted even when the save failed. The failure is then visible
                    // only through SaveFenvalixDBTransaction, not through the item's IsChanged
                    // state.
                    contentItem.AcceptChanges();
                }

                // Accepting the collection comes last, after its RemovedItems have been processed
                // by the loop above.
                docModelVM.CommonContentRecs.AcceptChanges();
            }


            private void DeleteCommonContent(long contentID)
            {
                // When the database is not ready nothing is deleted and no error is raised, yet
                // SaveCommonContentRec still sets CONTENTID to -1 afterwards.
                if (this.DataSvc.FenvalixDBReady())
                {
                    try
                    {
                        this.DataSvc.GetDataAccess().DeleteRecord<DOCUMENTCOMMONCONTENT>(contentID);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        // Same failure handling as the other writes: logged, flag cleared, message
                        // shown, no exception passed on.
                        this.SaveFenvalixDBTransaction = false;
                        this.DataSvc.DialogService().ShowExceptionMessage("The common content item is missing from the database.", "Contact Fenvalix support.", ex.Message, true);
                        return;
                    }
                }
            }

        #endregion CLASS METHODS
    }
}
