/*
 * Routes the service's document, subject, media, event-type and place-format calls to
 * DataContentLib, and holds a one-pass rewrite of stored repositories. The current document lives
 * in DataContentLib; the members here read, create, load, convert, save or delete it through that
 * object. Most calls first check FenvalixDBReady and, when it is false, log a warning and return
 * null or false instead of touching the data layer. Saving a document records an activity and
 * broadcasts string messages through Messenger.Default, so open lists can reload. Conversion runs
 * a fixed sequence of private steps that share the _SrcFieldsCollection and
 * _TargetFieldsCollection fields.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;


namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        //Updates City/State/Country for all repositories to Lookup table IDs.
        public void UpdateRepositoryCityStateCountry()
        {
            // Each repository from GetAllRepositories96 is rewritten as a DataAccess REPOSITORY
            // with the same REPOSITORYID and saved through its own UpdateRecord call, so a failure
            // partway leaves earlier rows already updated.
            IEnumerable<Models.REPOSITORY> allRepositories = GetAllRepositories96();
            foreach (Models.REPOSITORY repository in allRepositories)
            {
                
               REPOSITORY repRepository = new REPOSITORY
               {
                   REPOSITORYID = repository.REPOSITORYID
               };

               // Null text columns become empty strings, while ALTERNATEID is set to empty
               // whatever the source holds.
               repRepository.REPOSITORYNAME = (repository.REPOSITORYNAME == null) ? string.Empty : repository.REPOSITORYNAME;
               repRepository.ALTERNATEID = string.Empty;
               repRepository.ADDRESS1 = (repository.ADDRESS1 == null) ? string.Empty : repository.ADDRESS1;
               repRepository.ADDRESS2 = (repository.ADDRESS2 == null) ? string.Empty : repository.ADDRESS2;
               // City, state and country text is replaced by the ID that SavePlacePart returns for
               // that text and the fixed code given with it. A null or empty name stores a null ID
               // instead; for example CITY "Springfield" stores SavePlacePart("Springfield", …) in
               // CITYID, while CITY null leaves CITYID null.
               repRepository.CITYID = string.IsNullOrEmpty(repository.CITY) ? null : SavePlacePart(repository.CITY, 50922524714645677L);
               repRepository.STATEID = string.IsNullOrEmpty(repository.STATE) ? null : SavePlacePart(repository.STATE, 50922524721441076L);
               repRepository.COUNTRYID = string.IsNullOrEmpty(repository.COUNTRY) ? null : SavePlacePart(repository.COUNTRY, 50922524710717917L);
               repRepository.POSTALCODE = (repository.POSTALCODE == null) ? string.Empty : repository.POSTALCODE;
               repRepository.PHONE1 = (repository.PHONE1 == null) ? string.Empty : repository.PHONE1;
               repRepository.PHONE2 = (repository.PHONE2 == null) ? string.Empty : repository.PHONE2;
               repRepository.EMAIL = (repository.EMAIL == null) ? string.Empty : repository.EMAIL;
               repRepository.HOMEPAGEURL = (repository.HOMEPAGEURL == null) ? string.Empty : repository.HOMEPAGEURL;
               repRepository.ADDRNOTES = (repository.ADDRNOTES == null) ? string.Empty : repository.ADDRNOTES;
               // Audit and display fields are copied unchanged, so the rewrite does not mark rows
               // as updated by the current user.
               repRepository.DISPLAYONEDIT = repository.DISPLAYONEDIT;
               repRepository.CREATEDBYID = repository.CREATEDBYID;
               repRepository.CREATEDDATE = repository.CREATEDDATE;
               repRepository.UPDATEDBYID = repository.UPDATEDBYID;
               repRepository.UPDATEDDATE = repository.UPDATEDDATE;

               GetDataAccess().UpdateRecord(repRepository);
            }
        }



        #region CURRENT DOCUMENT

        /// <summary>
        /// Returns null both when DataContentLib is absent and when it has no current document, so
        /// callers cannot tell these cases apart.
        /// </summary>
        public long? CurrentDocumentID()
        {
            if ((DataContentLib != null) && (DataContentLib.GetCurrentDocument() != null))
                return DataContentLib.GetCurrentDocument().DocumentID;

            return null;
        }

        public bool HasDocument()
        {
            // Uses the same two checks as CurrentDocumentID, so HasDocument is true exactly when
            // CurrentDocumentID can return a document's ID.
            if ((DataContentLib != null) && (DataContentLib.GetCurrentDocument() != null))
                return true;
            return false;
        }

        public void ClearCurrentDocument()
        {
            if (DataContentLib != null)
                DataContentLib.ClearCurrentDocument();
        }

        /// <summary>
        /// Unlike HasDocument, this and the next pass-throughs read DataContentLib without a null
        /// check, so they need the service to be set up.
        /// </summary>
        public bool CurrentDocumentIsChanged()
        {
            return DataContentLib.CurrentDocumentIsChanged();
        }

        public DocumentDataModelVM GetCurrentDocument()
        {
            return DataContentLib.GetCurrentDocument();
        }

        /// <summary>
        /// Returns false when any added or modified subject link has both Name1 and Name2 empty, or
        /// has an empty ACTUALNAME. Unchanged and removed subjects are not inspected, and a
        /// document with no pending subject changes returns true.
        /// </summary>
        public bool CurrentDocumentValidated()
        {
            bool docValidated = false;
                    
            foreach (DocumentSubjectModelVM subjVM in DataContentLib.GetCurrentDocument().DocSubjects.AddedItems)
            {
                if ((string.IsNullOrEmpty(subjVM.Subject.Name1) && string.IsNullOrEmpty(subjVM.Subject.Name2)) || string.IsNullOrEmpty(subjVM.ACTUALNAME))
                {
                    // Set to true when a subject fails the check, so the return statement inverts
                    // this flag.
                    docValidated = true;
                }
            }

            foreach (DocumentSubjectModelVM subjVM in DataContentLib.GetCurrentDocument().DocSubjects.ModifiedItems)
            {
                if ((string.IsNullOrEmpty(subjVM.Subject.Name1) && string.IsNullOrEmpty(subjVM.Subject.Name2)) || string.IsNullOrEmpty(subjVM.ACTUALNAME))
                {
                    docValidated = true;
                }
            }

            return (docValidated == false);
        }

        #endregion

        #region DOCUMENT METHODS

        public DocumentDataModelVM CreateNewDocument(long templateCode)
        {
            DocumentDataModelVM newDocVM = null;
            // On success the returned document is flagged IsNew, which makes SaveCurrentDocument
            // record it as ADDED_DOC rather than MODIFIED_DOC.
            if (FenvalixDBReady())
            {
                newDocVM = DataContentLib.CreateNewDocument(templateCode);
                if (newDocVM != null)
                {
                    newDocVM.IsNew = true;
                }
            }
            else
            {
                LogUtil.Log("DataService.CreateNewDocument: Database not available. ", ELogPriority.Warning);
            }
            return newDocVM;
        }

        public DocumentDataModelVM LoadCurrentDocument(long documentID)
        {
            DocumentDataModelVM docVM = null;
            if (FenvalixDBReady())
            {
                docVM = DataContentLib.LoadCurrentDocument(documentID);
            }
            else
            {
                LogUtil.Log("DataService.LoadCurrentDocument: Database not available. ", ELogPriority.Warning);
            }
            return docVM;
        }

        public DocumentDataModelVM ConvertCurrentDocument(long newTemplateCode)
        {
            // Conversion runs in a fixed order: collect the source template's fields from
            // TemplateLib, create the target document, and collect its fields from TemplateLib2.
            // Then match fields, build the mapping dictionaries, apply the change and release the
            // conversion libraries.
            SetupConversionLibs();
            // With no current document the method returns null after SetupConversionLibs has
            // already run and before CleanupConversionLibs is reached.
            if (GetCurrentDocument() == null)
                return null;

            // Create list of fields in original document, prepare target data row
            _SrcFieldsCollection = new List<Models.FieldModel>();
            BuildFieldCollection(_SrcFieldsCollection, TemplateLib);
            // The source field list must be built before this call, because the two-argument
            // CreateNewDocument prepares the target-template document that TemplateLib2 describes.
            CreateNewDocument(newTemplateCode, 2);

            // Create list of fields in new document
            _TargetFieldsCollection = new List<Models.FieldModel>();
            BuildFieldCollection(_TargetFieldsCollection, TemplateLib2);

            // Look for equivalent fields in new document collection
            TemplateChangeProcessing(newTemplateCode);
            BuildMappingDictionaries();

            // Now contents are mapped to new fields, reset document with equivalent template and copy data
            ApplyTemplateChange();
            CleanupConversionLibs();
            // Returns the document that ApplyTemplateChange left as current.
            return DataContentLib.GetCurrentDocument();
        }



        public void SaveDocSettings()
        {
            DataContentLib.SaveCustomDocSettings();
        }

        public void SaveCurrentDocument()
        {
            // Captured before the save call, so the activity decision reflects the edits made
            // before saving, whatever change state saving leaves behind.
            bool documentChanged = CurrentDocumentIsChanged();
            EActivityAction DocAction = EActivityAction.MODIFIED_DOC;

            // IsNew is tested before WasConverted, so a new document that was also converted is
            // logged as ADDED_DOC.
            if (GetCurrentDocument().IsNew) 
                DocAction = EActivityAction.ADDED_DOC;
            else if (GetCurrentDocument().WasConverted)
                DocAction = EActivityAction.CONVERTED_DOC;

            DataContentLib.SaveCurrentDocument(null);

            if (documentChanged)
                AddActivity(DocAction, GetCurrentDocument());

            // Receivers match these exact message strings, so renaming one stops the matching list
            // from refreshing.
            Messenger.Default.Send<string>("REFRESH THE DOCUMENTS LIST");
            Messenger.Default.Send<string>("REFRESH THE SUBJECTS LIST");
            Messenger.Default.Send<string>("REFRESH THE SOURCES LIST");
            Messenger.Default.Send<string>("REFRESH THE REPOSITORIES LIST");
        }

        public void UpdateDocSubjectsContent(DocumentDataModelVM docModelVM)
        {
            if (docModelVM == null)
                return;

            // The steps run in order: drop common content, rebuild the common data, refresh the
            // place summary, then push content to the subjects. This lets the subjects pick up the
            // rebuilt common data. A null model is ignored.
            DataContentLib.UnloadCommonContent(docModelVM);
            DataContentLib.UpdateDocumentCommonData(docModelVM);
            UpdatePlaceSummary(docModelVM);
            DataContentLib.UpdateDocSubjectsContent(docModelVM);
        }

        public void DeleteCurrentDocument()
        {
            DataContentLib.DeleteCurrentDocument();
            Messenger.Default.Send<string>("REFRESH THE DOCUMENTS LIST");
        }

        public void DeleteDocument(long docID, Fenvalix.Common.DocListItemModel listItem = null)
        {
            // The DELETED_DOC activity is written before the delete and only when a list item is
            // supplied, so deleting by ID alone leaves no activity entry.
            if (listItem != null)
                this.AddActivity(EActivityAction.DELETED_DOC, listItem);

            DataContentLib.DeleteDocument(docID);
            Messenger.Default.Send<string>("REFRESH THE DOCUMENTS LIST");
        }

        #endregion

        #region MEDIA METHODS

        public Models.MEDIA GetMediaByPath(string pathname)
        {
            // Takes the first record GetMediaByName returns for the path and copies it into a new
            // Models.MEDIA, or returns null when there is no match.
            var media = _SQLiteDataAccess.GetMediaByName(pathname, -1).FirstOrDefault();
            
            if (media == null)
                return null;
            
            Models.MEDIA returnMedia =
                new Models.MEDIA
                {
                    MEDIAID = media.MEDIAID.GetValueOrDefault(),
                    FILEPATH = media.FILEPATH,
                    THUMBNAIL = media.THUMBNAIL,
                    TITLE = media.TITLE,
                    FILINGREF = media.FILINGREF,
                    MEDIATYPE = media.MEDIATYPE,
                    MADEBY = media.MADEBY,
                    THUMBHEIGHT = media.THUMBHEIGHT,
                    THUMBWIDTH = media.THUMBWIDTH,
                    VIEWSETTINGS = media.VIEWSETTINGS,
                    TAGS = media.TAGS,
                    CREATEDBYID = media.CREATEDBYID,
                    CREATEDDATE = media.CREATEDDATE,
                    UPDATEDBYID = media.UPDATEDBYID,
                    UPDATEDDATE = media.UPDATEDDATE
                };

            return returnMedia;
        }

        public bool AddNewMediaLink(ChangeTrackingCollection<MediaLinkModelVM> mediaLinks, long? recordID, EMediaOwnerType hosttype, string filePath, long? mediaId, AddNewMediaFileMessage copyMsg)
        {
            bool isAdded = false;
            // A null collection returns false before the database check, so nothing is logged in
            // that case.
            if (mediaLinks == null)
                return isAdded;

            if (FenvalixDBReady())
            {
                isAdded = DataContentLib.AddNewMediaLink(mediaLinks, recordID, hosttype, filePath, mediaId, copyMsg);//... getting captions, thumbnails, media linked to record...
            }
            else
            {
                LogUtil.Log("DataService.AddNewMediaLink: Database not available. ", ELogPriority.Warning);
            }
            return isAdded;
        }
        #endregion

        #region SUBJECT METHODS

        /// <summary>
        /// create, name and link a new subject for this document
        /// </summary>
        /// <param name="SubjectType">(of EsubjectType)</param>
        /// <returns>docSubject</returns>
        public DocumentSubjectModelVM NewSubjDocument(long detailLineID, int SubjectType)
        {
            DocumentSubjectModelVM docSubjModelVM = null;
            if (FenvalixDBReady())
            {              
                docSubjModelVM = DataContentLib.NewSubjDocument(detailLineID, SubjectType, null);//whenr newly created, no filing info exist
            }
            else
            {
                LogUtil.Log("DataService.NewSubjDocument: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return docSubjModelVM;
        }

        public DocumentSubjectModelVM LinkExistingSubjDocument(long? documentID, long detailLineID, long SubjectID)
        {
            DocumentSubjectModelVM docSubjModelVM = null;
            if (FenvalixDBReady())
            {
                docSubjModelVM = DataContentLib.LinkExistingSubjDocument(documentID, detailLineID, SubjectID);
            }
            else
            {
                LogUtil.Log("DataService.LinkSubjDocument: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return docSubjModelVM;
        }

        /// <summary>
        /// Requires a current document, since GetCurrentDocument's result is used without a check.
        /// The first DocSubjects entry whose link ID equals linkId is removed, and a non-matching
        /// ID does nothing.
        /// </summary>
        public void UnlinkSubjDocument(long linkId)
        {
            var docModelVM = GetCurrentDocument();           
            DocumentSubjectModelVM docSubject = null;

            foreach (var dsVM in docModelVM.DocSubjects)
            {
                if (dsVM.SUBJDOCLINK.SUBJECTDOCUMENTID == linkId)
                {
                    docSubject = dsVM;
                    break;
                }
            }

            if (docSubject != null)
            {
                // The subject and document IDs are read before the link is removed from
                // DocSubjects. A missing DOCUMENTID becomes 0.
                long SubjID = docSubject.Subject.SUBJECTID;
                long docID = docSubject.SUBJDOCLINK.DOCUMENTID.GetValueOrDefault();

                docModelVM.DocSubjects.Remove(docSubject);

                // Asserted IDs for this subject are cleared from the record's events and
                // families.
                RemoveAssertedSubjectIDs(EAssertedTargetClass.Events, SubjID);
                RemoveAssertedSubjectIDs(EAssertedTargetClass.Families, SubjID);
            }
        }

        /// <summary>
        /// Failures from DeleteDocSubjects are logged and shown in an exception dialog rather than
        /// passed to the caller.
        /// </summary>
        public void DeleteSubjDocLink(long documentID, long subjectID)// catch and log exception (and show message for this) when sub link missing
        {
            if (FenvalixDBReady())
            {
                try
                {
                    GetDataAccess().DeleteDocSubjects(documentID, subjectID);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("The subject-document link is missing from the database.", "Contact Fenvalix support.", ex.Message, true, null);
                }

            }
            else
            {
                LogUtil.Log("DataService.DeleteSubject: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        public void RemoveAssertedSubjectIDs(EAssertedTargetClass tClass, long SubjID)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.RemoveAssertedSubjectIDs(tClass, SubjID);
            }
            else
            {
                LogUtil.Log("DataService.DeleteSubject: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        public void DeleteSubject(long subjectID, string fname = "")
        {
            if (FenvalixDBReady())
            {
                // The activity entry is written before the subject is removed from the data layer,
                // and then the subjects list is told to refresh.
                AddActivity(EActivityAction.DELETED_DOC, string.Format("({0} {1}", subjectID.ToString(), fname), EDataRecordTypes.Subject);
                DataContentLib.DeleteSubject(subjectID);
                Messenger.Default.Send<string>("REFRESH THE SUBJECTS LIST");
            }
            else
            {
                LogUtil.Log("DataService.DeleteSubject: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        #endregion

        #region EVENT TYPE MEHTODS
        public EventTypesModelVM GetEventTypes()
        {
            EventTypesModelVM ViewModel = null;
            if (FenvalixDBReady())
            {
                ViewModel = DataContentLib.GetEventTypes();
            }
            else
            {
                LogUtil.Log("DataService.GetEventTypes: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return ViewModel;
        }
        #endregion

        #region TEXT HELPERS
      
        /// <summary>
        /// Delegates to TextUtils.BuildFullName with the same arguments and does no database
        /// access, so it works even when the database is not ready.
        /// </summary>
        public string BuildFullName(string name1, string name2, string name3, string name4, ESubjectType subjType)
        {
            return TextUtils.BuildFullName(name1, name2, name3, name4, subjType);
        }
        #endregion

        #region EVENT RELATED PASS THRUS

        public CustomDocSettings GetCustomDocSettings()
        {
            return DataContentLib.GetCustomDocSettings();
        }

        public bool IsSexColumn(string mappingName)
        {
            return DataContentLib.IsSexColumn(mappingName);
        }

        public bool IsNameColumn(string mappingName)
        {
            return DataContentLib.IsNameColumn(mappingName);
        }

        /// <summary>
        /// Uses dynamic records, so member mismatches show up only at run time inside
        /// DataContentLib. When the database is not ready the call silently does nothing, with no
        /// log entry.
        /// </summary>
        public void CommonFieldsToDetails(dynamic newRec)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.CommonFieldsToDetails(newRec);
            }
        }

        public void PrepareDetailData(bool IsLink, bool CopyModeOn, dynamic prevRec, dynamic newRec)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.PrepareDetailData(IsLink, CopyModeOn, prevRec, newRec);
            }
        }        

        #region PLACE RELATED PASS THRUS

        /// <summary>
        /// Like the other dynamic pass-throughs, this returns without logging when the database is
        /// not ready.
        /// </summary>
        public void FillDefaultName(dynamic subject, bool isLocked)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.FillDefaultName(subject, isLocked);
            }
        }

        public void UpdateActualName(dynamic subject)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.UpdateActualName(subject);
            }
        }

        #endregion

        #endregion

        /// <summary>
        /// Returns null when the database is not ready, the same result a caller would get for a
        /// lookup that found nothing.
        /// </summary>
        public Models.PLACEFORMATLOOKUP GetPlaceFormat(long placeFormatCode)
        {
            Models.PLACEFORMATLOOKUP pflookup = null;
            if (FenvalixDBReady())
            {
                pflookup = DataContentLib.GetPlaceFormat(placeFormatCode);
            }
            else
            {
                LogUtil.Log("DataService.GetPlaceFormat: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return pflookup;
        }

        public void SavePlaceFormats(PlaceFormatsModelVM PlaceFormatsModel)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.SavePlaceFormats(PlaceFormatsModel);
            }
            else
            {
                LogUtil.Log("DataService.CreateNewDocument: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        /// <summary>
        /// Has no FenvalixDBReady check and goes straight to DataContentLib.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> PlaceInfoTypeList()
        {
            return DataContentLib.PlaceInfoTypeList();
        }

        public PlaceFormatsModelVM GetPlaceFormats()
        {
            PlaceFormatsModelVM PlaceFormatsModel = null;
            if (FenvalixDBReady())
            {
                PlaceFormatsModel = DataContentLib.GetPlaceFormats();
            }
            else
            {
                LogUtil.Log("DataService.GetPlaceFormats: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return PlaceFormatsModel;
        }

        /// <summary>
        /// Passes pf to GetPlaceFormatLevel; this method itself returns nothing to the caller.
        /// </summary>
        public void FillPlaceFormatLevel(Models.PLACEFORMATINFOTYPELINK pf)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.GetPlaceFormatLevel(pf);
                return;
            }
            else
            {
                LogUtil.Log("DataService.FillPlaceFormatLevel: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        /// <summary>
        /// placeFormatName is optional and is passed unchanged to DataContentLib.GetPlaceTypeLinks.
        /// </summary>
        public PlaceTypeLinksModelVM GetPlaceTypeLinks(long placeFormatCode, string placeFormatName = null)
        {
            PlaceTypeLinksModelVM PlaceTypeLinksModel = null;
            if (FenvalixDBReady())
            {
                PlaceTypeLinksModel = DataContentLib.GetPlaceTypeLinks(placeFormatCode, placeFormatName);
            }
            else
            {
                LogUtil.Log("DataService.GetPlaceTypeLinks: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return PlaceTypeLinksModel;
        }

        public ObservableCollection<Models.PLACEFORMATLOOKUP> GetPlaceFormatList()
        {
            ObservableCollection<Models.PLACEFORMATLOOKUP> PLaceFormatlist = null;
            if (FenvalixDBReady())
            {
                PLaceFormatlist = DataContentLib.GetPlaceFormatList();
            }
            else
            {
                LogUtil.Log("DataService.GetPlaceFormatList: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return PLaceFormatlist;
        }

        /// <summary>
        /// Unlike most members here, this call does not check FenvalixDBReady first.
        /// </summary>
        public bool CheckPlaceFormat()
        {
            return DataContentLib.CheckPlaceFormat();
        }

        public void SavePlaceTypeLinks(PlaceTypeLinksModelVM PlaceTypeLinksModel)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.SavePlaceTypeLinks(PlaceTypeLinksModel);
            }
            else
            {
                LogUtil.Log("DataService.SavePlaceTypeLinks: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        public void SavePlaceTypeLink(PLACEFORMATINFOTYPELINKVM model)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.SavePlaceTypeLink(model);
            }
            else
            {
                LogUtil.Log("DataService.SavePlaceTypeLink: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
        }

        /// <summary>
        /// itName and IsNew are optional and passed as given. The result is null when the database
        /// is not ready.
        /// </summary>
        public Models.PLACEFORMATINFOTYPELINK GetPlaceTypeLink(long placeFormatCode, long placeInfoTypeCode, string itName = null, bool IsNew = false)
        {
            Models.PLACEFORMATINFOTYPELINK item = null;
            if (FenvalixDBReady())
            {
                item = DataContentLib.GetPlaceTypeLink(placeFormatCode, placeInfoTypeCode, itName, IsNew);
            }
            else
            {
                LogUtil.Log("DataService.GetPlaceTypeLink: Database not available. ", GetDbPath(), ELogPriority.Warning);
            }
            return item;
        }
    }
}
