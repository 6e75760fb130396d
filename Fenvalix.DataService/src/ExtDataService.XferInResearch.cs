/*
 * Copies document, project, research objective and research task records from a second data
 * service into the current one. It also prepares the project and research objectives for an
 * external research import. Each transfer method finds the record's TransferObj in a per-type
 * transfer map and returns the stored local ID if the record was already saved. Otherwise it loads
 * the record from _fenvalix2DataService, rewrites its foreign keys to local IDs through other
 * transfer maps or XferIn helpers, and then either overwrites the row named by existingID or adds
 * a new row and records a sync link. Failures are logged and reported to the user, and the method
 * returns null.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using System;
using System.Collections.Generic;
using System.Linq;
using Devart.Data.SQLite;
using RESEARCHTARGETLINK = Fenvalix.DataAccess.RESEARCHTARGETLINK;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// Returns the local DOCUMENTID for the second-database document ID, or null when there is
        /// no second service or an error occurs. A non-null existingID means the local row with
        /// that key is overwritten rather than a new row added.
        /// </summary>
        private long? XferInInfoRecs(long ID, long? existingID)
        {
            try
            {
                // ID must already be a key of the document transfer map. Here the lookup runs
                // before the second-service null check, which is the reverse of XferInProjects.
                TransferObj tObj = _documentTransfers.XferDict[ID];
                // Returning the saved ID lets several records that reference the same document
                // share one local row instead of each adding a copy.
                if (tObj != null && tObj.CurrentID > 0 && tObj.WasSaved) return tObj.CurrentID;
                if (_fenvalix2DataService == null) return null;
                DOCUMENT document = _fenvalix2DataService.GetFenvalixEntity<DOCUMENT>(ID);
                // Repository and source keys are translated through their transfer maps with
                // GetCurrentID. Only positive keys are translated; null or 0 stays as it is.
                if (document.REPOSITORYID != null && document.REPOSITORYID > 0) document.REPOSITORYID = _repositoryTransfers.GetCurrentID((long)document.REPOSITORYID);
                if (document.SOURCEID != null && document.SOURCEID > 0) document.SOURCEID = _sourceTransfers.GetCurrentID((long)document.SOURCEID);
                // Event type, sub-event, place parts, media and venue names are each passed
                // through their own XferIn helper, and the returned local ID replaces the field.
                // For example, an ADM2PLACEPARTID of 17 becomes whatever XferInPlacePart(17)
                // returns.
                if (document.EVENTTYPECODE != null && document.EVENTTYPECODE > 0) { document.EVENTTYPECODE = XferInEventType(document.EVENTTYPECODE ?? 0); }
                if (document.SUBEVENTID != null && document.SUBEVENTID > 0) { document.SUBEVENTID = XferInListValue(document.SUBEVENTID ?? 0, 0, ""); }
                if (document.ADM0PLACEPARTID != null && document.ADM0PLACEPARTID > 0) { document.ADM0PLACEPARTID = XferInPlacePart(document.ADM0PLACEPARTID ?? 0); }
                if (document.ADM1PLACEPARTID != null && document.ADM1PLACEPARTID > 0) { document.ADM1PLACEPARTID = XferInPlacePart(document.ADM1PLACEPARTID ?? 0); }
                if (document.ADM2PLACEPARTID != null && document.ADM2PLACEPARTID > 0) { document.ADM2PLACEPARTID = XferInPlacePart(document.ADM2PLACEPARTID ?? 0); }
                if (document.ADM3PLACEPARTID != null && document.ADM3PLACEPARTID > 0) { document.ADM3PLACEPARTID = XferInPlacePart(document.ADM3PLACEPARTID ?? 0); }
                if (document.ADM4PLACEPARTID != null && document.ADM4PLACEPARTID > 0) { document.ADM4PLACEPARTID = XferInPlacePart(document.ADM4PLACEPARTID ?? 0); }
                if (document.ADM5PLACEPARTID != null && document.ADM5PLACEPARTID > 0) { document.ADM5PLACEPARTID = XferInPlacePart(document.ADM5PLACEPARTID ?? 0); }
                if (document.PRIMARYMEDIAID != null && document.PRIMARYMEDIAID > 0) { document.PRIMARYMEDIAID = XferInMedia(document.PRIMARYMEDIAID ?? 0); }
                if (document.VENUENAME1ID != null && document.VENUENAME1ID > 0) { document.VENUENAME1ID=XferInListValue(document.VENUENAME1ID ?? 0, 0, ""); }
                if (document.VENUENAME2ID != null && document.VENUENAME2ID > 0) { document.VENUENAME2ID=XferInListValue(document.VENUENAME2ID ?? 0, 0, ""); }
                if (document.DISPLAYONEDIT != null && document.DISPLAYONEDIT > 0) { document.DISPLAYONEDIT = XferInMedia(document.DISPLAYONEDIT ?? 0); }
                // Researcher keys are only checked for null, so a 0 is also passed to
                // XferInResearcher, unlike the fields above.
                if (document.UPDATEDBYID != null) { document.UPDATEDBYID = XferInResearcher((long)document.UPDATEDBYID); }
                if (document.CREATEDBYID != null) { document.CREATEDBYID = XferInResearcher((long)document.CREATEDBYID); }
                if (existingID != null)
                {
                    // The local key is put on the loaded entity so the update writes over that
                    // existing row.
                    document.DOCUMENTID = existingID;
                    _dataService.UpdateFenvalixEntity(document);
                }
                else
                {
                    // The key is cleared so that AddFenvalixEntity assigns a new ID. Keeping the
                    // foreign key from the second database could collide with an existing row.
                    document.DOCUMENTID = null;
                    existingID = _dataService.AddFenvalixEntity(document);
                    // Runs only when the add produced a key. The result of AddNewExtSyncLink,
                    // built from the new local ID and the original ID as text, is stored with
                    // UpdateID under the original ID in the document map.
                    if (existingID != null) _documentTransfers.UpdateID(ID, AddNewExtSyncLink((long)existingID, ESyncType.INSPECTOR, ID.ToString(), ID.ToString()));
                }
                // Shared content is copied only for entries flagged new or needing update. IsNew
                // is passed on to XferInCommonContent, which gets both the original and the local
                // ID.
                if (tObj.IsNew || tObj.NeedsUpdate)
                {
                    if (existingID != null && existingID > 0) XferInCommonContent(ID, (long)existingID, tObj.IsNew);
                }
                // Setting WasSaved is what lets the early return at the top take effect on later
                // calls for the same ID.
                tObj.WasSaved = true;
                return existingID;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                // The non-critical dialog tells the user to restore the original database, and the
                // null return tells the caller that nothing was saved.
                _dialogService.ShowNonCriticalExceptionMessage("An error occurred while transferring Information records.", "Click Continue to restore original database.", e.Message);
                return null;
            }
        }

        /// <summary>
        /// Same pattern as XferInInfoRecs for projects, where only the researcher keys need
        /// translation.
        /// </summary>
        private long? XferInProjects(long ID, long? existingID)
        {
            try
            {
                if (_fenvalix2DataService == null) return null;
                // The service check comes first here, so a missing service returns null even when
                // ID is not in the project map.
                TransferObj tObj = _projectTransfers.XferDict[ID];
                if (tObj != null && tObj.CurrentID > 0 && tObj.WasSaved) return tObj.CurrentID;
                PROJECT project = _fenvalix2DataService.GetFenvalixEntity<PROJECT>(ID);
                if (project.UPDATEDBYID != null) { project.UPDATEDBYID = XferInResearcher((long)project.UPDATEDBYID); }
                if (project.CREATEDBYID != null) { project.CREATEDBYID = XferInResearcher((long)project.CREATEDBYID); }
                if (existingID != null)
                {
                    project.PROJECTID = existingID;
                    _dataService.UpdateFenvalixEntity(project);
                }
                else
                {
                    // Clearing the key makes the add assign a fresh local PROJECTID, as with
                    // documents.
                    project.PROJECTID = null;
                    existingID = _dataService.AddFenvalixEntity(project);
                    if (existingID != null) _projectTransfers.UpdateID(ID, AddNewExtSyncLink((long)existingID, ESyncType.Project, ID.ToString(), ID.ToString()));
                }
                tObj.WasSaved = true;
                return existingID;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _dialogService.ShowNonCriticalExceptionMessage("An error occurred while transferring Project records.", "Click Continue to restore original database.", e.Message);
                return null;
            }
        }

        /// <summary>
        /// Same pattern for research objectives. PROJECTID is read from the project map with
        /// GetCurrentID and is not transferred here.
        /// </summary>
        private long? XferInResearchObjectives(long ID, long? existingID)
        {
            try
            {
                TransferObj tObj = _objectiveTransfers.XferDict[ID];
                if (tObj != null && tObj.CurrentID > 0 && tObj.WasSaved) return tObj.CurrentID;
                if (_fenvalix2DataService == null) return null;
                RESEARCHOBJECTIVE researchObjective = _fenvalix2DataService.GetFenvalixEntity<RESEARCHOBJECTIVE>(ID);
                // Only a positive PROJECTID is translated; null or 0 is left untouched.
                if (researchObjective.PROJECTID != null && researchObjective.PROJECTID > 0) { researchObjective.PROJECTID = _projectTransfers.GetCurrentID((long)researchObjective.PROJECTID); }
                if (researchObjective.UPDATEDBYID != null) { researchObjective.UPDATEDBYID = XferInResearcher((long)researchObjective.UPDATEDBYID); }
                if (researchObjective.CREATEDBYID != null) { researchObjective.CREATEDBYID = XferInResearcher((long)researchObjective.CREATEDBYID); }
                if (existingID != null)
                {
                    researchObjective.RESEARCHOBJECTIVEID = existingID;
                    _dataService.UpdateFenvalixEntity(researchObjective);
                }
                else
                {
                    // Clearing the key lets the add assign a new local objective ID.
                    researchObjective.RESEARCHOBJECTIVEID = null;
                    existingID = _dataService.AddFenvalixEntity(researchObjective);
                    if (existingID != null) _objectiveTransfers.UpdateID(ID, AddNewExtSyncLink((long)existingID, ESyncType.Objective, ID.ToString(), ID.ToString()));
                }
                tObj.WasSaved = true;
                return existingID;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _dialogService.ShowNonCriticalExceptionMessage("An error occurred while transferring Research Objective records.", "Click Continue to restore original database.", e.Message);
                return null;
            }
        }

        /// <summary>
        /// Same pattern for research tasks. Source, objective and repository keys come from their
        /// transfer maps. RESEARCHERID goes through XferInResearcher, but only when it is positive.
        /// </summary>
        private long? XferInResearchTasks(long ID, long? existingID)
        {
            try
            {
                TransferObj tObj = _taskTransfers.XferDict[ID];
                if (tObj != null && tObj.CurrentID > 0 && tObj.WasSaved) return tObj.CurrentID;
                if (_fenvalix2DataService == null) return null;
                RESEARCHTASK researchTask = _fenvalix2DataService.GetFenvalixEntity<RESEARCHTASK>(ID);
                if (researchTask.SOURCEID != null && researchTask.SOURCEID > 0) { researchTask.SOURCEID = _sourceTransfers.GetCurrentID((long)researchTask.SOURCEID); }
                if (researchTask.RESEARCHOBJECTIVEID != null && researchTask.RESEARCHOBJECTIVEID > 0) { researchTask.RESEARCHOBJECTIVEID = _objectiveTransfers.GetCurrentID((long)researchTask.RESEARCHOBJECTIVEID); }
                if (researchTask.REPOSITORYID != null && researchTask.REPOSITORYID > 0) { researchTask.REPOSITORYID = _repositoryTransfers.GetCurrentID((long)researchTask.REPOSITORYID); }
                if (researchTask.RESEARCHERID != null && researchTask.RESEARCHERID > 0) { researchTask.RESEARCHERID = XferInResearcher((long)researchTask.RESEARCHERID); }
                if (researchTask.UPDATEDBYID != null) { researchTask.UPDATEDBYID = XferInResearcher((long)researchTask.UPDATEDBYID); }
                if (researchTask.CREATEDBYID != null) { researchTask.CREATEDBYID = XferInResearcher((long)researchTask.CREATEDBYID); }
                if (existingID != null)
                {
                    researchTask.TASKID = existingID;
                    _dataService.UpdateFenvalixEntity(researchTask);
                }
                else
                {
                    // Clearing the key lets the add assign a new local TASKID.
                    researchTask.TASKID = null;
                    existingID = _dataService.AddFenvalixEntity(researchTask);
                    if (existingID != null) _taskTransfers.UpdateID(ID, AddNewExtSyncLink((long)existingID, ESyncType.Task, ID.ToString(), ID.ToString()));
                }
                tObj.WasSaved = true;
                return existingID;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _dialogService.ShowNonCriticalExceptionMessage("An error occurred while transferring Task records.", "Click Continue to restore original database.", e.Message);
                return null;
            }
        }

        #region Import External Data
        /// <summary>
        /// Creates or updates the project that imported research is attached to and returns its
        /// local ID. Returns null when the parameters are null, the chosen project is missing, or
        /// an error occurs.
        /// </summary>
        private long? SetupProjectForExternalImport(ResearchImportParameters researchImportParameters)
        {
            try
            {
                if (researchImportParameters == null) return null;
                long? projectID = null;
                // A new project takes its text fields from the parameters through FillTokens. The
                // current researcher is set as both creator and updater, and both dates are set to
                // the current UTC time.
                if (researchImportParameters.CreateNewProject)
                {
                    // create new project
                    PROJECT projectRecord = new PROJECT
                    {
                        PROJECTID = null,
                        TITLE = FillTokens(researchImportParameters.ProjectTitle),
                        PURPOSE = FillTokens(researchImportParameters.ProjectPurpose),
                        DESCRIPTION = FillTokens(researchImportParameters.ProjectDescription),
                        ALTERNATEID = "",
                        COMMENTS = FillTokens(researchImportParameters.ProjectComment),
                        STATUSNOTE = "",
                        PRIORITY = 0,
                        USERRATING = null,
                        COMPLETED = 0,
                        HIDDEN = 0,
                        URL = "",
                        CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    // The add assigns and returns the new key because PROJECTID was set to null.
                    projectID = _dataService.AddFenvalixEntity(projectRecord);

                    // The title is recorded as the last project name after the save in both
                    // branches.
                    _dataService.SetLastProjectName(projectRecord.TITLE);
                }
                else
                {
                    // get and update project
                    PROJECT projectRecord = _dataService.GetFenvalixEntity<PROJECT>(researchImportParameters.ProjectID);
                    if (projectRecord != null)
                    {
                        // An empty title parameter keeps the stored title. Purpose, description
                        // and comments are always replaced by FillTokens of the parameters.
                        if (!string.IsNullOrEmpty(researchImportParameters.ProjectTitle))
                        {
                            projectRecord.TITLE = FillTokens(researchImportParameters.ProjectTitle);
                        }
                        projectRecord.PURPOSE = FillTokens(researchImportParameters.ProjectPurpose);
                        projectRecord.DESCRIPTION = FillTokens(researchImportParameters.ProjectDescription);
                        projectRecord.COMMENTS = FillTokens(researchImportParameters.ProjectComment);
                        projectRecord.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                        projectRecord.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        // The returned ID comes from the loaded record, not from the parameters.
                        projectID = projectRecord.PROJECTID;

                        _dataService.UpdateFenvalixEntity(projectRecord);

                        _dataService.SetLastProjectName(projectRecord.TITLE);
                    }
                    else
                    {
                        // A missing project is only logged at information level, and projectID
                        // stays null.
                        LogUtil.Log("SetupProjectForExternalImport: ProjectID not found.", ELogPriority.Information);
                    }
                }
                return projectID;
            }
            catch (Exception e)
            {
                LogUtil.Log("Error in SetupProjectForExternalImport", ELogPriority.Warning);
                LogUtil.LogException(e);
                // Unlike the transfer methods, this uses the regular exception dialog rather than
                // the non-critical one.
                _dialogService.ShowExceptionMessage("An error occurred while setting up Project record for imported data.", "Contact Fenvalix support.", e.Message);
                return null;
            }
        }

        private bool HasDuplicateObjective(TransferObj tObj, long projectID)
        {
            foreach (TLinkModel tLinkModel in tObj.Links)
            {
                TransferObj srcTObj = _subjectTransfers.XferDict[tLinkModel.LinkID];
            }

            return false;
        }

        /// <summary>
        /// For one source transfer object, either skips it, adds its subjects to matching existing
        /// objectives, or creates a new objective. Only the last case returns an ID; skip, handled
        /// and error cases all return null.
        /// </summary>
        private long? SetupResearchObjectiveForExternalImport(TransferObj srcTObj, long projectID, ResearchImportParameters researchImportParameters)
        {
            try
            {
                RESEARCHOBJECTIVE newObjective;

                // The skip and reuse branches need a local source ID and at least one subject
                // link. Otherwise a new objective is always created.
                if (srcTObj.CurrentID > 0 && srcTObj.Links != null && srcTObj.Links.Count > 0)
                {
                    // Subject link IDs are mapped to local IDs before IsFullyDocumented is asked.
                    // When that option is on and everything is documented, the source is skipped.
                    if (researchImportParameters.OnlyCreateObjectivesUndocumentedSource && _dataService.IsFullyDocumented(srcTObj.CurrentID, srcTObj.Links.Select(s => new TLinkModel { LinkID = _subjectTransfers.XferDict[s.LinkID].CurrentID }).ToList()))
                    {
                        LogUtil.XLog(string.Format("Import: Source and ALL related subjects are document; Skipped source {0}", srcTObj.CurrentID.ToString()), ELogPriority.Warning);
                        return null;
                    }
                    else if (researchImportParameters.UseExistingObjectives)
                    {
                        // Finds objectives in this project that already cover the local source. If
                        // there are none, control falls through to creating a new objective.
                        List<long> existingObjectiveIDs = _dataService.GetExistingObjectives(srcTObj.CurrentID, projectID);
                        if (existingObjectiveIDs.Count() > 0)
                        {
                            foreach (long existingObjectiveID in existingObjectiveIDs)
                            {
                                // look for existing subject 
                                List<RESEARCHTARGETLINK> subjectList = _dataService.GetTargetLinksForObjective(existingObjectiveID).Where(t => t.TARGETTYPE == 1).ToList();
                                // This list is built once, before any links are added. It keeps
                                // only the subjects of this source that are not yet targets of the
                                // objective. Links are matched on the subject's local ID against TARGETID.
                                IEnumerable<TLinkModel> tLinkModels = srcTObj.Links.Where(s => !subjectList.Any(t => _subjectTransfers.XferDict[s.LinkID].CurrentID == t.TARGETID)).ToList();
                                foreach (TLinkModel tLinkModel in tLinkModels)
                                {
                                    TransferObj tObj = _subjectTransfers.XferDict[tLinkModel.LinkID];
                                    // A missing subject is linked only if its transfer entry is
                                    // new, needs update or was selected; other missing subjects
                                    // get no link.
                                    if (tObj.IsNew || tObj.NeedsUpdate || tObj.IsSelected)
                                    {
                                        // RESEARCHTARGETID is null so the add assigns a key.
                                        // TARGETID is the subject's local ID, and the link detail
                                        // text is copied.
                                        RESEARCHTARGETLINK rLink = new RESEARCHTARGETLINK
                                        {
                                            RESEARCHTARGETID = null,
                                            RESEARCHOBJECTIVEID = existingObjectiveID,
                                            TARGETID = tObj.CurrentID,
                                            TARGETTYPE = 1,
                                            DETAILNOTES = tLinkModel.TargetDetail
                                        };
                                        _dataService.AddFenvalixEntity(rLink);
                                    }
                                }
                                // Reloaded so the search string passed below includes the links
                                // just added.
                                subjectList = _dataService.GetTargetLinksForObjective(existingObjectiveID).Where(t => t.TARGETTYPE == 1).ToList();
                                // tLinkModels counts every subject that was missing, including
                                // ones skipped above. For example, if the objective targets
                                // subject 5 and the source links subjects 5 and 8, the list holds
                                // 8. The objective is then reopened and a task set up even if 8
                                // got no link.
                                if (tLinkModels != null && tLinkModels.ToList().Count() > 0)
                                {
                                    // The objective is reopened by clearing COMPLETED and HIDDEN
                                    // so the new work shows up.
                                    RESEARCHOBJECTIVE objective = _dataService.GetDataAccess().GetRecord<RESEARCHOBJECTIVE>(existingObjectiveID);
                                    objective.COMPLETED = 0;
                                    objective.HIDDEN = 0;
                                    _dataService.GetDataAccess().UpdateRecord<RESEARCHOBJECTIVE>(objective);
                                    // The task setup gets the objective ID, the source, whether
                                    // the source's AdditionalID is a key of the repository map,
                                    // and a search string built from the refreshed subject links
                                    // and the missing ones.
                                    SetupResearchTaskForExternalImport(objective.RESEARCHOBJECTIVEID.GetValueOrDefault(), srcTObj, _repositoryTransfers.XferDict.ContainsKey(srcTObj.AdditionalID), researchImportParameters, SetupSearchParamsStr(subjectList, tLinkModels.ToList()));

                                }
                            }
                            // this source hass been handled
                            return null;
                        }
                    }
                }
                // no existing found so create new objective
                newObjective = new RESEARCHOBJECTIVE
                {
                    RESEARCHOBJECTIVEID = null,
                    PROJECTID = projectID,
                    ALTERNATEID = "",
                    TITLE = FillTokens(researchImportParameters.ObjectiveTitle, srcTObj.SourceName),
                    OBJECTIVE = FillTokens(researchImportParameters.ObjectiveObjective, srcTObj.SourceName),
                    KNOWNINFORMATION = "",
                    HYPOTHESIS = "",
                    CONCLUSION = "",
                    PRIORITY = 0,
                    USERRATING = null,
                    STATUSNOTE = "",
                    COMMENTS = FillTokens(researchImportParameters.ObjectiveComment, srcTObj.SourceName),
                    COMPLETED = 0,
                    HIDDEN = 0,
                    URL = "",
                    CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };

                // Returns the key the add assigns, since RESEARCHOBJECTIVEID was set to null.
                return _dataService.AddFenvalixEntity(newObjective);

            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                // The project ID is logged to help locate which import failed.
                LogUtil.Log(string.Format("Adding research objective with ProjectID {0}", projectID), ELogPriority.Warning);
                _dialogService.ShowExceptionMessage("An error occurred while setting up Objective record for imported data.", "Contact Fenvalix support.", e.Message);
                return null;
            }
        }
        #endregion
    }
}
