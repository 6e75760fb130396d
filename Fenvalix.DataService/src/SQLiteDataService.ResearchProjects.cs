using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using RESEARCHER = Fenvalix.Models.RESEARCHER;
using RESEARCHOBJECTIVE = Fenvalix.Models.RESEARCHOBJECTIVE;
using RESEARCHTARGETLINK = Fenvalix.Models.RESEARCHTARGETLINK;
using RESEARCHTASK = Fenvalix.Models.RESEARCHTASK;

namespace Fenvalix.DataService
{
    //===================================================================================================
    /// <summary>
    /// This is a wrapper to allow access to DataAccess database services with the Models classes
    /// Because the DataAccess layer is shared across platforms, it must support the POCO objects used by
    /// EntityFramework on the Mac but it cannot be dependent on the Utils library for ChangeTrackingCollection
    /// In the Xamarin World, the datamodels have already been converted into ChangeTrackingCollections
    /// The ViewModels just want access to the ChangeTrackingCollection version of the sets. The
    /// SQLiteDataService will create and maintain the sets in the DataModel objects.
    /// 
    /// Handles main user entry points for getting and saving data
    /// of contact, event and information records.
    /// </summary>
    public partial class SQLiteDataService : IDataService
    {
        private const long ObjectiveColumnsCode = 130986808952196037L;
        private const long TaskColumnsCode = 130987118591740995L;
        private const long DocumentColumnsCode = 131762954243777787L;

        //===============================================================================================
        #region REPOSITORY ENDPOINTS
        //===============================================================================================
        /// <summary>
        /// Save a Repository but first inspect the reposVM to see if it still
        /// has Changes pending. If it does not, then no commit is needed.
        /// </summary>
        /// <param name="reposVM"></param>
        public void SaveRepository(REPOSITORYVM reposVM)
        {
            // IsChanged is captured before the save, since the save may clear it; the list refresh
            // is only sent when something was actually pending.
            bool SourceModelChanged = reposVM.IsChanged;
            DataContentLib.SaveRepository(reposVM);
            if (SourceModelChanged)
            {
                // Let the ListControl know it needs to refresh
                Messenger.Default.Send<string>("REFRESH THE REPOSITORIES LIST");
            }
        }

        /// <summary>
        /// Delete the repository with the given ID from both memory and disk if the ID is valid.
        ///
        /// If the ID is invalid (-1, for example), then do nothing.
        /// </summary>
        /// <param name="reposID"></param>
        public void DeleteRepository(long reposID)
        {
            // Only positive IDs are treated as stored repositories, so -1 or 0 falls through to
            // the log line without touching the database.
            if (FenvalixDBReady() && reposID > 0)
            {
                // The record is wrapped before deleting so the activity entry can still describe
                // the repository after it is gone from disk.
                REPOSITORYVM reposVM = new REPOSITORYVM(DataContentLib.GetRepository(reposID));
                AddActivity(EActivityAction.Deleted, reposVM);
                DataContentLib.DeleteRepository(reposVM);
                Messenger.Default.Send<string>("REFRESH THE REPOSITORIES LIST");
            }
            else
            {
                LogUtil.Log("DataService.DeleteSource: Database not available. ", GetDbPath());
            }
        }
        #endregion 

        //===============================================================================================
        #region PLACEPART ENDPOINTS
        //===============================================================================================
        public string GetPlacePartName(long? ppID) => DataContentLib.GetPlacePartName(ppID);

        public long? SavePlacePart(string placename, long infoTypeCode) =>
            DataContentLib.SavePlacePart(placename, infoTypeCode);
        #endregion

        //===============================================================================================
        #region RESEARCH ENDPOINTS
        //===============================================================================================
        /// <summary>
        /// Make sure the DataAccess and Templates libs are set up
        /// </summary>

        public void SetupResearchSupport()
        {
            if (TemplateLib3 == null)
            {
                // TemplateLib3 must exist before DataContentLib3, because the content library is
                // built with it.
                TemplateLib3 = new TemplateLib(this);
            }

            if (DataContentLib3 == null)
            {
                DataContentLib3 = new DataContentLib(this, TemplateLib3);
            }


            // The template is cleared on every call, even when both libraries already existed, so
            // each new or loaded research record starts from an empty template.
            TemplateLib3.ClearTemplate();
        }

        public void ShutDownResearchLibs()
        {
            if (TemplateLib3 != null)
            {
                TemplateLib3.ClearTemplate();
                TemplateLib3 = null;
            }
            if (DataContentLib3 != null)
            {
                // The current records are cleared from the innermost (document) out to the project
                // before the library is dropped.
                DataContentLib3.ClearCurrentDocument();
                DataContentLib3.ClearCurrentResearchTask();
                DataContentLib3.ClearCurrentSource();
                DataContentLib3.ClearCurrentResearchObjective();
                DataContentLib3.ClearCurrentProject();

                DataContentLib3 = null;
            }
        }

        public bool ResearchLibsInUse()
        {
            return DataContentLib3 != null;
        }
        /// <summary>
        /// When the Planning Panel requests a list of projects, they come as PlanningListItems. The user
        /// can pick one but if the user just decides to work with one, then we have to look up the complete
        /// project record from the DataService. This will do that, returning a complete project with its
        /// objectives that we then load into the ViewModel.
        /// </summary>
        /// <returns></returns>
        public PROJECTVM GetCurrentProject()
        {
            // Returns null when the research libraries have not been set up or were shut down,
            // rather than creating them.
            if (DataContentLib3 != null)
                return DataContentLib3.CurrentResearchProject();
            return null;
        } // end GetCurrentProject

