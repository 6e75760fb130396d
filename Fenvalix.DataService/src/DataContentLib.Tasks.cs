/*
 * Manages research tasks and role lookups between view models and the data-access layer, as part
 * of the shared DataContentLib service. AddResearchTask creates an unsaved task and makes it the
 * current task in _currentResearchTask. SetupTaskContent flattens a task into one dynamic record
 * for a field-driven editor, and PostToTaskModel writes edited values back onto the current task,
 * so a current task must be set before posting. SaveTaskModel persists the task through SaveTask
 * and then replays the added, removed and modified search-result links. Database failures are
 * logged and shown in a dialog instead of being thrown.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using RESEARCHTASK = Fenvalix.Models.RESEARCHTASK;
using ROLELOOKUP = Fenvalix.Models.ROLELOOKUP;
using SEARCHRESULTLINK = Fenvalix.Models.SEARCHRESULTLINK;

namespace Fenvalix.DataService
{
	public partial class DataContentLib
	{
		/// <summary>
		/// Uses _currentResearchObjective when no objective is passed. If neither exists it returns
		/// null and leaves _currentResearchTask unchanged. Otherwise the new task has TASKID -1,
		/// which SaveTask treats as not yet inserted.
		/// </summary>
		public RESEARCHTASKVM AddResearchTask(RESEARCHOBJECTIVEVM researchObjectiveVM = null)
		{
			if (researchObjectiveVM == null)
			{
				researchObjectiveVM = _currentResearchObjective;
				if (researchObjectiveVM == null)
					return null;
			}

			// The new task becomes the current task first, then joins the objective's Tasks, and
			// then gets its back-link to the parent objective.
			_currentResearchTask = new RESEARCHTASKVM(NewTaskModel(researchObjectiveVM.RESEARCHOBJECTIVEID));
			researchObjectiveVM.Tasks.Add(_currentResearchTask);
			_currentResearchTask.ParentResearchObjective = researchObjectiveVM;

			return _currentResearchTask;
		}

		/// <summary>
		/// Returns true if the current task, its link collection, or any non-null link reports
		/// changes. If there is no current task or ResultInfoRecs is null, it returns false even
		/// when the task itself has changed.
		/// </summary>
		public bool CurrentResearchTaskIsChanged()
		{
			bool result = false;

			if (_currentResearchTask != null && _currentResearchTask.ResultInfoRecs != null)
			{
				result = _currentResearchTask.IsChanged || _currentResearchTask.ResultInfoRecs.IsChanged;

				foreach (SEARCHRESULTLINKVM model in _currentResearchTask.ResultInfoRecs)
				{
					if (model != null)
						result = result || model.IsChanged;
				}
			}
			return result;
		}

		/// <summary>
		/// Nothing is saved unless the task itself reports IsChanged, so edits made only to links
		/// are not written by this method. The task is saved before the links, because the links
		/// need the task id.
		/// </summary>
		public void SaveTaskModel(RESEARCHTASKVM taskModelVM)
		{
			if (taskModelVM.IsChanged)
			{
				if (taskModelVM.IsChanged)
					SaveTask(taskModelVM);
					
				// Read after SaveTask, because an insert replaces the -1 placeholder with the id
				// returned by the database.
				long taskID = taskModelVM.TASKID;

				// Removed links are deleted by their own SEARCHRESULTID, not by task.
				foreach (SEARCHRESULTLINKVM model in taskModelVM.ResultInfoRecs.RemovedItems)
				{
					DeleteSearchResult(model.SEARCHRESULTID);
				}

				// Each added link is rebuilt with only the task id and document id. Its
				// SEARCHRESULTID of -1 is the same negative placeholder this file uses for a task
				// that is not yet stored.
				foreach (SEARCHRESULTLINKVM model in taskModelVM.ResultInfoRecs.AddedItems)
				{
					var searchResultVM = new SEARCHRESULTLINKVM(new SEARCHRESULTLINK()
					{
						TASKID = taskID,
						DOCUMENTID = model.DOCUMENTID,
						SEARCHRESULTID = -1
					})
						{ ParentTask = null };

					SaveSearchResult(searchResultVM);
				}

				// Modified links keep their existing SEARCHRESULTID, so the saved row is tied to
				// the same link.
				foreach (SEARCHRESULTLINKVM model in taskModelVM.ResultInfoRecs.ModifiedItems)
				{
					var searchResultVM = new SEARCHRESULTLINKVM(new SEARCHRESULTLINK()
					{
						TASKID = taskID,
						DOCUMENTID = model.DOCUMENTID,
						SEARCHRESULTID = model.SEARCHRESULTID
					})
						{ ParentTask = null };

					SaveSearchResult(searchResultVM);
				}

				// Called only after all three loops. Accepting changes earlier would empty the
				// added, removed and modified sets before they were replayed.
				taskModelVM.ResultInfoRecs.AcceptChanges();
			}
		}

		/// <summary>
		/// Builds the default record for an unsaved task. The current researcher becomes owner,
		/// creator and updater, and both timestamps are in UTC.
		/// </summary>
		private RESEARCHTASK NewTaskModel(long? resObjID)
		{
			RESEARCHTASK result = new RESEARCHTASK()
			{
				TASKID = -1,
				ALTERNATEID = "",
				TITLE = "",
				TASKTYPE = (short)EResearchTaskType.Primary,
				RESEARCHOBJECTIVEID = resObjID,

				SOURCEID = null,
				REPOSITORYID = null,

				RESEARCHERID = DataSvc.GetCurrentResearcher().RESEARCHERID,
				STARTDATE = null,
				COMPLETIONDATE = null,
				DESCRIPTION = "",
				RESULTS = "",
				SEARCHPARAMETERS = "",

				PRIORITYRATING = 0,
				STATUSNOTE = "",	// status note
				COMMENTS = "",    // comments
				USERRATING = 0,
				COMPLETED = false,	// completed
				HIDDEN = false,
				URL = "",     	// url

				CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
				CREATEDDATE = DateTime.Now.ToUniversalTime(),
				UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
				UPDATEDDATE = DateTime.Now.ToUniversalTime(),

				RepositoryName = "",
				SourceName = "",
				SourceTitle = "",
				ResultInfoRecs = new List<SEARCHRESULTLINK>()
			};
			return result;
		}


		/// <summary>
		/// A negative id, including the default -1, returns an empty list without querying. A null
		/// result from data access also becomes an empty list, so callers never receive null.
		/// </summary>
		public List<RESEARCHTASK> GetTasksForObjective(long resObjID = -1)
		{
			if (resObjID < 0)
				return new List<RESEARCHTASK>();

			var result = GetDataAccess().GetTasksForResearchObjective(resObjID);

			if (result == null)
				result = new List<RESEARCHTASK>();

			return result;
		}

		/// <summary>
		/// Clears both the current task and the current search result.
		/// </summary>
		public void ClearCurrentResearchTask()
		{
			if (_currentResearchTask != null)
				_currentResearchTask = null;
			if (_currentSearchResult != null)
				_currentSearchResult = null;
		}

		/// <summary>
		/// Replaces TaskContent with a new DynDataSet holding exactly one record and returns that
		/// record. For each field it turns the matching task property into text, and TextToObject
		/// then converts that text by the field's VALUETYPE. A field whose INFOTYPECODE has no case
		/// gets "". Two fields with the same INFODESCCODE make Dictionary.Add throw.
		/// </summary>
		public object SetupTaskContent(ChangeTrackingCollection<FieldModelVM> fieldSetVM, RESEARCHTASKVM taskModelVM)
		{
			taskModelVM.TaskContent = new DynDataSet();
			var data = new Dictionary<string, object>();

			foreach (var field in fieldSetVM)
			{
				var value = "";
				switch (field.INFOTYPECODE)
				{
					case ETInfoObject.RESEARCH_TASK_TYPE:
						value = ((EResearchTaskType)taskModelVM.TASKTYPE).ToString();
						break;
					case ETInfoObject.RESEARCH_TITLE:
						value = taskModelVM.TITLE;
						break;
					case ETInfoObject.RESEARCH_ID:
						value = taskModelVM.ALTERNATEID;
						break;
					case ETInfoObject.RESEARCH_STARTDATE:
						// A null date becomes "" rather than a text form of null.
						value = taskModelVM.STARTDATE != null ? taskModelVM.STARTDATE.ToString() : "";
						break;
					case ETInfoObject.RESEARCH_COMPLETIONDATE:
						value = taskModelVM.COMPLETIONDATE != null ? taskModelVM.COMPLETIONDATE.ToString() : "";
						break;
					case ETInfoObject.RESEARCH_STATUS:
						value = taskModelVM.STATUSNOTE;
						break;
					case ETInfoObject.RESEARCH_RESEARCHERID:
						value = taskModelVM.RESEARCHERID.GetValueOrDefault().ToString();
						break;
					case ETInfoObject.RESEARCH_DESCRIPTION:
						value = taskModelVM.DESCRIPTION;
						break;
					case ETInfoObject.RESEARCH_RESULTS:
						value = taskModelVM.RESULTS;
						break;
					case ETInfoObject.RESEARCH_SEARCHPARAMETERS:
						value = taskModelVM.SEARCHPARAMETERS;
						break;
					case ETInfoObject.RESEARCH_COMMENTS:
						value = taskModelVM.COMMENTS;
						break;
					case ETInfoObject.RESEARCH_PRIORITY:
						value = taskModelVM.PRIORITYRATING.ToString();
						break;
					case ETInfoObject.RESEARCH_USERRATING:
						value = taskModelVM.USERRATING.ToString();
						break;
					case ETInfoObject.RESEARCH_COMPLETED:
						// Flags are written as "1" or "0". PostToTaskModel reads anything other
						// than "0" back as true.
						value = taskModelVM.COMPLETED ? "1" : "0";
						break;
					case ETInfoObject.RESEARCH_HIDDEN:
						value = taskModelVM.HIDDEN ? "1" : "0";
						break;
					case ETInfoObject.RESEARCH_URL:
						value = taskModelVM.URL;
						break;
					case ETInfoObject.RESEARCH_TASKID:
						// An id of zero or less shows as "New". For example, -1 gives "New" and 42
						// gives "42".
						value = (taskModelVM.TASKID <= 0) ? "New" : taskModelVM.TASKID.ToString();
						break;
					case ETInfoObject.RESEARCH_OBJECTIVE_INFO:
						// For example, objective 7 titled Census gives "[7]   Census", with three
						// spaces after the bracket.
						value = string.Format("[{0}]   {1}", taskModelVM.ResearchObjective.RESEARCHOBJECTIVEID.ToString(), taskModelVM.ResearchObjective.TITLE);
						break;
					case ETInfoObject.RESEARCH_PROJECT_INFO:
						value = string.Format("[{0}]   {1}", taskModelVM.ProjectID.ToString(), taskModelVM.ProjectTitle);
						break;
					case ETInfoObject.RESEARCH_CREATEDDATE:
						value = DateTimeUtils.DateTimeString(taskModelVM.CREATEDDATE);
						break;
					case ETInfoObject.RESEARCH_UPDATEDDATE:
						value = DateTimeUtils.DateTimeString(taskModelVM.UPDATEDDATE);
						break;
				}
				// The key is INFODESCCODE, while the switch above chooses by INFOTYPECODE.
				data.Add(field.INFODESCCODE.ToString(), this.TextToObject(value, field.VALUETYPE));
			}
			taskModelVM.TaskContent.AddNewRecord(data);

			return taskModelVM.TaskContent.Records[0];
		}

		/// <summary>
		/// Always writes to _currentResearchTask, not to a task passed in. The value is first made
		/// into text by ObjectToText and then parsed for the target property. The researcher, task
		/// id, objective, project and created/updated codes fall to default and are ignored.
		/// </summary>
		public void PostToTaskModel(long infoTypeCode, object value, EInfoValueType valueType)
		{
			var val = ObjectToText(value, valueType);
			switch (infoTypeCode)
			{
				case ETInfoObject.RESEARCH_TASK_TYPE:
					// The text is matched against each enum entry's description. If nothing
					// matches, TASKTYPE keeps its old value.
					foreach (var item in EnumBindingExt.GetEnumList<EResearchTaskType>())
					{
						if (val == item.Desc)
							_currentResearchTask.TASKTYPE = item.IntValue;
					}
					break;
				case ETInfoObject.RESEARCH_TITLE:
					_currentResearchTask.TITLE = val;
					break;
				case ETInfoObject.RESEARCH_ID:
					_currentResearchTask.ALTERNATEID = val;
					break;
				case ETInfoObject.RESEARCH_STARTDATE:
					long ds = 0;
					// Dates are held as long values. Text that does not parse as a long, such as
					// "", clears the date to null.
					if (long.TryParse(val, out ds))
						_currentResearchTask.STARTDATE = ds;
					else
						_currentResearchTask.STARTDATE = null;
					break;
				case ETInfoObject.RESEARCH_COMPLETIONDATE:
					long dc = 0;
					if (long.TryParse(val, out dc))
						_currentResearchTask.COMPLETIONDATE = dc;
					else
						_currentResearchTask.COMPLETIONDATE = null;
					break;
				case ETInfoObject.RESEARCH_STATUS:
					_currentResearchTask.STATUSNOTE = val;
					break;
				case ETInfoObject.RESEARCH_DESCRIPTION:
					_currentResearchTask.DESCRIPTION = val;
					break;
				case ETInfoObject.RESEARCH_RESULTS:
					_currentResearchTask.RESULTS = val;
					break;
				case ETInfoObject.RESEARCH_SEARCHPARAMETERS:
					_currentResearchTask.SEARCHPARAMETERS = val;
					break;
				case ETInfoObject.RESEARCH_COMMENTS:
					_currentResearchTask.COMMENTS = val;
					break;
				case ETInfoObject.RESEARCH_PRIORITY:
					// Unlike the date cases, long.Parse throws on empty or non-numeric text.
					_currentResearchTask.PRIORITYRATING = long.Parse(val);
					break;
				case ETInfoObject.RESEARCH_USERRATING:
					_currentResearchTask.USERRATING = long.Parse(val);
					break;
				case ETInfoObject.RESEARCH_COMPLETED:
					// Any text other than "0" counts as true, including "".
					_currentResearchTask.COMPLETED = (val != "0");
					break;
				case ETInfoObject.RESEARCH_HIDDEN:
					_currentResearchTask.HIDDEN = (val != "0");
					break;
				case ETInfoObject.RESEARCH_URL:
					_currentResearchTask.URL = val;
					break;
				default:
					break;
			}
		}

		/// <summary>
		/// Starts from the same defaults as a new task, using the given objective id. Only a
		/// positive taskID causes a database load. If the record is not found, the defaults are
		/// returned with TASKID -1 and no dialog. If loading throws, TASKID is reset to -1, but any
		/// fields already copied remain.
		/// </summary>
		public RESEARCHTASK GetResearchTask(long objectiveID, long? taskID)
		{
			RESEARCHTASK result = new RESEARCHTASK()
			{
				TASKID = -1,
				ALTERNATEID = "",
				TITLE = "", //default task title
				TASKTYPE = (long)EResearchTaskType.Primary,
				RESEARCHOBJECTIVEID = objectiveID,
				SOURCEID = null,
				REPOSITORYID = null,
				RESEARCHERID = DataSvc.GetCurrentResearcher().RESEARCHERID,
				STARTDATE = null,
				COMPLETIONDATE = null, // for new activity
				DESCRIPTION = "",
				RESULTS = "",
				SEARCHPARAMETERS = "",
				PRIORITYRATING = 0, //default priority
				STATUSNOTE = "",	// status note
				COMMENTS = "",    // comments
				USERRATING = 0,
				COMPLETED = false,	// completed
				HIDDEN = false,
				URL = "",     	// url
				CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
				CREATEDDATE = DateTime.Now.ToUniversalTime(),
				UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
				UPDATEDDATE = DateTime.Now.ToUniversalTime(),
				ResultInfoRecs = new List<SEARCHRESULTLINK>()
			};

			if (taskID != null && taskID > 0)
			{
				try
				{
					var data = GetDataAccess().GetRecord<DataAccess.RESEARCHTASK>((long)taskID);
					if (data != null)
					{ 
						// A null stored id maps to -1, the same placeholder used for a task that
						// is not yet stored.
						result.TASKID = data.TASKID ?? -1;
						result.ALTERNATEID = data.ALTERNATEID;
						result.TITLE = data.TITLE;
						result.TASKTYPE = data.TASKTYPE;
						result.RESEARCHOBJECTIVEID = data.RESEARCHOBJECTIVEID;
						result.SOURCEID = data.SOURCEID;
						result.REPOSITORYID = data.REPOSITORYID;
						result.RESEARCHERID = data.RESEARCHERID;
						result.STARTDATE = data.STARTDATE;
						result.COMPLETIONDATE = data.COMPLETIONDATE;
						result.DESCRIPTION = data.DESCRIPTION;
						result.RESULTS = data.RESULTS;
						result.SEARCHPARAMETERS = data.SEARCHPARAMETERS;
						// The stored PRIORITY column feeds PRIORITYRATING.
						result.PRIORITYRATING = data.PRIORITY;
						result.STATUSNOTE = data.STATUSNOTE;
						result.COMMENTS = data.COMMENTS;
						result.USERRATING = data.USERRATING;
						// Stored flags are numbers, and only 1 counts as true.
						result.COMPLETED = (data.COMPLETED == 1);
						result.HIDDEN = (data.HIDDEN == 1);
						result.URL = data.URL;
						result.CREATEDBYID = data.CREATEDBYID;
						result.CREATEDDATE = data.CREATEDDATE;
						result.UPDATEDBYID = data.UPDATEDBYID;
						result.UPDATEDDATE = data.UPDATEDDATE;

						// The links are loaded by the requested taskID, not by the id read from
						// the record.
						result.ResultInfoRecs = GetSearchResultsByTask((long)taskID);
					}
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					DataSvc.DialogService().ShowExceptionMessage("Selected Research task record is missing from the database",
			 			"Contact Fenvalix support.", ex.Message, true);
					result.TASKID = -1;
				}
			}

			return result;
		}

		/// <summary>
		/// A non-positive id skips deletion, but the refresh message is still sent. Listeners on
		/// Messenger.Default match this exact string.
		/// </summary>
		public void DeleteTask(long taskId)
		{
			try
			{
				if (taskId > 0)
					GetDataAccess().DeleteRecord<DataAccess.RESEARCHTASK>(taskId);
				Messenger.Default.Send("REFRESH THE TASKS LIST");
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				// A failed delete clears the save-transaction flag, just as failed saves do.
				SaveFenvalixDBTransaction = false;
				DataSvc.DialogService().ShowExceptionMessage("The task is missing from the database.",
					 "Contact Fenvalix support.", ex.Message, true);
			}
		}

		/// <summary>
		/// A negative TASKID is inserted. Any other id is updated, and only when IsChanged is true.
		/// A TASKID of 0 therefore takes the update path.
		/// </summary>
		public void SaveTask(RESEARCHTASKVM taskVM)
		{
			DataAccess.RESEARCHTASK record;

			if (taskVM.TASKID < 0) // New task
			{
				try
				{
					// When a source with a positive SOURCEID is attached, the repository id is
					// copied from that source so the two agree.
					if (taskVM.Source != null)
					{
						if (taskVM.SOURCEID != null && taskVM.SOURCEID > 0)
							taskVM.REPOSITORYID = taskVM.Source.REPOSITORYID;
					}

					// Null strings are stored as "". A missing creator, updater or date falls back
					// to the current researcher and the current UTC time.
					record = new DataAccess.RESEARCHTASK()
					{
						RESEARCHOBJECTIVEID = taskVM.RESEARCHOBJECTIVEID,
						ALTERNATEID = taskVM.ALTERNATEID,
						TITLE = taskVM.TITLE ?? String.Empty,
						TASKTYPE = taskVM.TASKTYPE,
						RESEARCHERID = taskVM.RESEARCHERID,
						STARTDATE = taskVM.STARTDATE,
						COMPLETIONDATE = taskVM.COMPLETIONDATE,
						REPOSITORYID = taskVM.REPOSITORYID,
						SOURCEID = taskVM.SOURCEID,
						DESCRIPTION = taskVM.DESCRIPTION ?? "",
						SEARCHPARAMETERS = taskVM.SEARCHPARAMETERS ?? "",
						RESULTS = taskVM.RESULTS ?? "",
						PRIORITY = taskVM.PRIORITYRATING,
						STATUSNOTE = taskVM.STATUSNOTE ?? "",
						COMMENTS = taskVM.COMMENTS ?? "",
						USERRATING = taskVM.USERRATING,
						COMPLETED = (short)(taskVM.COMPLETED ? 1 : 0),
						HIDDEN = (short)(taskVM.HIDDEN ? 1 : 0),
						URL = taskVM.URL ?? "",
						CREATEDBYID = taskVM.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
						CREATEDDATE = taskVM.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
						UPDATEDBYID = taskVM.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
						UPDATEDDATE = taskVM.UPDATEDDATE ?? DateTime.Now.ToUniversalTime(),
					};

					// The id returned by the insert replaces the -1 placeholder. SaveTaskModel
					// reads this id for the task's links.
					taskVM.TASKID = GetDataAccess().InsertRecord<DataAccess.RESEARCHTASK>(record);

					// The display strings are rebuilt from the record that was written, and the
					// repository and source names are cleared.
					taskVM.CREATEDDATE = record.CREATEDDATE;
					taskVM.UPDATEDDATE = record.UPDATEDDATE;

					taskVM.CreatedDateStr = DateTimeUtils.DateTimeString(record.CREATEDDATE);
					taskVM.UpdatedDateStr = DateTimeUtils.DateTimeString(record.UPDATEDDATE);

					taskVM.StartDateStr = DateTimeUtils.DateStringFromLong(record.STARTDATE, true);
					taskVM.CompletionDateStr = DateTimeUtils.DateStringFromLong(record.COMPLETIONDATE, true);
					taskVM.TaskTypeStr = ((EResearchTaskType)record.TASKTYPE).ToString();

					taskVM.RepositoryName = "";
					taskVM.SourceTitle = "";
					taskVM.SourceName = "";
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The new research task could not be added to the database.",
				     "Contact Fenvalix support.", ex.Message, true);
				}
			}
			else if (taskVM.IsChanged) // Changes occurred to this task
			{
				try
				{
					if (taskVM.Source != null)
					{
						if (taskVM.SOURCEID != null && taskVM.SOURCEID > 0)
							taskVM.REPOSITORYID = taskVM.Source.REPOSITORYID;
					}

					// The creator fields are kept from the view model, while the updater and
					// update time are stamped fresh in UTC. RESULTS is the one string not coerced
					// to "".
					record = new DataAccess.RESEARCHTASK()
					{
						TASKID = taskVM.TASKID,
						RESEARCHOBJECTIVEID = taskVM.RESEARCHOBJECTIVEID,
						ALTERNATEID = taskVM.ALTERNATEID,
						TITLE = taskVM.TITLE ?? String.Empty,
						TASKTYPE = taskVM.TASKTYPE,
						RESEARCHERID = taskVM.RESEARCHERID,
						STARTDATE = taskVM.STARTDATE,
						COMPLETIONDATE = taskVM.COMPLETIONDATE,
						REPOSITORYID = taskVM.REPOSITORYID,
						SOURCEID = taskVM.SOURCEID,
						DESCRIPTION = taskVM.DESCRIPTION ?? String.Empty,
						SEARCHPARAMETERS = taskVM.SEARCHPARAMETERS ?? String.Empty,
						RESULTS = taskVM.RESULTS,
						PRIORITY = taskVM.PRIORITYRATING,
						STATUSNOTE = taskVM.STATUSNOTE ?? String.Empty,
						COMMENTS = taskVM.COMMENTS ?? String.Empty,
						USERRATING = taskVM.USERRATING,
						COMPLETED = (short)(taskVM.COMPLETED ? 1 : 0),
						HIDDEN = (short)(taskVM.HIDDEN ? 1 : 0),
						URL = taskVM.URL ?? String.Empty,
						CREATEDBYID = taskVM.CREATEDBYID,
						CREATEDDATE = taskVM.CREATEDDATE,
						UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
						UPDATEDDATE = DateTime.Now.ToUniversalTime(),
					};

					GetDataAccess().UpdateRecord<DataAccess.RESEARCHTASK>(record);

					taskVM.UPDATEDDATE = record.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();

					taskVM.UpdatedDateStr = DateTimeUtils.DateTimeString(record.UPDATEDDATE);
					taskVM.StartDateStr = DateTimeUtils.DateStringFromLong(record.STARTDATE, true);
					taskVM.CompletionDateStr = DateTimeUtils.DateStringFromLong(record.COMPLETIONDATE, true);
					taskVM.TaskTypeStr = ((EResearchTaskType)record.TASKTYPE).ToString();

					// Names already present are kept, and only nulls become "".
					taskVM.RepositoryName = taskVM.RepositoryName ?? "";
					taskVM.SourceTitle = taskVM.SourceTitle ?? "";
					taskVM.SourceName = taskVM.SourceName ?? "";
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The modified research task is missing from the database.",
						"Contact Fenvalix support.", ex.Message, true);
				}
			}
		}

		/// <summary>
		/// The default role gets a fresh ROLECODE from UniqueID.NewID and ID NONE. A code above
		/// NONE triggers a load by code. A failure, including a null result whose members are read,
		/// resets ROLECODE to NONE for the caller to detect.
		/// </summary>
		public ROLELOOKUP GetRole(long roleCode)
		{
			ROLELOOKUP result = new ROLELOOKUP()
			{
				ID = ETInfoObject.NONE,
				ROLECODE = UniqueID.NewID(),
				ROLEDESCRIPTOR = "",
				INFOTYPECODE = ETInfoObject.NONE,
				STANDARD = true,
				UPDATEDDATE = DateTime.Now.ToUniversalTime()
			};

			if (roleCode > ETInfoObject.NONE)
			{
				try
				{
					var data = DataSvc.GetDataAccess().GetRoleByCode(roleCode);

					result.ID = data.ID.GetValueOrDefault();
					result.ROLECODE = data.ROLECODE;
					result.ROLEDESCRIPTOR = data.ROLEDESCRIPTOR;
					result.INFOTYPECODE = data.INFOTYPECODE;
					// Only a stored 1 means standard.
					result.STANDARD = (data.STANDARD == 1); // I.E. 'false' means custom
					result.UPDATEDDATE = data.UPDATEDDATE;
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					DataSvc.DialogService().ShowExceptionMessage("Selected role is missing from the database",
						"The role field will be cleared.", ex.Message, true);
					result.ROLECODE = ETInfoObject.NONE;
				}
			}

			return result;
		}

		/// <summary>
		/// An ID equal to NONE means the role has not been stored yet, so it is inserted whether or
		/// not IsChanged is set. Otherwise it is updated only when changed, with the update time
		/// restamped in UTC.
		/// </summary>
		public void SaveRoleModel(ROLELOOKUPVM roleLookup)
		{
			if (roleLookup.ID == ETInfoObject.NONE) // New model item - do insert
				InsertRole(roleLookup.Model);
			else
			// Model modified - do update
			{
				if (roleLookup.IsChanged)
				{
					if (roleLookup.IsChanged)
					{
						try
						{
							var infoModel = new DataAccess.ROLELOOKUP()
							{
								ID = roleLookup.ID,
								ROLECODE = roleLookup.ROLECODE,
								ROLEDESCRIPTOR = roleLookup.ROLEDESCRIPTOR ?? String.Empty,
								INFOTYPECODE = roleLookup.INFOTYPECODE,
								STANDARD = (short)(roleLookup.STANDARD ? 1 : 0),
								UPDATEDDATE = DateTime.Now.ToUniversalTime()
							};

							DataSvc.GetDataAccess().UpdateRecord<DataAccess.ROLELOOKUP>(infoModel);
						}
						catch (Exception ex)
						{
							LogUtil.LogException(ex);
							DataSvc.DialogService().ShowExceptionMessage("The modified role is missing from the database.",
							   "Contact Fenvalix support.", ex.Message, true);
						}
					}
				}
			}
		}

		/// <summary>
		/// Deletes by role code rather than by row ID. Failures are logged and shown, not thrown.
		/// </summary>
		public void DeleteRole(long roleCode)
		{
			try
			{
				DataSvc.GetDataAccess().DeleteRoleByCode(roleCode);
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				DataSvc.DialogService().ShowExceptionMessage("The role is missing from the database.",
					 "Contact Fenvalix support.", ex.Message, true);
			}
		}

		/// <summary>
		/// On success, returns the new ROLECODE and sets model.ID from the insert. On failure it
		/// returns null, but model.ROLECODE keeps the newly generated code.
		/// </summary>
		public long? InsertRole(ROLELOOKUP model)
		{
			DataAccess.ROLELOOKUP record;
			long? infoTypeCode;

			try
			{
				// Need to give the new model an id directly here instead of letting DB access do it,
				// we need to return the code. If multiple roles or fields that all need InfoType ids
				// are added, identical keys could otherwise be given to multiple columns, causing
				// duplicate key constraint errors.
				model.ROLECODE = UniqueID.NewID();

				record = new DataAccess.ROLELOOKUP()
				{
					ROLECODE = model.ROLECODE,
					ROLEDESCRIPTOR = model.ROLEDESCRIPTOR ?? String.Empty,
					INFOTYPECODE = model.INFOTYPECODE,
					STANDARD = (short)(model.STANDARD ? 1 : 0),
					UPDATEDDATE = DateTime.Now.ToUniversalTime(),
				};

				// InsertRecord returns the database id, which is stored in model.ID. A later
				// SaveRoleModel call will then update this role instead of inserting it again.
				model.ID = DataSvc.GetDataAccess().InsertRecord<DataAccess.ROLELOOKUP>(record);
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				DataSvc.DialogService().ShowExceptionMessage("The new role could not be added to the database.",
					 "Contact Fenvalix support.", ex.Message, true);
				infoTypeCode = null;
				return infoTypeCode;
			}
			return model.ROLECODE;
		}
	}
}
