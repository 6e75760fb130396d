/*
 * Saves a subject document's detail content rows and builds the editable field data for a source
 * record. Saving walks a change-tracking collection: removed items are deleted first, then each
 * content item is inserted, deleted when blank or a false boolean, or updated when its value
 * changed. A database failure is logged, shown in a dialog and clears SaveFenvalixDBTransaction
 * rather than being thrown. Loading a source reads stored field content rows into a dictionary
 * keyed by description code, overlays columns held on the source record itself, adds empty entries
 * for missing template defaults, and hands the dictionary to a DynDataSet as its single record.
 * ChangeOfSourceType copies a source onto a model of another template and keeps whatever could not
 * be carried over in BULKCAPTURE.
 */
namespace Fenvalix.DataService
{
    using Fenvalix.Common;
    using Fenvalix.DataAccess;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using SOURCE = Fenvalix.Models.SOURCE;
    using SOURCEFIELDCONTENT = Fenvalix.Models.SOURCEFIELDCONTENT;
    using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
    using LISTVALUELOOKUP = Fenvalix.Models.LISTVALUELOOKUP;
    using PLACEPART = Fenvalix.Models.PLACEPART;
  
    /// <summary>
    /// <strong>DataService.DataContentLib</strong> is a library class used for all document actions including managing unsaved document content.
    /// </summary>
    /// <seealso cref="DataService.ITemplateLib" />
    public partial class DataContentLib
    {
        /// <summary>
        /// Saves the detail content recs.
        /// </summary>
        /// <param name="detailContentRecs">The detail content recs.</param>
        /// <param name="subjDocID">The subj document identifier.</param>
        internal void SaveDetailContentRecs(ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM> detailContentRecs, long subjDocID)
        {
            // Remove the deleted content Records
            foreach (DOCUMENTDETAILSCONTENTVM item in detailContentRecs.RemovedItems)
            {
                // Each delete has its own try block, so one failed deletion does not stop the
                // remaining removals or the insert and update pass that follows.
                try
                {
                    DataSvc.GetDataAccess().DeleteRecord<DOCUMENTDETAILSCONTENT>(item.CONTENTID);
                }
                catch (Exception ex)
                {
                    // The content ID is logged ahead of the exception so the failing row can be
                    // identified. Clearing SaveFenvalixDBTransaction marks the whole save as
                    // failed for the caller, while the loop carries on with the next item.
                    LogUtil.Log(string.Format("Attempting to delete details content record ID: {0}", item.CONTENTID),  ELogPriority.Information);
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The deletion of the detailed data content failed.", "Contact Fenvalix support.", ex.Message);
                }
            }

            // Insert New records and Update modified records
            foreach (DOCUMENTDETAILSCONTENTVM item in detailContentRecs)
            {
                // Make sure not empty record
                string value = item.VALUE;

                // Heading rows (ISCONTENT false) are never written to the database; they only
                // reach the AcceptChanges call below.
                if (item.ISCONTENT) // it is content not a heading
                {
                    // A CONTENTID of zero or below marks a row that has never been stored. For
                    // example, a new row with CONTENTID -1 and VALUE "Smith" is inserted, while
                    // one with VALUE "" is skipped and stays unstored.
                    if (item.CONTENTID <= 0)    // Insert New
                    {
                        // Boolean fields hold "0" for false, so an unchecked box is treated like
                        // an empty value and not inserted; VALUETYPE Boolean with VALUE "1" is
                        // inserted, with "0" it is not.
                        if (!string.IsNullOrEmpty(value) && !(item.VALUETYPE == EInfoValueType.Boolean && item.VALUE == "0"))
                        {
                            try
                            {
                                DOCUMENTDETAILSCONTENT newContentRec = new DOCUMENTDETAILSCONTENT
                                {
                                    SUBJECTDOCUMENTID = subjDocID,
                                    INFODESCCODE = item.INFODESCCODE,
                                    INFOTYPECODE = item.INFOTYPECODE,
                                    PRIMARYCLASSIFICATION = item.PRIMARYCLASSIFICATION,
                                    SORTVALUE = item.SORTVALUE,
                                    VALUE = value
                                };
                                // The key returned by the insert is written back onto the model,
                                // so the next save sees CONTENTID above zero and takes the update
                                // or delete branch instead of inserting the same row again.
                                item.Model.CONTENTID = DataSvc.GetDataAccess().InsertRecord<DOCUMENTDETAILSCONTENT>(newContentRec);
                                // The document ID is stamped on the model as well, so the model
                                // matches the row just stored.
                                item.Model.SUBJECTDOCUMENTID = subjDocID;
                            }
                            catch (Exception ex)
                            {
                                // When the insert fails, the item keeps its non-positive
                                // CONTENTID, and a later save attempts the insert again.
                                LogUtil.LogException(ex);
                                SaveFenvalixDBTransaction = false;
                                DataSvc.DialogService().ShowExceptionMessage("The new detailed data content could not be added to the database.", "Contact Fenvalix support.", ex.Message);

                            }
                        }
                    }
                    else if (string.IsNullOrEmpty(value) || (item.VALUETYPE == EInfoValueType.Boolean && item.VALUE == "0"))
                    {
                        // Remove it
                        DeleteDetailContent(item.CONTENTID);
                        // Setting CONTENTID back to -1 sends the item through the insert branch
                        // again if the user later enters a non-empty value.
                        item.Model.CONTENTID = -1;
                    }
                    else if (item.VALUEIsChanged)  // Update Existing records.
                    {
                        // Only rows whose VALUE changed are rewritten; a change to any other
                        // property alone does not trigger an update.
                        try
                        {
                            // A stored row whose SUBJECTDOCUMENTID is still -1 is attached to the
                            // current document first, so the record written carries a real
                            // document ID.
                            if (item.SUBJECTDOCUMENTID == -1)
                            {
                                item.SUBJECTDOCUMENTID = subjDocID;
                            }
                            // The update record is built fresh from the view model under the same
                            // CONTENTID, so every listed column is written, not just VALUE.
                            DOCUMENTDETAILSCONTENT updateContentRec = new DOCUMENTDETAILSCONTENT()
                            {
                                CONTENTID = item.CONTENTID,
                                SUBJECTDOCUMENTID = item.SUBJECTDOCUMENTID,
                                INFODESCCODE = item.INFODESCCODE,
                                INFOTYPECODE = item.INFOTYPECODE,
                                PRIMARYCLASSIFICATION = item.PRIMARYCLASSIFICATION,
                                SORTVALUE = item.SORTVALUE,
                                VALUE = value
                            };
                            DataSvc.GetDataAccess().UpdateRecord<DOCUMENTDETAILSCONTENT>(updateContentRec);
                        }
                        catch (Exception ex)
                        {
                            // The identifying codes are logged one per line, followed by the
                            // exception.
                            LogUtil.Log("Attempting to update details:",  ELogPriority.Information);
                            LogUtil.Log(string.Format("SubjectDocID: {0}", item.SUBJECTDOCUMENTID), ELogPriority.Information);
                            LogUtil.Log(string.Format("InfoDescCode: {0}", item.INFODESCCODE), ELogPriority.Information);
                            LogUtil.Log(string.Format("InfoTypeCode: {0}", item.INFOTYPECODE), ELogPriority.Information);
                            LogUtil.LogException(ex);
                            SaveFenvalixDBTransaction = false;
                            DataSvc.DialogService().ShowExceptionMessage("The detailed data content to be modified is missing from the database.", "Contact Fenvalix support.", ex.Message);
                        }
                    }
                }
                // Every item is accepted even when its insert, update or delete failed or was
                // skipped; the failure is reported only through SaveFenvalixDBTransaction being
                // set to false and the dialog.
                item.AcceptChanges();
            }
            // Called after the loop, so the collection's own change state is reset only once every
            // item has been processed.
            detailContentRecs.AcceptChanges();
        }

