/*
 * Writes a document and everything tied to it to the database, and answers lookup questions used
 * by editing and export. SaveDocumentModel runs the save in a fixed order: it commits grid edits,
 * saves the source through SaveSourceModel when needed, saves media, and picks the primary and
 * display-on-edit media. It then inserts the document through InsertDocumentRec or updates it
 * through UpdateDocumentRec, and saves common content, subjects, media links, events and families.
 * Most failures are logged, shown in a dialog and recorded by setting the DB-transaction flag to
 * false, without rethrowing, so callers keep running. The remaining methods delete a document with
 * its media and sync links, build content lists, and round-trip custom grid settings through
 * CUSTOMCOLUMNS. The name and sex column lookups cache values read from page 0 of the details
 * layout.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using FenvalixDataAccess = Fenvalix.DataAccess;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Saves a source and its repository. Exceptions are caught here and not rethrown, so
        /// SaveDocumentModel carries on with whatever SOURCEID the source ends up holding.
        /// </summary>
        internal void SaveSourceModel(SOURCEVM sourceVM)
        {
            try
            {
                // The template library keeps one active source field set, so it is swapped to this
                // source's template before the content is read out.
                if (sourceVM.SOURCETEMPLATECODE != _TemplateLib.SourceTemplateCode())
                {
                    _TemplateLib.ResetSourceFieldSet(sourceVM.SOURCETEMPLATECODE);
                }
                
                // Copies edited grid values into the source's first content record; the
                // accept-changes calls below assume that record exists at index 0.
                UnloadSourceContent(sourceVM);

                // accept the changes of the source content record and collection
                ((ExpandoVM)sourceVM.SourceContent.Records[0]).AcceptChanges();
                sourceVM.SourceContent.Records.AcceptChanges();

                // save the source record values
                UpdateSourceRecordData(sourceVM);

                // The database write is skipped when no source column changed after the content
                // was merged in.
                if (sourceVM.IsChanged)
                {
                    // Updated-by and updated-date are filled in only when they are missing, so
                    // values already set by the caller are kept.
                    if (sourceVM.UPDATEDBYID == null)
                    {
                        sourceVM.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                    }
                    if( sourceVM.UPDATEDDATE == null)
                    {
                        sourceVM.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                    }

                    // don't save Repository id if empty
                    if (sourceVM.REPOSITORYID == 0)
                    {
                        // The source is saved with null for the repository when the id is 0.
                        // SaveDocumentModel restores 0 when the original was 0, and the two steps
                        // meet here.
                        sourceVM.REPOSITORYID = null;
                    }

                    // The repository must be saved first so that its id exists before it is copied
                    // onto the source; its flags are cleared only after the copy.
                    if(sourceVM.Repository.IsChanged)
                    {
                        SaveRepository(sourceVM.Repository);
                        sourceVM.REPOSITORYID = sourceVM.Repository.REPOSITORYID;
                        sourceVM.Repository.AcceptChanges();
                    }
                    
                    SaveSource(sourceVM);
                }
            }
            catch (Exception ex)
            {
                // The DB-transaction flag is set to false so the caller can tell the save did not
                // complete, even though no exception leaves this method.
                LogUtil.LogException(ex);
                SaveFenvalixDBTransaction = false;

                DataSvc.DialogService().ShowExceptionMessage("Unable to save source information to the database.", "Contact Fenvalix support.",
                    ex.Message);
            }
        }

        /// <summary>
        /// Order matters here: the grids and places are committed, then the source is saved, then
        /// media, and only then the document row. The document row must be written before the child
        /// rows because they need its DocumentID. When forcePrimaryMedia is true, an existing
        /// PRIMARYMEDIAID is kept if no media qualifies as primary.
        /// </summary>
        internal void SaveDocumentModel(DocumentDataModelVM document, bool forcePrimaryMedia = false)
        {
            // ensure any commonContent values that were edited are committed to this latest (in-memory) version of the grid
            UnloadCommonContent(document);

            // update document admin places
            UpdateDocAdminPlaces(document);

            // Runs after the places are updated, so the common data is read from the place values
            // that were just set.
            UpdateDocumentCommonData(document);

            document.CommonContent.Records.AcceptChanges();

            // keep 0 rather than null where the original value was 0
            if (document.SOURCE.REPOSITORYIDIsChanged && document.SOURCE.REPOSITORYID == null &&
                document.SOURCE.REPOSITORYIDOriginalValue == 0)
            {
                document.SOURCE.REPOSITORYID = 0;
            }

            // The same 0-versus-null rule applies to the user rating. For example, an original
            // rating of 0 that is cleared to null is stored as 0 again.
            if (document.SOURCE.USERRATINGIsChanged && document.SOURCE.USERRATING == null &&
                document.SOURCE.USERRATINGOriginalValue == 0)
            {
                document.SOURCE.USERRATING = 0;
            }

            // ignore source changes with no changes
            if (document.SOURCE.IsChanged
                || ((ExpandoVM)document.SOURCE.SourceContent.Records[0]).IsChanged)
            {
                // SaveSourceModel decides on its own whether to write. This branch only limits the
                // call to sources with edits in the columns or in the content record.
                SaveSourceModel(document.SOURCE);
                
                document.SOURCEID = document.SOURCE.SOURCEID;

                // A SOURCEID of -1 marks a source with no saved row, and the document stores null
                // for it instead.
                if (document.SOURCEID == -1)
                {
                    document.SOURCEID = null;
                }

                document.SOURCE.AcceptChanges();
            }
            else if( document.SOURCE.SOURCEID == -1)
            {
                // The document also gets null when the source is unchanged but still holds the -1
                // marker.
                document.SOURCEID = null;
            }

            // StepName is updated before each stage, so the error dialog can tell which stage
            // threw.
            string StepName = "";

            // save media changes (insert or reference existing or delete)
            StepName = "While saving media changes";
            SaveMediaChanges(document.MediaLinks);

            // update document.primarymediaid if any media link folder is the selected one
            long? primaryMedia = null;
            long? displayOnEdit = null;

            // A link counts only when it is not null and has media. If several links are primary
            // or display-on-edit, the last one in the list wins, because each match overwrites the
            // variable.
            foreach (MediaLinkModelVM mediaLink in document.MediaLinks)
            {
                if ((mediaLink != null) && mediaLink.IsPrimary && (mediaLink.Media != null))
                {
                    // An existing primary media (id of 0 or more) on an edited link is checked for
                    // owners. When GetMediaUseByID returns null or an empty list, its id is set to
                    // -1 and the media is saved again, and the id read afterwards is whatever
                    // SaveMedia leaves on it.
                    if (mediaLink.Media.MEDIAID > -1 && mediaLink.IsChanged)
                    {
                        List<MediaOwnerListModel> list = DataSvc.GetDataAccess().GetMediaUseByID(mediaLink.Media.MEDIAID);
                        if (list == null || list.Count == 0)
                        {
                            mediaLink.Media.MEDIAID = -1;
                            SaveMedia(mediaLink.Media, true);
                        }
                    }

                    primaryMedia = mediaLink.Media.MEDIAID;
                }

                if ((mediaLink != null) && mediaLink.DisplayOnEdit)
                {
                    if (mediaLink.Media != null)
                    {
                        // Media that has not been saved yet (negative id) is saved first, and its
                        // new id is copied onto the link record so that the link refers to a real
                        // row.
                        if (mediaLink.Media.MEDIAID < 0)
                        {
                            SaveMedia(mediaLink.Media, true);
                            mediaLink.MediaLink.MEDIAID = mediaLink.Media.MEDIAID;
                        }
                        displayOnEdit = mediaLink.Media.MEDIAID;
                    }
                }

            }

            // if no media is marked as primary, default primary is the first thumb in list, if any remain
            if ((document.MediaLinks.Count > 0) && (primaryMedia == null) && (document.MediaLinks[0].Media != null))
            {
                // Example: three links, none marked primary, the first with media id 42. The
                // primary becomes 42, and the first link's IsPrimary flag is set so the UI
                // matches.
                primaryMedia = document.MediaLinks[0].Media.MEDIAID;
                document.MediaLinks[0].IsPrimary = true;
            }

            if (forcePrimaryMedia == false)
            {
                // Without forcing, the result is assigned even when it is null, which clears the
                // document's primary media when no link qualifies.
                document.PRIMARYMEDIAID = primaryMedia;
            }
            else
            {
                // With forcing, a null result leaves the existing PRIMARYMEDIAID untouched.
                if (primaryMedia != null)
                {
                    document.PRIMARYMEDIAID = primaryMedia;
                }
            }

            // update the filepath property with the first primary media's filename
            UpdateFilePath(document);

            // Always overwritten, so the field becomes null when no link with media is flagged
            // DisplayOnEdit.
            document.DISPLAYONEDIT = displayOnEdit;

            DocumentDataModel docModel = document.Model;
            // The document is inserted when it has no positive DocumentID, or when V3DocID is
            // positive. In that case the row is inserted under that id even if DocumentID is
            // already set.
            if ((docModel.DocumentID <= 0) || (document.V3DocID > 0))
            {
                // Event type codes of 0 or less, and negative source ids, mean no value and are
                // stored as null.
                if (docModel.EVENTTYPECODE <= 0)
                {
                    docModel.EVENTTYPECODE = null;
                }
                if (docModel.SOURCEID < 0)
                {
                    docModel.SOURCEID = null;
                }

                StepName = "While inserting document record";
                try
                {
                    // InsertDocumentRec writes the new id back into docModel.DocumentID, and every
                    // step below relies on it.
                    InsertDocumentRec(document);

                    // update a new ATMDOCUMENTID columns in db to this new document's id
                    UpdateATMDocumentID( EAssertedTargetClass.Events, docModel.DocumentID );

                    // The same id update runs for events, families and groups, in that order,
                    // right after the insert and before the child rows are saved.
                    UpdateATMDocumentID( EAssertedTargetClass.Families, docModel.DocumentID );

                    UpdateATMDocumentID( EAssertedTargetClass.Groups, docModel.DocumentID );
                         
                    StepName = "While saving common content";
                    SaveCommonContent(document);

                    StepName = "While saving subject-document fields";
                    SaveDocSubjects(document);

                    // document content record duplicated in memory after insert.
                    document.DetailContent.Records.AcceptChanges();

                    StepName = "While saving media links";
                    // The attach ids on the links are set to this document's id before
                    // SaveMediaLinks writes them, so new links point to the right document.
                    UpdateMediaLinkAttachIDs(document.DocumentID, document.MediaLinks);
                    SaveMediaLinks(document.MediaLinks);

                    StepName = "While saving events";
                    SaveDocEvents(document);

                    StepName = "While saving families";
                    SaveDocFamilies(document);

                }
                catch (Exception ex)
                {
                    // A failure stops the remaining steps, but rows written before it stay in
                    // place. StepName in the message tells how far the save got.
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;

                    DataSvc.DialogService().ShowExceptionMessage(String.Format("The new Document could not be added to the database ({0}).", StepName), "Contact Fenvalix support.",
                        ex.Message);
                }
            }
            else //doc inserted
            {
                // An existing document with no changes in its own flags skips every write below,
                // including common content, subjects, media links, events and families.
                if (document.IsChanged)
                {
                    try
                    {
                        StepName = "While saving the current document record values";
                        // The row is updated first, then the child rows are saved in the same
                        // order as for an insert.
                        UpdateDocumentRec(document);

                        StepName = "While saving common content";
                        SaveCommonContent(document);

                        StepName = "While saving subject-document fields";
                        SaveDocSubjects(document);

                        StepName = "While saving media links";

                        UpdateMediaLinkAttachIDs(document.DocumentID, document.MediaLinks);
                        SaveMediaLinks(document.MediaLinks);

                        StepName = "While saving events";
                        SaveDocEvents(document);

                        StepName = "While saving families";
                        SaveDocFamilies(document);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        SaveFenvalixDBTransaction = false;

                        DataSvc.DialogService().ShowExceptionMessage(String.Format("The modified Document could not be saved ({0}).", StepName), "Contact Fenvalix support.",
                            ex.Message);
                    }
                }
            }

            // This runs even when a step above failed and only the dialog was shown, so the
            // in-memory change flags are cleared either way; SaveFenvalixDBTransaction records the
            // failure.
            document.AcceptChanges();
        } 

        /// <summary>
        /// Maps the view model onto a data-access DOCUMENT row and inserts it. The id returned by
        /// the data layer becomes the model's DocumentID.
        /// </summary>
        internal void InsertDocumentRec(DocumentDataModelVM document)
        {
            DocumentDataModel docModel = document.Model;

            // DOCUMENTID is null unless V3DocID is positive, so the data layer picks the id. With
            // a positive V3DocID, that value is used as the id.
            FenvalixDataAccess.DOCUMENT doc = new FenvalixDataAccess.DOCUMENT
            {
                DOCUMENTID = document.V3DocID <= 0 ? null : document.V3DocID,
                TEMPLATECODE = docModel.TEMPLATECODE,
                SOURCEID = docModel.SOURCEID,
                DESCRIPTION = docModel.DESCRIPTION,
                USERFILEID = docModel.USERFILEID,
                YEAR = docModel.YEAR,
                MONTH = docModel.MONTH,
                DAY = docModel.DAY,
                SORTDATE = !document.DAYIsChanged
                       && !document.MONTHIsChanged
                       && !document.YEARIsChanged
                           ? docModel.SORTDATE
                           : GetSortDate3(docModel.DAY, docModel.MONTH ?? 0, docModel.YEAR),
                EVENTTYPECODE = (docModel.EVENTTYPECODE == 0) ? null : docModel.EVENTTYPECODE,
                SUBEVENTID = docModel.SUBEVENTID,
                ADM0PLACEPARTID = docModel.ADM0PLACEPARTID,
                ADM1PLACEPARTID = docModel.ADM1PLACEPARTID,
                ADM2PLACEPARTID = docModel.ADM2PLACEPARTID,
                ADM3PLACEPARTID = docModel.ADM3PLACEPARTID,
                ADM4PLACEPARTID = docModel.ADM4PLACEPARTID,
                ADM5PLACEPARTID = docModel.ADM5PLACEPARTID,
                PRIMARYMEDIAID = docModel.PRIMARYMEDIAID,
                DISPLAYONEDIT = docModel.DISPLAYONEDIT,
                REMARKS = docModel.REMARKS,
                AUTHORED = docModel.AUTHORED,
                ORIGINALITY = docModel.ORIGINALITY,
                VENUENAME1ID = docModel.VENUENAME1ID,
                VENUENAME2ID = docModel.VENUENAME2ID,
                PLACESUMMARY = docModel.PLACESUMMARY,
                PLACESUMMARYLOCKED = docModel.PLACESUMMARYLOCKED,
                PLACELATITUDE = docModel.PLACELATITUDE,
                PLACELONGITUDE = docModel.PLACELONGITUDE,
                USERFIELD1 = docModel.USERFIELD1,
                USERFIELD2 = docModel.USERFIELD2,
                SUBJECT = docModel.SUBJECT,
                INFORMANT = docModel.INFORMANT,
                RECIPIENT = docModel.RECIPIENT,
                FILEPATH = docModel.FILEPATH,
                CUSTOMCOLUMNS = docModel.CUSTOMCOLUMNS,
                ACCESSDATE = docModel.ACCESSDATE,
                USERRATING = docModel.USERRATING,
                URL = docModel.URL,
                CREATEDBYID = docModel.CREATEDBYID,
                CREATEDDATE = docModel.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = docModel.UPDATEDBYID,
                UPDATEDDATE = docModel.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()
            };

            docModel.DocumentID = DataSvc.GetDataAccess().InsertRecord<FenvalixDataAccess.DOCUMENT>(doc);

            // changes by dataaccess layer need to be updated in the model
            docModel.CREATEDDATE = doc.CREATEDDATE;
            // The dates may have been defaulted to the current UTC time in the initializer, and
            // copying them back keeps the model equal to the row.
            docModel.UPDATEDDATE = doc.UPDATEDDATE;
        }

        /// <summary>
        /// Returns true only when the target is a birth, marriage or death event, the document's
        /// event type equals it, and the target is a main event.
        /// </summary>
        public bool IsPrimeSource(DocumentDataModelVM document, AssertedTargetModelVM evt)
        {
            long? eventTypeCode;

            eventTypeCode = document.EVENTTYPECODE;
            // A missing target type becomes 0, which matches none of the three event types, so the
            // result is false.
            long? targetTypeCode = evt.TargetTypeCode ?? 0;
            // The target counts as main unless IsMainEvent equals false.
            bool isMainEvent = (evt.IsMainEvent == false) ? false : true;

            if ((targetTypeCode == EMasterEventType.BirthEvents) ||
                (targetTypeCode == EMasterEventType.MarriageEvents) ||
                (targetTypeCode == EMasterEventType.DeathEvents))
            {
                if (eventTypeCode != null && eventTypeCode == targetTypeCode
                    && isMainEvent == true)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Builds a full DOCUMENT row from the model and updates it by DocumentID, so every column
        /// is written, not just the changed ones.
        /// </summary>
        internal void UpdateDocumentRec(DocumentDataModelVM document)
        {
            DocumentDataModel docModel = document.Model;

            // The sort date is recomputed only when day, month or year changed, and a null month
            // is passed as 0. Unlike on insert, a SUBEVENTID of 0 is also stored as null.
            FenvalixDataAccess.DOCUMENT doc = new FenvalixDataAccess.DOCUMENT
            {
                DOCUMENTID = docModel.DocumentID,
                TEMPLATECODE = docModel.TEMPLATECODE,
                SOURCEID = docModel.SOURCEID,
                DESCRIPTION = docModel.DESCRIPTION,
                USERFILEID = docModel.USERFILEID,
                YEAR = docModel.YEAR,
                MONTH = docModel.MONTH,
                DAY = docModel.DAY,
                SORTDATE = !document.DAYIsChanged
                       && !document.MONTHIsChanged
                       && !document.YEARIsChanged
                           ? docModel.SORTDATE
                           : GetSortDate3(docModel.DAY, docModel.MONTH ?? 0, docModel.YEAR),
                EVENTTYPECODE = (docModel.EVENTTYPECODE == 0) ? null : docModel.EVENTTYPECODE,
                SUBEVENTID = (docModel.SUBEVENTID == 0) ? null : docModel.SUBEVENTID,
                ADM0PLACEPARTID = docModel.ADM0PLACEPARTID,
                ADM1PLACEPARTID = docModel.ADM1PLACEPARTID,
                ADM2PLACEPARTID = docModel.ADM2PLACEPARTID,
                ADM3PLACEPARTID = docModel.ADM3PLACEPARTID,
                ADM4PLACEPARTID = docModel.ADM4PLACEPARTID,
                ADM5PLACEPARTID = docModel.ADM5PLACEPARTID,
                PRIMARYMEDIAID = docModel.PRIMARYMEDIAID,
                DISPLAYONEDIT = docModel.DISPLAYONEDIT,
                REMARKS = docModel.REMARKS,
                AUTHORED = docModel.AUTHORED,
                ORIGINALITY = docModel.ORIGINALITY,
                VENUENAME1ID = docModel.VENUENAME1ID,
                VENUENAME2ID = docModel.VENUENAME2ID,
                PLACESUMMARY = docModel.PLACESUMMARY,
                PLACESUMMARYLOCKED = docModel.PLACESUMMARYLOCKED,
                PLACELATITUDE = docModel.PLACELATITUDE,
                PLACELONGITUDE = docModel.PLACELONGITUDE,
                USERFIELD1 = docModel.USERFIELD1,
                USERFIELD2 = docModel.USERFIELD2,
                SUBJECT = docModel.SUBJECT,
                INFORMANT = docModel.INFORMANT,
                RECIPIENT = docModel.RECIPIENT,
                FILEPATH = docModel.FILEPATH,
                ACCESSDATE = docModel.ACCESSDATE,
                USERRATING = docModel.USERRATING,
                URL = docModel.URL,
                CUSTOMCOLUMNS = docModel.CUSTOMCOLUMNS,
                CREATEDBYID = docModel.CREATEDBYID,
                CREATEDDATE = docModel.CREATEDDATE,
                UPDATEDBYID = docModel.UPDATEDBYID,
                UPDATEDDATE = docModel.UPDATEDDATE
            };

            if (doc == null)
            {
                LogUtil.Log("Document Record not available", ELogPriority.Information);
            }

            DataSvc.GetDataAccess().UpdateRecord<FenvalixDataAccess.DOCUMENT>(doc);
        }


        /// <summary>
        /// Loads the document first to get its media links. It returns without doing anything when
        /// the id cannot be loaded.
        /// </summary>
        private void DeleteDocumentModel(long docId)
        {
            DocumentDataModelVM documentVM = GetDocumentModel(null, docId);

            if (documentVM == null)
            {
                return;
            }

            try
            {
                // When this delete throws, the error is logged and shown, and the media links and
                // sync links below are still removed.
                DataSvc.GetDataAccess().DeleteRecord<FenvalixDataAccess.DOCUMENT>(docId);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                SaveFenvalixDBTransaction = false;

                DataSvc.DialogService().ShowExceptionMessage("The Document to be deleted is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.",
                    ex.Message);
            }

            DeleteMediaLinks(documentVM.MediaLinks);

            // Clears the sync links recorded for this id as a document.
            ClearSyncLinks(docId, ESyncType.Document);
        }

        /// <summary>
        /// Deletes the link record of each item; the media rows themselves are left alone here. A
        /// null collection is ignored.
        /// </summary>
        public void DeleteMediaLinks(ChangeTrackingCollection<MediaLinkModelVM> mediaLinks)
        {
            if (mediaLinks != null)
            {
                foreach (MediaLinkModelVM item in mediaLinks)
                {
                    DeleteMediaLink(item.MediaLink);
                }
            }
        }

        /// <summary>
        /// Returns the indexed detail-content entries for the info type. On any failure it logs,
        /// shows a dialog and returns an empty collection, so callers never get null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> DetailContentList(long infotypecode)
        {
            try
            {
                return new ObservableCollection<IndexedNameListItem>(DataSvc.GetDataAccess().GetIndexedDocDetailContent(infotypecode).ToList());
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);

                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of detail content.", "Contact Fenvalix support.", ex.Message);
            }

            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Same pattern as DetailContentList, but for common content.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> CommonContentList(long infotypecode)
        {
            try
            {
                return new ObservableCollection<IndexedNameListItem>(DataSvc.GetDataAccess().GetIndexedDocCommonContent(infotypecode).ToList());
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);

                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of common content.", "Contact Fenvalix support.", ex.Message);
            }

            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Same pattern again, for source field content. The error text names common content.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> SourceContentList(long infotypecode)
        {
            try
            {
                return new ObservableCollection<IndexedNameListItem>(DataSvc.GetDataAccess().GetIndexedSourceFieldContent(infotypecode).ToList());
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);

                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of common content.", "Contact Fenvalix support.", ex.Message);
            }

            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Returns the current document's grid settings and stores them on CurrentDocumentVM. They
        /// are read from CUSTOMCOLUMNS when present, or built as empty pages otherwise.
        /// </summary>
        public CustomDocSettings GetCustomDocSettings()
        {
            int pages = _TemplateLib.GetTemplateVM().PAGES;

            if (String.IsNullOrEmpty(CurrentDocumentVM.CUSTOMCOLUMNS))
            {
                // create new custom settings container (has an array of pages [x] w/ DocGridPage objects - list of Column objects)              
                CustomDocSettings customGridSettings = new CustomDocSettings();

                customGridSettings.GridPages = new DocGridPage[pages];

                // Example: a template with 3 pages gives GridPages[0..2] with Page set to 0, 1 and
                // 2, each holding an empty column array.
                for (int page = 0; page < pages; page++)
                {
                    DocGridPage gridPage = new DocGridPage();

                    gridPage.Page = page;

                    gridPage.Columns = new GridColumnSettings[0];

                    customGridSettings.GridPages[page] = gridPage;
                }

                CurrentDocumentVM.CustomGridSettings = customGridSettings;
            }
            else
            {
                // A non-empty CUSTOMCOLUMNS is expected to hold what SaveCustomDocSettings
                // serialized.
                CurrentDocumentVM.CustomGridSettings = Serializer.Deserialize<CustomDocSettings>(CurrentDocumentVM.CUSTOMCOLUMNS) as CustomDocSettings;
            }

            return CurrentDocumentVM.CustomGridSettings;
        }

        /// <summary>
        /// Writes the settings back into CUSTOMCOLUMNS in serialized form. The change reaches the
        /// database only when the document is saved later.
        /// </summary>
        public void SaveCustomDocSettings()
        {
            if ((CurrentDocumentVM != null) && (CurrentDocumentVM.CustomGridSettings != null))
            {
                CurrentDocumentVM.CUSTOMCOLUMNS = Serializer.Serialize(CurrentDocumentVM.CustomGridSettings);
            }
        }

        // increment the first Int value in an input string
        private string IncrementStringValue(string OrigValue)
        {
            // The string is split on runs of non-digits, and the first non-empty piece is the
            // first run of digits. Example: "Box12a" splits into "", "12" and "", so the prefix is
            // "Box", the suffix is "a", and the result is "Box13a".
            string[] numbers = Regex.Split(OrigValue, @"\D+");

            if (numbers.Count() > 0)
            {
                string first = "";
                string second = "";
                // With no digits in the input, no piece qualifies and the input is returned
                // unchanged.
                string number = numbers.FirstOrDefault(n => !String.IsNullOrEmpty(n));

                if (!String.IsNullOrEmpty(number))
                {
                    // IndexOf finds this run, because any earlier digit would have formed an
                    // earlier run.
                    int index = OrigValue.IndexOf(number);

                    if (index > 0)
                    {
                        first = OrigValue.Substring(0, index);
                    }

                    if (index + number.Length < OrigValue.Length)
                    {
                        second = OrigValue.Substring(index + number.Length);
                    }

                    // A run of digits too large for int makes int.Parse throw. A carry can
                    // lengthen the number, so "9" becomes "10".
                    int value = int.Parse(number);
                    value++;

                    string newValue = value.ToString();

                    return first + newValue + second;
                }
            }

            return OrigValue;
        }

        // Determines if a provided column name (mapping name from export) is one of the name columns on the current documents details template
        // ExportDataService calls this method when provided with an export request
        public bool IsNameColumn(string mappingName)
        {
            // If the layout has no pages the list stays null, and no column is then reported as a
            // name column.
            if ((_nameInfoDescs == null) && (_TemplateLib.GetDetailsLayout().Pages.Count > 0))
            {
                // The list is built once and reused on later calls. It holds the INFODESCCODE
                // strings of the page-0 fields that have no role code and one of the nine name
                // info types.
                _nameInfoDescs = new List<string>();

                // grab the 1st page of document details -- pass in which page as param if this becomes necessary (multipage templates)
                foreach (FieldModelVM field in _TemplateLib.GetDetailsLayout().Pages[0].Fields)
                {
                    if (field.ROLECODE == null)
                    {
                        switch (field.INFOTYPECODE)
                        {
                            case EDocumentInfoType.FirstName:
                            case EDocumentInfoType.NickName:
                            case EDocumentInfoType.LastName:
                            case EDocumentInfoType.MiddleName:
                            case EDocumentInfoType.FullName:
                            case EDocumentInfoType.ReligiousName:
                            case EDocumentInfoType.Suffix:
                            case EDocumentInfoType.Prefix:
                            case EDocumentInfoType.GroupName:
                                _nameInfoDescs.Add(field.INFODESCCODE.ToString());
                                break;
                        }
                    }
                }
            }

            // The match is case-sensitive, unlike the case-insensitive comparison in IsSexColumn.
            if ((this._nameInfoDescs != null) && this._nameInfoDescs.Contains(mappingName))
            {
                return true;
            }

            return false;
        }

        // Determines if a provided column name (mapping name from export) is the sex column on the current documents details template
        // ExportDataService calls this method when provided with an export request
        public bool IsSexColumn(string mappingName)
        {
            // generate once for page = 0 (details page only - first page in list)...
            if (String.IsNullOrEmpty(_sexInfoDesc) && (_TemplateLib.GetDetailsLayout().Pages.Count > 0))
            {
                // grab the 1st page of document details -- pass in which page as param if this becomes necessary (multipage templates)
                foreach (FieldModelVM field in _TemplateLib.GetDetailsLayout().Pages[0].Fields)
                {
                    // Takes the first page-0 Sex field without a role code and stops there. If
                    // none is found the value stays empty, and the search runs again on the next
                    // call.
                    if (field.INFOTYPECODE == EDocumentInfoType.Sex)
                    {
                        if (field.ROLECODE == null)
                        {
                            _sexInfoDesc = field.INFODESCCODE.ToString();
                            break;
                        }
                    }
                }
            }

            // The third argument makes the comparison ignore case.
            if (String.Compare(_sexInfoDesc, mappingName, true) == 0)
            {
                return true;
            }

            return false;
        }

    }
}
