using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows;
using DevExpress.Mvvm;
using Dapper;

using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using Fenvalix.AccessSupport;

namespace Fenvalix.DataService
{
	public partial class DataContentLib
	{
		#region Research Objective handling

		/// <summary>
		/// Builds a single-record DynDataSet that holds one entry per field in fieldSetVM. Each key
		/// is the field's INFODESCCODE as a string, and each value is converted by TextToObject for
		/// the field's VALUETYPE. The caller binds to Records[0], the only record.
		/// </summary>
		public object SetupObjectiveContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHOBJECTIVEVM objectiveModelVM)
		{
			// First, we need to create an empty object - a dictionary indexed by Integers
			// where the key to the dictionary is the InformationDescriptorCode, and the value will be filled from objective data
			//
			objectiveModelVM.ObjectiveContent = new DynDataSet();

			// This object is record-oriented. So the dictionary is added as a new record to this object.
			//
			Dictionary<string, Object> init_dict = new Dictionary<string, Object>();

			foreach (FieldModelVM field in fieldSetVM)
			{
				// Fields whose INFOTYPECODE has no case here still get an entry, built from "", so
				// the record always has one key per field. A duplicate INFODESCCODE makes
				// Dictionary.Add throw.
				string textValue = "";

				switch (field.INFOTYPECODE)
				{
					case EIdCode.INFORMATION_OBJECTIVE_COMMENTS:
						textValue = objectiveModelVM.COMMENTS;
						break;

					case EIdCode.INFORMATION_ALT_ID:
						textValue = objectiveModelVM.ALTERNATEID;
						break;

					case EIdCode.INFORMATION_COMPLETED:
						// Flags are written as "1" or "0" text. PostToObjectiveModel reads any
						// value other than "0" as true.
						if (objectiveModelVM.COMPLETED == true) textValue = "1";
						else textValue = "0";
						break;

					case EIdCode.INFORMATION_HIDDEN:
						if (objectiveModelVM.HIDDEN == true) textValue = "1";
						else textValue = "0";
						break;

					case EIdCode.INFORMATION_OBJECTIVE_ID:
						// Unsaved objectives carry an ID of -1, so the form shows "New" instead of
						// a negative number.
						if (objectiveModelVM.RESEARCHOBJECTIVEID <= 0)
						{
							textValue = "New";
						}
						else
						{
							textValue = objectiveModelVM.RESEARCHOBJECTIVEID.ToString();
						}
						break;

					case EIdCode.INFORMATION_KNOWN_INFORMATION:
						textValue = objectiveModelVM.KNOWNINFORMATION;
						break;

					case EIdCode.INFORMATION_OBJECTIVE:
						textValue = objectiveModelVM.OBJECTIVE;
						break;

					case EIdCode.INFORMATION_PRIORITY_RATING:
						textValue = objectiveModelVM.PRIORITYRATING.ToString();
						break;

					case EIdCode.INFORMATION_PROJECT_ID:
						if (objectiveModelVM.Project != null)
						{
							// Example: project 12 titled "Smith line" gives "[12]   Smith line".
							textValue = String.Format("[{0}]   {1}", 
								objectiveModelVM.Project.PROJECTID.ToString(), 
								objectiveModelVM.Project.TITLE);
						}
						else
						{
							textValue = string.Empty;
						}
						break;

					case EIdCode.INFORMATION_RESULT_INFORMATION:
						textValue = objectiveModelVM.CONCLUSION;
						break;

					case EIdCode.INFORMATION_STATUS_NOTE:
						textValue = objectiveModelVM.STATUSNOTE;
						break;

					case EIdCode.INFORMATION_THEORY:
						textValue = objectiveModelVM.HYPOTHESIS;
						break;

					case EIdCode.INFORMATION_TITLE:
						textValue = objectiveModelVM.TITLE;
						break;

					case EIdCode.INFORMATION_USER_RATING:
						textValue = objectiveModelVM.USERRATING.ToString();
						break;

					case EIdCode.INFORMATION_DATE_CREATED:
						textValue = DateTimeUtils.DateTimeString(objectiveModelVM.CREATEDDATE);
						break;

					case EIdCode.INFORMATION_UPDATE_DATE:
						textValue = DateTimeUtils.DateTimeString(objectiveModelVM.UPDATEDDATE);
						break;

					case EIdCode.INFORMATION_URL:
						textValue = objectiveModelVM.URL;
						break;

					default:
						break;
				}

				// Some cases copy model strings that may be null, so textValue can reach
				// TextToObject as null.
				init_dict.Add(field.INFODESCCODE.ToString(), TextToObject(textValue, field.VALUETYPE));
			}

