/*
 * Loads, saves, deletes and lists research projects, moving data between database project rows,
 * the PROJECT model and the PROJECTVM held in _currentProject. SaveCurrentResearchProject wraps
 * SaveProjectModel in a database transaction; SaveProjectModel calls SaveProject for the project
 * row and then saves the objectives' removed, added and modified items. Failing steps report back
 * through the shared SaveFenvalixDBTransaction flag instead of throwing, and that flag decides
 * between commit and rollback. SetupProjectContent and PostToProjectModel map project properties
 * to and from info-type codes for a dynamic field editor. CurrentProjectIsChanged walks the
 * project tree to decide whether a save is needed, and the link helpers build unsaved target links
 * with temporary negative IDs.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        #region Save Project and Update it
        /// <summary>
        /// SaveCurrentProject: Saves the Current Research Project the contained Objectives and Tasks.
        /// The validation is assumed to have happened at the entry control, not here.
        /// </summary>
        public void SaveCurrentResearchProject(bool forcedSave = false)
        {
            // True only when this method opens the transaction itself. It then decides who commits
            // on success and whether a new transaction must be begun after a rollback.
            bool needToReopenTransaction = false;
            try
            {
                if (_currentProject != null)
                {
                    // Marks a save as in progress. SaveProject sets this to false from its catch
                    // blocks, which is how a failure deep in the save reaches the
                    // commit-or-rollback decision below.
                    SaveFenvalixDBTransaction = true;
                    // When a caller already holds a transaction, this method joins it and leaves
                    // the commit to that caller. It still rolls back on failure, though.
                    needToReopenTransaction = !DataSvc.GetDataAccess().HasTransaction();
                    if (needToReopenTransaction)
                        DataSvc.GetDataAccess().BeginTransaction();

                    Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Saving Research Project..." });
                    // Read before any save step runs, so the hidden cascade below uses the value
                    // the project had when the save began.
                    bool hiddenIsChanged = _currentProject.HIDDENIsChanged;

                    // SaveFenvalixDBTransaction acts as a three-state flag for this save: true
                    // while every step has worked, false once a step such as SaveProject catches a
                    // failure, and null once the save is over. Later steps run only while it is
                    // not false, so one failure skips the rest and ends in a rollback.
                    if (SaveFenvalixDBTransaction != false)
                        if (forcedSave || CurrentProjectIsChanged())
                        {
                            // forcedSave skips the change check. For example, forcedSave=false on
                            // an untouched project writes no project row, but forcedSave=true
                            // still runs SaveProjectModel.
                            SaveProjectModel(_currentProject);
                        }
                    if (SaveFenvalixDBTransaction != false)
                        if (hiddenIsChanged)
                        {
                            // When HIDDEN was toggled, the project's HIDDEN value is pushed to all
                            // its objectives and then to each objective's targets. These calls are
                            // not inside a flag-setting catch, so an exception here goes to the
                            // outer catch.
                            GetDataAccess().UpdateHiddenForProjectObjectives(_currentProject.PROJECTID, _currentProject.HIDDEN);
                            foreach (var objective in _currentProject.ResearchObjectives)
                            {
                                GetDataAccess().UpdateHiddenForObjectiveTargets(objective.RESEARCHOBJECTIVEID, _currentProject.HIDDEN);
                            }
                        }

                    // The flag was set to true above and only SaveProject lowers it to false. Null
                    // at this point means the save was ended elsewhere, so only a message is shown
                    // and the transaction is neither committed nor rolled back here.
                    if (SaveFenvalixDBTransaction == null)
                    {
                        Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "" });
                        DataSvc.DialogService().ShowInfoMessage("The research project was not saved.", "Project Save Failure");
                        LogUtil.Log("DataService: Project Save apparently aborted.", ELogPriority.Information);
                    }
                    else
                    {
                        // True means every step worked. The commit happens only if this method
                        // began the transaction; a caller's transaction is left open for that
                        // caller to close.
                        if (SaveFenvalixDBTransaction == true)
                        {
                            Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Research Project Saved" });
                            if (needToReopenTransaction)
                                DataSvc.GetDataAccess().CloseTransaction(true); // Commit
                            LogUtil.Log("DataService: Project Save Committed", ELogPriority.Information);
                        }
                        else
                        {
                            Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "" });
                            // The rollback runs whoever owns the transaction. When it belonged to
                            // a caller, a new one is begun next so the caller still finds an open
                            // transaction.
                            DataSvc.GetDataAccess().CloseTransaction(false); // Roll Back
                            if (!needToReopenTransaction)
                                DataSvc.GetDataAccess().BeginTransaction();
                            DataSvc.DialogService().ShowInfoMessage("The research project was not saved, and any items changed in the database were restored.", "Project Save Failure");
                            LogUtil.Log("DataService: Project Save Rolled back.", ELogPriority.Information);
                        }
                    }
                    // Reset to null so the flag shows that no save is running until the next call
                    // sets it to true.
                    SaveFenvalixDBTransaction = null;
                }
                else
                {
                    // With no current project nothing is written: the status text is cleared and a
                    // warning is logged.
                    Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "" });
                    LogUtil.Log("DataService.SaveCurrentResearchProject: CurrentResearchProject was null.", ELogPriority.Warning);
                }

            }
            catch (Exception ex)
            {
                // This catch covers exceptions thrown outside the steps that set the flag. A
                // transaction opened by this method is rolled back here.
                if (needToReopenTransaction && DataSvc.GetDataAccess().HasTransaction())
                    DataSvc.GetDataAccess().CloseTransaction(false); // Roll Back
                // The exception is not rethrown. After logging, the status text is cleared and an
                // exception dialog is shown.
                LogUtil.LogException(ex);
                Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "" });
                DataSvc.DialogService().ShowExceptionMessage("Unable to save research project to the database.", "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// Builds a view model for the given project. GetProject returns new-project defaults with
        /// PROJECTID -1 when the ID is null, not positive, or not found. A null ID is passed to the
        /// objective lookup as -1, so GetProjectModel() yields an empty new project.
        /// </summary>
        internal PROJECTVM GetProjectModel(long? projectID = null)
        {
            PROJECT project = GetProject(projectID);
            project.ResearchObjectives = GetResearchObjectivesForProject(projectID ?? -1);
            project.CustomObjectiveColumns = "";

            return new PROJECTVM(project);
        }

        /// <summary>
        /// The last-project name is reset by title before deletion. DeleteProject ignores IDs of
        /// zero or less, so for a never-saved model only the name reset takes effect.
        /// </summary>
        public void DeleteProjectModel(PROJECTVM projectModelVM)
        {
            DataSvc.ResetLastProjectName(projectModelVM.TITLE);
            DeleteProject(projectModelVM.PROJECTID);
        }

        /// <summary>
        /// The project row is saved first so that a new project has its database ID before its
        /// objectives are written against it.
        /// </summary>
        public void SaveProjectModel(PROJECTVM projectModelVM)
        {
            SaveProject(projectModelVM);

            // Read after SaveProject because an insert replaces the -1 placeholder with the ID
            // returned by InsertRecord. For example, a new project at -1 becomes 42, and each
            // objective below is saved with 42.
            long projectID = projectModelVM.PROJECTID;
            // Delete first
            foreach (RESEARCHOBJECTIVEVM objectiveVM in projectModelVM.ResearchObjectives.RemovedItems)
            {
                DeleteResearchObjective(objectiveVM.RESEARCHOBJECTIVEID);
            }
            foreach (RESEARCHOBJECTIVEVM objectiveVM in projectModelVM.ResearchObjectives.AddedItems)
            {
                // Only added objectives still carrying the -1 placeholder are inserted here. An
                // added item that already has a database ID is not saved by this loop.
                if (objectiveVM.RESEARCHOBJECTIVEID == -1)
                {
                    objectiveVM.SetProjectID(projectID);
                    objectiveVM.ParentProject = null;
                    SaveResearchObjectiveModel(objectiveVM);
                }
            }
            // Modified objectives are saved whatever their ID, after being pointed at the
            // project's current ID.
            foreach (RESEARCHOBJECTIVEVM objectiveVM in projectModelVM.ResearchObjectives.ModifiedItems)
            {
                objectiveVM.SetProjectID(projectID);
                objectiveVM.ParentProject = null;
                SaveResearchObjectiveModel(objectiveVM);
            }
            // Called after all three loops, whether or not a step set the save flag to false.
            projectModelVM.ResearchObjectives.AcceptChanges();
        }

        /// <summary>
        /// The current objective and task are cleared even when no project is set. The project's
        /// Clear runs before the reference is dropped.
        /// </summary>
        public void ClearCurrentProject()
        {
            if (_currentProject != null)
            {
                _currentProject.Clear();
                _currentProject = null;
            }
            _currentResearchObjective = null;
            _currentResearchTask = null;
        }

        /// <summary>
        /// Deletes only for positive IDs; zero and negative placeholders are ignored. On success a
        /// string message asks listeners to refresh the projects list. A failure is logged and
        /// shown but not rethrown.
        /// </summary>
        public void DeleteProject(long projectID)
        {
            try
            {
                if (projectID > 0)
                {
                    GetDataAccess().DeleteRecord<Fenvalix.DataAccess.PROJECT>(projectID);
                    Messenger.Default.Send<string>("REFRESH THE PROJECTS LIST");
                }
            }
            catch (Exception caught)
            {
                LogUtil.LogException(caught);
                DataSvc.DialogService().ShowExceptionMessage("The Project record is missing from the database.", "Contact Fenvalix support.", caught.Message);
            }
        }

        /// <summary>
        /// Starts from new-project defaults (ID -1, empty strings, zero ratings, the current
        /// researcher and the current UTC time) and overwrites them from the database row only when
        /// the ID is positive and a row is found. A missing row returns the defaults unchanged.
        /// </summary>
        public PROJECT GetProject(long? projectID = null)
        {
            PROJECT project = new PROJECT()
            {
                PROJECTID = -1,
                TITLE = "",
                ALTERNATEID = "",
                PURPOSE = "",
                DESCRIPTION = "",
                COMMENTS = "",
                PRIORITYRATING = 0,
                USERRATING = 0,
                STATUSNOTE = "",
                COMPLETED = false,
                HIDDEN = false,
                URL = "",
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime(),
            };
            // A null ID fails the first test, and any ID of zero or less fails the second, so both
            // go straight to the defaults.
            if (projectID != null && projectID > 0)
            {
                try
                {
                    Fenvalix.DataAccess.PROJECT tableProject = GetDataAccess().GetRecord<Fenvalix.DataAccess.PROJECT>((long)projectID);
                    if (tableProject != null)
                    {
                        // A null database ID becomes 0 here, not the -1 placeholder.
                        project.PROJECTID = tableProject.PROJECTID.GetValueOrDefault();
                        project.TITLE = tableProject.TITLE;
                        project.ALTERNATEID = tableProject.ALTERNATEID;
                        project.PURPOSE = tableProject.PURPOSE;
                        project.STATUSNOTE = tableProject.STATUSNOTE;
                        project.DESCRIPTION = tableProject.DESCRIPTION;
                        project.COMMENTS = tableProject.COMMENTS;
                        project.PRIORITYRATING = tableProject.PRIORITY;
                        project.USERRATING = tableProject.USERRATING;
                        // Flags are stored as numbers; only 1 reads as true, and any other value,
                        // including null, reads as false.
                        project.COMPLETED = (tableProject.COMPLETED == 1);
                        project.HIDDEN = (tableProject.HIDDEN == 1);
                        project.URL = tableProject.URL;
                        project.CREATEDBYID = tableProject.CREATEDBYID;
                        project.CREATEDDATE = tableProject.CREATEDDATE;
                        project.UPDATEDBYID = tableProject.UPDATEDBYID;
                        project.UPDATEDDATE = tableProject.UPDATEDDATE;
                    }
                }
                catch (Exception caught)
                {
                    LogUtil.LogException(caught);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Project record is missing from the database", "Contact Fenvalix support.", caught.Message);
                    // Fields copied before the failure keep their values; only the ID is set back
                    // to -1, marking the result as not loaded.
                    project.PROJECTID = -1;
                }
            }
            return project;
        }

        /// <summary>
        /// A negative ID inserts a new row. Any other ID updates the row, but only when the view
        /// model reports IsChanged. Failures set SaveFenvalixDBTransaction to false rather than
        /// throwing, so SaveCurrentResearchProject rolls back.
        /// </summary>
        public void SaveProject(PROJECTVM projectVM)
        {
            // Assumes that all values (including Notes) set properly and validated.
            if (projectVM.PROJECTID < 0)
            {
                try
                {
                    // Null text fields are stored as empty strings, except ALTERNATEID, which is
                    // passed as it is. Missing creator and updater values default to the current
                    // researcher and the current UTC time.
                    Fenvalix.DataAccess.PROJECT tableProject = new Fenvalix.DataAccess.PROJECT()
                    {
                        TITLE = projectVM.TITLE ?? string.Empty,
                        ALTERNATEID = projectVM.ALTERNATEID,
                        PURPOSE = projectVM.PURPOSE ?? string.Empty,
                        DESCRIPTION = projectVM.DESCRIPTION ?? string.Empty,
                        COMMENTS = projectVM.COMMENTS ?? string.Empty,
                        STATUSNOTE = projectVM.STATUSNOTE ?? string.Empty,
                        PRIORITY = projectVM.PRIORITYRATING,
                        USERRATING = projectVM.USERRATING,
                        COMPLETED = (short)(projectVM.COMPLETED ? 1 : 0),
                        HIDDEN = (short)(projectVM.HIDDEN ? 1 : 0),
                        URL = projectVM.URL ?? string.Empty,
                        CREATEDBYID = projectVM.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = projectVM.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = projectVM.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = projectVM.UPDATEDDATE ?? DateTime.Now.ToUniversalTime(),
                    };
                    // The value returned by InsertRecord becomes the project's ID. The stored
                    // dates are copied back so the view model matches the new row.
                    projectVM.PROJECTID = GetDataAccess().InsertRecord<Fenvalix.DataAccess.PROJECT>(tableProject);
                    projectVM.CREATEDDATE = tableProject.CREATEDDATE;
                    projectVM.UPDATEDDATE = tableProject.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The new project could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
            else if (projectVM.IsChanged)
            {
                try
                {
                    // The update keeps the stored creator fields but always stamps the updater as
                    // the current researcher at the current UTC time.
                    Fenvalix.DataAccess.PROJECT tableProject = new Fenvalix.DataAccess.PROJECT()
                    {
                        PROJECTID = projectVM.PROJECTID,
                        TITLE = projectVM.TITLE ?? string.Empty,
                        ALTERNATEID = projectVM.ALTERNATEID,
                        PURPOSE = projectVM.PURPOSE ?? string.Empty,
                        DESCRIPTION = projectVM.DESCRIPTION ?? string.Empty,
                        COMMENTS = projectVM.COMMENTS ?? string.Empty,
                        STATUSNOTE = projectVM.STATUSNOTE ?? string.Empty,
                        PRIORITY = projectVM.PRIORITYRATING,
                        USERRATING = projectVM.USERRATING,
                        COMPLETED = (short)(projectVM.COMPLETED ? 1 : 0),
                        HIDDEN = (short)(projectVM.HIDDEN ? 1 : 0),
                        URL = projectVM.URL ?? string.Empty,
                        CREATEDBYID = projectVM.CREATEDBYID,
                        CREATEDDATE = projectVM.CREATEDDATE,
                        UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                    };
                    GetDataAccess().UpdateRecord<Fenvalix.DataAccess.PROJECT>(tableProject);
                    // Only the updated date is copied back to the view model; the updater ID on
                    // the view model is left as it was.
                    projectVM.UPDATEDDATE = tableProject.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The modified project record is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Returns items sorted by project ID and named "title (id)", for example "Survey (7)".
        /// When the database is not ready or the query fails, an empty list is returned.
        /// </summary>
        public List<IndexedNameListItem> ProjectNameList(bool showHidden = true)
        {
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    // With showHidden false, only rows whose HIDDEN is exactly 0 are listed.
                    if (!showHidden)
                        return GetDataAccess().GetAllRecords<Fenvalix.DataAccess.PROJECT>().OrderBy(item => item.PROJECTID).
                            Where(p => p.HIDDEN == 0).
                            Select(p => new IndexedNameListItem() { ID = p.PROJECTID.GetValueOrDefault(), Name = string.Format("{0} ({1})", p.TITLE, p.PROJECTID.ToString()) }).ToList();

                    return GetDataAccess().GetAllRecords<Fenvalix.DataAccess.PROJECT>().OrderBy(item => item.PROJECTID).
                        Select(p => new IndexedNameListItem() { ID = p.PROJECTID.GetValueOrDefault(), Name = string.Format("{0} ({1})", p.TITLE, p.PROJECTID.ToString()) }).ToList();
                }
                catch (Exception cause)
                {
                    LogUtil.LogException(cause);
                    DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of Projects.", "Contact Fenvalix support.", cause.Message);
                }
            }

            return new List<IndexedNameListItem>();
        }

        /// <summary>
        /// Maps every project row to a PROJECT sorted by title, with a null URL stored as an empty
        /// string. On an exception it returns null rather than an empty list, so callers must
        /// handle null.
        /// </summary>
        public List<PROJECT> GetAllProjects()
        {
            try
            {
                var result = GetDataAccess().GetAllRecords<Fenvalix.DataAccess.PROJECT>().OrderBy(item => item.TITLE).
                        Select(p => new PROJECT
                        {
                            PROJECTID = p.PROJECTID.GetValueOrDefault(),
                            TITLE = p.TITLE,
                            ALTERNATEID = p.ALTERNATEID,
                            PURPOSE = p.PURPOSE,
                            DESCRIPTION = p.DESCRIPTION,
                            COMMENTS = p.COMMENTS,
                            STATUSNOTE = p.STATUSNOTE,
                            PRIORITYRATING = p.PRIORITY,
                            COMPLETED = p.COMPLETED == 1,
                            HIDDEN = p.HIDDEN == 1,
                            URL = p.URL ?? string.Empty,
                            CREATEDBYID = p.CREATEDBYID,
                            CREATEDDATE = p.CREATEDDATE,
                            UPDATEDBYID = p.UPDATEDBYID,
                            UPDATEDDATE = p.UPDATEDDATE,
                        }).ToList();
                if (result == null)
                    result = new List<PROJECT>();
                return result;

            }
            catch (Exception cause)
            {
                LogUtil.LogException(cause);
                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of Projects.", "Contact Fenvalix support.", cause.Message);
            }
            return null;
        }

        /// <summary>
        /// Replaces ProjectContent with a new data set and builds a single record from it. Each
        /// field's info-type code picks a project property, which is turned into text and then
        /// converted by TextToObject using the field's value type. The result is keyed by the
        /// field's INFODESCCODE as a string.
        /// </summary>
        public object SetupProjectContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, PROJECTVM projectModelVM)
        {
            projectModelVM.ProjectContent = new DynDataSet();

            Dictionary<string, object> map = new Dictionary<string, object>();

            foreach (FieldModelVM fieldVM in fieldSetVM)
            {
                // Codes not matched by the switch keep this empty text.
                string valText = "";
                switch (fieldVM.INFOTYPECODE)
                {
                    case Constants.RESEARCH_ALTID_INFOTYPECODE:
                        {
                            valText = projectModelVM.ALTERNATEID;
                            break;
                        }

                    case Constants.RESEARCH_COMMENTS_INFOTYPECODE:
                        {
                            valText = projectModelVM.COMMENTS;
                            break;
                        }

                    case Constants.RESEARCH_COMPLETED_INFOTYPECODE:
                        {
                            valText = (projectModelVM.COMPLETED ? "1" : "0");
                            break;
                        }

                    case Constants.RESEARCH_DESC_INFOTYPECODE:
                        {
                            valText = projectModelVM.DESCRIPTION;
                            break;
                        }

                    case Constants.RESEARCH_HIDDEN_INFOTYPECODE:
                        {
                            valText = (projectModelVM.HIDDEN ? "1" : "0");
                            break;
                        }

                    case Constants.RESEARCH_ID_INFOTYPECODE:
                        {
                            // Unsaved projects show "New" instead of a placeholder ID. For
                            // example, an ID of -1 gives "New" and 42 gives "42".
                            valText = (projectModelVM.PROJECTID > 0 ? projectModelVM.PROJECTID.ToString() : "New");
                            break;
                        }

                    case Constants.RESEARCH_PRIORITY_INFOTYPECODE:
                        {
                            valText = projectModelVM.PRIORITYRATING.ToString();
                            break;
                        }

                    case Constants.RESEARCH_PURPOSE_INFOTYPECODE:
                        {
                            valText = projectModelVM.PURPOSE;
                            break;
                        }

                    case Constants.RESEARCH_STATUS_INFOTYPECODE:
                        {
                            valText = projectModelVM.STATUSNOTE;
                            break;
                        }

                    case Constants.RESEARCH_TITLE_INFOTYPECODE:
                        {
                            valText = projectModelVM.TITLE;
                            break;
                        }

                    case Constants.RESEARCH_USERRATING_INFOTYPECODE:
                        {
                            valText = projectModelVM.USERRATING.ToString();
                            break;
                        }

                    case Constants.DATE_CREATED_INFOTYPECODE:
                        {
                            valText = DateTimeUtils.DateTimeString(projectModelVM.CREATEDDATE);
                            break;
                        }

                    case Constants.DATE_UPDATED_INFOTYPECODE:
                        {
                            valText = DateTimeUtils.DateTimeString(projectModelVM.UPDATEDDATE);
                            break;
                        }

                    case Constants.DOC_URL:
                        {
                            valText = projectModelVM.URL;
                            break;

                        }

                }
                // A second field with the same INFODESCCODE makes Dictionary.Add throw an
                // ArgumentException, so each description code may appear once in the field set.
                map.Add(fieldVM.INFODESCCODE.ToString(), TextToObject(valText, fieldVM.VALUETYPE));
            }

            projectModelVM.ProjectContent.AddNewRecord(map);
            // The record just added is the only one in the freshly created data set, so it is at
            // index 0.
            return projectModelVM.ProjectContent.Records[0];
        }

        /// <summary>
        /// Reverses SetupProjectContent: an edited value is turned into text and written to the
        /// matching property of _currentProject, which must not be null. Codes with no case,
        /// including the ID and date codes, leave the project unchanged.
        /// </summary>
        public void PostToProjectModel(long infoTypeCode, object value, EInfoValueType valueType)
        {
            string valText = ObjectToText(value, valueType);

            switch (infoTypeCode)
            {
                case Constants.RESEARCH_TITLE_INFOTYPECODE:
                    {
                        _currentProject.TITLE = valText;
                        break;
                    }

                case Constants.RESEARCH_ALTID_INFOTYPECODE:
                    {
                        _currentProject.ALTERNATEID = valText;
                        break;
                    }

                case Constants.RESEARCH_PURPOSE_INFOTYPECODE:
                    {
                        _currentProject.PURPOSE = valText;
                        break;
                    }

                case Constants.RESEARCH_STATUS_INFOTYPECODE:
                    {
                        _currentProject.STATUSNOTE = valText;
                        break;
                    }

                case Constants.RESEARCH_DESC_INFOTYPECODE:
                    {
                        _currentProject.DESCRIPTION = valText;
                        break;
                    }

                case Constants.RESEARCH_USERRATING_INFOTYPECODE:
                    {
                        // long.Parse throws a FormatException on empty or non-numeric text, and it
                        // is not caught here; the same holds for the priority case below.
                        _currentProject.USERRATING = new long?(long.Parse(valText));
                        break;
                    }

                case Constants.RESEARCH_PRIORITY_INFOTYPECODE:
                    {
                        _currentProject.PRIORITYRATING = long.Parse(valText);
                        break;
                    }

                case Constants.RESEARCH_COMMENTS_INFOTYPECODE:
                    {
                        _currentProject.COMMENTS = valText;
                        break;
                    }

                case Constants.RESEARCH_COMPLETED_INFOTYPECODE:
                    {
                        // Any text other than "0" counts as true, so both "1" and "True" set
                        // COMPLETED. HIDDEN below follows the same rule.
                        _currentProject.COMPLETED = (valText != "0");
                        break;
                    }

                case Constants.RESEARCH_HIDDEN_INFOTYPECODE:
                    {
                        _currentProject.HIDDEN = (valText != "0");
                        break;
                    }

                case Constants.DOC_URL:
                    {
                        _currentProject.URL = valText;
                        break;
                    }
            }
        }

        /// <summary>
        /// Returns false when there is no current project. Otherwise it is true if the project, its
        /// objective collection or any objective reports IsChanged.
        /// </summary>
        public bool CurrentProjectIsChanged()
        {
            bool changed = false;
            if (_currentProject != null)
            {
                changed = _currentProject.IsChanged || _currentProject.ResearchObjectives.IsChanged;
                foreach (RESEARCHOBJECTIVEVM objective in _currentProject.ResearchObjectives)
                {
                    if (objective != null)
                    {
                        changed = changed || objective.IsChanged;
                        if (objective.Tasks != null)
                        {
                            // Task and result-link flags are read only when the objective's Tasks
                            // collection itself reports IsChanged. Null entries at each level are
                            // skipped.
                            if (objective.Tasks.IsChanged)
                            {
                                foreach (RESEARCHTASKVM task in objective.Tasks)
                                {
                                    if (task != null)
                                    {
                                        changed = changed || task.IsChanged;
                                        foreach (SEARCHRESULTLINKVM resultInfo in task.ResultInfoRecs)
                                        {
                                            if (resultInfo != null)
                                            {
                                                changed = changed || resultInfo.IsChanged;
                                            }
                                        }

                                    }
                                }
                            }
                        }
                    }
                }
            }
            return changed;
        }

        #endregion


        #region Fields for Current Instance 

        /// <summary>
        /// Clears and refills the original collection in place, so holders of that instance see the
        /// new contents. A null or empty new collection leaves it empty.
        /// </summary>
        private void UpdateObjectives(ChangeTrackingCollection<RESEARCHOBJECTIVEVM> origObjectives, ChangeTrackingCollection<RESEARCHOBJECTIVEVM> newObjectives)
        {
            origObjectives.Clear();
            if ( newObjectives == null || newObjectives.Count == 0 )
               return;
            foreach (RESEARCHOBJECTIVEVM objective in newObjectives)
            {
                origObjectives.Add(objective);
            }
        }

        /// <summary>
        /// Requires a current project. Objectives are read again for its ID, each one is wrapped in
        /// a view model, and they replace the existing collection's contents.
        /// </summary>
        public void ReLoadCurrentProjectObjectives()
        {
            long projectID = _currentProject.PROJECTID;
            UpdateObjectives(_currentProject.ResearchObjectives, new ChangeTrackingCollection<RESEARCHOBJECTIVEVM>(GetResearchObjectivesForProject(projectID).Select(o => new RESEARCHOBJECTIVEVM(o))));
            // Accepts the Clear and Add calls made by the reload, so reloaded objectives are not
            // left pending as changes for the next save.
            _currentProject.ResearchObjectives.AcceptChanges();
        }
        #endregion

        #region Link Target to Objective

        public RESEARCHTARGETLINK NewResearchTargetLink(long? objID, long? targetID, long lineID = 1)
        { 
                //-1 lineID is temporary key
                return new RESEARCHTARGETLINK()
                {
                    RESEARCHTARGETID = -1 * lineID,
                    RESEARCHOBJECTIVEID = objID,
                    TARGETID = targetID,
                    TARGETTYPE = default(EResearchTargetType),
                    LinkTitle = "",
                    LinkAltID = "",
                    AltField1 = "",
                    AltField2 = "",
                    ToolTipText = ""
                };
        }

        /// <summary>
        /// Returns null for a null objective, when the target is already linked, or when the
        /// database is not ready. Otherwise it returns a new unsaved link view model, which is not
        /// added to the objective's ResearchTargets here.
        /// </summary>
        public RESEARCHTARGETLINKVM LinkExistingTargetObjective(RESEARCHOBJECTIVEVM objective, long? targetID, long lineID = 1)
        {
            if (objective == null)
            {
                return null;
            }
            if (DataSvc.FenvalixDBReady())
            {
                bool isInList = false;
                foreach (RESEARCHTARGETLINKVM targetLinkVM in objective.ResearchTargets)
                {
                    // The match is on target ID alone. A null targetID matches an existing link
                    // whose TARGETID is also null.
                    if (targetLinkVM.TARGETID == targetID)
                    {
                        isInList = true;
                        break;
                    }
                }
                if (isInList)
                {
                    DataSvc.DialogService().ShowWarningMessage("The selected subject is already linked to this research objective.", "Invalid Request");
                    return null;
                }


                return new RESEARCHTARGETLINKVM(NewResearchTargetLink(objective.RESEARCHOBJECTIVEID, targetID, lineID));
            }

            // The warning log includes the database path so the unavailable file can be
            // identified.
            LogUtil.Log("DataService.LinkExistingTargetObj: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Warning);
            return null;
        }

        #endregion

    }
}
