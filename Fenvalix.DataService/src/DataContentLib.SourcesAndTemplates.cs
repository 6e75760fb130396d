/*
 * Loads and saves source citations, their per-field content, source templates and source category
 * lookups for DataContentLib, copying values between view-model or model objects and the
 * DataAccess records reached through DataSvc.GetDataAccess(). The save methods choose insert when
 * the ID is zero or negative, and update an existing record only when its IsChanged flag is set.
 * Most database calls catch their exceptions, log them with LogUtil, show them through
 * DataSvc.DialogService() and then return a fallback such as 0, null, an empty collection or a
 * default object. GetSourceTemplatesList and GetSourceTemplates have no handler, so their errors
 * reach the caller. SaveSource orders its work so that IDs created by one step exist before the
 * next step uses them: unsaved media first, then the source row, then field content and media
 * links.
 */
namespace Fenvalix.DataService
{
    using Fenvalix.Common;
    using Fenvalix.DataAccess;
    using Fenvalix.AccessSupport;
    using Fenvalix.Models;
    using Fenvalix.DataService.Wrappers;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Data;
    using System.Windows;
    using SOURCECATEGORYLOOKUP = Fenvalix.Models.SOURCECATEGORYLOOKUP;
    using SOURCEFIELDCONTENT = Fenvalix.Models.SOURCEFIELDCONTENT;
    using SOURCETEMPLATE = Fenvalix.Models.SOURCETEMPLATE;