			objectiveModelVM.ObjectiveContent.AddNewRecord(init_dict);
			return objectiveModelVM.ObjectiveContent.Records[0];
		}


		/////
		/// <summary>
		/// Takes form data and converts it to Objective data
		/// </summary>
		/// <param name="infoTypeCode"></param>
		/// <param name="value"></param>
		/// <param name="valueType"></param>
		public void PostToObjectiveModel(Int64 infoTypeCode, Object value, EInfoValueType valueType)
		{
			string strValue = ObjectToText(value, valueType);

			switch (infoTypeCode)
			{
				case EIdCode.INFORMATION_OBJECTIVE_COMMENTS:
					_currentResearchObjective.COMMENTS = strValue;
					break;

				case EIdCode.INFORMATION_ALT_ID:
					_currentResearchObjective.ALTERNATEID = strValue;
					break;

				case EIdCode.INFORMATION_COMPLETED:
					_currentResearchObjective.COMPLETED = (strValue != "0");
					break;

				case EIdCode.INFORMATION_HIDDEN:
					_currentResearchObjective.HIDDEN = (strValue != "0");
					break;

				case EIdCode.INFORMATION_KNOWN_INFORMATION:
					_currentResearchObjective.KNOWNINFORMATION = strValue;
					break;

				case EIdCode.INFORMATION_OBJECTIVE:
					_currentResearchObjective.OBJECTIVE = strValue;
					break;

				case EIdCode.INFORMATION_PRIORITY_RATING:
					// Int64.Parse throws on empty or non-numeric text, so rating fields must
					// always post a number.
					_currentResearchObjective.PRIORITYRATING = Int64.Parse(strValue);
					break;

				case EIdCode.INFORMATION_RESULT_INFORMATION:
					_currentResearchObjective.CONCLUSION = strValue;
					break;

				case EIdCode.INFORMATION_STATUS_NOTE:
					_currentResearchObjective.STATUSNOTE = strValue;
					break;

				case EIdCode.INFORMATION_THEORY:
					_currentResearchObjective.HYPOTHESIS = strValue;
					break;

				case EIdCode.INFORMATION_TITLE:
					_currentResearchObjective.TITLE = strValue;
					break;

				case EIdCode.INFORMATION_USER_RATING:
					_currentResearchObjective.USERRATING = Int64.Parse(strValue);
					break;

				case EIdCode.INFORMATION_URL:
					_currentResearchObjective.URL = strValue;
					break;

				default:
					break;
			}
		}

		// This is less specific than the Source or Repository gets, which bring in source/repository fieldsets. and
		// do specific pass-through to objects.  This just gets an enpty/unadorned objective.
		//
		public Fenvalix.Models.RESEARCHOBJECTIVE GetResearchObjective(long? projectID, long? objectiveID = -1)
		{
			Fenvalix.Models.RESEARCHOBJECTIVE objective = new Fenvalix.Models.RESEARCHOBJECTIVE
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
				ResearchTargets = new List<Fenvalix.Models.RESEARCHTARGETLINK>(),
				Tasks = new List<Fenvalix.Models.RESEARCHTASK>()
			};