        /// <summary>
        /// Get the project model for the given ID.
        /// </summary>
        /// <param name="projectID"></param>
        /// <returns></returns>
        public Fenvalix.Models.PROJECT GetProject(long projectID)
        {
            return DataContentLib.GetProject(projectID);
        }
        /// <summary>
        /// Whenever the user creates a new project, we must first make sure the default Project Template is available
        /// so we can create the layout and to make sure each research project has the full complement of Information
        /// we expect.
        /// If the immediateSave == true then quickly save the new stub for the project. This assumes the Title
        /// field has already been supplied.
        /// </summary>
        /// <param name="immediateSave"></param>
        /// <returns></returns>
        public PROJECTVM CreateNewProject(bool immediateSave = false)
        {
            SetupResearchSupport();
            // Any previously current project is dropped first so the new stub does not inherit its
            // state.
            DataContentLib3.ClearCurrentProject();
            PROJECTVM pmvm = DataContentLib3.SetupCurrentResearchProject();

            // Saving here assumes the caller has already filled in the title.
            if (immediateSave) DataContentLib3.SaveCurrentResearchProject(immediateSave);

            pmvm.CustomObjectiveColumns = DataContentLib3.GetCustomColumns(ObjectiveColumnsCode);
            pmvm.DefaultColumns = GetTemplateGroupDefaultColumns(ObjectiveColumnsCode);
            // IsNew is set and changes accepted after the columns are attached, so the column
            // setup itself does not make the new project look edited; IsNew later turns the first
            // save into an ADD activity.
            pmvm.IsNew = true;
            pmvm.AcceptChanges();
            return pmvm;
        }

        /// <summary>
        /// Load the data for the project given as projectID. This includes objectives. Tasks, for the moment,
        /// are not loaded at this time.
        /// </summary>
        /// <param name="projectID"></param>
        /// <returns></returns>
        public PROJECTVM LoadCurrentProject(long projectID)
        {
            SetupResearchSupport();
            // The current project is cleared even when the database is not ready, so callers get
            // null and no stale project stays current.
            DataContentLib3.ClearCurrentProject();
            if (FenvalixDBReady())
            {
                PROJECTVM projectVM = DataContentLib3.SetupCurrentResearchProject(projectID);
                projectVM.CustomObjectiveColumns = DataContentLib3.GetCustomColumns(ObjectiveColumnsCode);
                projectVM.DefaultColumns = GetTemplateGroupDefaultColumns(ObjectiveColumnsCode);
                // Changes are accepted after the column lists are attached so that loading alone
                // does not mark the project as changed.
                projectVM.AcceptChanges();
                // Empty column lists are only logged; the project is still returned.
                if (projectVM.DefaultColumns == null || projectVM.DefaultColumns.Count() == 0)
                    LogUtil.Log("DataSvc.CurrentResearch: DefaultColumns null or empty");
                if (projectVM.CustomObjectiveColumns == null || projectVM.CustomObjectiveColumns.Count() == 0)
                    LogUtil.Log("DataSvc.CurrentResearch: CustomObjectiveColumns null or empty");

                return projectVM;
            }
            else
            {
                LogUtil.Log("DataService.LoadCurrentProject: Database not available. ", GetDbPath());
                return null;
            }
        } // end LoadProject

        /// <summary>
        /// Is the current Project different from its last save?
        /// </summary>
        /// <returns></returns>
        public bool CurrentProjectIsChanged() => DataContentLib3.CurrentProjectIsChanged();

        /// <summary>
        /// Save the current project to disk.
        /// </summary>
        public void SaveCurrentProject()
        {
            //Check if custom columns changed
            if (GetCurrentProject().CustomObjectiveColumnsIsChanged)
            {
                SaveCustomColumnSettings(GetCurrentProject().CustomObjectiveColumns, ObjectiveColumnsCode);
            }
            //CurrentProjectIsChanged() is based on AcceptChanges() having been called. That's why the following
            //call to CurrentProjectIsChanged() MUST be above the DataContentLib.SaveCurrentResearchProject()
            //method which has a call to Model.AcceptChanges()
            bool isChanged = DataContentLib3.CurrentProjectIsChanged();
            // A project that was never saved is logged as ADD rather than SAVE; IsNew is read
            // before the save so the first save of a new project still counts as an addition.
            EActivityAction action = EActivityAction.SAVE;
            if (DataContentLib3.CurrentResearchProject().IsNew)
                action = EActivityAction.Added;
            DataContentLib3.SaveCurrentResearchProject();

            if (isChanged)
                AddActivity(action, DataContentLib3.CurrentResearchProject());
            Messenger.Default.Send<string>("REFRESH THE PROJECTS LIST");
        }

        /// <summary>
        /// Project was closed "without saving" so clean out the DataContentLibs
        /// </summary>
        public void ClearCurrentProject()
        {
            DataContentLib3.ClearCurrentProject();
        }

        /// <summary>
        /// Delete the project with the given ID from both memory and disk if the ID is valid.
        ///
        /// If the ID is invalid (-1, for example), then do nothing.
        /// </summary>
        /// <param name="projectID"></param>
        public void DeleteProject(long projectID)
        {
            // The stored last-project name is blanked when it matches this title, so the deleted
            // project is not reopened next time. This uses the current project's title, not the
            // record for projectID, so the two are expected to match.
            ResetLastProjectName(DataContentLib3.CurrentResearchProject().TITLE);
            AddActivity(EActivityAction.Deleted, DataContentLib3.CurrentResearchProject());
            DataContentLib3.DeleteProject(projectID);
        }

        /// <summary>
        /// Make sure the Project's Objectives list is up to date.
        /// </summary>
        public void ReloadCurrentProjectObjectives()
        {
            DataContentLib3.ReLoadCurrentProjectObjectives();
        }
        #endregion 
         //===============================================================================================
        #region RESEARCHOBJECTIVE ENDPOINTS
        //===============================================================================================
        /// <summary>
        /// Return the research objective for the user that is currently in memory.
        /// </summary>
        /// <returns></returns>
        public RESEARCHOBJECTIVEVM GetCurrentResearchObjective()
        {
            if (DataContentLib3 != null)
                return DataContentLib3.CurrentResearchObjective();
            return null;
        }