    public partial class DataContentLib
    {
        #region Save Source
        /// <summary>
        /// Saves one source view model: stores its unsaved media, inserts or updates the SOURCE
        /// row, then saves its field content and media links. If the row insert or update fails,
        /// the method returns early and the content and link steps do not run. If the source
        /// already exists and IsChanged is false, no row is written, but field content and media
        /// links are still saved.
        /// </summary>
        private void SaveSource(SOURCEVM source)
        {
            // Stays null unless some link with media is flagged DisplayOnEdit. If several links
            // are flagged, the last one in the list sets the value.
            long? displayMediaId = null;
            // Media is saved before the source row is built, so DISPLAYONEDIT below holds a stored
            // MEDIAID and not a temporary negative one. Null links are skipped.
            foreach (MediaLinkModelVM mediaLink in source.SourceMediaLinks)
            {
                if (mediaLink is null)
                    continue;
                // A negative MEDIAID marks media that has not been stored yet. After SaveMedia,
                // the link record takes the media's new ID so the link points at the stored row.
                if (!(mediaLink.Media is null) && mediaLink.Media.MEDIAID < 0)
                {
                    SaveMedia(mediaLink.Media, true);
                    mediaLink.MediaLink.MEDIAID = mediaLink.Media.MEDIAID;
                }
                // This runs after the save above, so the ID used here is the media's stored ID,
                // including media saved in this same pass.
                if (mediaLink.DisplayOnEdit && !(mediaLink.Media is null))
                    displayMediaId = mediaLink.Media.MEDIAID;
            }
            // This is written to the view model before either branch copies DISPLAYONEDIT into the
            // record, so both insert and update store it.
            source.DISPLAYONEDIT = displayMediaId;

            // The insert path runs for a new source (SOURCEID 0 or less) or whenever V3SourceID is
            // positive. For example, SOURCEID 0 is inserted; SOURCEID 15 with V3SourceID 0 is
            // updated only if IsChanged; SOURCEID 15 with V3SourceID 42 is inserted with 42 passed
            // as the row's SOURCEID.
            if (source.SOURCEID <= 0 || source.V3SourceID > 0)
            {
                try
                {
                    // The placeholder text is set on the view model itself, not only on the
                    // record, so after the save the view model shows the same label and title that
                    // were stored.
                    if (string.IsNullOrEmpty(source.SOURCELABEL))
                        source.SOURCELABEL = "[No label provided for source.]";
                    if (string.IsNullOrEmpty(source.SOURCETITLE))
                        source.SOURCETITLE = "[No title provided for source.]";
                    // Foreign-key IDs that are 0 are stored as null. For example, PUBLISHERID 0
                    // becomes null, while PUBLISHERID 7 stays 7. An existing CREATEDDATE is kept;
                    // otherwise the current UTC time is used. UPDATEDBYID comes from the view
                    // model here, whereas the update path uses the current researcher.
                    DataAccess.SOURCE item = new DataAccess.SOURCE()
                    {
                        SOURCEID = source.V3SourceID > 0 ? source.V3SourceID : null,
                        ALTERNATEID = source.ALTERNATEID?? String.Empty,

                        SOURCELABEL = source.SOURCELABEL?? String.Empty,
                        SOURCETITLE = source.SOURCETITLE?? String.Empty,
                        SOURCETEMPLATECODE = source.SOURCETEMPLATECODE,
                        SOURCEAUTHORID = (source.SOURCEAUTHORID == 0) ? null : source.SOURCEAUTHORID,
                        ARTICLETITLE = source.ARTICLETITLE?? String.Empty,
                        COLLECTIONNAME = source.COLLECTIONNAME?? String.Empty,
                        WEBSITEOWNERID = (source.WEBSITEOWNERID == 0) ? null : source.WEBSITEOWNERID,
                        PUBLISHERID = (source.PUBLISHERID == 0) ? null : source.PUBLISHERID,
                        REPOSITORYID = (source.REPOSITORYID == 0) ? null : source.REPOSITORYID,
                        URL = source.URL?? String.Empty,
                        QUICKURL = source.QUICKURL?? String.Empty,
                        BULKCAPTURE = source.BULKCAPTURE?? String.Empty,
                        DETAILOVERRIDE = source.DETAILOVERRIDE?? String.Empty,
                        REMARKS = source.REMARKS?? String.Empty,
                        DISPLAYONEDIT = source.DISPLAYONEDIT,
                        ACCESSDATE = source.ACCESSDATE,
                        USERRATING = source.USERRATING,
                        MEDIATYPEID = (source.MEDIATYPEID == 0) ? null : source.MEDIATYPEID,
                        SOURCELOCATION = source.SOURCELOCATION?? String.Empty,
                        CREATEDBYID = source.CREATEDBYID,
                        CREATEDDATE = source.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = source.UPDATEDBYID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                    };

                    // The ID returned by the insert replaces SOURCEID on the view model. This must
                    // happen before SaveSourceContent and UpdateMediaLinkAttachIDs, which are
                    // given this SOURCEID.
                    source.SOURCEID = DataSvc.GetDataAccess().InsertRecord(item);
                    // Copies the timestamps that were actually written back to the view model,
                    // including a CREATEDDATE filled in by the fallback above.
                    source.CREATEDDATE = item.CREATEDDATE;
                    source.UPDATEDDATE = item.UPDATEDDATE;
                }
                catch (Exception err)
                {
                    // The data layer's LastRecordType is logged before the exception itself, to
                    // show which kind of record was being handled when the insert failed.
                    LogUtil.Log(String.Format("Last record type: {0}", DataSvc.GetDataAccess().LastRecordType));
                    LogUtil.LogException(err);
                    // Clearing SaveFenvalixDBTransaction records that this save did not complete.
                    // The early return skips field content and media links, which would otherwise
                    // be written against a source row that does not exist.
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The new source citation could not be added to the database.",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                    return;
                }
            }
            else if (source.IsChanged)
            {
                // Updates the existing row keyed by source.SOURCEID. The same zero-to-null rule
                // for foreign keys and empty-string defaults for text fields apply as on insert.
                try
                {
                    // Unlike the insert path, UPDATEDBYID is taken from
                    // DataSvc.GetCurrentResearcher(), and CREATEDDATE is passed through unchanged,
                    // even if it is null.
                    DataAccess.SOURCE item = new DataAccess.SOURCE()
                    {
                        SOURCEID = source.SOURCEID,
                        ALTERNATEID = source.ALTERNATEID?? String.Empty,

                        SOURCETITLE = source.SOURCETITLE?? String.Empty,
                        SOURCELABEL = source.SOURCELABEL?? String.Empty,
                        SOURCEAUTHORID = (source.SOURCEAUTHORID == 0) ? null : source.SOURCEAUTHORID,
                        PUBLISHERID = (source.PUBLISHERID == 0) ? null : source.PUBLISHERID,
                        SOURCETEMPLATECODE = source.SOURCETEMPLATECODE,
                        REPOSITORYID = (source.REPOSITORYID == 0) ? null : source.REPOSITORYID,
                        ARTICLETITLE = source.ARTICLETITLE?? String.Empty,
                        COLLECTIONNAME = source.COLLECTIONNAME?? String.Empty,
                        WEBSITEOWNERID = (source.WEBSITEOWNERID == 0) ? null : source.WEBSITEOWNERID,
                        URL = source.URL?? String.Empty,
                        QUICKURL = source.QUICKURL?? String.Empty,
                        BULKCAPTURE = source.BULKCAPTURE?? String.Empty,
                        DETAILOVERRIDE = source.DETAILOVERRIDE?? String.Empty,
                        REMARKS = source.REMARKS?? String.Empty,
                        DISPLAYONEDIT = source.DISPLAYONEDIT,
                        ACCESSDATE = source.ACCESSDATE,
                        USERRATING = source.USERRATING,
                        MEDIATYPEID = (source.MEDIATYPEID == 0) ? null : source.MEDIATYPEID,
                        SOURCELOCATION = source.SOURCELOCATION?? String.Empty,
                        CREATEDBYID = source.CREATEDBYID,
                        CREATEDDATE = source.CREATEDDATE,
                        UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                    };
                    DataSvc.GetDataAccess().UpdateRecord(item);
                    // Gives the view model the update time that was just written. The fallback to
                    // the current UTC time only applies if the record's value is null.
                    source.UPDATEDDATE = item.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                }
                catch
                (Exception err)
                {
                    LogUtil.LogException(err);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The modified source citation is missing from the database.",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                    return;
                }
            }
            // These three steps run after the row exists, for both insert and update. Attach IDs
            // are set from SOURCEID before SaveMediaLinks runs, so the saved links carry this
            // source's ID.
            SaveSourceContent(source);
            UpdateMediaLinkAttachIDs(source.SOURCEID, source.SourceMediaLinks);
            SaveMediaLinks(source.SourceMediaLinks);
        }

