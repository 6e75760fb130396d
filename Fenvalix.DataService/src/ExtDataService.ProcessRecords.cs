using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        #region Project
        /// <summary>
        /// Imports projects from the external database. Every record is saved because the
        /// created-by and updated-by IDs must be remapped to local researcher IDs. It returns false
        /// on any error that escapes the inner conflict handler, and the caller decides what to do
        /// next.
        /// </summary>
        private bool ProcessProjects()
        {

            try
            {
                //
                // SAVE ALL PROJECT RECORDS - Save everything since all the created/updated by fields need to be updated.
                //

                int pageNbr = 1;
                // The page size controls how many records are held in memory at once. It also sets
                // the stop condition below, so both must stay in step.
                int pageSize = 5000;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<PROJECT> projectQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<PROJECT>(pageNbr, pageSize);
                    // Paging stops at the first page that is not full. For example, 12,000 rows at
                    // 5,000 per page are read as 5,000, 5,000 and 2,000. With exactly 10,000 rows,
                    // a third empty page is fetched before the loop ends.
                    hasRows = projectQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all Projects in the external DB
                    foreach (PROJECT prj in projectQueryPageResults)
                    {
                        //Save the current PK
                        long prjPKID = prj.PROJECTID ?? 0;

                        //
                        // UPDATES TO ID REFERENCES
                        //

                        // Update CreatedBy
                        if (null != prj.CREATEDBYID && prj.CREATEDBYID > 0)
                            prj.CREATEDBYID = ResearcherDict[(long)prj.CREATEDBYID];

                        // Update UpdatedBy
                        if (null != prj.UPDATEDBYID && prj.UPDATEDBYID > 0)
                            prj.UPDATEDBYID = ResearcherDict[(long)prj.UPDATEDBYID];

                        //
                        // SAVE & PROCESS ATTRIBUTES
                        //

                        // Fenvalix ID is not null, so check for conflicts
                        if (_projectTransfers.GetCurrentID(prjPKID) != null)
                        {
                            // Set current pk and addtl. properties from external file.
                            prj.PROJECTID = _projectTransfers.GetCurrentID(prjPKID);

                            // The record now carries the linked local key, so this overwrites the
                            // local project with the external values, including the remapped
                            // researcher IDs.
                            _dataService.UpdateFenvalixEntity<PROJECT>(prj);

                            // Update the External SyncLink record with the updated by id and date
                            try
                            {
                                // SingleOrDefault throws if more than one sync link points at the
                                // same local project. That case lands in the catch below, which
                                // reports it and moves on to the next record.
                                var existingSyncRecord = ExternalLinkModelVM.ExternalProjectLinks.SingleOrDefault(e => e.CLOOZID == prj.PROJECTID);
                                existingSyncRecord.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                // Sync link times are kept in UTC.
                                existingSyncRecord.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            }
                            catch (Exception ex)
                            {
                                // Multiple Projects here is possible, but presumably a user error, so just keep the selected one.
                                _dialogService.ShowErrorMessage(string.Format("Project Record {0} is linked to multiple projects in the external file.", _projectTransfers.GetCurrentID(prjPKID)), "External Link Conflicts", null);
                                // This is logged as an error, not a critical failure, so one
                                // conflicting link does not stop the rest of the import.
                                LogUtil.Log(string.Format("ProcessProjects: Project Conflicts {0}", _projectTransfers.GetCurrentID(prjPKID)), ELogPriority.Error);
                                LogUtil.LogException(ex);
                            }
                        }
                        else
                        {
                            // No existing project link or resolved conflict, so create a new one from the external file.
                            _projectTransfers.AddObject(prjPKID, false, "", 0);
                            // The key is cleared so the insert assigns a new local key. The
                            // external key is still held in prjPKID and is used for the sync link
                            // and the translation entry.
                            prj.PROJECTID = null;
                            var newPKNbr = _dataService.AddFenvalixEntity<PROJECT>(prj);

                            // Set the syncLinkRecordID in the translation. Even without a link we need to track this link id.
                            _projectTransfers.UpdateID(prjPKID, this.AddNewExtSyncLink(newPKNbr, ESyncType.Project, prjPKID.ToString(), prjPKID.ToString()));
                        }
                    } // Project objects for loop.
                } // Paging-Loop
            }
            catch (Exception ex)
            {
                // Any other failure is sent to the import log listeners as critical and stops the
                // project transfer. Later steps that look up projects through the translation
                // table then only see the records handled before the failure.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring Project records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
        #endregion

        #region Media
        /// <summary>
        /// Copies external media as lookup records and fills MediaDict with external-to-local key
        /// pairs. Repositories read MediaDict later, so media must be processed first.
        /// </summary>
        private bool ProcessMedia()
        {
            // Transfer all the records and update Ids.
            try
            {
            //
            // SAVE ALL MEDIA RECORDS - Saved as FenvalixLookup records.
            //

                int pageNbr = 1;
                int pageSize = 5000;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<MEDIA> mediaQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<MEDIA>(pageNbr, pageSize);
                    hasRows = mediaQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all Media in the external DB
                    foreach (MEDIA mda in mediaQueryPageResults)
                    {
                        //Save the current PK
                        long mdaPKID = mda.MEDIAID ?? 0;
                        // The key is cleared so that the save can insert a new local row. The
                        // external key is kept in mdaPKID.
                        mda.MEDIAID = null;

                        //
                        // UPDATES TO ATTRIBUTES
                        //

                        // Update CreatedBy
                        if (null != mda.CREATEDBYID && mda.CREATEDBYID > 0)
                            mda.CREATEDBYID = ResearcherDict[(long)mda.CREATEDBYID];

                        // Update UpdatedBy
                        if (null != mda.UPDATEDBYID && mda.UPDATEDBYID > 0)
                            mda.UPDATEDBYID = ResearcherDict[(long)mda.UPDATEDBYID];

                        //
                        // SAVE & PROCESS ATTRIBUTES
                        //
                        var newpk = _dataService.SaveFenvalixLookup<MEDIA>(mda);

                        // only return new pk if a new record was created
                        if (newpk.HasValue)
                            MediaDict.Add(mdaPKID, (long)newpk);
                    } // Media objects for loop.
                } // Paging-Loop
            }
            catch (Exception ex)
            {
                // A failure here leaves MediaDict only partly filled.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring Media records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
        #endregion

        #region Researchers
        /// <summary>
        /// Creates local researchers and fills ResearcherDict. Every other step remaps its
        /// created-by and updated-by IDs through ResearcherDict, so this step must run before all
        /// of them.
        /// </summary>
        private bool ProcessResearchers()
        {
            try
            {
            //
            // GET NEW PK'S FOR USERS - Have to create the records and store the new pk's for use in the other tables
            //

            int pageNbr = 1;
                // Uses the same paging rule as the other steps: stop at the first page that is not
                // full.
                int pageSize = 5000;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<RESEARCHER> researcherQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<RESEARCHER>(pageNbr, pageSize);
                    hasRows = researcherQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all researcher records in the external DB
                    foreach (RESEARCHER resr in researcherQueryPageResults)
                    {
                        //Save the current PK
                        long resrPKID = resr.RESEARCHERID ?? 0;
                        // The key is cleared so the lookup save can insert a new row. The external
                        // key stays in resrPKID.
                        resr.RESEARCHERID = null;
                        // A null result means no new record was created, as the comment below
                        // says. In that case no entry is added to ResearcherDict for this external
                        // ID.
                        var newpk = _dataService.SaveFenvalixLookup<RESEARCHER>(resr);

                        // only return new pk if a new record was created
                        // It's possible the user exists, then this value is null.
                        if (newpk.HasValue)
                            this.ResearcherDict.Add(resrPKID, (long)newpk);
                    } // Researcher objects for loop.
                } // Paging-Loop

            }
            catch (Exception ex)
            {
                // If researchers fail, the later remapping through ResearcherDict has no complete
                // set of keys to work from.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring Researcher records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }

            // An empty external researcher table still returns true and leaves ResearcherDict
            // empty.
            return true;
        }
        #endregion

        #region Subject
        /// <summary>
        /// Subjects rely on Name1Dict to Name4Dict, PlacePartDict, ListValueDict and ResearcherDict
        /// already being filled. Every non-null, positive reference is replaced through those
        /// dictionaries before the save.
        /// </summary>
        private bool ProcessSubjects()
        {
            // Process subjects
            // Check the translation table for the corresponding link.
            //      If a link exists, then update the linked subject from the external file.
            // If there's no link, copy over the subject and create an external link.
            // Need to insert the sync records after each object record.
            try
            {
            //loop up all subjects in the external DB
            int pageNbr = 1;
                // Subjects are read in pages of 2,500 instead of 5,000. The stop test below
                // compares against this value, so they must change together.
                int pageSize = 2500;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<SUBJECT> subjectQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<SUBJECT>(pageNbr, pageSize);
                    // For example, 6,000 subjects are read as 2,500, 2,500 and 1,000, and the loop
                    // stops after the third page.
                    hasRows = subjectQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all Subjects in the external DB
                    foreach (SUBJECT tr in subjectQueryPageResults)
                    {
                        //Save the current PK
                        long trPKID = tr.SUBJECTID ?? 0;

                        //
                        // UPDATES TO ID REFERENCES
                        //

                        //Update the global Name Dict key
                        if (null != tr.NAMEID1 && tr.NAMEID1 > 0)
                            tr.NAMEID1 = Name1Dict[(long)tr.NAMEID1];

                        //Update the global Name Dict key
                        if (null != tr.NAMEID2 && tr.NAMEID2 > 0)
                            tr.NAMEID2 = Name2Dict[(long)tr.NAMEID2];

                        //Update the global Name Dict key
                        if (null != tr.NAMEID3 && tr.NAMEID3 > 0)
                            tr.NAMEID3 = Name3Dict[(long)tr.NAMEID3];

                        //Update the global Name Dict key
                        if (null != tr.NAMEID4 && tr.NAMEID4 > 0)
                            tr.NAMEID4 = Name4Dict[(long)tr.NAMEID4];

                        //Update the global Place Dict metadata key
                        if (null != tr.ADM0PLACEPARTID && tr.ADM0PLACEPARTID > 0)
                            tr.ADM0PLACEPARTID = PlacePartDict[(long)tr.ADM0PLACEPARTID];

                        //Update the global Place Dict metadata key
                        if (null != tr.ADM1PLACEPARTID && tr.ADM1PLACEPARTID > 0)
                            tr.ADM1PLACEPARTID = PlacePartDict[(long)tr.ADM1PLACEPARTID];

                        //Update the global Place Dict metadata key
                        if (null != tr.ADM2PLACEPARTID && tr.ADM2PLACEPARTID > 0)
                            tr.ADM2PLACEPARTID = PlacePartDict[(long)tr.ADM2PLACEPARTID];

                        //Update the global Place Dict metadata key
                        if (null != tr.ADM3PLACEPARTID && tr.ADM3PLACEPARTID > 0)
                            tr.ADM3PLACEPARTID = PlacePartDict[(long)tr.ADM3PLACEPARTID];

                        //Update the global Place Dict metadata key
                        if (null != tr.ADM4PLACEPARTID && tr.ADM4PLACEPARTID > 0)
                            tr.ADM4PLACEPARTID = PlacePartDict[(long)tr.ADM4PLACEPARTID];

                        //Update the global Place Dict metadata key
                        if (null != tr.ADM5PLACEPARTID && tr.ADM5PLACEPARTID > 0)
                            tr.ADM5PLACEPARTID = PlacePartDict[(long)tr.ADM5PLACEPARTID];

                        //Entity Type Transfer
                        if (null != tr.ENTITYTYPEID && tr.ENTITYTYPEID > 0)
                            tr.ENTITYTYPEID = ListValueDict[(long)tr.ENTITYTYPEID];

                        //Update CreatedBy
                        if (null != tr.CREATEDBYID && tr.CREATEDBYID > 0)
                            tr.CREATEDBYID = ResearcherDict[(long)tr.CREATEDBYID];

                        //Update UpdatedBy
                        if (null != tr.UPDATEDBYID && tr.UPDATEDBYID > 0)
                            tr.UPDATEDBYID = ResearcherDict[(long)tr.UPDATEDBYID];

                        //
                        // SAVE & PROCESS ATTRIBUTES
                        //

                        // Fenvalix ID is not null, so check for conflicts
                        if (_subjectTransfers.GetCurrentID(trPKID) != null)
                        {
                            // Set current pk and addtl. properties from external file.
                            tr.SUBJECTID = _subjectTransfers.GetCurrentID(trPKID);

                            // This overwrites the linked local subject with the external values
                            // after every reference has been remapped.
                            _dataService.UpdateFenvalixEntity<SUBJECT>(tr);

                            // Update the External SyncLink record with the updated by id and date
                            try
                            {
                                // More than one link for one local subject makes SingleOrDefault
                                // throw. That is reported below, and the loop carries on.
                                var existingSyncRecord = ExternalLinkModelVM.ExternalSubjectLinks.SingleOrDefault(e => e.CLOOZID == tr.SUBJECTID);
                                existingSyncRecord.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                // The sync link records who ran the import, not the record's own
                                // updated-by value.
                                existingSyncRecord.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            }
                            catch (Exception ex)
                            {
                                // Multiple Subjects here is possible, but presumably a user error, so just keep the selected one.
                                _dialogService.ShowErrorMessage(string.Format("Subject Record {0} is linked to multiple subjects in the external file.", _subjectTransfers.GetCurrentID(trPKID)), "External Link Conflicts", null);
                                // Conflicts are logged as errors, and the subject stays updated
                                // from the external file.
                                LogUtil.Log(string.Format("ProcessSubjects: Subject Conflicts {0}", _subjectTransfers.GetCurrentID(trPKID)), ELogPriority.Error);
                                LogUtil.LogException(ex);
                            }
                        }
                        else
                        {
                            // No existing subject link or resolved conflict, so create a new one from the external file.
                            _subjectTransfers.AddObject(trPKID, false, "", 0);
                            // The key is cleared so the insert assigns a new local key. The
                            // translation entry is added first, keyed by the external ID, and then
                            // given the new sync link ID.
                            tr.SUBJECTID = null;
                            var newPKNbr = _dataService.AddFenvalixEntity<SUBJECT>(tr);

                            // Set the syncLinkRecordID in the translation. Even without a link we need to track this link id.
                            _subjectTransfers.UpdateID(trPKID, this.AddNewExtSyncLink(newPKNbr, ESyncType.Subject, trPKID.ToString(), trPKID.ToString()));
                        }
                    } // Subject objects for loop.
                } // Paging-Loop
            }
            catch (Exception ex)
            {
                // A failure here stops the subject transfer. Subjects saved before the failure are
                // kept as they are.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring Subject records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
        #endregion

        #region Repositories
        /// <summary>
        /// Repositories remap DISPLAYONEDIT through MediaDict, so media must be processed first.
        /// Researcher IDs are remapped as in the other steps.
        /// </summary>
        private bool ProcessRepositories()
        {
            try
            {
                //loop up all repositories in the external DB
                int pageNbr = 1;
                // Uses the same full-page stop rule as the other steps.
                int pageSize = 5000;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<REPOSITORY> repositoryQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<REPOSITORY>(pageNbr, pageSize);
                    // For example, 5,000 repositories take two fetches, and the second one comes
                    // back empty.
                    hasRows = repositoryQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all Repositories in the external DB
                    foreach (REPOSITORY rp in repositoryQueryPageResults)
                    {
                        //Save the current PK
                        long rpPKID = rp.REPOSITORYID ?? 0;

                        //
                        // UPDATES TO ATTRIBUTES
                        //

                        //Media Update
                        if (null != rp.DISPLAYONEDIT && rp.DISPLAYONEDIT > 0)
                            rp.DISPLAYONEDIT = MediaDict.TryGetValue((long)rp.DISPLAYONEDIT, out var mediaId) ? mediaId : null;


                        //Update CreatedBy
                        if (null != rp.CREATEDBYID && rp.CREATEDBYID > 0)
                            rp.CREATEDBYID = ResearcherDict[(long)rp.CREATEDBYID];

                        //Update UpdatedBy
                        if (null != rp.UPDATEDBYID && rp.UPDATEDBYID > 0)
                            rp.UPDATEDBYID = ResearcherDict[(long)rp.UPDATEDBYID];

                        //
                        // SAVE & PROCESS ATTRIBUTES
                        //

                        // Fenvalix ID is not null, so check for conflicts
                        if (_repositoryTransfers.GetCurrentID(rpPKID) != null)
                        {
                            // Set current pk and addtl. properties from external file.
                            rp.REPOSITORYID = _repositoryTransfers.GetCurrentID(rpPKID);

                            // The record carries the linked local key at this point, so this is an
                            // update, not an insert.
                            _dataService.UpdateFenvalixEntity<REPOSITORY>(rp);

                            // Update the External SyncLink record with the updated by id and date
                            try
                            {
                                // Unlike the other steps, a missing link is skipped here rather
                                // than reaching the catch. Only duplicate links throw.
                                var existingSyncRecord = ExternalLinkModelVM.ExternalRepositoryLinks.SingleOrDefault(e => e.CLOOZID == rp.REPOSITORYID);
                                // No link for this local repository means there is nothing to
                                // stamp.
                                if (existingSyncRecord != null)
                                {
                                    existingSyncRecord.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                    existingSyncRecord.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                                }
                            }
                            catch (Exception ex)
                            {
                                // Multiple Repositories here is possible, but presumably a user error, so just keep the selected one.
                                _dialogService.ShowErrorMessage(string.Format("Repository Record {0} is linked to multiple repositories in the external file.", _repositoryTransfers.GetCurrentID(rpPKID)), "External Link Conflicts", null);
                                // Duplicate links are logged as errors, and the import goes on
                                // with the next repository.
                                LogUtil.Log(string.Format("ProcessRepositories: Repository Conflicts {0}", _repositoryTransfers.GetCurrentID(rpPKID)), ELogPriority.Error);
                                LogUtil.LogException(ex);
                            }
                        }
                        else
                        {
                            // Only a positive external key creates a new record. A null key fails
                            // this comparison, so such a repository is neither added nor linked.
                            if (rp.REPOSITORYID > 0)
                            {
                                // No existing repository link or resolved conflict, so create a new one from the external file.
                                _repositoryTransfers.AddObject(rpPKID, false, "", 0);
                                // The key is cleared so the insert assigns a new local key. The
                                // external key stays in rpPKID.
                                rp.REPOSITORYID = null;
                                var newPKNbr = _dataService.AddFenvalixEntity<REPOSITORY>(rp);

                                // Set the syncLinkRecordID in the translation. Even without a link we need to track this link id.
                                _repositoryTransfers.UpdateID(rpPKID, this.AddNewExtSyncLink(newPKNbr, ESyncType.Repository, rpPKID.ToString(), rpPKID.ToString()));
                            }
                        }
                    }
                } // Paging-Loop
            }
            catch (Exception ex)
            {
                // Failure stops the repository transfer and is reported as critical.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring Repository records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
        #endregion

        #region ResearchObjectives
        /// <summary>
        /// Objectives map PROJECTID through the project translation table, so projects must be
        /// processed first. If an external project has no translation entry, GetCurrentID gives the
        /// objective whatever value it returns for that project.
        /// </summary>
        private bool ProcessResearchObjectives()
        {
            // This is another transfer that has multiple attributes that need to be examined for conflicts, if a link is already established.
            // Those conflicts are handled by the user already, we just have to do an overlay from the external file.
            try
            {
                //loop up all objectives in the external DB
                int pageNbr = 1;
                // Uses the same paging rule: a page shorter than 5,000 ends the loop.
                int pageSize = 5000;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<RESEARCHOBJECTIVE> objectiveQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<RESEARCHOBJECTIVE>(pageNbr, pageSize);
                    // For example, 7,000 objectives are read as 5,000 and then 2,000.
                    hasRows = objectiveQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all Objectives in the external DB
                    foreach (RESEARCHOBJECTIVE ro in objectiveQueryPageResults)
                    {
                        //Save the current PK
                        long roPKID = ro.RESEARCHOBJECTIVEID ?? 0;

                        //
                        // UPDATES TO ATTRIBUTES
                        //

                        //Project ID
                        if (null != ro.PROJECTID && ro.PROJECTID > 0)
                            ro.PROJECTID = _projectTransfers.GetCurrentID((long)ro.PROJECTID);


                        //Update CreatedBy
                        if (null != ro.CREATEDBYID && ro.CREATEDBYID > 0)
                            ro.CREATEDBYID = ResearcherDict[(long)ro.CREATEDBYID];

                        //Update UpdatedBy
                        if (null != ro.UPDATEDBYID && ro.UPDATEDBYID > 0)
                            ro.UPDATEDBYID = ResearcherDict[(long)ro.UPDATEDBYID];

                        //
                        // SAVE & PROCESS ATTRIBUTES
                        //

                        // Fenvalix ID is not null, so check for conflicts
                        if (_objectiveTransfers.GetCurrentID(roPKID) != null)
                        {
                            // Set current pk and addtl. properties from external file.
                            ro.RESEARCHOBJECTIVEID = _objectiveTransfers.GetCurrentID(roPKID);

                            // This overlays the external values onto the linked local objective,
                            // including the remapped project and researcher IDs.
                            _dataService.UpdateFenvalixEntity<RESEARCHOBJECTIVE>(ro);

                            // Update the External SyncLink record with the updated by id and date
                            try
                            {
                                // Duplicate links for one objective throw here and are reported by
                                // the catch below.
                                var existingSyncRecord = ExternalLinkModelVM.ExternalObjectiveLinks.SingleOrDefault(e => e.CLOOZID == ro.RESEARCHOBJECTIVEID);
                                existingSyncRecord.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                                // The stamp is in UTC, as with the other sync links.
                                existingSyncRecord.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            }
                            catch (Exception ex)
                            {
                                // Multiple Objectives here is possible, but presumably a user error, so just keep the selected one.
                                _dialogService.ShowErrorMessage(string.Format("Research Objective Record {0} is linked to multiple objectives in the external file.", _objectiveTransfers.GetCurrentID(roPKID)), "External Link Conflicts", null);
                                // Logged as an error, and processing continues with the next
                                // objective.
                                LogUtil.Log(string.Format("ProcessResearchObjectives: Objectives Conflicts {0}", _objectiveTransfers.GetCurrentID(roPKID)), ELogPriority.Error);
                                LogUtil.LogException(ex);
                            }
                        }
                        else
                        {
                            // No existing researchobjective link or resolved conflict, so create a new one from the external file.
                            _objectiveTransfers.AddObject(roPKID, false, "", 0);
                            // The key is cleared so the insert assigns a new local key. The
                            // external key stays in roPKID for the sync link.
                            ro.RESEARCHOBJECTIVEID = null;
                            var newPKNbr = _dataService.AddFenvalixEntity<RESEARCHOBJECTIVE>(ro);

                            // Set the syncLinkRecordID in the translation. Even without a link we need to track this link id.
                            _objectiveTransfers.UpdateID(roPKID, this.AddNewExtSyncLink(newPKNbr, ESyncType.Objective, roPKID.ToString(), roPKID.ToString()));
                        }
                    }
                } // Paging-Loop
            }
            catch (Exception ex)
            {
                // Failure stops the objective transfer and is reported as critical.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring Objective records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
        #endregion

        #region SyncFile
        /// <summary>
        /// Copies every external sync file as a new local record and fills SyncFileDict with
        /// external-to-local key pairs. No links or conflicts are checked here.
        /// </summary>
        private bool ProcessExternalFiles()
        {
            try
            {
            //
            // SAVE ALL Sync File RECORDS - Save everything 
            //

            int pageNbr = 1;
                // Uses the same full-page stop rule as the other steps.
                int pageSize = 5000;
                bool hasRows = true;
                while (hasRows)
                {
                    // Create Query Object
                    IEnumerable<EXTERNALSYNCFILE> syncFileQueryPageResults = _fenvalix2DataService.GetFenvalixEntitiesPaged<EXTERNALSYNCFILE>(pageNbr, pageSize);
                    // For example, 5,001 files are read as 5,000 and then 1.
                    hasRows = syncFileQueryPageResults.Count() == pageSize;
                    pageNbr++;

                    //loop for all Sync Files in the external DB
                    foreach (EXTERNALSYNCFILE fl in syncFileQueryPageResults)
                    {
                        //PK's for readability
                        long flPKID = fl.SYNCFILEID ?? 0;
                        // The key is cleared so that AddFenvalixEntity inserts a new row rather than
                        // reusing the external key.
                        fl.SYNCFILEID = null;

                        //
                        // SAVE & PROCESS ATTRIBUTES
                        //
                        var newpk = _dataService.AddFenvalixEntity<EXTERNALSYNCFILE>(fl);

                        // only return new pk if a new record was created
                        if (null != newpk)
                            this.SyncFileDict.Add(flPKID, newpk);

                    } // External file objects for loop.
                } // Paging-Loop
            }
            catch (Exception ex)
            {
                // A failure here leaves SyncFileDict only partly filled.
                MessengerExtensions.Send(Messenger.Default, new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "An error occurred while transferring External Sync File records.", TechInfo = string.Empty, exception = ex, TransferMode = EDataTransferType.eDataExternal_0 });
                LogUtil.LogException(ex);
                return false;
            }
            return true;
        }
        #endregion

    }
}
