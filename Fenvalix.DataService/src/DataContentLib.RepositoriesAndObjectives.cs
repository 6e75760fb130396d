/*
 * Loads, saves and deletes repositories and research objectives, moving data between DataAccess
 * records and the REPOSITORY and RESEARCHOBJECTIVE models and their VMs. A repository is read by
 * GetRepository, which fills a model with defaults, copies the stored record over them, and then
 * loads tasks and media links. SaveRepository saves the display media first, then inserts or
 * updates the record, and syncs the media links last. The current objective lives in
 * _currentResearchObjective, which the Setup, Add and Clear methods replace. SaveResearchObjective
 * runs SaveResearchObjectiveModel inside a transaction and uses the nullable
 * SaveFenvalixDBTransaction flag to decide the result: true means commit, false means roll back,
 * and null means the save was aborted.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Windows;

using Devart.Data.SQLite;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.Mvvm;

namespace Fenvalix.DataService
  {
  /// <summary>
  /// The centralized content library for the Fenvalix data service. 
  /// </summary>
  public partial class DataContentLib
  {

    /// <summary>
    /// In case the method told us to do a save that gets cancelled, get things back into a ready state
    /// </summary>
    /// <returns></returns>
    public bool CancelRepositorySave()
    {
        // Rolls back only when the flag holds a value, true or false, and the data access layer
        // reports an open transaction. With no save under way, nothing happens.
        if (SaveFenvalixDBTransaction is bool && DataSvc.GetDataAccess().HasTransaction())
        {
            // CloseTransaction(false) discards the pending writes. Setting the flag back to null
            // is what SaveResearchObjective reads as "aborted" if this runs during its save body.
            DataSvc.GetDataAccess().CloseTransaction(false);
            SaveFenvalixDBTransaction = null;
        }
        // Returns false in every case, so a caller can return this result directly as "not saved".
        return false;
    }

    /// <summary>
    /// Delete CurrentRepository and all it's attached work data from the database
    /// Do not clear CurrentRepository, just make the VM newrecord
    /// </summary>
    public void DeleteCurrentRepository()
    {
        // With no current VM nothing is deleted, but ClearCurrentRepository below still runs.
        if (CurrentRepositoryVM != null)
        {
            long currentId = CurrentRepositoryVM.REPOSITORYID;
            // The repository is reloaded by ID, so DeleteRepository gets the media links filled
            // from the database by GetRepository, not any unsaved link edits held in the current
            // VM.
            REPOSITORYVM saveItem = new REPOSITORYVM(GetRepository(currentId));
            DeleteRepository(saveItem);
        }
        ClearCurrentRepository();
    }


    #region Repository work

    /// <summary>
    /// Populate a new REPOSITORY model.
    /// If the repositoryId is not positive or null the new model remains "new"
    /// Otherwise we retrieve the indicated model
    /// </summary>
    /// <param name="repositoryId"></param>
    /// <returns></returns>
    internal REPOSITORY GetRepository(long? repositoryId)
      {
      // These defaults are what a new repository keeps: empty strings, zero place IDs, no display
      // media, and the current researcher with the UTC time for both audit pairs.
      REPOSITORY modelReposyront = 
          new REPOSITORY()
              {
              REPOSITORYNAME = "",
              ALTERNATEID = "",
              ADDRESS1 = "",
              ADDRESS2 = "",
              CITYID = 0,
              CITY = "",
              STATEID = 0,
              STATE = "",
              POSTALCODE = "",
              COUNTRYID = 0,
              COUNTRY = "",
              PHONE1 = "",
              PHONE2 = "",
              EMAIL = "",
              HOMEPAGEURL = "",
              ADDRNOTES = "",
              DISPLAYONEDIT = null,
              CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
              CREATEDDATE = DateTime.Now.ToUniversalTime(),
              UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
              UPDATEDDATE = DateTime.Now.ToUniversalTime(),
              };

      // A null, 0 or negative argument (for example -5) gives ID -1 and skips the database read.
      // Tasks and media links below are still loaded using -1.
      if (repositoryId is null || repositoryId <= 0) modelReposyront.REPOSITORYID = -1;
      else
        {
        // The branch already guarantees a positive, non-null value, so the -1 fallback is not
        // reached here.
        modelReposyront.REPOSITORYID = repositoryId ?? -1;
        try
            {
            // If GetRecord returns null without throwing, the model keeps the positive ID but all
            // the default field values.
            var record = DataSvc.GetDataAccess().GetRecord<DataAccess.REPOSITORY>(repositoryId ?? 0);
            if (record is not null)
                {
                modelReposyront.REPOSITORYNAME = record.REPOSITORYNAME;
                modelReposyront.ALTERNATEID = record.ALTERNATEID;
                modelReposyront.ADDRESS1 = record.ADDRESS1; 
                modelReposyront.ADDRESS2 = record.ADDRESS2; 
                // A null place ID in the record becomes 0 on the model. The display name is looked
                // up by GetPlacePartName using the original nullable ID.
                modelReposyront.CITYID = record.CITYID ?? 0;
                modelReposyront.CITY = GetPlacePartName(record.CITYID);
                modelReposyront.STATEID = record.STATEID ?? 0;
                modelReposyront.STATE = GetPlacePartName(record.STATEID);
                modelReposyront.POSTALCODE = record.POSTALCODE;  
                modelReposyront.COUNTRYID = record.COUNTRYID ?? 0;
                modelReposyront.COUNTRY = GetPlacePartName(record.COUNTRYID);
                modelReposyront.PHONE1 = record.PHONE1;
                modelReposyront.PHONE2 = record.PHONE2;
                modelReposyront.EMAIL = record.EMAIL;
                modelReposyront.HOMEPAGEURL = record.HOMEPAGEURL; 
                modelReposyront.ADDRNOTES = record.ADDRNOTES;
                modelReposyront.DISPLAYONEDIT = record.DISPLAYONEDIT;
                modelReposyront.CREATEDBYID = record.CREATEDBYID;
                modelReposyront.CREATEDDATE = record.CREATEDDATE;
                modelReposyront.UPDATEDBYID = record.UPDATEDBYID;
                modelReposyront.UPDATEDDATE = record.UPDATEDDATE;
                }
            }
        catch (Exception e)
            {
            LogUtil.LogException(e);
            DataSvc.DialogService().ShowExceptionMessage("Selected Repository is missing from the database",
                        "Contact Fenvalix support.", e.Message, true);
            // After a failed read the rest of the method, including task and media loading, treats
            // the model as a new record.
            modelReposyront.REPOSITORYID = -1; /// Nothing was there, so set up for a new record.
            }
        }


        // Tasks are fetched for the final ID, so after a failed lookup they are fetched for -1.
        modelReposyront.Tasks = GetTaskPanelData(modelReposyront.REPOSITORYID, EEditorContext.Repository, EResearchTargetType.repository);

        // This must run before the DISPLAYONEDIT check below, because that loop walks
        // ReposMediaLinks.
        FillMediaLinks(modelReposyront);

        long? displayId = modelReposyront.DISPLAYONEDIT;
        // Keeps DISPLAYONEDIT only if some link's media has that ID, and marks the first such
        // link. For example, with DISPLAYONEDIT 42 and links to media 17 and 42, the second link
        // gets DisplayOnEdit = true. With no link to 42, DISPLAYONEDIT becomes null.
        if (displayId is long)
            {
            bool found = false;
            foreach (MediaLinkModel link in modelReposyront.ReposMediaLinks)
                {
                if ((link is not null) && (link.Media is not null) && (link.Media.MEDIAID == displayId))
                    {
                    link.DisplayOnEdit = true;
                    found = true;
                    break;
                    }
                }
            if (!found) displayId = null;
            }
        modelReposyront.DISPLAYONEDIT = displayId;

        return modelReposyront;
      }


    /// <summary>
    /// Call this to save a REPOSITORY to the database.
    /// </summary>
    /// <param name="repository"></param>
    internal void SaveRepository(REPOSITORYVM repository)
        {
        /// Has to happen first because a couple of tables have non-null mediaID foreign keys

        long? displayId = null;
        // Picks the display media from the links. If several links are flagged DisplayOnEdit, the
        // last one wins. If none is flagged, DISPLAYONEDIT ends up null and the stored display
        // media is cleared.
        foreach (var link in repository.ReposMediaLinks)
            {
            if (link is not null && link.DisplayOnEdit && link.Media is not null)
                {
                if (link.Media.MEDIAID < 0)
                    {
                    // A negative MEDIAID means unsaved media. After SaveMedia, the code copies
                    // link.Media.MEDIAID into the link record, so the repository row and the link
                    // both use the stored ID.
                    SaveMedia(link.Media, true);
                    link.MediaLink.MEDIAID = link.Media.MEDIAID;
                    }
                displayId = link.Media.MEDIAID;
                }
            }

        repository.DISPLAYONEDIT = displayId;

        // A negative ID marks a repository not yet in the database, matching the -1 that
        // GetRepository assigns.
        if (repository.REPOSITORYID < 0)  /// We have to add a new record
            {
            try
                {
                // A null or empty place name gives a null foreign key. A non-empty name goes
                // through SavePlacePart with the constant for that place kind, and the returned ID
                // is stored on the record.
                long? cityId = (!string.IsNullOrEmpty(repository.CITY)) ? SavePlacePart(repository.CITY, 50922524714645677L) : null;
                long? stateId = (!string.IsNullOrEmpty(repository.STATE)) ? SavePlacePart(repository.STATE, 50922524721441076L) : null;
                long? countryId = (!string.IsNullOrEmpty(repository.COUNTRY)) ? SavePlacePart(repository.COUNTRY, 50922524710717917L) : null;

                DataAccess.REPOSITORY record = new DataAccess.REPOSITORY
                    {
                    REPOSITORYNAME = repository.REPOSITORYNAME,
                    ALTERNATEID = repository.ALTERNATEID ?? string.Empty,
                    ADDRESS1 = repository.ADDRESS1 ?? string.Empty,
                    ADDRESS2 = repository.ADDRESS2 ?? string.Empty,
                    CITYID = cityId,
                    STATEID = stateId,
                    POSTALCODE = repository.POSTALCODE ?? string.Empty,
                    COUNTRYID = countryId,
                    PHONE1 = repository.PHONE1 ?? string.Empty,
                    PHONE2 = repository.PHONE2 ?? string.Empty,
                    EMAIL = repository.EMAIL ?? string.Empty,
                    HOMEPAGEURL = repository.HOMEPAGEURL ?? string.Empty,
                    ADDRNOTES = repository.ADDRNOTES ?? string.Empty,
                    DISPLAYONEDIT = repository.DISPLAYONEDIT,
                    CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                // The ID returned by the insert becomes the VM's REPOSITORYID, which the
                // media-link sync at the end attaches to. If the insert throws, the ID stays
                // negative and that sync still runs with it.
                repository.REPOSITORYID = DataSvc.GetDataAccess().InsertRecord<DataAccess.REPOSITORY>(record);
                // Audit dates are copied back from the record written, falling back to the current
                // UTC time when the record's value is null.
                repository.CREATEDDATE = record.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                repository.UPDATEDDATE = record.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                }
            catch (Exception e)
                {
                LogUtil.LogException(e);
                DataSvc.DialogService().ShowExceptionMessage("The new repository could not be added to the database.",
                    "Contact Fenvalix support.", e.Message, true);
                }
            }
        else
            if (repository.IsChanged) /// Update the record any changes that are outside media link changes.
            {
            try
                {
                long? cityId = (!string.IsNullOrEmpty(repository.CITY)) ? SavePlacePart(repository.CITY, 50922524714645677L) : null;
                long? stateId = (!string.IsNullOrEmpty(repository.STATE)) ? SavePlacePart(repository.STATE, 50922524721441076L) : null;
                long? countryId = (!string.IsNullOrEmpty(repository.COUNTRY)) ? SavePlacePart(repository.COUNTRY, 50922524710717917L) : null;

                // CREATEDBYID and CREATEDDATE are carried over from the VM, so an update keeps the
                // original creator. Only the UPDATED pair is refreshed.
                DataAccess.REPOSITORY record = new DataAccess.REPOSITORY
                    {
                    REPOSITORYID = repository.REPOSITORYID,
                    ALTERNATEID = repository.ALTERNATEID ?? string.Empty,
                    REPOSITORYNAME = repository.REPOSITORYNAME,
                    ADDRESS1 = repository.ADDRESS1 ?? string.Empty,
                    ADDRESS2 = repository.ADDRESS2 ?? string.Empty,
                    CITYID = cityId,
                    STATEID = stateId,
                    POSTALCODE = repository.POSTALCODE ?? string.Empty,
                    COUNTRYID = countryId,
                    PHONE1 = repository.PHONE1 ?? string.Empty,
                    PHONE2 = repository.PHONE2 ?? string.Empty,
                    EMAIL = repository.EMAIL,
                    HOMEPAGEURL = repository.HOMEPAGEURL ?? string.Empty,
                    ADDRNOTES = repository.ADDRNOTES ?? string.Empty,
                    DISPLAYONEDIT = repository.DISPLAYONEDIT,
                    CREATEDBYID = repository.CREATEDBYID,
                    CREATEDDATE = repository.CREATEDDATE,
                    UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                DataSvc.GetDataAccess().UpdateRecord<DataAccess.REPOSITORY>(record);
                // Only UPDATEDDATE is copied back, because the created values were not touched.
                repository.UPDATEDDATE = record.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                }
            catch (Exception e)
                {
                LogUtil.LogException(e);
                DataSvc.DialogService().ShowExceptionMessage("The modified repository is missing from the database.",
                    "Contact Fenvalix support.", e.Message, true);
                }
            }


        /// Do the sync table stuff last for repository. 
        /// We have to remove then add links to avoid PK violations
        UpdateMediaLinkAttachIDs(repository.REPOSITORYID, repository.ReposMediaLinks);
        // Runs after UpdateMediaLinkAttachIDs has stamped the links with REPOSITORYID. This order
        // lets a repository that was just inserted pass its new ID to its links before they are
        // saved.
        SaveMediaLinks(repository.ReposMediaLinks);
        }


    /// <summary>
    /// Delete the repository from the database, including sync group data.
    /// </summary>
    /// <param name="reposVM"></param>
    public void DeleteRepository(REPOSITORYVM reposVM)
        {

        try
            {
            // The order is record, then media links, then sync links. An exception at any step
            // skips the remaining steps and shows a single dialog.
            DataSvc.GetDataAccess().DeleteRecord<DataAccess.REPOSITORY>(reposVM.REPOSITORYID);
            DeleteMediaLinks(reposVM.ReposMediaLinks);
            ClearSyncLinks(reposVM.REPOSITORYID, ESyncType.Repository);
            }
        catch (Exception e)
            {
            LogUtil.LogException(e);
            DataSvc.DialogService().ShowExceptionMessage("The repository is missing from the database.",
                "Contact Fenvalix support.", e.Message, true);
            }
        }


    #endregion



    #region ResearchObjective

    /// <summary>
    /// Get the current objective, which may be a nulll reference
    /// </summary>
    /// <returns></returns>
    public RESEARCHOBJECTIVEVM CurrentResearchObjective()
        {
        // Null until one of the Setup, Set or Add methods assigns it, and null again after
        // ClearCurrentResearchObjective.
        return _currentResearchObjective;
        }
      
    /// <summary>
    /// Reset the CurrentResearchObjective from the specified one
    /// </summary>
    /// <param name="newCurrent"></param>
    public void SetCurrentResearchObjective(RESEARCHOBJECTIVEVM newCurrent)
        {
        // Clearing first detaches the previous objective from its projects, calls Clear on it, and
        // resets _currentResearchTask before the new one is stored.
        ClearCurrentResearchObjective();
        _currentResearchObjective = newCurrent;
        }
      
    /// <summary>
    /// Finish setting up CurrentResearchObjective - normally, it will be provided.
    /// However, we are flexible about how we will get it. 
    /// If the vm is not set yet, go get it.
    /// If the vm is set, copy it to the model.
    /// </summary>
    /// <param name="projectID"></param>
    /// <returns></returns>
    public RESEARCHOBJECTIVEVM SetupCurrentResearchObjective(long projectID, long? objectiveID = null)
        {
        ClearCurrentResearchObjective();
        // A missing or non-positive ID goes to GetResearchObjective as given. The model is then
        // given the custom columns of the planning tasks list before it is wrapped in a VM.
        if (objectiveID is null || objectiveID <= 0)
            {
            RESEARCHOBJECTIVE model = GetResearchObjective(projectID, objectiveID);
            model.CustomTaskColumns = GetCustomColumns(Constants.PLANNING_TASKS_LIST);
            _currentResearchObjective = new RESEARCHOBJECTIVEVM(model);
            }
        else
            {
            if (_currentResearchObjective is null)
                {
                RESEARCHOBJECTIVE model = GetResearchObjective(projectID, objectiveID);
                model.CustomTaskColumns = GetCustomColumns(Constants.PLANNING_TASKS_LIST);
                _currentResearchObjective = new RESEARCHOBJECTIVEVM(model);
                }
            }

        // With no current project, the project model is loaded by the objective's PROJECTID if
        // that is positive, otherwise by the projectID argument, otherwise it is null. For
        // example, PROJECTID 0 and argument 7 give GetProject(7). ParentProject stays null because
        // no project VM exists.
        if (_currentProject is null)
            {
            if (_currentResearchObjective.PROJECTID is long && _currentResearchObjective.PROJECTID > 0)
                _currentResearchObjective.Project = GetProject(_currentResearchObjective.PROJECTID);
            else if (projectID > 0) _currentResearchObjective.Project = GetProject(projectID);
                 else _currentResearchObjective.Project = null;
            _currentResearchObjective.ParentProject = null;
            }
        else
            {
            // With a current project, its model and VM are always used, whatever PROJECTID the
            // objective holds.
            _currentResearchObjective.Project = _currentProject.Model;
            _currentResearchObjective.ParentProject = _currentProject;
            }

        // Only an unsaved objective (ID <= 0) takes the hidden state of a hidden project. Saved
        // objectives keep their own HIDDEN value.
        if (_currentResearchObjective.Project is not null && _currentResearchObjective.RESEARCHOBJECTIVEID <= 0 && _currentResearchObjective.Project.HIDDEN)
            _currentResearchObjective.HIDDEN = true;

        _currentResearchObjective.Validate(null);
        // DefaultColumns comes from the template group of the planning tasks list, the same code
        // used for the custom columns above.
        _currentResearchObjective.DefaultColumns = GetDataAccess().GetTemplateGroupByCode(Constants.PLANNING_TASKS_LIST).DEFAULTCOLUMNS;

        // The flag passed to ProjectNameList is true when either the objective or its project is
        // hidden. The resulting list is then sorted by Name.
        bool hidden = _currentResearchObjective.HIDDEN;
        if (_currentResearchObjective.Project is not null)
            hidden |= _currentResearchObjective.Project.HIDDEN;
        _currentResearchObjective.ProjectList = ProjectNameList(hidden).OrderBy(p => p.Name).ToList();

        return _currentResearchObjective;
        }



    /// <summary>
    /// Save the current RESEARCHOBJECTIVE
    /// </summary>
    public void SaveCurrentResearchObjective()
        {
        // A null current objective is passed through as is. SaveResearchObjective then logs an
        // error and starts no transaction.
        SaveResearchObjective(this._currentResearchObjective);
        }

    /// <summary>
    /// Save the objective inside a transaction and attach it to its parent project, if any.
    /// </summary>
    /// <param name="objectiveVM"></param>
        public void SaveResearchObjective(RESEARCHOBJECTIVEVM objectiveVM)
        {
        try
            {
            if (objectiveVM is not null)
                {
                // true marks a save in progress. SaveResearchObjectiveModel sets it to false on
                // failure, and CancelRepositorySave sets it to null.
                SaveFenvalixDBTransaction = true;
                DataSvc.GetDataAccess().BeginTransaction();
                Messenger.Default.Send<UserMessage>(new UserMessage { Message = "Saving Research Objective..." });
                // The flag is checked again after BeginTransaction and the status message, so the
                // save body runs only while the flag is still unset or true.
                if (SaveFenvalixDBTransaction ?? true)
                    {
                    // The hidden-change state is captured before the save and AcceptChanges run,
                    // so the target update below still sees the edit.
                    bool hiddenChanged = objectiveVM.HIDDENIsChanged;
                    SaveResearchObjectiveModel(objectiveVM);
                    objectiveVM.AcceptChanges();
                    if (objectiveVM.ParentProject is not null)
                        {
                        bool found = false;
                        // Matches the parent project's list by objective ID. An existing entry has
                        // the saved values copied into it; otherwise this VM is added. A new
                        // objective only has its real ID after the save above, which is why
                        // matching happens afterwards.
                        for (int i = 0; i < objectiveVM.ParentProject.ResearchObjectives.Count; i++)
                            {
                            if (objectiveVM.ParentProject.ResearchObjectives[i].RESEARCHOBJECTIVEID == objectiveVM.RESEARCHOBJECTIVEID)
                                {
                                found = true;
                                objectiveVM.CopyTo(objectiveVM.ParentProject.ResearchObjectives[i]);
                                break;
                                }
                            }
                        if (!found) objectiveVM.ParentProject.ResearchObjectives.Add(objectiveVM);
                        }

                    if (hiddenChanged)
                        {
                        // Hidden state is pushed to the objective's targets only when HIDDEN
                        // itself was edited.
                        GetDataAccess().UpdateHiddenForObjectiveTargets(objectiveVM.RESEARCHOBJECTIVEID, objectiveVM.HIDDEN);
                        }
                    }

                // Three outcomes: null means aborted, with a message and no close call here; true
                // commits; false rolls back and tells the user the database was restored.
                if (SaveFenvalixDBTransaction is null)
                    {
                    Messenger.Default.Send<UserMessage>(new UserMessage { Message = "" });
                    DataSvc.DialogService().ShowInfoMessage("The research objective was not saved.", "Objective Save Failure");
                    LogUtil.Log("DataService: Objective Save apparently aborted.", ELogPriority.Information);
                    }
                else
                    {
                    if (SaveFenvalixDBTransaction ?? true)
                        {
                        Messenger.Default.Send<UserMessage>(new UserMessage { Message = "Research Objective Saved" });
                        DataSvc.GetDataAccess().CloseTransaction(true);
                        LogUtil.Log("DataService: Objective Save Committed", ELogPriority.Information);
                        }
                    else
                        {
                        Messenger.Default.Send<UserMessage>(new UserMessage { Message = "" });
                        DataSvc.GetDataAccess().CloseTransaction(false);
                        DataSvc.DialogService().ShowInfoMessage("The research objective was not saved, and any items changed in the database were restored.", "Objective Save Failure");
                        LogUtil.Log("DataService: Objective Save Rolled back.", ELogPriority.Information);
                        }
                    }
                // Reset so that the next save, and CancelRepositorySave, see no save in progress.
                SaveFenvalixDBTransaction = null;
                }
             else 
                {
                // With no objective there is no transaction to close; only the status message is
                // cleared.
                Messenger.Default.Send<UserMessage>(new UserMessage { Message = "" });
                LogUtil.Log("DataService.SaveCurrentResearchObjective: CurrentResearchObjective was null.", ELogPriority.Error);
                }
           }
        catch (Exception e)
            {
            LogUtil.LogException(e);
            // An exception rolls back any open transaction. CancelRepositorySave also resets the
            // flag to null.
            CancelRepositorySave();
            Messenger.Default.Send<UserMessage>(new UserMessage { Message = "" });
            DataSvc.DialogService().ShowExceptionMessage("Unable to save research objective to the database.",
                        "Contact Fenvalix support.", e.Message, true);
            }
        }

        /// <summary>
        /// Add a new research objective to the current project.
        /// Set the CurrentResearchObjective to this new item.
        /// Attach the result to the projectModelVM.ResearchObjectives.
        /// Return the created RESEARCHOBJECTIVE_VM.
        /// </summary>
        /// <param name="projectModelVM"></param>
        public RESEARCHOBJECTIVEVM AddResearchObjective(PROJECTVM projectModelVM = null)
        {
        // With no argument, the current project is used. If there is none, nothing is created and
        // null is returned.
        if (projectModelVM is null)
            {
            projectModelVM = _currentProject;
            if (projectModelVM is null) return null;
            }

        // The new objective has ID -1 and is not saved here. It replaces the current objective
        // without calling ClearCurrentResearchObjective, and it is added to the project's list
        // straight away.
        _currentResearchObjective = new RESEARCHOBJECTIVEVM(NewResearchObjectiveModel(projectModelVM.PROJECTID));
        projectModelVM.ResearchObjectives.Add(_currentResearchObjective);
        return _currentResearchObjective;
        }


      /// <summary>
      /// Determine whether this is changed NOTE: DO NOT USE _currentResearchObjective.IsChanged as a check.
      /// </summary>
      /// <returns></returns>
      public bool CurrentResearchObjectiveIsChanged()
      {
      // Change state is combined from the objective, its task collection, each task and each
      // task's result links. If Tasks is null the result is false, even when the objective itself
      // is changed.
      bool changed = false;
      if (_currentResearchObjective is not null && _currentResearchObjective.Tasks is not null)
        {
        changed = _currentResearchObjective.IsChanged || _currentResearchObjective.Tasks.IsChanged;
        foreach (RESEARCHTASKVM taskVM in _currentResearchObjective.Tasks)
            {
            if (taskVM is not null)
                {
                changed |= taskVM.IsChanged;
                    foreach (SEARCHRESULTLINKVM rinfo in taskVM.ResultInfoRecs)
                        {
                        if (rinfo is not null)
                            changed |= rinfo.IsChanged;
                        }
                }
            }
        }
      return changed;
      }

        #region RESEARCHOBJECTIVE work

        /// <summary>
        /// Get the list of all the rsch objectives for the identified project
        /// </summary>
        /// <param name="projectID"></param>
        /// <returns></returns>
        internal List<RESEARCHOBJECTIVE> GetResearchObjectivesForProject(long projectID)
        {
        // A negative ID returns an empty list without a query. An ID of 0 is still passed to the
        // data access layer.
        if (projectID < 0) return new List<RESEARCHOBJECTIVE>();
        return GetDataAccess().GetResearchObjectivesForProject(projectID);
        }

    /// <summary>
    /// Get the objectives for the active project in the from of a list of indexed/naed item for search purposes
    /// </summary>
    /// <param name="projectID"></param>
    /// <param name="showHidden"></param>
    /// <returns></returns>
    internal List<IndexedNameListItem> ObjectivesListForProject(long projectID, bool showHidden = true)
      {
      List < RESEARCHOBJECTIVE > objList = GetResearchObjectivesForProject(projectID);
      // Both lists are ordered by ID and named "TITLE (ID)", for example "Census search (12)".
      // Hidden objectives are left out only when showHidden is false.
      if (!showHidden)
          return (from RESEARCHOBJECTIVE o in objList.OrderBy(item => item.RESEARCHOBJECTIVEID)
                      where o.HIDDEN == false
                      select new IndexedNameListItem { ID = o.RESEARCHOBJECTIVEID, Name = string.Format("{0} ({1})", o.TITLE, o.RESEARCHOBJECTIVEID.ToString()) }).ToList();

          return (from RESEARCHOBJECTIVE o in objList.OrderBy(item => item.RESEARCHOBJECTIVEID)
                  select new IndexedNameListItem { ID = o.RESEARCHOBJECTIVEID, Name = string.Format("{0} ({1})", o.TITLE, o.RESEARCHOBJECTIVEID.ToString()) }).ToList();
      }

        /// <summary>
        /// Create and return a new RESEARCHOBJECTIVE that is initialized.
        /// </summary>
        /// <param name="projectID"></param>
        /// <returns></returns>
        private RESEARCHOBJECTIVE NewResearchObjectiveModel(long projectID)
        {
        // ID -1 marks the model as unsaved, which SaveResearchObjectiveModel checks to force the
        // record to be written.
        return new RESEARCHOBJECTIVE
            {
            RESEARCHOBJECTIVEID = -1,
            ALTERNATEID = "",
            TITLE = "",
            PROJECTID = projectID,
            OBJECTIVE = "",
            KNOWNINFORMATION = "",
            HYPOTHESIS = "",
            CONCLUSION = "",
            PRIORITYRATING = 0,
            STATUSNOTE = "",
            COMMENTS = "",
            USERRATING = 0,
            COMPLETED = false,
            HIDDEN = false,
            URL = "",
            CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
            CREATEDDATE = DateTime.Now.ToUniversalTime(),
            UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
            UPDATEDDATE = DateTime.Now.ToUniversalTime(),
            ResearchTargets = new List<RESEARCHTARGETLINK>(),
            Tasks = new List<RESEARCHTASK>()
            };      
        }


        /// <summary>
        /// Save the identified research objective. This routine is also used to save a new research objective.
        /// </summary>
        /// <param name="rschObjModelVM"></param>
        public void SaveResearchObjectiveModel(RESEARCHOBJECTIVEVM rschObjModelVM)
        {
        try
            {
            // The objective is written only if it is changed, new (ID -1), or has changed target
            // links. Task edits alone on an existing objective do not enter this block.
            if (rschObjModelVM.IsChanged || rschObjModelVM.RESEARCHOBJECTIVEID == -1 || rschObjModelVM.ResearchTargets.IsChanged)
                {
                SaveResearchObjectiveRecord(rschObjModelVM); /// This sets up for either new or modified records.
                /// This is critical if we are adding an objective - else, the links won't line up properly.
                long objectiveID = rschObjModelVM.RESEARCHOBJECTIVEID;
                /// Delete any removed links first
                foreach (RESEARCHTARGETLINKVM rscVM in rschObjModelVM.ResearchTargets.RemovedItems)
                    DeleteResearchTarget(rscVM);

                /// Add any new links next
                foreach (RESEARCHTARGETLINKVM rscVM in rschObjModelVM.ResearchTargets.AddedItems)
                    {
                    // Each link gets the ID read after the record save, so a new objective's links
                    // point at its new ID. Removed links are deleted before added and modified
                    // ones are saved.
                    rscVM.RESEARCHOBJECTIVEID = objectiveID;
                    SaveResearchTarget(rscVM);
                    }

                /// Set any changed foreign table links
                foreach (RESEARCHTARGETLINKVM rscVM in rschObjModelVM.ResearchTargets.ModifiedItems)
                    {
                    rscVM.RESEARCHOBJECTIVEID = objectiveID;
                    SaveResearchTarget(rscVM);
                    }

                /// Make the unsaved links all equal.
                rschObjModelVM.ResearchTargets.AcceptChanges();

                // Only added tasks that still have TASKID -1 are saved. Each one gets the
                // objective ID and has its parent reference cleared before SaveTaskModel.
                foreach (RESEARCHTASKVM taskVM in rschObjModelVM.Tasks.AddedItems)
                    {
                    if (taskVM.TASKID == -1)
                        {
                        /// We are adding a new task.
                        taskVM.SetResearchObjectiveID(objectiveID);
                        taskVM.ParentResearchObjective = null;
                        SaveTaskModel(taskVM);
                        }
                    }

                // Removed tasks are deleted by their TASKID after the added tasks are saved.
                foreach (RESEARCHTASKVM taskVM in rschObjModelVM.Tasks.RemovedItems)
                    DeleteTask(taskVM.TASKID);

                /// Make the unsaved changes all copies of the current/saved one.
                rschObjModelVM.Tasks.AcceptChanges();
                }
            }
        catch (Exception e)
            {
            LogUtil.LogException(e);
            // Setting the flag to false makes SaveResearchObjective roll back the transaction. The
            // exception is not rethrown.
            SaveFenvalixDBTransaction = false;
            Messenger.Default.Send<UserMessage>(new UserMessage { Message = "" });
            DataSvc.DialogService().ShowExceptionMessage("Unable to save reearch objective to the database.",
                "Contact Fenvalix support.", e.Message, true);
            }
        }

        #endregion

        #endregion

    /// <summary>
    /// Clear the CurrentResearchObjective to null
    /// </summary>
    public void ClearCurrentResearchObjective()
      {
      // The objective is detached from its project model and VM and cleared before the reference
      // is dropped. _currentResearchTask is reset even when no objective was set.
      if (_currentResearchObjective is not null)
        {
        _currentResearchObjective.Project = null;
        _currentResearchObjective.ParentProject = null;
        _currentResearchObjective.Clear();
        _currentResearchObjective = null;
        }
      _currentResearchTask = null;
      }

    }
}