        /// <summary>
        /// Saves the detail content.
        /// </summary>
        /// <param name="subjDocModelVM">The subj document model vm.</param>
        private void SaveDetailContent( DocumentSubjectModelVM subjDocModelVM, dynamic detailRec)
        {
            // The details are saved under the ID held on the subject-document link.
            long detailsDocId = subjDocModelVM.SUBJDOCLINK.SUBJECTDOCUMENTID;
            SaveDetailContentRecs(subjDocModelVM.DetailContentRecs, detailsDocId);
            // detailRec is dynamic, so AcceptChanges is bound at run time; an object that lacks
            // that method throws a RuntimeBinderException here.
            detailRec.AcceptChanges();
        }

        /// <summary>
        /// Removes the detail content record.
        /// </summary>
        /// <param name="contentID">The content identifier.</param>
        private void DeleteDetailContent(long contentID)
        {
            // Nothing happens when the database is not ready or when the ID is zero or negative (a
            // row never stored), so callers may pass IDs of unsaved rows.
            if (DataSvc.FenvalixDBReady() && contentID > 0)
            {
                try
                {
                   DataSvc.GetDataAccess().DeleteRecord<DOCUMENTDETAILSCONTENT>(contentID);
                }
                catch (Exception ex)
                {
                    // The failure is reported but not rethrown, so SaveDetailContentRecs goes on
                    // and still resets the item's CONTENTID.
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The detailed data content item is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Fills the source content Data from the Source Model.
        /// </summary>
        /// <param name="srcModel">The source model.</param>
        /// <param name="sourceContentData">The source content data.</param>
        private void FillSourceContent(SOURCE srcModel, DynDataSet sourceContentData)
        {
            // The order matters. Stored content rows come first, then the source record's own
            // columns, which replace a stored entry with the same code, then defaults, only for
            // codes still absent.
            Dictionary<string, object> srcdata = GetSourceContent(srcModel);

            AddSourceItemsFromSource(srcdata, srcModel);
            // Defaults must come last because AddMissingDefaults skips any key already present in
            // srcdata.
            AddMissingDefaults(srcModel, srcdata);

            // Let the view know we are finished so it can register the CollectionChanged notification.
            sourceContentData.AddNewRecord(srcdata);
 
            ((ExpandoVM)sourceContentData.Records[0]).AcceptChanges();
            // Both the record and the record collection are accepted, so freshly loaded data
            // starts out unchanged rather than looking like user edits.
            sourceContentData.Records.AcceptChanges();

        }


        /// <summary>
        /// Adds the source items from source record and not from SourceFieldContent.
        /// </summary>
        /// <param name="srcdata">The srcdata.</param>
        /// <param name="srcModel">The source model.</param>
        private void AddSourceItemsFromSource( Dictionary<string, object> srcdata,   SOURCE srcModel ) 
        {
            string field = "";
            // Each field of the source layout is matched to a source record column by
            // INFOTYPECODE; a field that matches no branch leaves field empty and is skipped.
            foreach (FieldModelVM item in _TemplateLib.GetSourceLayout().Fields)
            {
                // field is reset for every layout field, so the previous field's value cannot
                // carry over into a field with no matching column.
                field = "";
                // A negative SOURCEID shows as "New": -1 becomes "New", while 42 becomes "42".
                // Nullable IDs below become "" when unset and are therefore skipped.
                if (item.INFOTYPECODE == Constants.SOURCE_ID_INFOTYPECODE)          // source id
                    field = srcModel.SOURCEID < 0 ? "New" : srcModel.SOURCEID.ToString();
                else if (item.INFOTYPECODE == Constants.SOURCE_TITLE_INFOTYPECODE)     // source title
                    field = srcModel.SOURCETITLE;
                else if (item.INFOTYPECODE == Constants.SOURCE_ALTERNATEID_INFOTYPECODE)    // alternate id
                    field = srcModel.ALTERNATEID;
                else if (item.INFOTYPECODE == Constants.SOURCE_LABEL_INFOTYPECODE)     // source label
                    field = srcModel.SOURCELABEL;
                else if (item.INFOTYPECODE == Constants.SOURCE_AUTHORID_INFOTYPECODE)     // source author id
                    field = srcModel.SOURCEAUTHORID.HasValue ? srcModel.SOURCEAUTHORID.ToString() : "";
                else if (item.INFOTYPECODE == Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE)    // website owner id
                    field = srcModel.WEBSITEOWNERID.HasValue ? srcModel.WEBSITEOWNERID.ToString() : "";
                else if (item.INFOTYPECODE == Constants.SOURCE_PUBLISHERID_INFOTYPECODE)     // publisher id
                    field = srcModel.PUBLISHERID.HasValue ? srcModel.PUBLISHERID.ToString() : "";
                else if (item.INFOTYPECODE == Constants.SOURCE_SRCURL_INFOTYPECODE)     // url
                    field = srcModel.URL;
                else if (item.INFOTYPECODE == Constants.SOURCE_QUICKCAPTUREURL_INFOTYPECODE)    // quick url
                    field = srcModel.QUICKURL;
                else if (item.INFOTYPECODE == Constants.SOURCE_ARTICLETITLE_INFOTYPECODE)     // article title
                    field = srcModel.ARTICLETITLE;
                else if (item.INFOTYPECODE == Constants.SOURCE_FILEORCOLLECTIONNAME_INFOTYPECODE)     // collection name
                    field = srcModel.COLLECTIONNAME;
                else if (item.INFOTYPECODE == 77446841385181009L)     // access date
                    field = srcModel.ACCESSDATE.HasValue ? srcModel.ACCESSDATE.ToString() : "";
                else if (item.INFOTYPECODE == Constants.DOC_USER_RATING_INFOTYPECODE)    // user rating
                    field = srcModel.USERRATING.HasValue ? srcModel.USERRATING.ToString() : "";
                else if (item.INFOTYPECODE == Constants.SOURCE_MEDIATYPEID_INFOTYPECODE)     // media type
                    field = srcModel.MEDIATYPEID.HasValue ? srcModel.MEDIATYPEID.ToString() : "";
                else if (item.INFOTYPECODE == Constants.SOURCE_SOURCELOCATION_INFOTYPECODE)     // source location
                    field = srcModel.SOURCELOCATION;

                // A null or empty column adds neither a content row nor a dictionary entry, so a
                // blank column never overrides stored content.
                if (!string.IsNullOrEmpty(field))  //Only record ones with actual content
                {
                    // FIELDID -1 marks this row as not stored in the field content table; its
                    // value lives on the source record itself.
                    SOURCEFIELDCONTENT sourceItem = new SOURCEFIELDCONTENT
                    {
                        FIELDID = -1,
                        SOURCEID = srcModel.SOURCEID,
                        FIELDDESCCODE = item.INFODESCCODE,
                        INFOTYPECODE = item.INFOTYPECODE,
                        VALUETYPE = item.VALUETYPE,
                        ISPLACETYPE = item.ISPLACETYPE,
                        ISSOURCEDETAIL = item.ISSOURCEDETAIL,
                        ISSOURCEFIELD = item.ISSOURCEFIELD,
                        TABLENAMEID = item.TABLENAMEID, 
                        ISCONTENT = true,
                        CONTROLTYPE = item.CONTROLTYPE,
                        SORTABLE = item.SORTABLE,
                        SORTTYPE = item.SORTTYPE,
                        FIELDVALUE = field,
                        SORTVALUE = ""
                    };
                    long LookupId;
                    // For lookup-index fields the text is a numeric key, which is resolved to
                    // display text; that text, not the key, goes into the dictionary. For example,
                    // MEDIATYPEID 7 gives FIELDVALUE "7", LOOKUPID 7 and the looked-up name in
                    // field. A non-numeric value is left as it is.
                    if ( sourceItem.VALUETYPE == EInfoValueType.LookupIndex && long.TryParse(sourceItem.FIELDVALUE, out LookupId) )
                    {

                            sourceItem.LOOKUPID = LookupId;
                            field = GetLookupFieldValue(sourceItem);
                            sourceItem.FIELDVALUESTRING = field;
                    }
                    // The key is the description code as a string, the same form GetSourceContent
                    // uses, so a column that also has a stored content row collides here.
                    if (!srcdata.ContainsKey(item.INFODESCCODE.ToString()))
                    {
                        srcModel.SourceContentRecs.Add(sourceItem);
                        srcdata.Add(sourceItem.FIELDDESCCODE.ToString(), TextToObject(field, sourceItem.VALUETYPE));
                    }
                    else
                    {
                      // The conflict is logged and shown but not fatal; the value from the source
                      // record column wins.
                      LogUtil.Log("Source record field also in SourceContent: ", item.INFODESCCODE.ToString(), ELogPriority.Warning);
                      DataSvc.DialogService().ShowInfoMessage("Source Record field also has value in SourceContent table.  Notify Fenvalix support", "Internal issue");

                        // Replace odd duplicate adding it again
                        int rec = -1;
                        // The first content row with the same description code is replaced. If no
                        // row has that code, the new row is appended instead.
                        for (int i = 0; i < srcModel.SourceContentRecs.Count; i++)
                        {
                            if (srcModel.SourceContentRecs[i].FIELDDESCCODE == sourceItem.FIELDDESCCODE)
                            {
                                rec = i;
                                break;
                            }
                        }
                        if (rec >= 0)
                        {
                            srcModel.SourceContentRecs[rec] = sourceItem;
                        }
                        else
                        {
                            srcModel.SourceContentRecs.Add(sourceItem);
                        }
                        // The indexer overwrites the stored content's entry with the source
                        // record's value.
                        srcdata[item.INFODESCCODE.ToString()] = TextToObject(field, sourceItem.VALUETYPE);
                    }
                }
            }
        }

        /// <summary>
        /// Adds the missing default values to the record.
        /// </summary>
        /// <param name="srcModel">The source model.</param>
        /// <param name="srcdata">The srcdata.</param>
        private void AddMissingDefaults(SOURCE srcModel, IDictionary<string, object> srcdata)
        {
            // The defaults for the source's template are keyed by description code strings.
            Dictionary<string, object> defaultVals = _TemplateLib.GetSourceDefs(srcModel.SOURCETEMPLATECODE);
            foreach (var item in defaultVals)
            {
                if (!srcdata.ContainsKey(item.Key)) ////only if a field is missing from the data
                {
                    SOURCEFIELDCONTENT sourceItem = new SOURCEFIELDCONTENT
                    {
                        FIELDID = -1,
                    }; ;
                    // Keys that do not parse as a number are ignored, so only code-keyed defaults
                    // produce rows.
                    long infoDescCode;
                    if (long.TryParse(item.Key, out infoDescCode))
                    {
                        sourceItem.SOURCEID = srcModel.SOURCEID;
                        sourceItem.FIELDDESCCODE = infoDescCode;
                        // The code is expected to be in the source layout, since fm is read on the
                        // following lines without a null check.
                        FieldModel fm = GetSourceFieldModel(infoDescCode);
                        sourceItem.INFOTYPECODE = fm.INFOTYPECODE ;
                        sourceItem.VALUETYPE = fm.VALUETYPE;
                        sourceItem.ISPLACETYPE = fm.ISPLACETYPE;
                        sourceItem.ISSOURCEDETAIL = fm.ISSOURCEDETAIL;
                        sourceItem.ISSOURCEFIELD = fm.ISSOURCEFIELD;
                        sourceItem.TABLENAMEID = fm.TABLENAMEID;
                        sourceItem.ISCONTENT = true;
                        sourceItem.CONTROLTYPE = fm.CONTROLTYPE;
                        sourceItem.SORTABLE = fm.SORTABLE;
                        sourceItem.SORTTYPE = fm.SORTTYPE;
                        // The row starts with an empty value; this step only supplies the missing
                        // key, not a default value.
                        sourceItem.FIELDVALUE = "";
                        sourceItem.SORTVALUE = "";

                        srcModel.SourceContentRecs.Add(sourceItem);
                        srcdata.Add(sourceItem.FIELDDESCCODE.ToString(), TextToObject(sourceItem.FIELDVALUE, sourceItem.VALUETYPE));
                    }
                }
            }
        }


        /// <summary>
        /// Changes the type of the source.
        /// </summary>
        /// <param name="newCiteTemplateCode">The new cite template code.</param>
        /// <param name="sourceVM">The source vm.</param>
        /// <param name="editorContext">The editor window is opened in.</param>
        /// <returns>SOURCEVM.</returns>
        public SOURCEVM ChangeOfSourceType(long? newCiteTemplateCode, SOURCEVM sourceVM, EEditorContext editorContext )
        {
            // Returns null without any change when the database is unavailable; callers must also
            // handle null after any exception below.
            if (!DataSvc.FenvalixDBReady())
            {
                LogUtil.Log("Attempted to change source type when database was not available", ELogPriority.Warning);
                return null;
            }
            try
            {
                // Values from current source being brought to new source type.
                dynamic sourceRec = sourceVM.SourceContent.Records[0];
                // ToList takes a separate list of the old rows, so they stay available while the
                // field set is reset and the new content is rebuilt.
                List<SOURCEFIELDCONTENTVM> oldContent = sourceVM.SourceContentRecs.ToList(); //Copy 

                LogUtil.Log(string.Format("Change source fields: to STC {0} ", newCiteTemplateCode.ToString()), ELogPriority.Information);
                // The field set is switched to the new template code before the new source is
                // built, so the steps below work against the new template.
                _TemplateLib.ResetSourceFieldSet(newCiteTemplateCode);

                DynDataSet newSourceContent = new DynDataSet();

                // If calling from SourceLookup window, VM being edited is already accepted and is not changed.
                sourceVM.AcceptChanges();

                // Used as the conversion model.
                SOURCE newSource = this.GetSource(null, newCiteTemplateCode);
                // The new model keeps the old SOURCEID, so it stands for the same source rather
                // than a new one.
                newSource.SOURCEID = sourceVM.SOURCEID;
                // Strings are copied with null turned into "", so these columns on the new model
                // are never null.
                newSource.URL = string.Copy(sourceVM.URL ?? "");
                newSource.QUICKURL = string.Copy(sourceVM.QUICKURL ?? "");
                newSource.BULKCAPTURE = string.Copy(sourceVM.BULKCAPTURE ?? "");
                newSource.DETAILOVERRIDE = string.Copy(sourceVM.DETAILOVERRIDE ?? "");
                newSource.REMARKS = string.Copy(sourceVM.REMARKS ?? "");

                // Repository here and SourceMediaLinks below are assigned by reference and shared
                // with the old model.
                newSource.Repository = sourceVM.Model.Repository;
                newSource.REPOSITORYID = sourceVM.REPOSITORYID;

                newSource.SOURCELABEL = string.Copy(sourceVM.SOURCELABEL ?? "");
                newSource.SOURCETITLE = string.Copy(sourceVM.SOURCETITLE ?? "");
                newSource.ALTERNATEID = string.Copy(sourceVM.ALTERNATEID ?? "");
                newSource.SOURCEAUTHORID = sourceVM.SOURCEAUTHORID;
                newSource.ARTICLETITLE = string.Copy(sourceVM.ARTICLETITLE ?? "");
                newSource.COLLECTIONNAME = string.Copy(sourceVM.COLLECTIONNAME ?? "");
                newSource.WEBSITEOWNERID = sourceVM.WEBSITEOWNERID;
                newSource.PUBLISHERID = sourceVM.PUBLISHERID;
                newSource.MEDIATYPEID = sourceVM.MEDIATYPEID;
                newSource.SOURCELOCATION = string.Copy(sourceVM.SOURCELOCATION ?? "");
                newSource.CREATEDBYID = sourceVM.CREATEDBYID;
                newSource.CREATEDDATE = sourceVM.CREATEDDATE;
                newSource.SourceMediaLinks = sourceVM.Model.SourceMediaLinks;
                this.NewSourceContent(newSource, newSourceContent);

                SOURCEVM newSourceVM = new SOURCEVM(newSource);
                newSourceVM.SourceContent = newSourceContent;

                // Values in selected new Source being used to convert to a new source type.
                dynamic newSourceRec = newSourceVM.SourceContent.Records[0];
                ChangeTrackingCollection<SOURCEFIELDCONTENTVM> newContentRecs = newSourceVM.SourceContentRecs;

                // Go through and move values from old to new where applicable.
                string notUsedData = TransferSourceContentData(sourceRec, oldContent, newSourceRec, newContentRecs);

                // Some stuff was not converted save it off in BULK CAPTURE
                if (!string.IsNullOrEmpty(notUsedData))
                {
                    // A newline separates the text that was not carried over from any earlier
                    // BULKCAPTURE text, which is kept after it. For example, "Volume: 3" and an
                    // existing "abc" become "Volume: 3", a newline, then "abc".
                    notUsedData += Environment.NewLine;
                    if (!string.IsNullOrEmpty(newSourceVM.BULKCAPTURE))   // Want stuff previously bulk Captured
                    {
                        notUsedData += newSourceVM.BULKCAPTURE;
                    }
                    newSourceVM.BULKCAPTURE = notUsedData;
                }

                // In Document context the new VM replaces the current document's source. In Source
                // or STANDALONE context it replaces CurrentSourceVM only when one is already set.
                // Any other context only receives the return value.
                switch (editorContext)
                {
                    case EEditorContext.Document:
                        CurrentDocumentVM.SOURCE = newSourceVM;
                        break;
                    case EEditorContext.Source:
                    case EEditorContext.STANDALONE:
                        if (CurrentSourceVM != null)
                        {
                            CurrentSourceVM = newSourceVM;
                        }
                        break;
                }
                return newSourceVM;
            }
            catch (Exception ex)
            {
                // The exception is not rethrown, and the method falls through to return null.
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Unable change the source type and retain original content.", "Contact Fenvalix support.", ex.Message);
            }
            return null;
        }

 
        /// <summary>
        /// Gets the field model belonging to the SOURCE layout.
        /// </summary>
        /// <param name="FieldDescCode">The field desc code.</param>
        /// <returns>FieldModel.</returns>
        public FieldModel GetSourceFieldModel(long? FieldDescCode)
        {
            // Returns null when no code is given or no layout is loaded; otherwise returns the
            // first layout field with a matching code, or null if none matches.
            if (!FieldDescCode.HasValue || _TemplateLib.GetSourceLayout() == null)
                return null;
            foreach (var fieldModel in _TemplateLib.GetSourceLayout().Model.Fields)
            {
                if (fieldModel.INFODESCCODE == FieldDescCode)
                {
                    return fieldModel;
                }
            }
            return null;

        }
 
        /// <summary>
        /// Gets the lookup field value from the appropriate database.
        /// </summary>
        /// <param name="sourceItem">The source fieldcontent.</param>
        /// <returns>The looked up value.</returns>
        private string GetLookupFieldValue(SOURCEFIELDCONTENT sourceItem)
        {
            // string.Copy throws on null, so FIELDVALUE must not be null here.
            string dataValue = string.Copy(sourceItem.FIELDVALUE);
            // An empty value is returned unchanged.
            if( dataValue != "" )
            {
               // TABLENAMEID selects the lookup table. Place parts are resolved only when the
               // field is also flagged as a place type, and any other table number returns the raw
               // value unchanged.
               EValueLookupTable lookupTable = (EValueLookupTable)sourceItem.TABLENAMEID;
                if ( sourceItem.ISPLACETYPE && lookupTable == EValueLookupTable.PLACE_LIST)  //2  - PlacePart tablename id
                {
                    try
                    {
                        long lookupCode;
                        if (long.TryParse(dataValue, out lookupCode))
                        {
                            // A missing place part, whether an exception from GetRecord or a null
                            // record, ends in the catch and blanks the value.
                            dataValue = DataSvc.GetDataAccess().GetRecord<PLACEPART>(lookupCode).PLACENAME;
                            sourceItem.LOOKUPID = lookupCode;
                        }
                        else
                        {
                            // empty string ==> created from another template where this FIELD is not labeled as Place
                            dataValue = "";
                        }
                    }
                    catch (Exception)
                    {
                        // The error is logged but not shown, so loading continues with an empty
                        // display value.
                        LogUtil.Log(string.Format("DataService.DynSourceData: Place Part {0} not found in database.",dataValue ), ELogPriority.Error);
                        // Assume an Invalid Place Part.
                        dataValue = "";
                    }
                }
                else if( lookupTable==EValueLookupTable.VALUELOOKUP) // 1  - ListValues tablename id
                {
                    try
                    {
                        long lookupCode;
                        if (long.TryParse(dataValue, out lookupCode))
                        {
                            dataValue = DataSvc.GetDataAccess().GetRecord<LISTVALUELOOKUP>(lookupCode).VALUE;
                            sourceItem.LOOKUPID = lookupCode;
                        }
                        else
                        {
                            // empty string ==> created from another template where this FIELD is not Valuelookup
                            dataValue = "";
                        }
                    }
                    catch (Exception)
                    {
                        // As with places, a missing list value only blanks the display text.
                        LogUtil.Log(string.Format("DataService.DynSourceData: Lookup Value {0} not found in database.",dataValue ), ELogPriority.Error);
                        // Assume an Invalid Lookup Value.
                        dataValue = "";
                    }
                }
                else if (lookupTable == EValueLookupTable.EVENT_TYPE_LOOKUP)  // 5  EventType TableNameID
                {
                    try
                    {
                        long lookupCode;
                        if (long.TryParse(dataValue, out lookupCode))
                        {
                            // The event type is looked up by code rather than by record key.
                            dataValue = DataSvc.GetDataAccess().GetEventTypeByCode(lookupCode).EVENTTYPENAME;
                            sourceItem.LOOKUPID = lookupCode;
                        }
                        else
                        {
                            // empty string ==> created from another template where this FIELD is not lookup value.
                            dataValue = "";
                        }
                    }
                    catch (Exception)
                    {
                        // A missing event type is logged and leaves an empty display value.
                        LogUtil.Log(string.Format("DataService.DynSourceData: Event Type {0} not found in database.",dataValue ), ELogPriority.Error);
                        // Assume an Invalid Value.
                        dataValue = "";
                    }
                }
                else if( lookupTable == EValueLookupTable.MONTH_LIST) // 4 - Month TABLENAMEID
                {
                    // Month names follow the user's format options and the current template's
                    // language.
                    bool shortMonth = DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.SHORT;
                    bool allCaps = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;
                    string[] monthsList = Constants.MonthLookup((ELangType)DataSvc.GetCurrentTemplate().LANGUAGE, shortMonth, allCaps);
                    long lookupCode;
                    if( long.TryParse(dataValue, out lookupCode))
                    {
                        // lookupCode is used directly as the array index, so the stored number
                        // must fall within monthsList; this branch has no try block, unlike the
                        // others.
                        dataValue = monthsList[lookupCode];
                        sourceItem.LOOKUPID = lookupCode;
                    }
                    else
                    {
                        // empty string ==> created from another template where this FIELD is not lookup value.
                        dataValue = "";
                    }
                }
            }
            // Returns the display text, or the original text for tables no branch handles.
            return dataValue;
        }



        /// <summary>
        /// Gets the source content for specific source record.
        /// </summary>
        /// <param name="srcModel">The source model.</param>
        /// <returns>Dictionary&lt;System.String, System.Object&gt;.</returns>
        private Dictionary<string, object> GetSourceContent(SOURCE srcModel)
        {
            // The dictionary is built from the stored content rows, and each row is also added to
            // srcModel.SourceContentRecs.
            Dictionary<string, object> srcdata = new Dictionary<string, object>();
            // Go through the SourceContent and get or add keyValuePairs to dictionary 
            foreach (DataContentModel contentRecord in DataSvc.GetDataAccess().GetSourceContentItems(srcModel.SOURCEID))
            {
                // Null codes become 0, so stored rows with no description code all share the key
                // "0".
                SOURCEFIELDCONTENT sourceItem = new SOURCEFIELDCONTENT
                {
                    FIELDID = contentRecord.CONTENTID,
                    SOURCEID = contentRecord.RECDOCID,
                    FIELDDESCCODE = contentRecord.INFODESCCODE ?? 0,
                    INFOTYPECODE = contentRecord.INFOTYPECODE ?? 0,
                    SORTVALUE = contentRecord.SORTVALUE,
                    FIELDVALUE = contentRecord.VALUE,
                    VALUETYPE = contentRecord.VALUETYPE,
                    ISPLACETYPE = contentRecord.ISPLACETYPE,
                    ISSOURCEDETAIL = contentRecord.ISSOURCEDETAIL,
                    ISSOURCEFIELD = contentRecord.ISSOURCEFIELD,
                    SORTABLE = contentRecord.SORTABLE,
                    SORTTYPE = contentRecord.SORTTYPE,
                    TABLENAMEID = contentRecord.TABLENAMEID,
                    ISCONTENT = true,  //* Set to true if will add existing sourceContent records to object 
                    LOOKUPID = null
                };

                // this term was fetched as a lookup id instead of the actual value
                string fieldValue = string.Copy(sourceItem.FIELDVALUE);
                long lookupCode;

                // This uses the same lookup resolution as AddSourceItemsFromSource: FIELDVALUE
                // keeps the key, while FIELDVALUESTRING and the dictionary get the text.
                if (sourceItem.VALUETYPE == EInfoValueType.LookupIndex && long.TryParse(sourceItem.FIELDVALUE, out lookupCode))
                {
                    sourceItem.LOOKUPID = lookupCode;
                    fieldValue = GetLookupFieldValue(sourceItem);
                    sourceItem.FIELDVALUESTRING = fieldValue;
                }

                // The row is added even when its code is a duplicate, so SourceContentRecs can
                // hold more rows than the dictionary has keys.
                srcModel.SourceContentRecs.Add(sourceItem);

               
                // The first row for a code wins; later duplicates are reported and left out of the
                // dictionary only.
                if (!srcdata.ContainsKey(sourceItem.FIELDDESCCODE.ToString()))
                    srcdata.Add(sourceItem.FIELDDESCCODE.ToString(), TextToObject(fieldValue, sourceItem.VALUETYPE));
                else
                    DataSvc.DialogService().ShowErrorMessage(string.Format("This source has a duplicate field which will be skipped.  Contact Fenvalix Support. '{0}'  [{1}]", fieldValue, sourceItem.FIELDDESCCODE),"Invalid Content");
            }
            return srcdata;
        }
  
    }
}