        /// <summary>
        /// Get the research objective model for an objective in a particular project
        /// </summary>
        /// <param name="projectID"></param>
        /// <param name="objectiveID"></param>
        /// <returns></returns>
        public RESEARCHOBJECTIVE GetResearchObjective(long? projectID, long objectiveID)
        {
            return DataContentLib.GetResearchObjective(projectID, objectiveID);
        }

        /// <summary>
        /// Create a new Information Set for all predefined Objective information elements. Information elements can be
        /// arranged into a layout. This creates a single blank information set to work with, possibly using a layout.
        /// </summary>
        /// <returns></returns>
        public RESEARCHOBJECTIVEVM CreateNewResearchObjective(long projectID, bool immediateSave = false)
        {
            SetupResearchSupport();
            RESEARCHOBJECTIVEVM robjVM = DataContentLib3.SetupCurrentResearchObjective(projectID);
            if (immediateSave)
            {
                // A project ID of zero or below is stored as null, so an objective saved without a
                // project has no project link.
                if (robjVM.PROJECTID <= 0) robjVM.PROJECTID = null;
                DataContentLib3.SaveCurrentResearchObjective();
            }
            return robjVM;
        }

        /// <summary>
        /// Load the property, task info and other data for this objectiveID. This supports
        /// the Projects and Objective editors.
        /// </summary>
        /// <param name="projectID"></param>
        /// <param name="objectiveID"></param>
        /// <returns></returns>
        public RESEARCHOBJECTIVEVM LoadCurrentResearchObjective(long projectID, long objectiveID)
        {
            if (FenvalixDBReady())
            {
                SetupResearchSupport();
                return (DataContentLib3.SetupCurrentResearchObjective(projectID, objectiveID));
            }
            else
            {
                LogUtil.Log("DataService.LoadCurrentResearchObjective: Database not available. ", GetDbPath());
                return null;
            }
        } // end LoadCurrentResearchObjective

        /// <summary>
        /// Is the current objective different from its last save?
        /// </summary>
        /// <returns></returns>
        public bool CurrentResearchObjectiveIsChanged() => DataContentLib3.CurrentResearchObjectiveIsChanged();

        /// <summary>
        /// Save the current objective to disk if it contains changes.
        /// </summary>
        public void SaveCurrentResearchObjective()
        {
            //Check if custom columns changed
            if (GetCurrentResearchObjective().CustomTaskColumnsIsChanged)
            {
                SaveCustomColumnSettings(GetCurrentResearchObjective().CustomTaskColumns, TaskColumnsCode);
            }

            //Let the Project know that we've made changes so its Changed flag will be set
            if (_currentProject != null)
                if (CurrentResearchObjectiveIsChanged() || _currentResearchObjective.HadTaskChanges)
                    _currentProject.HadObjectiveChanges = true;

            DataContentLib3.SaveCurrentResearchObjective();
            Messenger.Default.Send<string>("REFRESH THE OBJECTIVES LIST");
        }

        /// <summary>
        /// Clear the current research objective.
        /// </summary>
        public void ClearCurrentObjective()
        {
            DataContentLib3.ClearCurrentResearchObjective();
        }
        /// <summary>
        /// Delete the current research objective. 
        /// </summary>
        public void DeleteCurrentResearchObjective()
        {
            if (DataContentLib3.CurrentResearchObjective() != null)
                DataContentLib3.DeleteResearchObjective(DataContentLib3.CurrentResearchObjective().RESEARCHOBJECTIVEID);
        }

        public void DeleteResearchObjective(long objectiveID)
        {
            // The project is flagged as changed before the delete, because removing an objective
            // changes the project's list.
            if (_currentProject != null)
                _currentProject.HadObjectiveChanges = true;
            DataContentLib3.DeleteResearchObjective(objectiveID);
        }

        /// <summary>
        /// Is the task different from its original state
        /// </summary>
        /// <returns></returns>
        public bool CurrentResearchTaskIsChanged() => DataContentLib3.CurrentResearchTaskIsChanged();

        /// <summary>
        /// Reload the Objective's Tasks. Can be used after deleting them from within the
        /// ResearchTasksEditor.
        /// </summary>
        public void ReloadCurrentObjectiveTasks()
        {
            DataContentLib3.ReLoadCurrentObjectiveTasks();
        }

        /// <summary>
        /// The task container for all of the predefined task information values.
        /// </summary>
        /// <returns></returns>
        public RESEARCHTASKVM GetCurrentResearchTask()
        {
            if (DataContentLib3 != null)
                return DataContentLib3.CurrentResearchTask();
            // If we're not yet open to a database, we're not going to have a task anyway.
            return null;
        }

        /// <summary>
        /// Create a new Information Set for all predefined Task information elements. Information elements can be
        /// arranged into a layout. This creates a single blank information set to work with, possibly using a layout.
        /// This is called when the user creates a new task from one of the related Task Editor Forms (or when the system
        /// needs a new empty task to use for the current task).
        ///
        /// If immediate save is true, then we will save the task to disk as soon as it is set up.
        /// </summary>
        /// <returns></returns>
        public RESEARCHTASKVM CreateNewTask(long projectID, long objectiveID,
            long? sourceID, bool immediateSave = false)
        {
            SetupResearchSupport();
            RESEARCHTASKVM taskVM = DataContentLib3.SetupCurrentResearchTask(projectID, objectiveID, sourceID);
            if(immediateSave)
            {
                // IDs of zero or below become null before the immediate save, so a task created
                // outside a project or objective is stored without those links.
                if (taskVM.ProjectID <= 0) taskVM.ProjectID = null;
                if (taskVM.RESEARCHOBJECTIVEID <= 0) taskVM.RESEARCHOBJECTIVEID = null;
                DataContentLib3.SaveCurrentResearchTask();
                // Changes are checked after the save, so the objective is flagged only if the task
                // still reports pending changes at that point.
                if (CurrentResearchTaskIsChanged() && _currentResearchObjective != null)
                    _currentResearchObjective.HadTaskChanges = true;
            }
            return taskVM;
        }