        /// <summary>
        /// Deletes the SOURCE row first, then the source's media links, then its sync links of type
        /// ESyncType.Source. If any step throws, the later steps are skipped and the error is shown
        /// in a dialog.
        /// </summary>
        private void DeleteSourceData(SOURCEVM source)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteRecord<DataAccess.SOURCE>(source.SOURCEID);
                DeleteMediaLinks(source.SourceMediaLinks);
                ClearSyncLinks(source.SOURCEID, ESyncType.Source);
            }
            catch (Exception err)
            {
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("The source citation is missing from the database.",
                                                              "Contact Fenvalix support.",
                                                               err.Message,
                                                                true);
            }
        }

        /// <summary>
        /// Builds a pick list of all sources, sorted by and showing either SOURCELABEL (the
        /// default) or SOURCETITLE. A null SOURCEID is listed as ID 0.
        /// </summary>
        private ObservableCollection<IndexedNameListItem> SourceTitleList(bool useLabels=true)
        {
            // When the database is not ready, or building the list throws, an empty collection is
            // returned instead, so callers always get a non-null list.
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    if (useLabels)
                    {         
                        return new ObservableCollection<IndexedNameListItem>(
                            DataSvc.GetDataAccess().GetAllRecords<DataAccess.SOURCE>()
                                .OrderBy(item => item.SOURCELABEL)
                                .Select(s => new IndexedNameListItem()
                                {
                                    ID = s.SOURCEID ?? 0,
                                    Name = s.SOURCELABEL,
                                }).ToList()
                        );
                    }
                    else
                    {      
                        return new ObservableCollection<IndexedNameListItem>(
                            DataSvc.GetDataAccess().GetAllRecords<DataAccess.SOURCE>()
                                .OrderBy(item => item.SOURCETITLE)
                                .Select(s => new IndexedNameListItem()
                                {
                                    ID = s.SOURCEID ?? 0,
                                    Name = s.SOURCETITLE,
                                }).ToList()
                        );
                    }
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage(
                        "Error while generating the list of Sources.",
                        "Contact Fenvalix support.",
                        err.Message,
                        true);
                }
            }
            return new ObservableCollection<IndexedNameListItem>();
        }
        #endregion

        #region SourceFieldContent
        /// <summary>
        /// Returns the stored value for one field of a source, looked up by source ID and field
        /// description code. When sourceID is 0 or less, no query is made and a blank entry is
        /// returned with FIELDID 0, so saving it later inserts a new row.
        /// </summary>
        private SOURCEFIELDCONTENT GetSourceFieldContent(long sourceID, long fieldDescCode)
        {
            SOURCEFIELDCONTENT content = new SOURCEFIELDCONTENT()
            {
                FIELDID = 0,
                SOURCEID = sourceID,
                FIELDDESCCODE = fieldDescCode,
                FIELDVALUE = ""
            };
            if (sourceID > 0)
            {
                try
                {
                    DataAccess.SOURCEFIELDCONTENT item =
                        DataSvc.GetDataAccess().GetSourceFieldContentWithCode(sourceID, fieldDescCode);
                    content.FIELDID = item.FIELDID ?? 0;
                    content.SOURCEID = item.SOURCEID;
                    content.FIELDDESCCODE = item.FIELDDESCCODE;
                    content.FIELDVALUE = item.FIELDVALUE;
                }
                catch
                (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("Selected source field is missing from the database",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                    // SOURCEID is reset to 0 on failure, so the returned object no longer refers
                    // to the requested source. If the exception came after some fields were
                    // copied, those partly copied values stay.
                    content.SOURCEID = 0;
                }
            }
            return content;
        }

        /// <summary>
        /// Converts the value to text with ObjectToText, then copies it onto the current source
        /// only when the info type is the source title or source label. Any other info type code,
        /// or a null CurrentSourceVM, leaves the view model unchanged.
        /// </summary>
        public void PostToSourceModel(long infoTypeCode, object value, EInfoValueType valueType)
        {
            string outputValue = ObjectToText(value, valueType);

            if (CurrentSourceVM != null)
            {
                // source title
                if (infoTypeCode == Constants.SOURCE_TITLE_INFOTYPECODE)
                    CurrentSourceVM.SOURCETITLE = outputValue;
                // source label
                else if (infoTypeCode == Constants.SOURCE_LABEL_INFOTYPECODE)
                    CurrentSourceVM.SOURCELABEL = outputValue;
            }
        }

        /// <summary>
        /// Inserts a new field content row and stores the new ID on the model. It returns that ID,
        /// or 0 if the insert fails.
        /// </summary>
        private long? InsertSourceFieldContent(SOURCEFIELDCONTENT model)
        {
            try
            {
                DataAccess.SOURCEFIELDCONTENT item = new DataAccess.SOURCEFIELDCONTENT()
                {
                    // SOURCE_ID
                    SOURCEID = model.SOURCEID,
                    // NOTE_FIELD_DESC_CODE
                    FIELDDESCCODE = model.FIELDDESCCODE,
                    // FIELD_VALUE
                    FIELDVALUE = model.FIELDVALUE
                };
                model.FIELDID = DataSvc.GetDataAccess().InsertRecord(item);
            }
            catch (Exception err)
            {
                LogUtil.Log(String.Format("Last record type: {0}", DataSvc.GetDataAccess().LastRecordType));
                // The dialog text is the outer exception message followed by the inner exception
                // message on a new line, when an inner message exists. For example, an outer
                // message A with inner message B is shown as A, a newline, then B.
                string innerErr = err.Message;
                if (err.InnerException != null && !String.IsNullOrEmpty(err.InnerException.Message))
                    innerErr += (Environment.NewLine + err.InnerException.Message);
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("The new source field could not be added to the database.",
                                                             "Contact Fenvalix support.",
                                                              innerErr,
                                                              true);
                // On failure, 0 is returned and model.FIELDID is not changed.
                return 0;
            }
            return model.FIELDID;
        }

        /// <summary>
        /// Returns the field's ID after saving. A FIELDID of 0 or less is inserted through
        /// InsertSourceFieldContent. An existing field is updated only if IsChanged. An unchanged
        /// existing field returns its current FIELDID without a database call. A failed update
        /// returns 0.
        /// </summary>
        private long? SaveSourceFieldContent(SOURCEFIELDCONTENTVM model)
        {
            if (model.FIELDID <= 0)
            {
                return InsertSourceFieldContent(model.Model);
            }
            else if (model.IsChanged)
            {
                try
                {
                    DataAccess.SOURCEFIELDCONTENT item = new DataAccess.SOURCEFIELDCONTENT()
                    {
                        // FIELD_ID
                        FIELDID = model.FIELDID,
                        // SOURCE_ID
                        SOURCEID = model.SOURCEID,
                        // NOTE_FIELD_DESC_CODE
                        FIELDDESCCODE = model.FIELDDESCCODE,
                        // FIELD_VALUE
                        FIELDVALUE = model.FIELDVALUE
                    };
                    DataSvc.GetDataAccess().UpdateRecord(item);
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("The source field content is missing from the database.",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                    return 0;
                }
            }
            return model.FIELDID;
        }

        /// <summary>
        /// Deletes one field content row by its FIELDID. Errors are logged and shown, not rethrown.
        /// </summary>
        private void DeleteSourceFieldContent(long fieldID)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteRecord<DataAccess.SOURCEFIELDCONTENT>(fieldID);
            }
            catch (Exception err)
            {
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("The source field is missing from the database.",
                                                             "Contact Fenvalix support.",
                                                              err.Message,
                                                              true);
            }
        }
        #endregion

        #region Source Template support

        /// <summary>
        /// Lists all source templates sorted by name for selection. The item ID is
        /// SOURCETEMPLATECODE, not the row ID. There is no database-ready check and no error
        /// handling here.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetSourceTemplatesList()
        {
            return new ObservableCollection<IndexedNameListItem>(
                DataSvc.GetDataAccess().GetAllRecords<DataAccess.SOURCETEMPLATE>()
                       .OrderBy(item => item.SOURCETEMPLATENAME)
                       .Select(cT => new IndexedNameListItem()
                       {
                           ID = cT.SOURCETEMPLATECODE,
                           Name = cT.SOURCETEMPLATENAME,
                       })
                       .ToList()
            );
        }

        /// <summary>
        /// Reads the stored SOURCE row and returns its template code. Returns null if the lookup
        /// throws, including when no row matches and the property access fails.
        /// </summary>
        private long? GetSourceTemplateCode(long sourceID)
        {
            try
            {
                return DataSvc.GetDataAccess().GetRecord<DataAccess.SOURCE>(sourceID).SOURCETEMPLATECODE;
            }
            catch (Exception err)
            {
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("Selected source citation is missing from the database",
                                                             "Contact Fenvalix support.",
                                                              err.Message,
                                                              true);
                return null;
            }
        }

        /// <summary>
        /// Returns the template with the given code, or a blank template when the code is 0 or
        /// less. A blank template has ID 0 and a freshly generated SOURCETEMPLATECODE from
        /// UniqueID.NewID(). Because its ID is 0, SaveSourceTemplate treats it as an insert.
        /// </summary>
        public SOURCETEMPLATE GetSourceTemplate(long sourceTemplateCode)
        {
            SOURCETEMPLATE sourceTemplate = new SOURCETEMPLATE()
            {
                ID = 0,
                SOURCETEMPLATECODE = UniqueID.NewID(),
                SOURCETEMPLATENAME = "",
                DESCRIPTION = "",
                MAINTEMPLATE = "",
                SOURCEDETAILTEMPLATE = "",
                BIBLIOTEMPLATE = "",
                REPORTCITATIONTEMPLATE = "",
                SOURCETYPECODE = 0,
                CATEGORYCODE = 0,
                CATEGORYFORMCODE = 0,
                UPDATEDDATE = DateTime.Now.ToUniversalTime(),
            };
            // Template codes are compared as positive values. Only a code above 0 triggers a
            // database lookup.
            if (sourceTemplateCode > 0)
            {
                try
                {
                    DataAccess.SOURCETEMPLATE item = DataSvc.GetDataAccess().GetSourceTemplateByCode(sourceTemplateCode);
                    sourceTemplate.ID = item.ID ?? 0;
                    sourceTemplate.SOURCETEMPLATECODE = item.SOURCETEMPLATECODE;
                    sourceTemplate.SOURCETEMPLATENAME = item.SOURCETEMPLATENAME;
                    sourceTemplate.DESCRIPTION = item.DESCRIPTION;
                    sourceTemplate.MAINTEMPLATE = item.MAINTEMPLATE;
                    sourceTemplate.SOURCEDETAILTEMPLATE = item.SOURCEDETAILTEMPLATE;
                    sourceTemplate.BIBLIOTEMPLATE = item.BIBLIOTEMPLATE;
                    sourceTemplate.REPORTCITATIONTEMPLATE = item.REPORTCITATIONTEMPLATE;
                    sourceTemplate.SOURCETYPECODE = item.SOURCETYPECODE;
                    sourceTemplate.CATEGORYCODE = item.CATEGORYCODE;
                    sourceTemplate.CATEGORYFORMCODE = item.CATEGORYFORMCODE;
                    sourceTemplate.UPDATEDDATE = item.UPDATEDDATE;
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("Selected source template is missing from the database",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                    // On failure the template code is set to 0, so callers can tell that the
                    // lookup failed apart from a new blank template, which has a non-zero
                    // generated code.
                    sourceTemplate.SOURCETEMPLATECODE = 0;
                }
            }
            return sourceTemplate;
        }

        /// <summary>
        /// Inserts the template with the code already on the model. UPDATEDDATE is set to the
        /// current UTC time, not the model's value.
        /// </summary>
        private void InsertSourceTemplate(SOURCETEMPLATE model)
        {
            try
            {
                DataAccess.SOURCETEMPLATE item = new DataAccess.SOURCETEMPLATE
                {
                    SOURCETEMPLATECODE = model.SOURCETEMPLATECODE,
                    SOURCETEMPLATENAME = model.SOURCETEMPLATENAME,
                    DESCRIPTION = model.DESCRIPTION,
                    MAINTEMPLATE = model.MAINTEMPLATE,
                    SOURCEDETAILTEMPLATE = model.SOURCEDETAILTEMPLATE,
                    BIBLIOTEMPLATE = model.BIBLIOTEMPLATE,
                    REPORTCITATIONTEMPLATE = model.REPORTCITATIONTEMPLATE,
                    SOURCETYPECODE = model.SOURCETYPECODE,
                    CATEGORYCODE = model.CATEGORYCODE,
                    CATEGORYFORMCODE = model.CATEGORYFORMCODE,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };
                // The new row ID is written back to the model. A later SaveSourceTemplate on the
                // same object then sees ID above 0 and updates instead of inserting again. If the
                // insert fails, the ID is left as it was.
                model.ID = DataSvc.GetDataAccess().InsertRecord(item);
            }
            catch
            (Exception err)
            {
                string innerErr = err.Message;
                if (err.InnerException != null && !String.IsNullOrEmpty(err.InnerException.Message))
                    innerErr += (Environment.NewLine + err.InnerException.Message);
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("The new Source Template could not be added to the database.",
                                                             "Contact Fenvalix support.",
                                                              innerErr,
                                                              true);
            }
        }

        /// <summary>
        /// Inserts when ID is 0 or less. Otherwise it updates by ID only if IsChanged is true,
        /// stamping the current UTC time. Failures are reported through a dialog and do not stop
        /// the caller.
        /// </summary>
        private void SaveSourceTemplate(SOURCETEMPLATEVM sourceTemplate)
        {
            if (sourceTemplate.ID <= 0)
            {
                InsertSourceTemplate(sourceTemplate.Model);
            }
            else if (sourceTemplate.IsChanged)
            {
                try
                {
                    DataAccess.SOURCETEMPLATE item = new DataAccess.SOURCETEMPLATE()
                    {
                        ID = sourceTemplate.ID,
                        SOURCETEMPLATECODE = sourceTemplate.SOURCETEMPLATECODE,
                        SOURCETEMPLATENAME = sourceTemplate.SOURCETEMPLATENAME,
                        DESCRIPTION = sourceTemplate.DESCRIPTION,
                        MAINTEMPLATE = sourceTemplate.MAINTEMPLATE,
                        SOURCEDETAILTEMPLATE = sourceTemplate.SOURCEDETAILTEMPLATE,
                        BIBLIOTEMPLATE = sourceTemplate.BIBLIOTEMPLATE,
                        REPORTCITATIONTEMPLATE = sourceTemplate.REPORTCITATIONTEMPLATE,
                        SOURCETYPECODE = sourceTemplate.SOURCETYPECODE,
                        CATEGORYCODE = sourceTemplate.CATEGORYCODE,
                        CATEGORYFORMCODE = sourceTemplate.CATEGORYFORMCODE,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord(item);
                }
                catch (Exception err)

                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("The SourceType record is missing from the database.",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                }
            }
        }

        /// <summary>
        /// Deletes by template code, not by row ID. This matches the code SaveSourceTemplates
        /// passes from each removed item.
        /// </summary>
        private void DeleteSourceTemplate(long sourceTemplateCode)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteSourceTemplateByCode(sourceTemplateCode);
            }
            catch (Exception err)
            {
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("The Source Template record is missing from the database.",
                                                             "Contact Fenvalix support.",
                                                              err.Message,
                                                              true);
            }
        }

        /// <summary>
        /// Loads every template, sorted by name, into a new tracked model for editing. When the
        /// query returns no rows, the model is built with an empty list. The data is enumerated
        /// once for Count() and again for Select.
        /// </summary>
        public SourceTemplatesModelVM GetSourceTemplates()
        {
            List<SOURCETEMPLATE> templateList = new List<SOURCETEMPLATE>();
            var data = DataSvc.GetDataAccess().GetAllRecords<DataAccess.SOURCETEMPLATE>().OrderBy(item => item.SOURCETEMPLATENAME);
            if (data != null && data.Count() > 0)
            {
                templateList = data.Select(s => new SOURCETEMPLATE()
                {
                    ID = s.ID ?? 0,
                    SOURCETEMPLATECODE = s.SOURCETEMPLATECODE,
                    SOURCETEMPLATENAME = s.SOURCETEMPLATENAME,
                    DESCRIPTION = s.DESCRIPTION,
                    MAINTEMPLATE = s.MAINTEMPLATE,
                    SOURCEDETAILTEMPLATE = s.SOURCEDETAILTEMPLATE,
                    BIBLIOTEMPLATE = s.BIBLIOTEMPLATE,
                    REPORTCITATIONTEMPLATE = s.REPORTCITATIONTEMPLATE,
                    SOURCETYPECODE = s.SOURCETYPECODE,
                    CATEGORYCODE = s.CATEGORYCODE,
                    CATEGORYFORMCODE = s.CATEGORYFORMCODE,
                    UPDATEDDATE = s.UPDATEDDATE
                }).ToList();
            }

            return new SourceTemplatesModelVM(new SourceTemplatesModel()
            {
                SourceTemplates = templateList,
            });
        }

        /// <summary>
        /// Saves the edits tracked by the templates collection in this order: removed items, then
        /// added items, then modified items. AcceptChanges runs whether or not anything changed, so
        /// the next save sees only edits made after this call.
        /// </summary>
        public void SaveSourceTemplates(SourceTemplatesModelVM sourceTemplatesModel)
        {
            if (sourceTemplatesModel.SourceTemplates.IsChanged)
            {
                // The removed items are copied into a list before the loop, so the deletes run
                // over a fixed snapshot even if the tracked collection changes meanwhile.
                var itemsCopy = sourceTemplatesModel.SourceTemplates.RemovedItems.ToList();
                foreach (SOURCETEMPLATEVM sourceTemplate in itemsCopy)
                {
                    DeleteSourceTemplate(sourceTemplate.Model.SOURCETEMPLATECODE);
                }

                // Added items have ID 0 or less, so SaveSourceTemplate inserts them. Modified
                // items have an existing ID and are updated.
                foreach (SOURCETEMPLATEVM sourceTemplate in sourceTemplatesModel.SourceTemplates.AddedItems)
                {
                    SaveSourceTemplate(sourceTemplate);
                }
                foreach (SOURCETEMPLATEVM sourceTemplate in sourceTemplatesModel.SourceTemplates.ModifiedItems)
                {
                    SaveSourceTemplate(sourceTemplate);
                }
            }
            // Errors inside the delete and save calls are caught there, so this line still runs
            // after a failure. After that, the failed item is no longer tracked as a pending
            // change.
            sourceTemplatesModel.AcceptChanges();
        }

        #endregion

        #region Source Category

        /// <summary>
        /// Returns the category with the given code, or a blank category when the code is 0 or
        /// less. A blank category has ID 0, an empty name and a newly generated CATEGORYCODE.
        /// </summary>
        public SOURCECATEGORYLOOKUP GetSourceCategory(long categoryCode)
        {
            SOURCECATEGORYLOOKUP category = new SOURCECATEGORYLOOKUP()
            {
                ID = 0,
                CATEGORYCODE = UniqueID.NewID(),
                CATEGORY = "",
                UPDATEDDATE = DateTime.Now.ToUniversalTime(),

            };
            if (categoryCode > 0)
            {
                try
                {
                    DataAccess.SOURCECATEGORYLOOKUP item = DataSvc.GetDataAccess().GetSourceCatLookupByCode(categoryCode);
                    category.ID = item.ID ?? 0;
                    category.CATEGORYCODE = item.CATEGORYCODE;
                    category.CATEGORY = item.CATEGORY;
                    category.UPDATEDDATE = item.UPDATEDDATE;
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("Selected category is missing from the database",
                                                                 "Contact Fenvalix support.",
                                                                  err.Message,
                                                                  true);
                    // CATEGORYCODE is reset to 0 on failure. This separates a failed lookup from a
                    // blank category, which carries a generated code.
                    category.CATEGORYCODE = 0;
                }
            }
            return category;
        }

        #endregion
    }

}
