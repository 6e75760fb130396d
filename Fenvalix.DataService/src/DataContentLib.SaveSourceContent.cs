/*
 * Keeps a source's field content in step across three forms: the template-driven dynamic record
 * shown for editing, the list of field-content view models, and the database rows.
 * NewSourceContent builds a blank record from the template's source field definitions.
 * UnloadSourceContent copies an edited record back into the content view models, turning lookup
 * text into IDs through UpdateLookupIndex. UpdateSourceRecordData moves fields that map to source
 * columns onto the source and leaves only changed free-form fields flagged as content.
 * SaveSourceContent and SaveSourceContentItem then insert, update or delete those rows. Any
 * database failure clears the shared SaveFenvalixDBTransaction flag and shows an error.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using System;
using System.Collections.Generic;
using Fenvalix.DataAccess;
using System.IO;
using Fenvalix.DataService.Wrappers;
using System.Windows.Threading;
using System.Windows;
using System.Windows.Input;
using DevExpress.Xpf.Core;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Rebuilds srcModel.SourceContentRecs and adds one dynamic record to sourceContentData,
        /// with one entry per template field. Both use the field's FIELDDESCCODE as a string key,
        /// which is the same key format that UnloadSourceContent and AddValueToSourceContentData
        /// look up.
        /// </summary>
        private void NewSourceContent(Fenvalix.Models.SOURCE srcModel, DynDataSet sourceContentData)
        {
            // Holds the record's values keyed by the field code string, and also serves to skip a
            // definition key that was already handled.
            Dictionary<string, object> newSource = new Dictionary<string, object>();
            srcModel.SourceContentRecs.Clear();
            // Include only source defs from the current template
            foreach (KeyValuePair<String, Object> fieldDef in _TemplateLib.GetSourceDefs(srcModel.SOURCETEMPLATECODE))
            {
                // Duplicate keys are skipped, and a key that does not parse as Int64 gets neither
                // a content record nor a record entry.
                if (!newSource.ContainsKey(fieldDef.Key))
                {
                    Fenvalix.Models.SOURCEFIELDCONTENT newField = new Fenvalix.Models.SOURCEFIELDCONTENT();
                    // A FIELDID of -1 marks the row as not yet stored, so SaveSourceContentItem
                    // will insert it rather than update it.
                    newField.FIELDID = -1L;
                    if (Int64.TryParse(fieldDef.Key, out Int64 sourceFieldCode))
                    {
                        newField.SOURCEID = srcModel.SOURCEID;
                        // will be set later when source is saved
                        newField.FIELDDESCCODE = sourceFieldCode;
                        Fenvalix.Models.FieldModel fieldModel = GetSourceFieldModel(sourceFieldCode);
                        newField.INFOTYPECODE = fieldModel.INFOTYPECODE;
                        newField.SORTVALUE = "";
                        newField.FIELDVALUE = "";
                        newField.VALUETYPE = fieldModel.VALUETYPE;
                        newField.ISPLACETYPE = fieldModel.ISPLACETYPE;
                        newField.ISSOURCEDETAIL = fieldModel.ISSOURCEDETAIL;
                        newField.ISSOURCEFIELD = fieldModel.ISSOURCEFIELD;
                        newField.SORTABLE = fieldModel.SORTABLE;
                        newField.SORTTYPE = fieldModel.SORTTYPE;
                        newField.TABLENAMEID = fieldModel.TABLENAMEID;
                        newField.LOOKUPID = null;
                        newField.ISCONTENT = true;
                        srcModel.SourceContentRecs.Add(newField);
                        String stringValue = String.Copy(newField.FIELDVALUE);
                        // The source ID field displays "New" while the source is unsaved (SOURCEID
                        // below zero). UnloadSourceContent turns "New" back into "-1".
                        if (newField.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE) {
                            if (newField.SOURCEID < 0)
                                stringValue = "New";
                            else
                                stringValue = newField.SOURCEID.ToString();
                        }
                        // Each value is stored already converted to the field's value type. Every
                        // other field starts as the converted form of an empty string.
                        newSource.Add(newField.FIELDDESCCODE.ToString(), TextToObject(stringValue, newField.VALUETYPE));
                    }
                }
            }

            sourceContentData.AddNewRecord(newSource);
            ((ExpandoVM)sourceContentData.Records[0]).AcceptChanges();
            sourceContentData.Records.AcceptChanges();
        }

        /// <summary>
        /// Linear search for the first record whose FIELDDESCCODE, as a string, equals fieldname.
        /// Returns its index, or -1 when there is none, including for an empty list.
        /// </summary>
        int FindSourceField(List<Fenvalix.Models.SOURCEFIELDCONTENT> sourceRecs, String fieldname)
        {
            for (int i = 0; i < sourceRecs.Count; i++)
            {
                if (sourceRecs[i].FIELDDESCCODE.ToString() == fieldname)
                    return i;
            }
            return -1;
        }

        private void UnloadSourceContent( SOURCEVM srcModelVM)
        {
            // Does nothing unless a first record exists and is marked changed. Only Records[0] is
            // ever read.
            if (srcModelVM.SourceContent.Records.Count > 0 ? ((ExpandoVM)srcModelVM.SourceContent.Records[0]).IsChanged : false)
            {

                dynamic record = srcModelVM.SourceContent.Records[0];
                foreach (KeyValuePair<String, Object> fieldDef in _TemplateLib.GetSourceDefs(srcModelVM.SOURCETEMPLATECODE))
                {
                    // The index is found in the model's list but then used on the view model's
                    // list. The second test keeps it within the view model list's bounds: an index
                    // of 3 needs at least 4 entries.
                    int index = FindSourceField(srcModelVM.Model.SourceContentRecs, fieldDef.Key);
                    if (index == -1 || index + 1 > srcModelVM.SourceContentRecs.Count)
                    {
                        LogUtil.Log("DynSourceData: Key not found: ", fieldDef.Key, ELogPriority.Warning);
                        continue;
                    }
                    else
                    {
                        // The record is dynamic, so its indexer is used with the same field-code
                        // string key that NewSourceContent wrote.
                        Object valueObj = record[fieldDef.Key];
                        String valueStr = ObjectToText(valueObj, srcModelVM.SourceContentRecs[index].VALUETYPE);
                        // Turns the "New" placeholder shown for an unsaved source's ID back into
                        // "-1" before it is stored.
                        if (srcModelVM.SourceContentRecs[index].INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE && valueStr == "New") {
                                valueStr = "-1";
                        }
                        // For lookup fields, FIELDVALUESTRING keeps the text as the user typed it,
                        // because FIELDVALUE may be replaced by a lookup ID just below.
                        if (srcModelVM.SourceContentRecs[index].LOOKUPID != null || srcModelVM.SourceContentRecs[index].VALUETYPE == EInfoValueType.LookupIndex)
                        {
                            srcModelVM.SourceContentRecs[index].FIELDVALUESTRING = valueStr;
                        }
                        if (srcModelVM.SourceContentRecs[index].VALUETYPE == EInfoValueType.LookupIndex)
                        {
                            // UpdateLookupIndex sets FIELDVALUE itself, as the lookup ID or as
                            // empty. Other value types store the text directly.
                            UpdateLookupIndex(valueStr, srcModelVM.SourceContentRecs[index]);
                        }
                        else
                        {
                            srcModelVM.SourceContentRecs[index].FIELDVALUE = valueStr;
                        }
                        // The sort value is recomputed only when FIELDVALUE really changed, so
                        // unchanged fields keep their stored SORTVALUE.
                        if (srcModelVM.SourceContentRecs[index].FIELDVALUEIsChanged)
                        {
                            ESortType sortType = srcModelVM.SourceContentRecs[index].SORTTYPE;
                            srcModelVM.SourceContentRecs[index].SORTVALUE = GetSortValue(srcModelVM.SourceContentRecs[index].FIELDVALUE, sortType);
                        }
                    }
                }
                // Accepting changes here stops the same edits from being copied back again on the
                // next call.
                record.AcceptChanges();
                srcModelVM.SourceContent.Records.AcceptChanges();
            }
        }

        /// <summary>
        /// Resolves lookup text into an ID and stores it in both LOOKUPID and FIELDVALUE. It acts
        /// only for LookupIndex fields that have a positive TABLENAMEID.
        /// </summary>
        internal void UpdateLookupIndex(String fieldValue, SOURCEFIELDCONTENTVM contentItem)
        {
            // An empty value is still processed when a LOOKUPID already exists, so clearing the
            // text also clears the stored link.
            if (contentItem.TABLENAMEID > 0 && contentItem.VALUETYPE == EInfoValueType.LookupIndex && ((fieldValue != "") || (contentItem.LOOKUPID != null)))
            {
                EValueLookupTable lookupTable = (EValueLookupTable)contentItem.TABLENAMEID;
     
                // Place lookups need both ISPLACETYPE and the PlaceType table. A PlaceType field
                // without ISPLACETYPE matches none of the branches below and is left unchanged.
                if (contentItem.ISPLACETYPE && (lookupTable == EValueLookupTable.PlaceType))
                {
                    long? placeLookupID = null;
                    if (!String.IsNullOrEmpty(fieldValue))
                        placeLookupID = SavePlacePart(fieldValue, contentItem.INFOTYPECODE);
                    // A null ID, whether from an empty value or from SavePlacePart, clears both
                    // FIELDVALUE and LOOKUPID. The SourceType and ListValue branches below follow
                    // the same pattern.
                    if (placeLookupID != null)
                    {
                        contentItem.LOOKUPID = placeLookupID;
                        contentItem.FIELDVALUE = placeLookupID.ToString();
                    }
                    else
                    {
                        contentItem.FIELDVALUE = "";
                        contentItem.LOOKUPID = null;
                    }

                    return;
                }
                if (lookupTable == EValueLookupTable.SourceType)
                {
                    long? eventLookupID = null;
                    if (!String.IsNullOrEmpty(fieldValue))
                        eventLookupID = SaveEventTypeByName(fieldValue);
                    if (eventLookupID != null)
                    {
                        contentItem.LOOKUPID = eventLookupID;
                        contentItem.FIELDVALUE = eventLookupID.ToString();
                    }
                    else
                    {
                        contentItem.FIELDVALUE = "";
                        contentItem.LOOKUPID = null;
                    }

                    return;
                }
                if (lookupTable == EValueLookupTable.ListValue)
                {
                    long? listValueID = null;
                    if (!String.IsNullOrEmpty(fieldValue))
                        listValueID = SaveListValue(fieldValue, contentItem.INFOTYPECODE);
                    if (listValueID != null)
                    {
                        contentItem.LOOKUPID = listValueID;
                        contentItem.FIELDVALUE = listValueID.ToString();
                    }
                    else
                    {
                        contentItem.FIELDVALUE = "";
                        contentItem.LOOKUPID = null;
                    }

                    return;
                }
                if (lookupTable == EValueLookupTable.MonthName)
                {
                    // The month names are first matched in the format the user has configured
                    // (abbreviated or not, all caps or not) and in the current template's
                    // language.
                    Boolean abbrev = DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.Abbreviated;
                    Boolean allCaps = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;
                    ELangType lang = (ELangType)DataSvc.GetCurrentTemplate().LANGUAGE;
                    string[] months = Constants.MonthLookup(lang, abbrev, allCaps);
                    // Assumes MonthLookup returns at least 13 entries. The comparison ignores
                    // case, and LOOKUPID is reset to 0 on each pass, so it stays 0 if nothing
                    // matches. For example, "march" matching months[3] sets LOOKUPID and
                    // FIELDVALUE to 3.
                    for (int i = 0; i < 13; i++)
                    {
                        contentItem.LOOKUPID = 0;
                        if (String.Compare(fieldValue, months[i], true) == 0)
                        {
                            contentItem.LOOKUPID = i;
                            contentItem.FIELDVALUE = i.ToString();
                            break;
                        }
                    }
                    // Compare against the other type of month name if there is no match
                    if (!String.IsNullOrEmpty(fieldValue))
                    {
                        // A LOOKUPID of 0 is treated as no match. The second pass tries the other
                        // abbreviation form without all caps. If that also fails, LOOKUPID ends as
                        // 0 and FIELDVALUE keeps its earlier value.
                        if (contentItem.LOOKUPID == 0)
                        {
                            months = Constants.MonthLookup(lang, !abbrev, false);
                            for (int i = 0; i < 13; i++)
                            {
                                contentItem.LOOKUPID = 0;
                                if (String.Compare(fieldValue, months[i], true) == 0)
                                {
                                    contentItem.LOOKUPID = i;
                                    contentItem.FIELDVALUE = i.ToString();
                                    break;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one content row to the database. Rows whose ISCONTENT is false are skipped;
        /// UpdateSourceRecordData clears that flag for fields it maps onto source columns.
        /// </summary>
        void SaveSourceContentItem(Fenvalix.DataService.Wrappers.SOURCEFIELDCONTENTVM contentItem, long? sourceID)
        {
            String valueStr = contentItem.FIELDVALUE;
            if (contentItem.ISCONTENT)
            {
                // A FIELDID of zero or below means the row is not yet stored.
                if (contentItem.FIELDID <= 0)
                {
                    // new item, add to database
                    if (!String.IsNullOrEmpty(valueStr) && !(contentItem.VALUETYPE == EInfoValueType.YesNoOption && contentItem.FIELDVALUE == "0"))
                    {
                        try
                        {
                            Fenvalix.DataAccess.SOURCEFIELDCONTENT newField = new Fenvalix.DataAccess.SOURCEFIELDCONTENT();
                            newField.SOURCEID = sourceID;
                            newField.FIELDDESCCODE = contentItem.FIELDDESCCODE;
                            newField.INFOTYPECODE = contentItem.INFOTYPECODE;
                            newField.SORTVALUE = contentItem.SORTVALUE;
                            newField.FIELDVALUE = valueStr;
                            // The new row's ID is written to the model, so a later save updates
                            // this row instead of inserting it again.
                            contentItem.Model.FIELDID = DataSvc.GetDataAccess().InsertRecord(newField);
                        }
                        catch (Exception ex)
                        {
                            LogUtil.LogException(ex);
                            // Failures are logged and shown but not rethrown; clearing
                            // SaveFenvalixDBTransaction marks the whole save as failed.
                            SaveFenvalixDBTransaction = false;
                            DataSvc.DialogService().ShowExceptionMessage("The new source content could not be added to the database.", "Contact Fenvalix support.", ex.Message, true);
                        }
                    }
                }
                else
                {
                    // A stored row that is now empty, or now a Yes/No "0", is deleted. FIELDID is
                    // reset to -1 so that a value entered later is inserted again.
                    if (String.IsNullOrEmpty(valueStr) || contentItem.VALUETYPE == EInfoValueType.YesNoOption && contentItem.FIELDVALUE == "0")
                    {
                        // delete current content since it is empty now
                        DeleteSourceContentItem(contentItem.FIELDID);
                        contentItem.Model.FIELDID = -1;
                    }
                    else if (contentItem.IsChanged)
                    {
                        // The Content object was already in the database, but could have been changed
                        try
                        {
                            Fenvalix.DataAccess.SOURCEFIELDCONTENT replaceField = new Fenvalix.DataAccess.SOURCEFIELDCONTENT();
                            replaceField.FIELDID = contentItem.FIELDID;
                            replaceField.SOURCEID = sourceID;
                            replaceField.FIELDDESCCODE = contentItem.FIELDDESCCODE;
                            replaceField.INFOTYPECODE = contentItem.INFOTYPECODE;
                            replaceField.SORTVALUE = contentItem.SORTVALUE;
                            replaceField.FIELDVALUE = valueStr;
                            DataSvc.GetDataAccess().UpdateRecord(replaceField);
                        }
                        catch (Exception ex)
                        {
                            LogUtil.LogException(ex);
                            SaveFenvalixDBTransaction = false;
                            DataSvc.DialogService().ShowExceptionMessage("The modified Source content is missing from the database.", "Contact Fenvalix support.", ex.Message, true);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Saves every content item and then accepts changes on the items, the records and the
        /// list. It expects at least one record in SourceContent.Records, because Records[0] is
        /// cast without a check.
        /// </summary>
        private void SaveSourceContent(SOURCEVM srcModelVM)
        {
            // save locally cached content data to database
            foreach (SOURCEFIELDCONTENTVM contentItem in srcModelVM.SourceContentRecs)
            {
                SaveSourceContentItem(contentItem, srcModelVM.SOURCEID );
                // Accepting each item right after its save keeps IsChanged from causing an update
                // again on a later save. This happens even when the save failed.
                contentItem.AcceptChanges();
            }
            srcModelVM.SourceContent.Records.AcceptChanges();
            ((ExpandoVM)srcModelVM.SourceContent.Records[0]).AcceptChanges();
            srcModelVM.SourceContentRecs.AcceptChanges();
        }
        
        /// <summary>
        /// Removes all content rows for the source in one call, but only when the database is ready
        /// and the source has a stored ID above zero.
        /// </summary>
        private void DeleteSourceContent(SOURCEVM srcModelVM)
        {
            if (DataSvc.FenvalixDBReady() && (srcModelVM.SOURCEID > 0))
            {
                try
                {
                    DataSvc.GetDataAccess().DeleteSourceContent(srcModelVM.SOURCEID);
                    srcModelVM.SourceContentRecs.AcceptChanges();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("Error while deleting the source content fields from the database.", "Contact Fenvalix support.", ex.Message, true);
                }
            }
        }

        /// <summary>
        /// Deletes a single content row by its ID. IDs of zero or below are ignored, since no
        /// stored row uses them.
        /// </summary>
        private void DeleteSourceContentItem(Int64 contentID)
        {
            if (DataSvc.FenvalixDBReady() && (contentID > 0))
            {
                try
                {
                    DataSvc.GetDataAccess().DeleteRecord<SOURCEFIELDCONTENT>(contentID);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The source content item is missing from the database.", "Contact Fenvalix support.", ex.Message, true);
                }
            }
        }

        /// <summary>
        /// Copies fields that have dedicated source properties onto sourceVM and clears ISCONTENT
        /// on each of them. After this, SaveSourceContentItem writes only the leftover changed
        /// fields as content rows.
        /// </summary>
        private void UpdateSourceRecordData(SOURCEVM sourceVM)
        {
            string titleToUse;
            foreach (SOURCEFIELDCONTENTVM contentItem in sourceVM.SourceContentRecs)
            {
                string fieldValue = contentItem.FIELDVALUE;
                // ISCONTENT starts false for every item. Only the default case sets it back, and
                // only for changed items.
                contentItem.ISCONTENT = false;
                switch (contentItem.INFOTYPECODE)
                {
                    case Constants.SOURCE_TITLE_INFOTYPECODE:
                        sourceVM.SOURCETITLE = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_LABEL_INFOTYPECODE:
                        sourceVM.SOURCELABEL = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_FILEORCOLLECTIONNAME_INFOTYPECODE:
                        sourceVM.COLLECTIONNAME = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_ARTICLETITLE_INFOTYPECODE:
                        sourceVM.ARTICLETITLE = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_AUTHORID_INFOTYPECODE:
                        // The ID and numeric fields below become null when the text does not
                        // parse. For example, "" or "abc" sets SOURCEAUTHORID to null.
                        if (Int64.TryParse(fieldValue, out Int64 authorID))
                        {
                            sourceVM.SOURCEAUTHORID = authorID;
                        }
                        else
                        {
                            sourceVM.SOURCEAUTHORID = null;
                        }
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE:
                        if (Int64.TryParse(fieldValue, out Int64 interviewerID))
                        {
                            sourceVM.WEBSITEOWNERID = interviewerID;
                        }
                        else
                        {
                            sourceVM.WEBSITEOWNERID = null;
                        }
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_PUBLISHERID_INFOTYPECODE:
                        if (Int64.TryParse(fieldValue, out Int64 publisherID))
                        {
                            sourceVM.PUBLISHERID = publisherID;
                        }
                        else
                        {
                            sourceVM.PUBLISHERID = null;
                        }
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_SRCURL_INFOTYPECODE:
                        sourceVM.URL = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_QUICKCAPTUREURL_INFOTYPECODE:
                        sourceVM.QUICKURL = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    // This case fills ACCESSDATE with the parsed number, or with null when the
                    // text does not parse.
                    case 77446841385181009L:
                        if (Int64.TryParse(fieldValue, out Int64 accessDate))
                        {
                            sourceVM.ACCESSDATE = accessDate;
                        }
                        else
                        { 
                            sourceVM.ACCESSDATE = null;
                        }
                        contentItem.AcceptChanges();
                        break;
                    case Constants.DOC_USER_RATING_INFOTYPECODE:
                        if (Int32.TryParse(fieldValue, out Int32 userRating))
                        {
                            sourceVM.USERRATING = userRating;
                        }
                        else
                        {
                            sourceVM.USERRATING = null;
                        }
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_MEDIATYPEID_INFOTYPECODE:
                        if (Int64.TryParse(fieldValue, out Int64 mediaType))
                        {
                            sourceVM.MEDIATYPEID = mediaType;
                        }
                        else
                        {
                            sourceVM.MEDIATYPEID = null;
                        }
                        contentItem.AcceptChanges();
                        break;
                    case Constants.SOURCE_SOURCELOCATION_INFOTYPECODE:
                        sourceVM.SOURCELOCATION = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;               
                    case Constants.SOURCE_ALTERNATEID_INFOTYPECODE:
                        sourceVM.ALTERNATEID = fieldValue ?? "";
                        contentItem.AcceptChanges();
                        break;
                    // The source ID field is left with ISCONTENT false and its change state
                    // untouched, so it is never saved as content.
                    case Constants.SOURCE_ID_INFOTYPECODE:
                        break;
                    default:
                        // Fields with no source property are stored as content only when changed.
                        // Unchanged ones are skipped on save.
                        if (contentItem.IsChanged)
                        {
                            contentItem.ISCONTENT = true;
                        }
                        break;
                }
            }
            // Makes title and label agree when one or both are empty. The one that is set is
            // copied to the other, title first, and the method returns early.
            if (String.IsNullOrEmpty(sourceVM.SOURCELABEL) || String.IsNullOrEmpty(sourceVM.SOURCETITLE))
            {
                // has a title been set
                if (!String.IsNullOrEmpty(sourceVM.SOURCETITLE))
                {
                    sourceVM.SOURCELABEL = sourceVM.SOURCETITLE;
                    return;
                }
                // make empty field sync with the one that is set
                if (!String.IsNullOrEmpty(sourceVM.SOURCELABEL))
                {
                    sourceVM.SOURCETITLE = sourceVM.SOURCELABEL;
                    return;
                }

                // get mediaFile name as empty title
                titleToUse = "";
                // With neither title nor label set, the name falls back to the first media link
                // that yields a name. If there are no links, both become empty strings.
                if (sourceVM.SourceMediaLinks.Count > 0)
                {
                    titleToUse = "Media File: ";
                    
                    
                    foreach (MediaLinkModelVM ml in sourceVM.SourceMediaLinks)
                    {
                        if (!String.IsNullOrEmpty(ml.Media.TITLE))
                        {
                            if (titleToUse.EndsWith(" "))
                                titleToUse += ml.Media.TITLE.Trim();
                        }
                        else
                        {
                            if (titleToUse.EndsWith(" "))
                                titleToUse += Path.GetFileName(ml.Media.FILEPATH).Trim();
                        }
                        // The prefix ends in a space until a name is appended, so the loop stops
                        // at the first link that adds text. For example, a first link with no
                        // TITLE and FILEPATH "scans/page1.jpg" gives "Media File: page1.jpg".
                        if (!titleToUse.EndsWith(" "))
                            break;
                    }
                }
                sourceVM.SOURCELABEL = titleToUse;
                sourceVM.SOURCETITLE = titleToUse;
            }
        }

        /// <summary>
        /// Uses the first content item whose INFOTYPECODE matches: it gets the given fieldID, and
        /// the converted value is written into dynData under that item's field-code key. Returns
        /// false, and changes nothing, when no item matches.
        /// </summary>
        internal bool AddValueToSourceContentData(long fieldID, string fieldValue, long infoTypeCode, ChangeTrackingCollection<SOURCEFIELDCONTENTVM> ContentRecs, dynamic dynData)
        {
            long? fieldDescCode = null;
            EInfoValueType valueType = 0;
            foreach (SOURCEFIELDCONTENTVM content in ContentRecs)
            {
                if (content.INFOTYPECODE == infoTypeCode)
                {
                    fieldDescCode = content.FIELDDESCCODE;
                    valueType = content.VALUETYPE;
                    content.FIELDID = fieldID;
                    break;
                }
            }
            if (fieldDescCode.HasValue)
            {
                dynData[fieldDescCode.ToString()] = TextToObject(fieldValue, valueType);
                return true;
            }
            return false;
        }
    }
}