        /// <summary>
        /// Load the property, task info and other data for this taskID. This supports
        /// the Projects and Task editors.
        /// </summary>
        /// <param name="projectID"></param>
        /// <param name="objectiveID"></param>
        /// <param name="taskID"></param>
        /// <returns></returns>
        public RESEARCHTASKVM LoadCurrentResearchTask(long projectID, long objectiveID, long taskID)
        {
            if (FenvalixDBReady())
            {
                SetupResearchSupport();
                return (DataContentLib3.SetupCurrentResearchTask(projectID, objectiveID, null, taskID));
            }
            else
            {
                LogUtil.Log("DataService.LoadCurrentTask: Database not available. ", GetDbPath());
                return null;
            }
        } // end LoadCurrentTask

        public void ReloadCurrentResearchTaskResults()
        {
            DataContentLib3.ReLoadCurrentResearchTaskResults();
        }

        /// <summary>
        /// Save the current Task to disk if it contains changes.
        /// </summary>
        public void SaveCurrentResearchTask()
        {
            // This must run before the save below, which may accept the task's changes and clear
            // its changed flag.
            if (CurrentResearchTaskIsChanged() && _currentResearchObjective != null)
                _currentResearchObjective.HadTaskChanges = true;

            //Check if custom columns changed
            if (GetCurrentResearchTask().CustomDocColumnsIsChanged)
            {
                SaveCustomColumnSettings(GetCurrentResearchTask().CustomDocColumns, DocumentColumnsCode);
            }  
            DataContentLib3.SaveCurrentResearchTask();
            Messenger.Default.Send<string>("REFRESH THE TASKS LIST");
        }

        /// <summary>
        /// Clear the current research task.
        /// </summary>
        public void ClearCurrentTask()
        {
            DataContentLib3.ClearCurrentResearchTask();
        }
        /// <summary>
        /// Delete the CurrentResearchTask. 
        /// </summary>
        public void DeleteCurrentResearchTask()
        {
            if (DataContentLib3.CurrentResearchTask() != null)
                DataContentLib3.DeleteTask(DataContentLib3.CurrentResearchTask().TASKID);
        }

        public void DeleteTask(long taskID)
        {
            DataContentLib3.DeleteTask(taskID);
        }

        /// <summary>
        /// Remove the given SearchResult from the current Task and, if it's a New SearchResult, also
        /// delete the model (since it won't be saved anyway)
        /// </summary>
        /// <param name="searchResult"></param>
        public void RemoveResultFromTask(SEARCHRESULTLINKVM searchResult)
        {
            // Only results added in this session are deleted from the store; results that were
            // already saved are just unlinked from the task by the Remove below.
            foreach (SEARCHRESULTLINKVM result in DataContentLib3.CurrentResearchTask().ResultInfoRecs.AddedItems)
            {
                if (result.SEARCHRESULTID == searchResult.SEARCHRESULTID)
                    DataContentLib3.DeleteSearchResult(searchResult.SEARCHRESULTID);
            }
            DataContentLib3.CurrentResearchTask().ResultInfoRecs.Remove(searchResult);
        }
        /// <summary>
        /// Create a new SearchResult link between the CurrentResearchTask and the Document (and its corresponding
        /// source). Add it to the collection of results known for this Task. Do not add it to the
        /// Task's collection. This has to be done separately in the ViewModel. If the document (and
        /// by that it's Source as well) already exist, then those will be linked to this new result.
        /// For every document copy in the user's repository that has a VALUECODE that equals the
        /// AMSTypeCode for the current project, there will be one Source record. This source record
        /// MUST BE the Common Source so we don't violate the Unique constraint on the CONTENTIDENTKEY.
        /// </summary>
        /// <param name="documentID"></param>
        /// <param name="taskID"></param>
        /// <returns></returns>
        public SEARCHRESULTLINKVM BuildSearchResultLinkWithDoc(long? documentID, long? taskID)
        {
            return DataContentLib3.BuildSearchResultLinkWithDoc(documentID, taskID);
        }

        // RESEARCH CONTENT UNIQUENESS SUPPORT: This is the heart of Fenvalix. This will recognize
        // the research content we have already found in the repository and will automatically
        // hook up the SourceVM information for that document to the TaskInfoRec we are setting up.
        /// <summary>
        /// Comes up in Project ContentUpdater to take the new project data and put it into
        /// the DataContentLib and marks what the system should do to complete research content
        /// identification and linkage.
        /// </summary>
        /// <param name="fieldSetVM"></param>
        /// <param name="projectModelVM"></param>
        /// <returns></returns>
        public object SetupProjectContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, PROJECTVM projectModelVM)
        {
            return DataContentLib3.SetupProjectContent(fieldSetVM, projectModelVM);
        }