			if (objectiveID != null && objectiveID > 0)
			{
				try
				{
					Fenvalix.DataAccess.RESEARCHOBJECTIVE sqlObjective = GetDataAccess().GetRecord<Fenvalix.DataAccess.RESEARCHOBJECTIVE>(objectiveID.Value);

					// If no record is found, the defaults are returned with ID -1, and callers
					// treat the objective as new.
					if (sqlObjective != null)
					{
						objective.RESEARCHOBJECTIVEID = sqlObjective.RESEARCHOBJECTIVEID.GetValueOrDefault();
						objective.ALTERNATEID = sqlObjective.ALTERNATEID;
						objective.TITLE = sqlObjective.TITLE;
						objective.PROJECTID = sqlObjective.PROJECTID;
						objective.OBJECTIVE = sqlObjective.OBJECTIVE;
						objective.KNOWNINFORMATION = sqlObjective.KNOWNINFORMATION;
						objective.HYPOTHESIS = sqlObjective.HYPOTHESIS;
						objective.CONCLUSION = sqlObjective.CONCLUSION;
						objective.PRIORITYRATING = sqlObjective.PRIORITY;
						objective.STATUSNOTE = sqlObjective.STATUSNOTE;
						objective.COMMENTS = sqlObjective.COMMENTS;
						objective.USERRATING = sqlObjective.USERRATING;
						objective.COMPLETED = (sqlObjective.COMPLETED == 1);
						objective.HIDDEN = (sqlObjective.HIDDEN == 1);
						objective.URL = (sqlObjective.URL == null) ? String.Empty : sqlObjective.URL;
						objective.CREATEDBYID = sqlObjective.CREATEDBYID;
						objective.CREATEDDATE = sqlObjective.CREATEDDATE;
						objective.UPDATEDBYID = sqlObjective.UPDATEDBYID;
						objective.UPDATEDDATE = sqlObjective.UPDATEDDATE;

						// Load the related Research Targets
						//
						objective.ResearchTargets = GetResearchTargetModelsByObjective(objectiveID.Value);
						foreach (var link in objective.ResearchTargets)
						{
							FillTargetLinkText(link);
						}

						// Load the ResearchTasks for this objective
						//
						objective.Tasks = GetTasksForObjective(objectiveID.Value);
					}
				}
				catch (Exception exception)
				{
					LogUtil.LogException(exception);
					DataSvc.DialogService().ShowExceptionMessage("Selected Research Objective record is missing from the database",
						"Contact Fenvalix support.",
						exception.Message,
						true);

					// On a load failure the ID is forced back to -1 so the partly filled object is
					// treated as new rather than as the stored record.
					objective.RESEARCHOBJECTIVEID = -1;
				}
			}

