/*
 * Serves the document list and the external-link records to the UI layer through the SQLite data
 * access object. Document and info lists are read only when FenvalixDBReady() passes; SQLite
 * failures are logged, shown through the dialog service and turned into empty results, and the
 * outcome of each document-list build is announced to subscribers through ListDataUpdated
 * alongside the cached DocGridListItems. External links are grouped per sync file into a model of
 * thirteen link lists: GetExternalLinksModel loads it, AddExternalLinkToList and
 * UpdateExternalLinkInList edit its view-model form, and SaveExternalLinkModel writes the file
 * first and then each list's removed, added and modified links. The primary sync file ID is cached
 * in _CurrentExtFileID and mirrored to the database, and switching to a different file clears the
 * stored last-transfer ID and both alt-ID handling settings.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using System.Xml.Linq;

using Devart.Data.SQLite;

using Newtonsoft.Json;

using Fenvalix.AccessSupport;
using Fenvalix.DataAccess;
using Fenvalix.Common;
using DVOC = Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using EXTERNALSYNCFILE = Fenvalix.Models.EXTERNALSYNCFILE;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;



namespace Fenvalix.DataService
{
	public partial class SQLiteDataService : IDataService
    {




		// creates the property for the call back method as a delegate
		public event EventHandler<ListRefreshEventArgs> ListDataUpdated = null;

        /// <summary>
        /// Returns the text before the first Environment.NewLine, so on Windows "Smith\r\nJohn"
        /// becomes "Smith". Text without that exact sequence, such as one separated only by "\n",
        /// is returned whole. Remove(index) keeps characters 0..index-1 and drops the newline and
        /// everything after it.
        /// </summary>
        private string TrimtoFirstLine(string s)
        {
            // Contains is checked first because IndexOf would return -1 for text without a
            // newline, and Remove(-1) throws.
            if (s.Contains(Environment.NewLine))
                return s.Remove(s.IndexOf(Environment.NewLine));
            return s;
        }

        /// <summary>
        /// Invoked from DocumentsViews to build and initiate the documents list for the current theme.
        /// </summary>
        /// <param name="currentListType">specifies the theme group of the document</param>
        public void RefreshDocumentsList(EListControlTypes currentListType, long templateGroup, long templateCode = 0)
        {
            // The list is cached in DocGridListItems before the event is raised, so handlers that
            // call GetGridListItems see the new list. When the build fails, BuildDocumentsList has
            // already set the cache to null and raised the event once; this line then stores the
            // empty collection it returns, and the event below fires a second time.
            DocGridListItems = BuildDocumentsList(currentListType, templateGroup, templateCode) ;
            // The null check lets the method run when nothing has subscribed; the event arguments
            // carry the list type and template codes, so a handler can tell which list changed.
            if (ListDataUpdated != null)
			{
				ListDataUpdated(this, new ListRefreshEventArgs
				{
					DataType = EClzScreenTypes.DOCUMENTLIST,
					UpdatedListType = currentListType,
                    TemplateCode = templateCode,
                    TemplateGroupCode = templateGroup
                });
			}
        }

		/// <summary>
		/// Returns a new collection on every path, never null: the query result when it succeeds,
		/// and an empty collection when the database is not ready, the query yields nothing, or an
		/// exception is caught. Each catch clears DocGridListItems and raises ListDataUpdated
		/// before returning, while the success path leaves both the cache and the event to the
		/// caller.
		/// </summary>
		public ObservableCollection<DocListItemModel> BuildDocumentsList(EListControlTypes currentListType, long templateGroup, long templateCode = 0)
        {
            // Stays null when FenvalixDBReady() is false, so that case falls through to the
            // empty-collection branch at the end.
            ObservableCollection<DocListItemModel> docItems = null;

            if (FenvalixDBReady())
            { 
                try
                {
                    // The List is build from the view in the DataAccess layer
                    docItems = new ObservableCollection<DocListItemModel>(_SQLiteDataAccess.GetDocumentsList(templateGroup, templateCode).ToList<DocListItemModel>());
                }
                catch (SQLiteException e)
                {
                    // The error code is logged before the switch, so a failure shows up in the log
                    // even when no dialog is shown.
                    LogUtil.LogException(e, e.ErrorCode.ToString());
                    switch (e.ErrorCode)
                    {
                        // Busy, Locked, Permission and ReadOnly share one message because each
                        // means the file is reachable but cannot be read at this moment, so the
                        // user is told to retry or restart.
                        case SQLiteErrorCode.Busy:
                        case SQLiteErrorCode.Locked:
                        case SQLiteErrorCode.Permission:
                        case SQLiteErrorCode.ReadOnly:
                            _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.", "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", e.Message, true, null);
                            break;

                        // A unique-constraint error shows no dialog, but it still goes through the
                        // reset, event and empty result below.
                        case SQLiteErrorCode.ConstraintUnique:
                            break;

                        default:
                            _dialogService.ShowExceptionMessage("Unable to retrieve document list from the database", "Contact Fenvalix support.", e.Message, true, null);
                            break;
                    }
                    // The cache is cleared and listeners are told about it before the empty result
                    // is returned, so a bound grid stops showing rows from an earlier theme.
                    DocGridListItems = null;
                    if (ListDataUpdated != null)
                    {
                        ListDataUpdated(this, new ListRefreshEventArgs
                        {
                            DataType = EClzScreenTypes.DOCUMENTLIST,
                            UpdatedListType = currentListType,
                            TemplateCode = templateCode,
                            TemplateGroupCode = templateGroup
                        });
                    }

                    // An empty collection rather than null lets callers, including
                    // BuildConsolidatedDocsList, add to the result without a null check.
                    return new ObservableCollection<DocListItemModel>();
                }
                catch (Exception e)
                {
                    // Any failure that is not a SQLiteException gets the generic dialog and the
                    // same reset as above.
                    LogUtil.LogException(e);
                    _dialogService.ShowExceptionMessage("Unable to retrieve document list from the database", "Contact Fenvalix support.", e.Message, true, null);

                    DocGridListItems = null;
                    if (ListDataUpdated != null)
                    {
                        ListDataUpdated(this, new ListRefreshEventArgs
                        {
                            DataType = EClzScreenTypes.DOCUMENTLIST,
                            UpdatedListType = currentListType,
                            TemplateCode = templateCode,
                            TemplateGroupCode = templateGroup
                        });
                    }

                    return new ObservableCollection<DocListItemModel>();
                }
            }
            // Reached only when the database was not ready, since the success path always builds a
            // collection; this is logged at Information level and replaced with an empty
            // collection.
            if (docItems == null)
            {
                LogUtil.Log("DocumentLists:  BuildDocumentsList returned null document set", ELogPriority.Information);
                docItems = new ObservableCollection<DocListItemModel>();
            }
            return docItems;
        }

        /// <summary>
        /// Joins two document sets for the same list type: the ESubject.KXTREATMENT group first,
        /// followed by the ESubject.CLOOZDOC group, each with template code 0.
        /// </summary>
        public ObservableCollection<DocListItemModel> BuildConsolidatedDocsList(EListControlTypes currentListType, EChildListTabType subjTabType)
        {
            ObservableCollection<DocListItemModel> docList = null;

            // Both calls return a collection even on failure, so the loop always has a list to add
            // to; a failure in either call also raises ListDataUpdated from inside
            // BuildDocumentsList.
            docList = BuildDocumentsList(currentListType, ESubject.KXTREATMENT);
            foreach (DocListItemModel d in BuildDocumentsList(currentListType, ESubject.CLOOZDOC))
                docList.Add(d);
            return docList;
        }

        /// <summary>
        /// Returns the cached list from the last refresh without touching the database; it can be
        /// null after a failed build.
        /// </summary>
        public ObservableCollection<DocListItemModel> GetGridListItems()
        {
            return DocGridListItems;
        }

        /// <summary>
        /// Unlike BuildDocumentsList, this returns null when the database is not ready and an empty
        /// list when a read fails. It never touches DocGridListItems and raises no event.
        /// </summary>
        public List<InfoSubjListModel> GetInfoSubjListModels()
        {
            List<InfoSubjListModel> infoSubjMapItems = null;

            if ( FenvalixDBReady() )
            { 
                try
                {
                    // The List is built from the view in the DataAccess layer
                    infoSubjMapItems = new List<InfoSubjListModel>(_SQLiteDataAccess.GetInfoSubjListModels());
                }
                catch (SQLiteException e)
                {
                    LogUtil.LogException(e, e.ErrorCode.ToString());
                    switch (e.ErrorCode)
                    {
                        case SQLiteErrorCode.Busy:
                        case SQLiteErrorCode.Locked:
                        case SQLiteErrorCode.Permission:
                        case SQLiteErrorCode.ReadOnly:
                            _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.", "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", e.Message, true, null);
                            break;

                        // A unique-constraint error shows no dialog, but it still falls through to
                        // the empty list below.
                        case SQLiteErrorCode.ConstraintUnique:
                            break;

                        default:
                            _dialogService.ShowExceptionMessage("Unable to retrieve document list from the database", "Contact Fenvalix support.", e.Message, true, null);
                            break;
                    }

                    infoSubjMapItems = new List<InfoSubjListModel>();
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    _dialogService.ShowExceptionMessage("Unable to retrieve record list from the database", "Contact Fenvalix support.", e.Message, true, null);

                    infoSubjMapItems = new List<InfoSubjListModel>();
                }
            }
            return infoSubjMapItems;
        }

        public ObservableCollection<MediaListItemModel> GetReportMediaListItems()
        {
            // Wraps the media list from the data access layer without first checking
            // FenvalixDBReady().
            return new ObservableCollection<MediaListItemModel> (this.GetDataAccess().GetMediaList());
        }


        /// <summary>
        /// Get and set the ID for the primary external sync file used for link checking
        /// </summary>
        public long? GetCurrentExtFileID()
        {
            // Returns the cached primary file ID without reading the database; the cache is set by
            // GetPrimaryExternalID and SetPrimaryExternalID.
            return _CurrentExtFileID;
        }

        /// <summary>
        /// Reads the primary ID from the database and refreshes the cache with it. When the
        /// database is not ready it returns null but leaves the cached value as it was.
        /// </summary>
        public long? GetPrimaryExternalID()
        {
            if (FenvalixDBReady())
            {
                _CurrentExtFileID = _SQLiteDataAccess.GetPrimaryExternalID();
                return _CurrentExtFileID;
            }
            return null;
        }

        public void SetPrimaryExternalID(long? extID)
        {
            // The cache is updated first, so GetCurrentExtFileID returns the new ID even before
            // the database write below.
            _CurrentExtFileID = extID;
            // A null ID is stored as an empty string; any other value is stored as its decimal
            // text.
            string sExtID = "";
            if (extID != null)
                sExtID = extID.ToString();
            _SQLiteDataAccess.SetPrimaryExternalID(sExtID);

            // A missing last-transfer ID becomes 0, which no positive extID can equal.
            long darwinID  = _SQLiteDataAccess.GetLastTransferExternalID() ?? 0;
            // if the external file isn't the last one we used then reset all the import and export flags
            if (extID > 0 && extID != darwinID)
            {
                // The reset runs only for a positive ID that differs from the last transfer. With
                // extID 5 and last transfer 3, the last-transfer ID is cleared and both alt-ID
                // settings go back to UNASSIGNED; with extID 5 and last transfer 5 nothing
                // changes. A null extID is never greater than 0, so clearing the primary file
                // keeps these settings.
                _SQLiteDataAccess.SetLastTransferExternalID("");
                _SQLiteDataAccess.SetImportAltID(EAltIDHandling.UNASSIGNED);
                _SQLiteDataAccess.SetExportAltID(EAltIDHandling.UNASSIGNED);
            }
        }

        /// <summary>
        /// Fetch the File path associated with the provided File ID 
        /// </summary>
        public string GetExtFilePath(long extFileID)
        {
            // The empty string is the result for a non-positive ID, a database that is not ready,
            // or an ID with no record; only the last of these is logged.
            string extPath = "";
            if (extFileID > 0 && FenvalixDBReady())
            {
                EXTERNALSYNCFILE extFile = GetDataAccess().GetRecord<EXTERNALSYNCFILE>(extFileID);
                if (extFile != null)
                    extPath = extFile.SYNCFILEPATH;
                else
                    LogUtil.Log(string.Format("ExternalLinks operation failed to find the external file path, ID:{0}", extFileID), ELogPriority.Information);
            }
            return extPath;
        }

        /// <summary>
        /// Fetch the list of external sync files that are known
        /// </summary>
        public List<EXTERNALSYNCFILE> GetAllExternalFiles()
        {
            try
            {
                // Each data-layer record is copied into a model object in ascending SYNCFILEID
                // order; a null SYNCFILEID becomes 0 through GetValueOrDefault.
                List<EXTERNALSYNCFILE> fileList = GetDataAccess().GetAllRecords<DataAccess.EXTERNALSYNCFILE>().OrderBy(item => item.SYNCFILEID)
                       .Select(f => new EXTERNALSYNCFILE
                       {
                           SYNCFILEID = f.SYNCFILEID.GetValueOrDefault(),
                           SYNCFILEPATH = f.SYNCFILEPATH,
                           SYNCFILETYPE = f.SYNCFILETYPE,
                           CREATEDBYID = f.CREATEDBYID,
                           CREATEDDATE = f.CREATEDDATE,
                           UPDATEDBYID = f.UPDATEDBYID,
                           UPDATEDDATE = f.UPDATEDDATE,
                       }).ToList<EXTERNALSYNCFILE>();

                if (fileList == null)
                    fileList = new List<EXTERNALSYNCFILE>();

                return fileList;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                DialogService().ShowExceptionMessage("Error while generating the list of External Files.", "Contact Fenvalix support.", e.Message, true, null);
            }
            // Reached only after an exception has been logged and shown, so callers get null here
            // instead of a list.
            return null;
        }

        public void DeleteExternalLinkModel(DVOC.ExternalLinkModelVM extLinkModelVM)
        {
            // Only the file ID is passed on; the view model's link lists are not read here.
            DeleteExternalFile(extLinkModelVM.ExternalFile.SYNCFILEID); 
        }

        /// <summary>
        /// Applies one tracked list in three passes: deletions by SYNCID, then inserts, then
        /// updates. Added links always take syncFileID, so a null argument also sets their
        /// SYNCFILEID to null. Modified links keep their own file ID unless a non-null one is
        /// given.
        /// </summary>
        public void SaveExternalLinks(DVOC.ChangeTrackingCollection<DVOC.EXTERNALSYNCVM> syncList, long? syncFileID = null)
        {
            {
                // first remove the removed items from the database
                foreach (DVOC.EXTERNALSYNCVM del in syncList.RemovedItems)
                {
                    DeleteExternalLink(del.SYNCID);
                }

                // now create the new items and transfer to db
                foreach (DVOC.EXTERNALSYNCVM add in syncList.AddedItems)
                {
                    add.SYNCFILEID = syncFileID;
                    SaveSyncLink(add);
                }

                // now update changed items to db
                foreach (DVOC.EXTERNALSYNCVM mod in syncList.ModifiedItems)
                {
                    // if we're saving a new file with different ID
                    if (syncFileID != null)
                        mod.SYNCFILEID = syncFileID;        // assign new default ID
                    SaveSyncLink(mod);
                }
            }
            // AcceptChanges runs only after all three passes. If a delete or save throws, it is
            // never reached and the tracked changes stay in place.
            syncList.AcceptChanges();
        }

        /// <summary>
        /// Called from external links page VM, saves the external file and all its changed link lists to the database.
        /// </summary>
        /// <param name="extLinkModelVM"></param>
        public void SaveExternalLinkModel(DVOC.ExternalLinkModelVM extLinkModelVM)
        {
            // if any changes have been made
            if (extLinkModelVM.IsChanged)
            {
                // The timestamp is set before the check below, so it is included whenever the file
                // record is saved.
                extLinkModelVM.ExternalFile.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                // A SYNCFILEID of zero or less means the file has never been saved, as with the -1
                // from NewExternalLinkModel, so it is saved even when no field of the file itself
                // changed.
                if (extLinkModelVM.ExternalFile.IsChanged || extLinkModelVM.ExternalFile.SYNCFILEID <= 0)
                    SaveExternalFile(extLinkModelVM.ExternalFile);
                // The ID is read after the save so that the links carry whatever ID the file holds
                // at that point; a file that still holds -1 would stamp -1 on its added links.
                long newSyncFileId = extLinkModelVM.ExternalFile.SYNCFILEID;


                // All thirteen lists are saved, including those GetExternalLinksModel leaves empty
                // for files that are not PEOPLE_PLACE_TIME; an empty list with no tracked changes
                // writes nothing.
                SaveExternalLinks(extLinkModelVM.ExternalSubjectLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalSourceLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalEventTypeLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalDocumentLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalRepositoryLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalMediaLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalEventLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalFamilyLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalGroupLinks, newSyncFileId);

                SaveExternalLinks(extLinkModelVM.ExternalProjectLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalObjectiveLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalTaskLinks, newSyncFileId);
                SaveExternalLinks(extLinkModelVM.ExternalResearcherLinks, newSyncFileId);

                // The model is marked unchanged only after every list has been written, so a
                // failure part way leaves IsChanged true for a later retry.
                extLinkModelVM.AcceptChanges();
            }
        }

        /// <summary>
        /// Builds a blank, unsaved model: the file has SYNCFILEID -1, an empty path and type 0,
        /// both audit fields name the current researcher, and all thirteen link lists are empty but
        /// not null.
        /// </summary>
        public ExternalLinkModel NewExternalLinkModel()
        {
            return new ExternalLinkModel
            {
                ExternalFile = new EXTERNALSYNCFILE
                {
                    SYNCFILEID = -1,
                    SYNCFILEPATH = "",
                    SYNCFILETYPE = 0,
                    CREATEDBYID = GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                },
                ExternalSubjectLinks = new List<EXTERNALSYNC>(),
                ExternalSourceLinks = new List<EXTERNALSYNC>(),
                ExternalEventTypeLinks = new List<EXTERNALSYNC>(),
                ExternalDocumentLinks = new List<EXTERNALSYNC>(),
                ExternalRepositoryLinks = new List<EXTERNALSYNC>(),
                ExternalMediaLinks = new List<EXTERNALSYNC>(),
                ExternalEventLinks = new List<EXTERNALSYNC>(),
                ExternalFamilyLinks = new List<EXTERNALSYNC>(),
                ExternalGroupLinks = new List<EXTERNALSYNC>(),
                
                ExternalProjectLinks = new List<EXTERNALSYNC>(),
                ExternalObjectiveLinks = new List<EXTERNALSYNC>(),
                ExternalTaskLinks = new List<EXTERNALSYNC>(),
                ExternalResearcherLinks = new List<EXTERNALSYNC>(),

            };
        }

        /// <summary>
        /// The default of -1 yields the blank model from NewExternalLinkModel. Zero is not below
        /// zero, so an ID of 0 still goes on to query the database.
        /// </summary>
        public ExternalLinkModel GetExternalLinksModel(long extFileID=-1)
        {
            ExternalLinkModel extLinkModel = NewExternalLinkModel();

            // initial object creation
            if (extFileID < 0)
                return extLinkModel;

            // If no record matches, ExternalFile becomes null and the type check below keeps the
            // last eight lists empty.
            extLinkModel.ExternalFile = GetDataAccess().GetRecord<EXTERNALSYNCFILE>(extFileID);
            // These five link types are loaded for every file type.
            extLinkModel.ExternalSubjectLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Subject, extFileID);
            extLinkModel.ExternalSourceLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Source, extFileID);
            extLinkModel.ExternalEventTypeLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.EventType, extFileID);
            extLinkModel.ExternalDocumentLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Document, extFileID);
            extLinkModel.ExternalRepositoryLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Repository, extFileID);
            // The other eight link types are loaded only for PEOPLE_PLACE_TIME files; for other
            // file types those lists keep the empty lists from NewExternalLinkModel.
            if (extLinkModel.ExternalFile != null && (EFileInterfaceType)extLinkModel.ExternalFile.SYNCFILETYPE == EFileInterfaceType.PEOPLE_PLACE_TIME)
            {
                extLinkModel.ExternalMediaLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Media, extFileID);
                extLinkModel.ExternalEventLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Event, extFileID);
                extLinkModel.ExternalFamilyLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Family, extFileID);
                extLinkModel.ExternalGroupLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Group, extFileID);

                extLinkModel.ExternalProjectLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Project, extFileID);
                extLinkModel.ExternalObjectiveLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Objective, extFileID);
                extLinkModel.ExternalTaskLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Task, extFileID);
                extLinkModel.ExternalResearcherLinks = GetDataAccess().GetSyncsByTypeandFile(ESyncType.Researcher, extFileID);
            }
            return extLinkModel;
        }

        /// <summary>
        /// Adds a blank link for the model's current file to the matching view-model list and
        /// returns it. Eight types are handled; for Media, Event, Family, Group, Researcher or any
        /// other value nothing is added and null is returned.
        /// </summary>
        public DVOC.EXTERNALSYNCVM AddExternalLinkToList(DVOC.ExternalLinkModelVM extLinkModel, ESyncType syncType)
        {
            DVOC.EXTERNALSYNCVM addObject = null;
            switch (syncType)
            {
                // create a new link object with the syncfile ID
                case ESyncType.Subject:
                    // CLOOZRECTYPE records the enum value, so a Subject link stores
                    // (long)ESyncType.Subject.
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalSubjectLinks.Add(addObject);
                    break;
                case ESyncType.Source:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalSourceLinks.Add(addObject);
                    break;
                case ESyncType.EventType:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalEventTypeLinks.Add(addObject);
                    break;
                case ESyncType.Document:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalDocumentLinks.Add(addObject);
                    break;
                case ESyncType.Repository:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalRepositoryLinks.Add(addObject);
                    break;
                case ESyncType.Project:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalProjectLinks.Add(addObject);
                    break;
                case ESyncType.Objective:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalObjectiveLinks.Add(addObject);
                    break;
                case ESyncType.Task:
                    addObject = new DVOC.EXTERNALSYNCVM(NewExternalLink(extLinkModel.ExternalFile.SYNCFILEID));
                    addObject.CLOOZRECTYPE = (long)syncType;
                    extLinkModel.ExternalTaskLinks.Add(addObject);
                    break;
                    // External links for medias are built with the Assisted Link feature on the affected pages
            }
            return addObject;
        }

        /// <summary>
        /// Fills in the external IDs on the link whose CLOOZID equals fenvalixID, for Subject,
        /// Source, Repository and Document links only; any other syncType does nothing. Each of the
        /// four cases follows the same pattern as Subject.
        /// </summary>
        public void UpdateExternalLinkInList(DVOC.ExternalLinkModelVM extLinkModel, long fenvalixID, ESyncType syncType, string syncUniqID,
                                string syncID1, string syncID2 = "", string syncID3 = "", string syncID4 = "", string uidLIST = "")
        {
            switch (syncType)
            {
                case ESyncType.Subject:
                    try { 
                        // SingleOrDefault throws when more than one link matches fenvalixID. The
                        // catch reports that as a conflict and leaves every link unchanged. A
                        // missing match is silently ignored.
                        DVOC.EXTERNALSYNCVM modifiedObject = extLinkModel.ExternalSubjectLinks.SingleOrDefault(e => (e.CLOOZID == fenvalixID));
                        if (modifiedObject != null)
                        {
                            modifiedObject.SYNCUNIQUEID = syncUniqID;
                            modifiedObject.SYNCID1 = syncID1;
                            modifiedObject.SYNCID2 = syncID2;
                            modifiedObject.SYNCID3 = syncID3;
                            modifiedObject.SYNCID4 = syncID4;
                            // Only Subject links strip hyphens from the UID list, so "ab-cd-ef" is
                            // stored as "abcd"; the other cases store uidLIST as given.
                            modifiedObject.UIDLIST = uidLIST.Replace("-", "");
                            // Only the matched link's UPDATEDDATE changes; the file's own date is
                            // set when SaveExternalLinkModel runs.
                            modifiedObject.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            
                        }
                    } catch (Exception ee)
                    {
                        _dialogService.ShowErrorMessage(string.Format("Subject Record {0} is linked to multiple people in the external file.", fenvalixID), "External Link Conflicts");
                        LogUtil.Log(string.Format("UpdateExternalLinks: Subject Conflicts {0}", fenvalixID), ELogPriority.Warning);
                        LogUtil.LogException(ee);
                    }

                    break;
                case ESyncType.Source:
                    try
                    {
                        // As in the Subject case, more than one match falls into the catch below
                        // and no match changes nothing.
                        DVOC.EXTERNALSYNCVM modifiedObject = extLinkModel.ExternalSourceLinks.SingleOrDefault(e => (e.CLOOZID == fenvalixID));
                        if (modifiedObject != null)
                        {
                            modifiedObject.SYNCUNIQUEID = syncUniqID;
                            modifiedObject.SYNCID1 = syncID1;
                            modifiedObject.SYNCID2 = syncID2;
                            modifiedObject.SYNCID3 = syncID3;
                            modifiedObject.SYNCID4 = syncID4;
                            // The UID list is stored unchanged here, hyphens included.
                            modifiedObject.UIDLIST = uidLIST;
                            modifiedObject.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        }
                    } catch (Exception ee)
                    {
                        // The message names the record ID, so a user can find the record linked
                        // more than once.
                        _dialogService.ShowErrorMessage(string.Format("Source Record {0} is linked to multiple sources in the external file.", fenvalixID), "External Link Conflicts");
                        LogUtil.Log(string.Format("UpdateExternalLinks: Source Conflicts {0}", fenvalixID), ELogPriority.Warning);
                        LogUtil.LogException(ee);
                    }
                    break;
                case ESyncType.Repository:
                    try
                    {
                        // Repository links follow the same single-match rule as the cases above.
                        DVOC.EXTERNALSYNCVM modifiedObject = extLinkModel.ExternalRepositoryLinks.SingleOrDefault(e => (e.CLOOZID == fenvalixID));
                        if (modifiedObject != null)
                        {
                            modifiedObject.SYNCUNIQUEID = syncUniqID;
                            modifiedObject.SYNCID1 = syncID1;
                            modifiedObject.SYNCID2 = syncID2;
                            modifiedObject.SYNCID3 = syncID3;
                            modifiedObject.SYNCID4 = syncID4;
                            modifiedObject.UIDLIST = uidLIST;
                            modifiedObject.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        }
                    } catch (Exception ee)
                    {
                        _dialogService.ShowErrorMessage(string.Format("Repository Record {0} is linked to multiple repositories in the external file.", fenvalixID), "External Link Conflicts");
                        LogUtil.Log(string.Format("UpdateExternalLinks: Repository Conflicts {0}", fenvalixID), ELogPriority.Warning);
                        LogUtil.LogException(ee);
                    }
                    break;
                case ESyncType.Document:
                    try { 
                        // Document links are shown to the user as Information Records in the
                        // conflict message below.
                        DVOC.EXTERNALSYNCVM modifiedObject = extLinkModel.ExternalDocumentLinks.SingleOrDefault(e => (e.CLOOZID == fenvalixID));
                        if (modifiedObject != null)
                        {
                            modifiedObject.SYNCUNIQUEID = syncUniqID;
                            modifiedObject.SYNCID1 = syncID1;
                            modifiedObject.SYNCID2 = syncID2;
                            modifiedObject.SYNCID3 = syncID3;
                            modifiedObject.SYNCID4 = syncID4;
                            modifiedObject.UIDLIST = uidLIST;
                            modifiedObject.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        }
                    } catch (Exception ee)
                    {
                        _dialogService.ShowErrorMessage(string.Format("Information Record {0} is linked to multiple records in the external file.", fenvalixID), "External Link Conflicts");
                        LogUtil.Log(string.Format("UpdateExternalLinks: InfoRec Conflicts {0}", fenvalixID), ELogPriority.Warning);
                        LogUtil.LogException(ee);
                    }
                    break;
            }
        }

        /// <summary>
        /// Builds the same unsaved file record as NewExternalLinkModel, with no link lists; -1
        /// marks it as never saved for SaveExternalLinkModel.
        /// </summary>
        public EXTERNALSYNCFILE NewExternalFile()
        {
            return new EXTERNALSYNCFILE
            {
                SYNCFILEID = -1,
                SYNCFILEPATH = "",
                SYNCFILETYPE = 0,
                CREATEDBYID = GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime(),
            };
        }

        /// <summary>
        /// Fetches the external link of the given type and record that belongs to the given sync file
        /// </summary>
        public EXTERNALSYNC GetExternalLinksByIDToFile(ESyncType syncType, long fenvalixID, long syncFileID)
        {
            // Both IDs must be positive; otherwise the result is null without a query, while the
            // list-returning lookups below return an empty list instead.
            if (syncFileID > 0 && fenvalixID > 0)
                return GetDataAccess().GetSyncsByIDandFile(syncType, fenvalixID, syncFileID);
            return null;
        }

        public List<EXTERNALSYNC> GetExternalLinksByFenvalixID(ESyncType syncType, long fenvalixID)
        {
            // A non-positive fenvalixID returns an empty list without querying.
            if (fenvalixID > 0)
                return GetDataAccess().GetSyncsByFenvalixID(syncType, fenvalixID);
            return new List<EXTERNALSYNC>();
        }

        private List<EXTERNALSYNC> GetExternalLinksToFileByType(long syncFileID, ESyncType syncType)
        {
            // A non-positive file ID returns an empty list without querying, so an unsaved file
            // with ID -1 has no links.
            if (syncFileID > 0)
                return GetDataAccess().GetSyncsByTypeandFile(syncType, syncFileID);
            return new List<EXTERNALSYNC>();
        }

        public void DeleteExternalFile(long extFileId)
        {
            // GetDataAccess() is checked because both the record read and the activity entry below
            // depend on it.
            if (GetDataAccess() != null)
            {
                // The record is read before the delete so the activity entry can name the file. A
                // file never saved or an unknown ID has no record, so no activity is logged for it.
                DataAccess.EXTERNALSYNCFILE EXT = GetDataAccess().GetRecord<DataAccess.EXTERNALSYNCFILE>(extFileId);
                if (EXT != null)
                    AddActivity(EActivityAction.Deleted
                        , Path.GetFileName(EXT.SYNCFILEPATH)
                        , (EFileInterfaceType)EXT.SYNCFILETYPE);

                // The delete is handed to DataContentLib whether or not a record was found above.
                DataContentLib.DeleteExternalFile(extFileId);
            }
        }

        public void SaveExternalFile(DVOC.EXTERNALSYNCFILEVM extFileVM)
        {
            // DataContentLib performs the write; SaveExternalLinkModel relies on the file's
            // SYNCFILEID after this call for the links it saves.
            DataContentLib.SaveExternalFile(extFileVM);
        }

        public EXTERNALSYNC NewExternalLink(long syncFileID= -1)
        {
            // The -1 default matches the ID of a file that has not been saved yet.
            return DataContentLib.NewExternalLink(syncFileID);
        }

        public void DeleteExternalLink(long synclinkId)
        {
            DataContentLib.DeleteExternalLink(synclinkId);
        }


        /// <summary>
        /// Used to Save the object to the database.  Based on type it stores the data in all the different sub-tables.
        /// </summary>
        public void SaveSyncLink(DVOC.EXTERNALSYNCVM syncLinkVM)
        {
            // Every link in SaveExternalLinks, whether added or modified, goes through this one
            // call.
            DataContentLib.SaveSyncLink(syncLinkVM);
        }

        public long LookupSyncFileID(string filePath)
        {
            // Maps a file path to its sync file ID through the data access layer.
            return _SQLiteDataAccess.LookupSyncFileIDByName(filePath);
        }
    }
}