        /// <summary>
        /// Comes up in Objective ContentUpdater to take the new project data and put it into
        /// the DataContentLib and marks what the system should do to complete research content
        /// identification and linkage. This starts the search for the underlying source and The
        /// DataContentLib.SaveCurrentResearchTask() method will continue the resolution
        /// </summary>
        /// <param name="fieldSetVM"></param>
        /// <param name="objectiveModelVM"></param>
        /// <returns></returns>
        public object SetupObjectiveContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHOBJECTIVEVM objectiveModelVM)
        {
            return DataContentLib3.SetupObjectiveContent(fieldSetVM, objectiveModelVM);
        }

        /// <summary>
        /// Comes up in Task ContentUpdater to take the new task data and put it into
        /// the DataContentLib and marks what the system should do to complete research content
        /// identification and linkage. This starts the search for the underlying source and The
        /// DataContentLib.SaveCurrentResearchTask() method will continue the resolution
        /// </summary>
        /// <param name="fieldSetVM"></param>
        /// <param name="taskModelVM"></param>
        /// <returns></returns>
        public object SetupTaskContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHTASKVM taskModelVM)
        {
            return DataContentLib3.SetupTaskContent(fieldSetVM, taskModelVM);
        }


        /// <summary>
        /// See if with a particular research model (i.e. Project, Objective or Task) there is a one-to-one match
        /// for Information. If so, we can automatically update the research model (without the effort of opening it
        /// first, which can resolwe any collisions with existing data with the user's help).
        /// </summary>
        public void PostToResearchModel(long infoTypeCode, object value, EInfoValueType valueType, ETemplateLevelType level)
        {
            // Any other level value is ignored and nothing is posted.
            switch(level)
            {
                case ETemplateLevelType.Project:
                    DataContentLib3.PostToProjectModel(infoTypeCode, value, valueType);
                    break;
                case ETemplateLevelType.Objective:
                    DataContentLib3.PostToObjectiveModel(infoTypeCode, value, valueType);
                    break;
                case ETemplateLevelType.Task:
                    DataContentLib3.PostToTaskModel(infoTypeCode, value, valueType);
                    break;
            }
        }
        #endregion // From changes to Search Content

        /// <summary>
        /// Since the planning lists can contain a mixture of project, objective, task, source and search result
        /// items, we need to choose the correct delete method, and after checking the kind of item we want to
        /// delete, pass in its ID. After we've figured out which is which, coming from the ListModelControl
        /// we'll be passed the ListItemModel. Isolate its list type.
        /// </summary>
        /// <param name="planningListItem"></param>
        public void DeleteProject(PlanningListItemModel planningListItem)
        {
            // PLANNINGLIST model types not listed here are ignored. Only a project deletion resets
            // the last-project name and logs an activity.
            switch ((EListModelType)planningListItem.ModelType)
            {
                case EListModelType.project:
                    // The record is read before deleting so its title and the activity entry are
                    // still available.
                    Fenvalix.DataAccess.PROJECT project = GetDataAccess().GetRecord<Fenvalix.DataAccess.PROJECT>(planningListItem.ID);
                    ResetLastProjectName(project.TITLE);
                    AddActivity(EActivityAction.Deleted, project);
                    DataContentLib.DeleteProject(planningListItem.ID);
                    break;
                case EListModelType.researchobj:
                    DataContentLib.DeleteResearchObjective(planningListItem.ID);
                    break;
                case EListModelType.task:
                    DataContentLib.DeleteTask(planningListItem.ID);
                    break;
                case EListModelType.srchresult:
                    DataContentLib.DeleteSearchResult(planningListItem.ID);
                    break;
            }
        }

        /// <summary>
        /// Special case for deleting Projects. This also deletes linked Objectives and Tasks since
        /// it's a deletion at the Model level and not at the Entity level.
        /// </summary>
        public void DeleteCurrentProject()
        {
            // The activity is logged before the null check, so AddActivity can be called with a
            // null project.
            AddActivity(EActivityAction.Deleted, DataContentLib3.CurrentResearchProject());
            if (DataContentLib3.CurrentResearchProject() != null)
                DataContentLib3.DeleteProjectModel(DataContentLib3.CurrentResearchProject());
        }

        #region PLANNINGLIST

        /// <summary>
        /// We're going to process the List of Objectives for a Project to get PlanningListItemModel for each
        /// one of the projects related Objectives
        /// </summary>
        /// <param name="parentProject"></param>
        /// <returns></returns>
        public List<PlanningListItemModel> GetObjectivesByProject(BaseListItemModel parentProject)
            => _SQLiteDataAccess.GetObjectivesByProject(parentProject) ?? new List<PlanningListItemModel>();

        /// <summary>
        /// We're going to process the List of Tasks for an Objective to get PlanningListItemModel for each
        /// one of the objective's related Tasks
        /// </summary>
        /// <param name="parentObjective"></param>
        /// <returns></returns>
        public List<PlanningListItemModel> GetTasksByObjective(BaseListItemModel parentObjective)
            => _SQLiteDataAccess.GetTasksByObjective(parentObjective) ?? new List<PlanningListItemModel>();
            
        /// <summary>
        /// We're going to process the List of Tasks for a Source to get PlanningListItemModel for each
        /// one of the Source related Tasks
        /// </summary>
        /// <param name="sourceID"></param>
        /// <returns></returns>
        public List<PlanningListItemModel> GetTasksBySourceID(long sourceID) =>
            _SQLiteDataAccess.GetTaskListForSourceID(sourceID) ?? new List<PlanningListItemModel>();

        /// <summary>
        /// Return the Planning List Items collection
        /// </summary>
        /// <returns></returns>
        public ObservableCollection<PlanningListItemModel> GetPlanningListItems() => planningListItems;
        #endregion

        //===============================================================================================
        #region RESEARCHER ENDPOINTS
        /// <summary>
        /// get a Researcher wrapper from a supplied userName.
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public RESEARCHERVM GetResearcherByName(string userName) => DataContentLib.GetResearcherByName(userName, !EditingMasterDB);

        /// <summary>
        /// Get one Researcher record
        /// </summary>
        /// <param name="researcherID"></param>
        /// <returns></returns>
        public RESEARCHER GetResearcherByID(long? researcherID) => DataContentLib.GetResearcher(researcherID);

        /// <summary>
        /// Get a list of Researcher records != User and != Operator
        /// </summary>
        /// <returns></returns>
        public List<RESEARCHER> GetResearchersList() => DataContentLib.GetAllResearchers();
        #endregion

        //===============================================================================================
        #region RESEARCHTARGETLINK ENDPOINTS
        /// <summary>
        /// Reload the Research Targets that might be held by this Objective (Subject, Event or
        /// Initiative)
        /// </summary>
        /// <param name="objective"></param>
        public void UpdateSubjectTargetsForObjective(RESEARCHOBJECTIVEVM objective)
        {
            List<RESEARCHTARGETLINK> list = DataContentLib.GetResearchTargetModelsByObjective(objective.RESEARCHOBJECTIVEID);
            var list2 = new List<RESEARCHTARGETLINKVM>();
            foreach (RESEARCHTARGETLINK model in list)
            {
                // The display text is filled on the model before wrapping, so each view model
                // shows the resolved target text.
                DataContentLib.FillTargetLinkText(model);
                list2.Add(new RESEARCHTARGETLINKVM(model));
            } 
            // The targets collection is replaced rather than updated in place, so the new
            // collection starts with no tracked changes.
            objective.ResearchTargets = new ChangeTrackingCollection<RESEARCHTARGETLINKVM>(list2);
        }

        /// <summary>
        /// This will update the ResearchTargetLink given the lineID (1,2 or 3) in the ObjectiveModel
        /// and it will update the target linked to it as well, based on the TargetID.
        /// As the user picks a new target, we need to update the TargetText for the TargetModel, since
        /// the user has the list already from the GetCandidateSubj(Events,Initiat)List. We don't need
        /// to do much else, since TargetID and TargetType will already have been set.
        /// </summary>
        /// <param name="targetLinkVM"></param>
        public void UpdateTargetLink(RESEARCHTARGETLINKVM targetLinkVM)
        {
            DataContentLib.FillTargetLinkText(targetLinkVM.Model);
        }

        /// <summary>
        /// This will return a new ResearchTargetLink (one of 3 lines in the Research Objective DataEntry panel)
        /// corresponding to one of the SubjectType choices (Subject, Event or Initiative). It will preset its
        /// properties to the state currently known for the current objective. The Objective's internal list
        /// is then updated using this line.
        /// </summary>
        /// <returns></returns>
        public RESEARCHTARGETLINKVM GetNewResearchTargetLink(long lineID, RESEARCHOBJECTIVEVM objectiveData, long targetID,
            EResearchTargetType targetType)
        {
            RESEARCHTARGETLINKVM researchTargetVM = null;
            if (FenvalixDBReady())
            {
                // LinkExistingTargetObjective may return null, in which case the type is not set
                // and null is returned.
                researchTargetVM = DataContentLib.LinkExistingTargetObjective(objectiveData, targetID, lineID);
                if (researchTargetVM != null)
                {
                    researchTargetVM.TARGETTYPE = targetType;
                    UpdateTargetLink(researchTargetVM); 
                }
            }
            else
            {
                LogUtil.Log("DataService.LinkTargetObjective: Database not available. ", GetDbPath());
            }
            return researchTargetVM;
        }

        /// <summary>
        /// This will make a new ResearchTargetLink on the fly. Objective.ResearchTargets is an update-join
        /// table that links an objective to a Subject or Event or Initiative (the Target). The new
        /// TargetLink is set to the given targetType and saved.
        /// </summary>
        /// <param name="objectiveID"></param>
        /// <param name="targetID"></param>
        /// <param name="targetType"></param>
        /// <returns></returns>
        public RESEARCHTARGETLINKVM AddNewResearchTargetLink(long objectiveID, long targetID, EResearchTargetType targetType)
        {
            RESEARCHTARGETLINKVM researchTargetVM = null;
            if (FenvalixDBReady())
            {
                RESEARCHOBJECTIVEVM newObjectiveData = new RESEARCHOBJECTIVEVM(GetResearchObjective(null, objectiveID));
                // New links added here always go on line 1 of the objective.
                researchTargetVM = DataContentLib.LinkExistingTargetObjective(newObjectiveData, targetID, 1);
                if (researchTargetVM != null)
                {
                    researchTargetVM.TARGETTYPE = targetType;
                    DataContentLib.SaveResearchTarget(researchTargetVM); 
                }
            }
            else
            {
                LogUtil.Log("DataService.LinkTargetObjective: Database not available. ", GetDbPath());
            }
            return researchTargetVM;
        }
        #endregion

        #region TEMPLATELIB ENDPOINTS

        /// <summary>
        /// What is the current layout for the main background sources user information?
        /// </summary>
        /// <returns></returns>
        public FieldSetModelVM GetResearchSourceLayout()
        {
            FieldSetModelVM templateVM = null;
            if (FenvalixDBReady())
            {
                templateVM = TemplateLib3.GetSourceLayout();
            }
            else
            {
                LogUtil.Log("DataService.GetCurrentCommonLayout: Database not available. ", GetDbPath());
            }
            return templateVM;
        }

        /// <summary>
        /// What is the current Research Information layout for this particular level (project,
        /// objective or task)?
        /// </summary>
        /// <returns></returns>
        public FieldSetModelVM GetCurrentResearchLayout(ETemplateLevelType level)
        {
            FieldSetModelVM templateVM = null;
            if (FenvalixDBReady())
            {
                templateVM = TemplateLib3.GetResearchLayout(level);
            }
            else
            {
                LogUtil.Log("DataService.GetCurrentCommonLayout: Database not available. ", GetDbPath());
            }
            return templateVM;
        }
        #endregion TemplateLib ENDPOINTS

        #region RESEARCH COLUMN SELECTION ENDPOINTS
        /// <summary>
        /// Return the list of Projects in the User's Repository as name id pairs.
        /// This is independent of the currently active project.
        /// </summary>
        /// <returns></returns>
        public List<IndexedNameListItem> ProjectNameList(bool showHidden = true)
        {
            return DataContentLib.ProjectNameList(showHidden);
        }

        /// <summary>
        /// Return the subset list of objectives for the given project.
        /// </summary>
        /// <returns></returns>
        public List<IndexedNameListItem> ObjectivesListForProject(long projectID, bool showHidden = true)
        {
            return DataContentLib.ObjectivesListForProject(projectID, showHidden);
        }
        #endregion

        #region TASKPANELRECORD ENDPOINTS

        /// <summary>
        /// This supports endpoint requests from the EditorManagerPanelVM for the TaskDataGrid.
        /// It will manage the TaskPanel to make sure its records are up to date.
        /// </summary>
        public void ReloadCurrentDocumentTasks()
        {
            DocumentDataModelVM docVM = DataContentLib.GetCurrentDocument();
            if (docVM == null)
                return;
            // The task list is cleared and rebuilt in full, and changes are accepted afterwards so
            // the reload does not count as an edit. A null list from the data layer leaves the
            // panel empty.
            docVM.Tasks.Clear();
            List<TaskPanelRecord> list = DataContentLib.GetTaskPanelData(docVM.DocumentID, EEditorContext.Document, EResearchTargetType.Unspecified);
            if (list != null)
                foreach (TaskPanelRecord tpr in list)
                {
                    docVM.Tasks.Add(new TaskPanelRecordVM(tpr));
                }
            docVM.Tasks.AcceptChanges();
        }

        /// <summary>
        /// This supports endpoint requests from the EditorManagerPanelVM for the TaskDataGrid.
        /// It will manage the TaskPanel to make sure its records are up to date.
        /// </summary>
        public void ReloadCurrentSourceTasks()
        {
            SOURCEVM sourceVM = DataContentLib.GetCurrentSource();
            if (sourceVM == null)
                return;
            sourceVM.Tasks.Clear();
            List<TaskPanelRecord> list = DataContentLib.GetTaskPanelData(sourceVM.SOURCEID, EEditorContext.Source, EResearchTargetType.Unspecified);
            if (list != null)
                foreach (TaskPanelRecord tpr in list)
                {
                    sourceVM.Tasks.Add(new TaskPanelRecordVM(tpr));
                }
            sourceVM.Tasks.AcceptChanges();
        }

        public void ReloadCurrentRepositoryTasks()
        {
            REPOSITORYVM reposVM = DataContentLib.GetCurrentRepository();
            if (reposVM == null)
                return;
            reposVM.Tasks.Clear();
            List<TaskPanelRecord> list = DataContentLib.GetTaskPanelData(reposVM.REPOSITORYID, EEditorContext.Repository, EResearchTargetType.Unspecified);
            if (list != null)
                foreach (TaskPanelRecord tpr in list)
                {
                    reposVM.Tasks.Add(new TaskPanelRecordVM(tpr));
                }
            reposVM.Tasks.AcceptChanges();
        }

        /// <summary>
        /// This supports endpoint requests from the EditorManagerPanelVM for the TaskDataGrid.
        /// It will manage the TaskPanel to make sure its records are up to date.
        /// </summary>
        public void ReloadCurrentSubjectTasks()
        {
            SubjectDataModelVM subjectVM = DataContentLib.GetCurrentSubject();
            if (subjectVM == null)
                return;
            // Always save the research target links when coming here
            foreach (TaskPanelRecordVM tprvm in subjectVM.Tasks)
            {
                DataContentLib.SaveResearchTargetLinks(tprvm.Objective.ResearchTargets);
            }
            subjectVM.Tasks.Clear();

            // Subject types not listed below keep NONE.
            EResearchTargetType targetType = EResearchTargetType.Unspecified; ;
            switch(subjectVM.SUBJECT.SUBJECTTYPE)
            {
                case (int)ESubjectType.Subject:
                    targetType = EResearchTargetType.Subject;
                    break;
                case (int)ESubjectType.Event:
                    targetType = EResearchTargetType.Event;
                    break;
                case (int)ESubjectType.INITIATIVE:
                    targetType = EResearchTargetType.INITIATIVE;
                    break;
                case (int)ESubjectType.Place:
                    targetType = EResearchTargetType.PLACE;
                    break;
                case (int)ESubjectType.UNIT:
                    targetType = EResearchTargetType.UNIT;
                    break;
                case (int)ESubjectType.Business:
                    targetType = EResearchTargetType.Business;
                    break;
                case (int)ESubjectType.Building:
                    targetType = EResearchTargetType.Building;
                    break;
                case (int)ESubjectType.Ship:
                    targetType = EResearchTargetType.Ship;
                    break;
                case (int)ESubjectType.Artifact:
                    targetType = EResearchTargetType.Artifact;
                    break;
            }
            List <TaskPanelRecord> list = DataContentLib.GetTaskPanelData(subjectVM.SUBJECT.SUBJECTID, EEditorContext.Subject,
                targetType);
            if (list != null)
                foreach (TaskPanelRecord tpr in list)
                {
                    subjectVM.Tasks.Add(new TaskPanelRecordVM(tpr));
                }
            subjectVM.Tasks.AcceptChanges();
        }
        #endregion

        #region RESEARCHTARGETLINK ENDPOINTS END POINTS
        /// <summary>
        /// This will be used in the Research panel when the user is editing the subjects related to this research objective.
        /// See the RESEARCHTARGETLINK data access methods in SQLiteDataAccess.cs. It makes a full report on the targets
        /// related to the given research objectives. For each target, it provides the corresponding person, event,
        /// initiative, subject info type code and target ID. For a person, it will map to the ID of the PERSON record.
        /// </summary>
        /// <param name="researchObjectiveID"></param>
        public ChangeTrackingCollection<RESEARCHTARGETLINKVM> GetSubjectTargetsForObjective(long researchObjectiveID)
        {
            List<RESEARCHTARGETLINK> list = DataContentLib.GetResearchTargetModelsByObjective(researchObjectiveID);
            var list2 = new List<RESEARCHTARGETLINKVM>();
            foreach (RESEARCHTARGETLINK model in list)
            {
                DataContentLib.FillTargetLinkText(model);
                list2.Add(new RESEARCHTARGETLINKVM(model));
            }
            return new ChangeTrackingCollection<RESEARCHTARGETLINKVM>(list2);
        }
        #endregion

        #region APPLICATION_PROPERTIES Endpoints
        // These are routines used to get/set application properties in the FenvaLix DB
        public string GetLastProjectName() => _SQLiteDataAccess.GetSystemValue("LastResearchProjectName");
            
        public void SetLastProjectName(string projName) =>
            _SQLiteDataAccess.SetSystemValue("LastResearchProjectName", projName);

        public void ResetLastProjectName(string projName)
        {
            string currLastProjName = _SQLiteDataAccess.GetSystemValue("LastResearchProjectName");
            // The names are compared ignoring case; only a match blanks the stored name, so
            // deleting some other project leaves it as it is.
            if (String.Compare(projName, currLastProjName, ignoreCase: true) == 0)
                _SQLiteDataAccess.SetSystemValue("LastResearchProjectName", string.Empty);
        }
        #endregion

        #region GENERAL DATA ENDPOINTS
        /// <summary>
        /// Return a list of tasks where each one has the ResearchTargetType, TargetID, and TargetText
        /// for this task. 
        /// </summary>
        /// <param name="recordID"></param>
        /// <param name="editorContext"></param>
        /// <param name="targetType"></param>
        /// <returns></returns>
        public List<TaskPanelRecord> GetTaskPanelData(Int64 recordID, EEditorContext editorContext,
            EResearchTargetType targetType)
        {
            if (FenvalixDBReady())
            {
                return DataContentLib.GetTaskPanelData(recordID, editorContext, targetType);
            }
            else
            {
                // Returns null, not an empty list, when the database is not ready, so callers must
                // check for null.
                return null;
            }
        }

        /// <summary>
        /// Return a list of the collection of items which have links to the ResearchTarget ResearchModel
        /// entities. A ResearchTargetModel is either a Subject, Event or Initiative, which may be
        /// related in its turn to a ResearchObjective. The list returned will be the RESEARCHTARGETLINK
        /// models themselves (which each contain the actual ResearchObjective).
        /// </summary>
        /// <param name="objectiveID"></param>
        public List<RESEARCHTARGETLINK> GetResearchTargetModelsByObjective(long objectiveID)
        {
            if (FenvalixDBReady())
            {
                return DataContentLib.GetResearchTargetModelsByObjective(objectiveID);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Return a list of the tasks that are linked to a particular ResearchObjective. If -1
        /// then return ALL tasks/
        /// </summary>
        /// <param name="resObjID"></param>
        public List<RESEARCHTASK> GetTasksForObjective(long resObjID = -1)
        {
            if (FenvalixDBReady())
            {
                // Passing -1 asks for tasks from every objective.
                return DataContentLib.GetTasksForObjective(resObjID);
            }
            else
            {
                return null;
            }
        }

        #endregion GENERALDATA

        #region SOURCE ENDPOINTS

        /// <summary>
        /// Cease any effective interest in having a current source. Any further operations requiring
        /// a SourceVM will have to load one up first.
        /// </summary>
        public void ClearCurrentSource()
        {
            // Only the third layout flag is set, which clears the source layouts while leaving the
            // others in place.
            if (TemplateLib != null)
                TemplateLib.ClearLayouts(false, false, true);

            if (DataContentLib != null)
                DataContentLib.ClearCurrentSource();
        }
        /// <summary>
        /// Is there any Model object in the Source that has changes that would require
        /// a commit? Or is there an edit session in progress for a Model that can commit edits
        /// via the update operation?
        /// </summary>
        /// <returns></returns>
        public bool CurrentSourceIsChanged()
        {
            return DataContentLib.CurrentSourceIsChanged();
        }
        /// <summary>
        /// Return the current source.
        /// </summary>
        /// <returns></returns>
        public SOURCEVM GetCurrentSource()
        {
            return DataContentLib.GetCurrentSource();
        }
        /// <summary>
        /// We can reset the SVM via the backdoor to update main dialog box.
        /// Normally is set when CurrentSource created (above). Note that we should be careful
        /// to reset the sourceResultLink since it will not belong to the new CurrentSource.
        /// </summary>
        /// <param name="newSourceVM"></param>
        public void SetCurrentSource(SOURCEVM newSourceVM)
        {
            DataContentLib.SetCurrentSource(newSourceVM);
        }

        /// <summary>
        /// Is the new source's state valid for save? Always true.
        /// </summary>
        public bool CurrentSourceValidated() => true;

        /// <summary>
        /// Set up a new source with the given source code. This source is not yet
        /// added to the environment in any way.
        /// </summary>
        /// <param name="sourceTemplateCode"></param>
        /// <returns></returns>
        public SOURCEVM CreateNewCurrentSource(long? sourceTemplateCode)
        {
            SOURCEVM sourceVM = null;
            if (FenvalixDBReady())
            {
                sourceVM = DataContentLib.CreateNewCurrentSource(sourceTemplateCode);
                // IsNew is only set when the database is ready; otherwise the method returns null.
                sourceVM.IsNew = true;
            }
            else
            {
                LogUtil.Log("DataService.CreateNewSource: Database not available. ");
            }
            return sourceVM;
        }
        #endregion
    } // end class SQLiteDataService
} // end namespace DataService