			return objective;
		}

		public void DeleteResearchObjective(long researchObjectiveId)
		{
			try
			{
				GetDataAccess().DeleteRecord<Fenvalix.DataAccess.RESEARCHOBJECTIVE>(researchObjectiveId);

				// Now send message letting appropriate viewmodels earlier in the object chain
				// see that the tree is updated as it should
				Messenger.Default.Send("REFRESH THE OBJECTIVES LIST");
			}
			catch (Exception exception)
			{
				LogUtil.LogException(exception);
				DataSvc.DialogService().ShowExceptionMessage("The research objective being deleted is missing from the database.",
					"Contact Fenvalix support.",
					exception.Message,
					true);
			}

		}

		public void SaveResearchObjectiveRecord(RESEARCHOBJECTIVEVM researchObjectiveVM)
		{
			Fenvalix.DataAccess.RESEARCHOBJECTIVE researchObjective;

			// No objective ID means, this is a new record
			//
			if (researchObjectiveVM.RESEARCHOBJECTIVEID < 0)
			{
				try
				{
					// Insert the new record
					//
					researchObjective = new Fenvalix.DataAccess.RESEARCHOBJECTIVE
					{
						PROJECTID = researchObjectiveVM.PROJECTID,
						ALTERNATEID = researchObjectiveVM.ALTERNATEID,
						TITLE = researchObjectiveVM.TITLE ?? string.Empty,
						OBJECTIVE = researchObjectiveVM.OBJECTIVE ?? string.Empty,
						KNOWNINFORMATION = researchObjectiveVM.KNOWNINFORMATION ?? string.Empty,
						HYPOTHESIS = researchObjectiveVM.HYPOTHESIS ?? string.Empty,
						CONCLUSION = researchObjectiveVM.CONCLUSION ?? string.Empty,
						PRIORITY = researchObjectiveVM.PRIORITYRATING,
						STATUSNOTE = researchObjectiveVM.STATUSNOTE ?? string.Empty,
						COMMENTS = researchObjectiveVM.COMMENTS ?? string.Empty,
						USERRATING = researchObjectiveVM.USERRATING,
						COMPLETED = (short)(researchObjectiveVM.COMPLETED ? 1 : 0),
						HIDDEN = (short)(researchObjectiveVM.HIDDEN ? 1 : 0),
						URL = researchObjectiveVM.URL ?? string.Empty,
						CREATEDBYID = researchObjectiveVM.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
						CREATEDDATE = researchObjectiveVM.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
						UPDATEDBYID = researchObjectiveVM.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
						UPDATEDDATE = researchObjectiveVM.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()
					};

					// InsertRecord returns the new key. Storing it on the VM means a second save
					// updates the row instead of inserting it again.
					researchObjectiveVM.RESEARCHOBJECTIVEID = GetDataAccess().InsertRecord<Fenvalix.DataAccess.RESEARCHOBJECTIVE>(researchObjective);
					researchObjectiveVM.CREATEDDATE = researchObjective.CREATEDDATE;
					researchObjectiveVM.UPDATEDDATE = researchObjective.UPDATEDDATE;
					researchObjectiveVM.CreatedDateStr = DateTimeUtils.DateTimeString(researchObjective.CREATEDDATE);
					researchObjectiveVM.UpdatedDateStr = DateTimeUtils.DateTimeString(researchObjective.UPDATEDDATE);
				}
				catch (Exception exception)
				{
					LogUtil.LogException(exception);
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The new research objective could not be added to the database.",
						"Contact Fenvalix support.",
						exception.Message,
						true);
				}
			}
			else if (researchObjectiveVM.IsChanged)
			{
				try
				{
					// Update the existng record
					//
					researchObjective = new Fenvalix.DataAccess.RESEARCHOBJECTIVE
					{
						RESEARCHOBJECTIVEID = researchObjectiveVM.RESEARCHOBJECTIVEID,
						PROJECTID = researchObjectiveVM.PROJECTID,
						ALTERNATEID = researchObjectiveVM.ALTERNATEID,
						TITLE = researchObjectiveVM.TITLE ?? string.Empty,
						OBJECTIVE = researchObjectiveVM.OBJECTIVE ?? string.Empty,
						KNOWNINFORMATION = researchObjectiveVM.KNOWNINFORMATION ?? string.Empty,
						HYPOTHESIS = researchObjectiveVM.HYPOTHESIS ?? string.Empty,
						CONCLUSION = researchObjectiveVM.CONCLUSION ?? string.Empty,
						PRIORITY = researchObjectiveVM.PRIORITYRATING,
						STATUSNOTE = researchObjectiveVM.STATUSNOTE ?? string.Empty,
						COMMENTS = researchObjectiveVM.COMMENTS ?? string.Empty,
						USERRATING = researchObjectiveVM.USERRATING,
						COMPLETED = (short)(researchObjectiveVM.COMPLETED ? 1 : 0),
						HIDDEN = (short)(researchObjectiveVM.HIDDEN ? 1 : 0),
						URL = researchObjectiveVM.URL ?? string.Empty,
						CREATEDBYID = researchObjectiveVM.CREATEDBYID,
						CREATEDDATE = researchObjectiveVM.CREATEDDATE,
						UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
						UPDATEDDATE = DateTime.Now.ToUniversalTime()
					};

					GetDataAccess().UpdateRecord<Fenvalix.DataAccess.RESEARCHOBJECTIVE>(researchObjective);
					researchObjectiveVM.UPDATEDDATE = researchObjective.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
					researchObjectiveVM.UpdatedDateStr = DateTimeUtils.DateTimeString(researchObjective.UPDATEDDATE);
				}
				catch (Exception exception)
				{
					LogUtil.LogException(exception);
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The modified research objective is missing from the database.",
						"Contact Fenvalix support.",
						exception.Message,
						true);
				}
			}
		}
		#endregion

		#region Research Task Handling

		private void UpdateResearchTasks(ChangeTrackingCollection<RESEARCHTASKVM> origTasks, ChangeTrackingCollection<RESEARCHTASKVM> newTasks)
		{
			// The existing collection is cleared and refilled rather than replaced, so bindings to
			// origTasks stay attached. Null or empty input leaves it empty.
			origTasks.Clear();
			if (newTasks == null || newTasks.Count == 0)
			{
				return;
			}

			foreach (RESEARCHTASKVM newTask in newTasks)
			{
				origTasks.Add(newTask);
			}
		}


		public void ReLoadCurrentObjectiveTasks()
		{
			long objectiveID = _currentResearchObjective.RESEARCHOBJECTIVEID;

			UpdateResearchTasks(_currentResearchObjective.Tasks, new ChangeTrackingCollection<RESEARCHTASKVM>(GetTasksForObjective(objectiveID)
				.Select(t => new RESEARCHTASKVM(t))));

			// The reload is marked as accepted so freshly read tasks do not count as user changes.
			_currentResearchObjective.Tasks.AcceptChanges();
		}



		// Return the existing Research Task VM, no matter what. We can use our VM to, for 
		// example, see whether the calling VM is different from the last one seen in 
		// ShowResearchTaskView.
		//
		public RESEARCHTASKVM CurrentResearchTask()
		{
			return _currentResearchTask;
		}

		public void SetCurrentResearchTask(RESEARCHTASKVM newCurrent)
		{
			ClearCurrentResearchTask();

			_currentResearchTask = newCurrent;
		}

		/// <summary>
		/// Builds _currentResearchTask for editing. A taskID that is null or not positive creates a
		/// new task, optionally tied to sourceID. Otherwise the stored task is loaded along with
		/// its own source. Project and objective lists are also filled for moving the task.
		/// </summary>
		public RESEARCHTASKVM SetupCurrentResearchTask(long projectID, long objectiveID, long? sourceID, long? taskID = null)
		{
			ClearCurrentResearchTask();

			if (taskID == null || taskID <= 0)
			{
				Fenvalix.Models.RESEARCHTASK task = GetResearchTask(objectiveID, taskID);
				task.CustomDocColumns = GetCustomColumns(EIdCode.FENVALIX_DOCUMENT_GROUP_ID);

				// Also want to set the project ID - because while we are searching within an objective, all we
				// know is the objective ID.  We need to know the project.
				//
				task.ProjectID = projectID;

				DynDataSet sourceContent;

				// If a task already exists, and the task also has a source, 
				// we will want to get the source data for the source in the task.
				// Otherwise, we want to set up a new DynDataSet that reflects
				// the current "new Source" state - which apparently is an incomplete, 
				// or unfilled empty "Type Book" DynDataSet at this point.  Hopefully this
				// will soon change, and we will be able to use primaryRef to manage things
				// according to the standard rules.  For now, workaround.
				//
				if (sourceID != null && sourceID > 0)
				{
					task.Source = LoadSourceModel((long)sourceID, out sourceContent);
					task.SOURCEID = sourceID;
				}
				else
				{
					task.Source = CreateNewSourceModel(EIdCode.FENVALIX_TYPE_BOOK_GROUP_ID, out sourceContent);
				}

				_currentResearchTask = new RESEARCHTASKVM(task);
				_currentResearchTask.Source.SourceContent = sourceContent;
				// V3SourceID is reset to 0 in both branches.
				_currentResearchTask.Source.V3SourceID = 0;
			}
			else
			{
				Fenvalix.Models.RESEARCHTASK task = GetResearchTask(objectiveID, taskID);

				task.ProjectID = projectID;
				task.CustomDocColumns = GetCustomColumns(EIdCode.FENVALIX_DOCUMENT_GROUP_ID);

				// If a task already exists, and the task also has a source, 
				// we will want to get the source data for the source in the task.
				// Otherwise, we want to set up a new DynDataSet that reflects
				// the current "new Source" state - which apparently is an incomplete, 
				// or unfilled empty "Type Book" DynDataSet at this point.  Hopefully this
				// will soon change, and we will be able to use primaryRef to manage things
				// according to the standard rules.  For now, workaround.
				//
				DynDataSet sourceContent;

				if (task.SOURCEID != null && task.SOURCEID > 0)
				{
					task.Source = LoadSourceModel((long)task.SOURCEID, out sourceContent);
				}
				else
				{
					task.Source = CreateNewSourceModel(EIdCode.FENVALIX_TYPE_BOOK_GROUP_ID, out sourceContent);

					// If task has repository ID, but not source ID, we want to put the repository ID
					// into the new source.
					if (task.REPOSITORYID != null && task.REPOSITORYID > 0)
					{
						// A task with a repository but no source passes that repository to the
						// placeholder source, so it survives when the source is later saved.
						task.Source.REPOSITORYID = task.REPOSITORYID;
					}
				}

				_currentResearchTask = new RESEARCHTASKVM(task);

				foreach (SEARCHRESULTLINKVM result in _currentResearchTask.ResultInfoRecs)
				{
					FillResultInfoForDocument(result);
				}

				_currentResearchTask.Source.SourceContent = sourceContent;
				_currentResearchTask.Source.V3SourceID = 0;

				if (_currentResearchObjective != null)
				{
					_currentResearchTask.ParentResearchObjective = _currentResearchObjective;
				}
			}

			// With no current objective VM, the objective is loaded directly. The task's own
			// RESEARCHOBJECTIVEID takes precedence over the objectiveID argument.
			if (_currentResearchObjective == null)
			{
				// Case we get here with a task ID, we need to connect the task's objective as the ResearchObjective,
				// because we may need to refer to it for things like project ID and hidden status.  But if
				// the research objective has alredy been copied into the _currentResearchObjective VM, then
				// we should not bother to do it again.
				//
				if (_currentResearchTask.RESEARCHOBJECTIVEID != null && _currentResearchTask.RESEARCHOBJECTIVEID > 0)
				{
					_currentResearchTask.ResearchObjective = GetResearchObjective(projectID, _currentResearchTask.RESEARCHOBJECTIVEID);
				}
				else if (objectiveID > 0)
				{
					_currentResearchTask.ResearchObjective = GetResearchObjective(projectID, objectiveID);
				}
				else
				{
					_currentResearchTask.ResearchObjective = null;
				}

				// Task model has no reference to the parent objective
				//
				_currentResearchTask.ParentResearchObjective = null;

				// We may not have a task for a new record, but a project probably came with the new record request.
				// Also, in this context, for a new record, we have no objective, but again, our context will have
				// informed us of the project.
				//
				if (projectID > 0)
				{
					Fenvalix.Models.PROJECT project = GetProject(projectID);
					_currentResearchTask.ProjectID = project.PROJECTID;
					_currentResearchTask.ProjectTitle = project.TITLE;
				}
				else if (_currentResearchTask.ResearchObjective != null)
				{
					if (_currentResearchTask.ResearchObjective.PROJECTID != null &&
						_currentResearchTask.ResearchObjective.PROJECTID > 0)
					{
						Fenvalix.Models.PROJECT project = GetProject(_currentResearchTask.ResearchObjective.PROJECTID);

						_currentResearchTask.ProjectID = project.PROJECTID;
						_currentResearchTask.ProjectTitle = project.TITLE;
					}
				}
			}
			else
			{
				// We already have a Research Objective VM, which we will want to point to.
				//
				if (_currentResearchObjective.Project != null)
				{
					_currentResearchTask.ProjectID = _currentResearchObjective.Project.PROJECTID;
					_currentResearchTask.ProjectTitle = _currentResearchObjective.Project.TITLE;
				}
				else
				{
					_currentResearchTask.ProjectID = 0;
					_currentResearchTask.ProjectTitle = string.Empty;
				}
				_currentResearchTask.ResearchObjective = _currentResearchObjective.Model;
				_currentResearchTask.ParentResearchObjective = _currentResearchObjective;
			}

			// Get default columns for documents
			_currentResearchTask.DefaultColumns = GetDataAccess().GetTemplateGroupByCode(EIdCode.FENVALIX_DOCUMENT_GROUP_ID).DEFAULTCOLUMNS;

			// Hidden flag will be propagated from the objective
			Boolean isHidden = _currentResearchTask.HIDDEN;

			if (_currentResearchTask.ResearchObjective != null)
			{
				isHidden = isHidden || _currentResearchTask.ResearchObjective.HIDDEN;
			}

			// Load the list of possible projects.  We will use this for moves.
			//
			_currentResearchTask.ProjectList = ProjectNameList(isHidden)
				.OrderBy(p => p.Name)
				.ToList();

			// Load the list of possible objectives (while we are at it).  We will use this for moves.
			// We disable the move capability if no project is selected, but load the objectives
			// anticipating that the GUI might dynamically change the record.
			//
			if (projectID > 0)
			{
				_currentResearchTask.ObjectiveList = ObjectivesListForProject(projectID, isHidden)
					.OrderBy(o => o.Name)
					.ToList();
			}
			else
			{
				// If we have no project ID, we have no objective list.
				_currentResearchTask.ObjectiveList = new List<IndexedNameListItem>();
			}

			return _currentResearchTask;
		}


		public void SaveCurrentResearchTask()
		{
			try
			{
				if (_currentResearchTask != null)
				{
					// Start saving the objective, task, source, etc.
					//
					SaveFenvalixDBTransaction = true;
					DataSvc.GetDataAccess().BeginTransaction();
					Messenger.Default.Send(new UserMessage() { Message = "Saving Research Task..." });

					// First, if there is a source, we want to save the source and
					// store the source ID in the task.

					if (SaveFenvalixDBTransaction != false)
					{
						if (_currentResearchTask.Source != null)
						{
							// Can't save a source if it's a new source with empty record...
							//
							if (! ((_currentResearchTask.Source.SOURCEID == -1) 
								&& (! _currentResearchTask.Source.SourceContent.Records.IsChanged) )
								)
							{
								SaveSourceModel(_currentResearchTask.Source);
								// The task takes its SOURCEID and REPOSITORYID from the source
								// only after SaveSourceModel has run, because a new source gets
								// its ID during that save.
								_currentResearchTask.SOURCEID = _currentResearchTask.Source.SOURCEID;
								_currentResearchTask.REPOSITORYID = _currentResearchTask.Source.REPOSITORYID;
							}
							else
							{
								// When new source record is empty, we need to be sure we don't
								// accidentally leave the sourceID pointing to something random, or invalid.
								//
								_currentResearchTask.SOURCEID = null;
								// The repository is still copied from an unsaved source, so a
								// repository chosen on an empty source still reaches the task.
								_currentResearchTask.REPOSITORYID = _currentResearchTask.Source.REPOSITORYID;
							}
						}
						else
						{
							// When the source doesn't exist, we need to be sure we don't
							// accidentally leave the sourceID pointing to something random, or invalid.
							//
							_currentResearchTask.SOURCEID = null;
							_currentResearchTask.REPOSITORYID = null;
						}
					}

					// Last, the task itself...
					//
					if (SaveFenvalixDBTransaction != false)
					{
						// HadTaskChanges must be tested before SaveTaskModel runs, because the
						// save may reset the task's change tracking.
						if (CurrentResearchTaskIsChanged() && _currentResearchObjective != null)
						{
							_currentResearchObjective.HadTaskChanges = true;
						}

						SaveTaskModel(_currentResearchTask);

						// And we also want to reconnect the task back onto the objective lists
						if (_currentResearchTask.ParentResearchObjective != null)
						{
							Boolean foundTask = false;
							// Tasks are matched by TASKID after the save, so a new task already
							// has its real ID. A match is updated in place with CopyTo, which
							// keeps the same list entry bound in the objective's view. With no
							// match the current VM itself is appended, so that list and the editor
							// then share one instance.
							for (int taskIndex = 0; taskIndex < _currentResearchTask.ParentResearchObjective.Tasks.Count; taskIndex++)
							{
								if (_currentResearchTask.ParentResearchObjective.Tasks[taskIndex].TASKID == _currentResearchTask.TASKID)
								{
									foundTask = true;
									_currentResearchTask.CopyTo(_currentResearchTask.ParentResearchObjective.Tasks[taskIndex]);
									break;
								}
							}

							if (!foundTask)
							{
								_currentResearchTask.ParentResearchObjective.Tasks.Add(_currentResearchTask);
							}
						}
					}

					// SaveFenvalixDBTransaction is a tri-state flag: true commits, false rolls back,
					// and null means something reset it during the save without an explicit
					// failure. In the null case the transaction is neither committed nor rolled
					// back here.
					if (SaveFenvalixDBTransaction == null)
					{
						Messenger.Default.Send(new UserMessage() { Message = "" });
						DataSvc.DialogService().ShowInfoMessage("The research task was not saved.", "Task Save Failure");
						LogUtil.Log("DataService: Task Save apparently aborted.", ELogPriority.Information);
					}
					else if (SaveFenvalixDBTransaction == true)
					{
						Messenger.Default.Send(new UserMessage() { Message = "Research Task Saved" });
						DataSvc.GetDataAccess().CloseTransaction(true);
						LogUtil.Log("DataService: Task Save Committed", ELogPriority.Information);
					}
					else
					{
						Messenger.Default.Send(new UserMessage() { Message = "" });
						DataSvc.GetDataAccess().CloseTransaction(false);
						DataSvc.DialogService().ShowInfoMessage("The research task was not saved, and any items changed in the database were restored.", "Task Save Failure");
						LogUtil.Log("DataService: Task Save Rolled back.", ELogPriority.Information);
					}

					// The flag is reset to null after each save so a later call starts clean.
					// Anything that reads it outside this method sees null when no task save is in
					// progress.
					SaveFenvalixDBTransaction = null;
				}
				else
				{
					Messenger.Default.Send(new UserMessage() { Message = "" });
					LogUtil.Log("DataService.SaveCurrentResearchTask: CurrentResearchTask was null.", ELogPriority.Error);
				}
			}

			catch (Exception exception)
			{
				LogUtil.LogException(exception);
				if (SaveFenvalixDBTransaction != null)
				{
					SaveFenvalixDBTransaction = null;
					DataSvc.GetDataAccess().CloseTransaction(false);
				}
				Messenger.Default.Send(new UserMessage() { Message = "" });
				DataSvc.DialogService().ShowExceptionMessage("Unable to save research task to the database.",
					"Contact Fenvalix support.",
					exception.Message,
					true);
			}
		}

		#endregion
	}
}
