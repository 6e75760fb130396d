/*
 * Exports chosen subjects, sources, repositories and events to an external file, and prepares that
 * file for transfers. Initialize must succeed first: it picks or checks the external path, may
 * reclassify the file type from a GEDCOM header, and resets the transfer structures. It then
 * creates either a second native SQLite service or the external access object. PerformExport marks
 * the chosen IDs in the per-type transfer structures, calls ExportInformationData, and on success
 * turns those marks into new or updated external links in ExternalLinkModelVM, saved in one
 * transaction. The Expand helpers add related sources, repositories and subjects to the same
 * structures, merging link detail text.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;

using Microsoft.Win32;

using DevExpress.Mvvm;

using Devart.Data.SQLite;

using Fenvalix;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System.Collections.Generic;

namespace Fenvalix.DataService
{
	public partial class ExtDataService : IExtDataService
	{
		#region PerformExport

		/// <summary>
		/// Returns the result of ExportInformationData. It runs two passes keyed on ExportType: a
		/// setup pass marks IDs in the transfer structures before the export, and a second pass
		/// after a successful export writes the external link records. A failed export writes no
		/// links, and it removes the link model only when no sync file path was recorded.
		/// </summary>
		public bool PerformExport(CSyncExport cSyncExport, bool SetAsPrimary)
		{
			#region Common Beginning

			// The wait cursor stays on for the whole export. The status dialogs below clear it for
			// a while, and it is cleared again just before returning on both the success and
			// failure paths.
			Mouse.OverrideCursor = Cursors.Wait;
			Messenger.Default.Send(new UserMessage() { Message = "Getting Ready for Data Export..." });

			// The transfer log is set up from the host database path and the external path before
			// any step that writes to it, including the XLog call near the end.
			LogUtil.SetupXferLog(_dataService.GetDbPath(), _externalFilePath, EDataTransferType.ExportTransferType);

			// Runs before any AddObject call, so the marks made below start from the state this
			// reset leaves.
			ResetTransferStructures(true, true, null, false);

			// Only these four structures are set here; the project, objective and task structures
			// are left untouched.
			_subjectTransfers.IsDTMgrUse = false;
			_sourceTransfers.IsDTMgrUse = false;
			_repositoryTransfers.IsDTMgrUse = false;
			_documentTransfers.IsDTMgrUse = false;

			IsDirty = true; // November 10, 2024




			#endregion


			bool Result;
			bool IsPrompted;

			// Used only by the two combined subject cases to decide whether the document ID is
			// also marked.
			bool SomethingExported = false; // This will track whether or not something was exported to the external program.
																			//      This will be used to determine whether or not to add the document to the transfer.

			#region Export Setup

			/*  -- Determine what is to be exported where
			 */
			switch (cSyncExport.ExportType)
			{
				// An included person with a PersonID of zero or less is not marked, yet it still
				// counts as exported. For example, Include = true with PersonID = 0 sets
				// SomethingExported, so the document is marked even though _subjectTransfers gains
				// nothing.
				case ESyncExportType.SubjectsExport:
				case ESyncExportType.SubjectsWithSourceReposExport:

					SomethingExported = false;

					foreach (CPerson item in cSyncExport.People)
					{
						if (item.Include)
						{
							if (item.PersonID > 0)
							{
								// This is in the Transfer structure, just need to mark that it is being transfered
								_subjectTransfers.AddObject(item.PersonID); 
							}

							SomethingExported = true;
						}
					}

					// The repository is marked only when IncRepos is set. As with people, a
					// non-positive ID still counts as exported.
					if (cSyncExport.IncRepos)
					{
						if (cSyncExport.Repository.RepositoryID > 0)
						{
							// This is in the Transfer structure, just need to mark that it is being transfered
							_repositoryTransfers.AddObject(cSyncExport.Repository.RepositoryID); 
						}

						SomethingExported = true;
					}

					if (cSyncExport.IncSource)
					{
						if (cSyncExport.Source.SourceID > 0)
						{
							// This is in the Transfer structure, just need to mark that it is being transfered
							_sourceTransfers.AddObject(cSyncExport.Source.SourceID); 
						}

						SomethingExported = true;
					}

					// The document is marked at most once, whenever at least one person, the
					// repository or the source was included.
					if (SomethingExported)
					{
						// We exported something ... 
						// This is in the XferDict, just need to mark that it is being transfered
						_documentTransfers.AddObject(cSyncExport.Document.ID);

					}

					break;

				// Marks only included people with positive IDs. No document is marked in this
				// mode.
				case ESyncExportType.SubjectsExportOnly:

					foreach (CPerson item in cSyncExport.People)
					{
						if (item.Include)
						{
							if (item.PersonID > 0)
							{
								// This is in the Transfer structure, just need to mark that it is being transfered
								_subjectTransfers.AddObject(item.PersonID);
							}
						}
					}

					break;

				// Marks the repository and source under the same flags as the combined case, but
				// marks no people and no document.
				case ESyncExportType.SourcesExportOnly:

					if (cSyncExport.IncRepos)
					{
						if (cSyncExport.Repository.RepositoryID > 0)
						{
							// This is in the Transfer structure, just need to mark that it is being transfered
							_repositoryTransfers.AddObject(cSyncExport.Repository.RepositoryID);
						}
					}

					if (cSyncExport.IncSource)
					{
						if (cSyncExport.Source.SourceID > 0)
						{
							// This is in the Transfer structure, just need to mark that it is being transfered
							_sourceTransfers.AddObject(cSyncExport.Source.SourceID);
						}
					}

					break;

				// Only the repository can be marked here. The source and people are ignored even
				// if they are flagged.
				case ESyncExportType.EventsExportOnly:

					if (cSyncExport.IncRepos)
					{
						if (cSyncExport.Repository.RepositoryID > 0)
						{
							// This is in the Transfer structure, just need to mark that it is being transfered
							_repositoryTransfers.AddObject(cSyncExport.Repository.RepositoryID);
						}
					}

		
					break;
			}

			


			#endregion

			#region Export Processing


			Messenger.Default.Send(new UserMessage() { Message = "Performing Data Export..." });

			// The actual write to the external file. Every later link update depends on this
			// result.
			Result = ExtDBAccess.ExportInformationData(cSyncExport);


			IsPrompted = false;

			if (Result)
			{
				#region Prompt to Show Statuses

				// Only these two file types show a status dialog. The cursor is cleared so the
				// dialog can be used, and IsPrompted takes the dialog's return value.
				if (_fileType == EFileInterfaceType.FTMDirect || _fileType == EFileInterfaceType.AncestralQuest5)
				{
					Mouse.OverrideCursor = null;

					switch (_fileType)
					{
						case EFileInterfaceType.FTMDirect:
							IsPrompted = _dialogService.ShowRootsMagicExportStatus("The export completed successfully.", _ExtDBAccess.OutputFilePath);
							break;
						case EFileInterfaceType.AncestralQuest5:
							IsPrompted = _dialogService.ShowAncQuestExportStatus("The export completed successfully.", _ExtDBAccess.OutputFilePath);
							break;
						default:
							IsPrompted = false;
							break;
					}


					// When the dialog returned false, the wait cursor comes back at once. When it
					// returned true, it comes back after the link models are reloaded in the
					// common finish.
					if (!IsPrompted)
					{
						Mouse.OverrideCursor = Cursors.Wait;
					}
				}
				#endregion

				#region Updating the In-memory Fenvalix Versions of External Links

				// Mirrors the setup switch: each mode turns its marked IDs into external link
				// records now that the export has succeeded.
				switch (cSyncExport.ExportType)
				{
					case ESyncExportType.SubjectsExport:
					case ESyncExportType.SubjectsWithSourceReposExport:
					
						// Counted separately from SomethingExported. Here the repository and
						// source count only when their IDs are positive.
						bool Something = false;

						foreach (CPerson item in cSyncExport.People)
						{
							if (item.Include)
							{
								// Added Condition to ensure SubjectUIDList is saved on all Exports ... October 12, 2023
								if(item.UIDisNew && string.Compare(item.UID, item.SubjectUIDList, true) == 0)
								{
									// The subject's UID list is saved only for a new UID that
									// equals SubjectUIDList, compared ignoring case. For example,
									// UID "ab12" with list "AB12" is saved, while any other list
									// value is not.
									GetCurrentFenvalixDataService().GetDataAccess().UpdateSubjectUIDList(item.PersonID, item.SubjectUIDList);
								}

								// Only people marked in the setup pass are in XferDict, so a
								// person with a non-positive ID is skipped here but still sets
								// Something.
								if (_subjectTransfers.XferDict.ContainsKey(item.PersonID))
								{
									TransferObj transferObj = _subjectTransfers.XferDict[item.PersonID];

									UpdateSubjectSync(transferObj, item.PersonID, item.LinkedID, item.UniqueID, item.UID, item.RefNo, item.AFN, item.FSID);

								}

								Something = true;
							}
						}

						// The adjusted ID is first taken from AdjustRepositoryID on the
						// repository's IDAR. When UseExternalRepos is set, it is overwritten with
						// the chosen external repository's IDAR.
						if (cSyncExport.IncRepos && cSyncExport.Repository.RepositoryID > 0)
						{
							long adjustedReposID = _ExtDBAccess.AdjustRepositoryID(cSyncExport.Repository.IDAR);

							if(cSyncExport.UseExternalRepos)
							{
								adjustedReposID = cSyncExport.ExternalRepos.IDAR;
							}

							if (_repositoryTransfers.XferDict.ContainsKey(cSyncExport.Repository.RepositoryID))
							{
								TransferObj transferObj = _repositoryTransfers.XferDict[cSyncExport.Repository.RepositoryID];

								UpdateRepositorySync(transferObj, cSyncExport.Repository.RepositoryID, adjustedReposID, cSyncExport.Repository.AddrName);

							}

							Something = true;
						}

						if (cSyncExport.IncSource && cSyncExport.Source.SourceID > 0)
						{
							// Same pattern for the source: AdjustSourceID on ExternalID, replaced
							// by the external source's ExternalID when UseExternalSource is set.
							long adjustedSourceID = _ExtDBAccess.AdjustSourceID(cSyncExport.Source.ExternalID);

							if (cSyncExport.UseExternalSource)
							{
								adjustedSourceID = cSyncExport.ExternalSource.ExternalID;
							}

							if (_sourceTransfers.XferDict.ContainsKey(cSyncExport.Source.SourceID))
							{
								TransferObj transferObj = _sourceTransfers.XferDict[cSyncExport.Source.SourceID];

								UpdateSourceSync(transferObj, cSyncExport.Source.SourceID, adjustedSourceID, cSyncExport.Source.SourceLabel);

							}

							Something = true;
						}

						if(Something)
						{
							// A new document entry gets a fresh link from AddNewExtSyncLink with
							// both identifiers "0", and UpdateID rekeys the XferDict entry to the
							// returned ID. An existing document link is updated in the list with
							// the same zero values and blank extras.
							if (_documentTransfers.XferDict.ContainsKey(cSyncExport.Document.ID) && _documentTransfers.XferDict[cSyncExport.Document.ID].IsNew)
							{
								// The XferDict Document Value needs to be updated/replaced (e.g. XferDict[srcID] replaced by XferDict[newSrcID])
								_documentTransfers.UpdateID(cSyncExport.Document.ID, AddNewExtSyncLink(cSyncExport.Document.ID, ESyncType.DocumentsType, "0", "0"));
							}
							else
							{
								_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, cSyncExport.Document.ID, ESyncType.DocumentsType, "0", "0", "", "", "", "");
							}
						}
						break;

					// This mode writes links directly instead of calling UpdateSubjectSync. New
					// entries get a fresh link and a rekey; existing entries get all their
					// identifiers updated in place.
					case ESyncExportType.SubjectsExportOnly:

						foreach (CPerson item in cSyncExport.People)
						{
							if (item.Include)
							{
								if (item.PersonID > 0)
								{
									// Indexes XferDict directly, relying on the setup pass having
									// called AddObject for this same included person with a
									// positive ID.
									if (_subjectTransfers.XferDict[item.PersonID].IsNew)
									{
										// The XferDict key (what actually exists in Memory) needs to be updated/replaced (e.g. XferDict[srcID] replaced by XferDict[newSrcID])
										_subjectTransfers.UpdateID(item.PersonID, AddNewExtSyncLink(item.PersonID, ESyncType.SubjectsType, item.UniqueID, item.LinkedID, item.RefNo, item.AFN, item.FSID, item.UID));
									}
									else
									{
										// Updates the existing link with all identifiers:
										// UniqueID, LinkedID, RefNo, AFN, FSID and UID.
										_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, item.PersonID, ESyncType.SubjectsType, item.UniqueID, item.LinkedID, item.RefNo, item.AFN, item.FSID, item.UID);
									}
								}
							}
						}
						break;

					// Repository links store the IDAR as text in both identifier slots, so IDAR 42
					// gives "42" and "42". For an existing link, a non-null ExternalRepos takes
					// priority over the repository's own IDAR.
					case ESyncExportType.SourcesExportOnly:

						if (cSyncExport.IncRepos)
						{
							long id = cSyncExport.Repository.RepositoryID;
							if (id > 0)
							{
								if (_repositoryTransfers.XferDict[id].IsNew)
								{
									// The XferDict key (what actually exists in Memory) needs to be updated/replaced (e.g. XferDict[srcID] replaced by XferDict[newSrcID])
									_repositoryTransfers.UpdateID(id, AddNewExtSyncLink(id, ESyncType.RepositoriesType, cSyncExport.Repository.IDAR.ToString(), cSyncExport.Repository.IDAR.ToString()));
								}
								else if(cSyncExport.ExternalRepos != null)
								{
									_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, id, ESyncType.RepositoriesType, cSyncExport.ExternalRepos.IDAR.ToString(), cSyncExport.ExternalRepos.IDAR.ToString(), "", "", "", "");
								}
								else
								{
									_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, id, ESyncType.RepositoriesType, cSyncExport.Repository.IDAR.ToString(), cSyncExport.Repository.IDAR.ToString(), "", "", "", "");
								}
							}
						}
						// Source links store ExternalID as text in both identifier slots, either
						// in a new link with a rekey or in an update of the existing one.
						if (cSyncExport.IncSource)
						{
							long id = cSyncExport.Source.SourceID;
							if (id > 0)
							{
								if (_sourceTransfers.XferDict[id].IsNew)
								{
									// The XferDict key (what actually exists in Memory) needs to be updated/replaced (e.g. XferDict[srcID] replaced by XferDict[newSrcID])
									_sourceTransfers.UpdateID(id, AddNewExtSyncLink(id, ESyncType.SourcesType, cSyncExport.Source.ExternalID.ToString(), cSyncExport.Source.ExternalID.ToString()));
								}
								else
								{
									_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, id, ESyncType.SourcesType, cSyncExport.Source.ExternalID.ToString(), cSyncExport.Source.ExternalID.ToString(), "", "", "", "");
								}
							}
						}
						break;

					// Same repository handling as the sources-only case. No source link is written
					// in this mode.
					case ESyncExportType.EventsExportOnly:

						if (cSyncExport.IncRepos)
						{
							long id = cSyncExport.Repository.RepositoryID;
							if (id > 0)
							{
								if (_repositoryTransfers.XferDict[id].IsNew)
								{
									// The XferDict key (what actually exists in Memory) needs to be updated/replaced (e.g. XferDict[srcID] replaced by XferDict[newSrcID])
									_repositoryTransfers.UpdateID(id, AddNewExtSyncLink(id, ESyncType.RepositoriesType, cSyncExport.Repository.IDAR.ToString(), cSyncExport.Repository.IDAR.ToString()));
								}
								else if (cSyncExport.ExternalRepos != null)
								{
									_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, id, ESyncType.RepositoriesType, cSyncExport.ExternalRepos.IDAR.ToString(), cSyncExport.ExternalRepos.IDAR.ToString(), "", "", "", "");
								}
								else
								{
									_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, id, ESyncType.RepositoriesType, cSyncExport.Repository.IDAR.ToString(), cSyncExport.Repository.IDAR.ToString(), "", "", "", "");
								}
							}
						}
						break;
				}

				#endregion

				#region Common Finish

				// Runs only after a status dialog returned true. It reloads the link model for
				// each type this mode touched, for example all three types for the combined
				// subject exports.
				if (IsPrompted)
				{
					switch (cSyncExport.ExportType)
					{
						case ESyncExportType.SubjectsExport:
						case ESyncExportType.SubjectsWithSourceReposExport:
							UpdateExternalLinkModel(ESyncType.SubjectsType);
							UpdateExternalLinkModel(ESyncType.SourcesType);
							UpdateExternalLinkModel(ESyncType.RepositoriesType);
							break;
						case ESyncExportType.SubjectsExportOnly:
							UpdateExternalLinkModel(ESyncType.SubjectsType);
							break;
						case ESyncExportType.SourcesExportOnly:
							UpdateExternalLinkModel(ESyncType.SourcesType);
							UpdateExternalLinkModel(ESyncType.RepositoriesType);
							break;
						case ESyncExportType.EventsExportOnly:
							UpdateExternalLinkModel(ESyncType.RepositoriesType);
							break;
					}

					Mouse.OverrideCursor = Cursors.Wait;
				}

				// save the Document/External FileInfo 

				if (_exportOnlyMode)
				{
					// In export-only mode, an empty sync file path is filled from the access
					// object's path. Any link it overwrites is deleted, and the file ID is
					// recorded before the primary handling.
					if (string.IsNullOrEmpty(ExternalLinkModelVM.ExternalFile.SYNCFILEPATH))
						ExternalLinkModelVM.ExternalFile.SYNCFILEPATH = _ExtDBAccess.FilePath;

					// Delete old export link
					DeleteOverwrittenLink(ExternalLinkModelVM.ExternalFile.SYNCFILEPATH, ExternalLinkModelVM.ExternalFile.SYNCFILEID);

					SetLastTransferExternalID(ExternalLinkModelVM.ExternalFile.SYNCFILEID.ToString()); // to roll back if it fails

					if (SetAsPrimary)
					{
						// The previous file ID and primaryChanged are both taken before
						// SetPrimaryExternalID. The change message is therefore sent only when the
						// primary ID really differs.
						long? PrevExtFileID = _dataService.GetCurrentExtFileID();

						bool primaryChanged = ExternalLinkModelVM.ExternalFile.SYNCFILEID != _dataService.GetPrimaryExternalID();

						_dataService.SetPrimaryExternalID(ExternalLinkModelVM.ExternalFile.SYNCFILEID);

						if(primaryChanged)
						{
							Messenger.Default.Send(new PrimaryExternalLinkChangeMessage() { NewExtFileID = ExternalLinkModelVM.ExternalFile.SYNCFILEID, PrevExtFileID = PrevExtFileID, FilePath = ExternalLinkModelVM.ExternalFile.SYNCFILEPATH });
						}
					}
				}

				// write External Links Data ...
				_dataService.GetDataAccess().BeginTransaction();
				// The whole link model is saved between BeginTransaction and
				// CloseTransaction(true), so the link updates above are written together.
				_dataService.SaveExternalLinkModel(ExternalLinkModelVM);
				_dataService.GetDataAccess().CloseTransaction(true);

				Messenger.Default.Send(new UserMessage() { Message = "Data export successful!" });

				LogUtil.XLog("Completing Fenvalix Export Transfer", ELogPriority.Information);

				// group needs to be refreshed if name has changed. ...
				Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");
				// These refresh requests are plain string messages, sent only after the save has
				// closed.
				Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
				Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
				Messenger.Default.Send("REFRESH THE SOURCES LIST");
				Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");

				#endregion
			}
			else
			{
				// Failed Export
				Messenger.Default.Send(new UserMessage() { Message = "Data export failed." });

				// A failed export removes the link model only when no sync file path has been
				// recorded for it.
				if (string.IsNullOrEmpty(ExternalLinkModelVM.ExternalFile.SYNCFILEPATH))
				{
					_dataService.DeleteExternalLinkModel(ExternalLinkModelVM);
				}
			}

			// Reached on both paths, so the method always returns with the override cursor
			// cleared.
			Mouse.OverrideCursor = null;

			#endregion

			return Result;

		}

		#endregion

		#region DataSummary

		/// <summary>
		/// For each source linked to the subject, adds the source to the transfers and attaches a
		/// link back to the subject carrying the source detail. Detail text for a link that already
		/// exists is merged, and when the rules ask for it, the source's repository is added too.
		/// </summary>
		private void ExpandExternalSubjectWithSources(TransferRules rules, long subjectID, bool iterate = false)
		{
			List<ExtSourceModel> listRel = _ExtDBAccess.GetListSourceIDsFromSubjectID(subjectID, _configService.GetOptions().SourceTitlingMode);

			if (listRel != null)
			{
				foreach (ExtSourceModel item in listRel)
				{
					TransferObj transferObj = _sourceTransfers.AddObject(item.SourceID, false, item.SourceName, item.ReposID);

					TLinkModel xlinkModel = transferObj.FindLink(subjectID);

					if (xlinkModel == null)
					{
						transferObj.Links.Add(new TLinkModel() { LinkID = subjectID, TargetDetail = item.SourceDetail });
					}
					else
					{
						// A substring check keeps repeated detail out. For example, existing "p.5"
						// plus new "p.7" becomes "p.5" + newline + "p.7", while a second "p.5"
						// leaves it unchanged.
						if (!xlinkModel.TargetDetail.Contains(item.SourceDetail))
						{
							if (!string.IsNullOrEmpty(xlinkModel.TargetDetail))
								xlinkModel.TargetDetail += Environment.NewLine;

							xlinkModel.TargetDetail += item.SourceDetail;
						}
					}

					// Repositories are added only when the rule is on and ReposID is positive, so
					// a source without a repository adds nothing.
					if (rules.AlwaysIncludeReposForSources)
					{
						if (item.ReposID > 0)
						{
							_repositoryTransfers.AddObject(item.ReposID, false, "", 0);
						}
					}
				}
			}
		}

		/// <summary>
		/// Adds every source held by the repository to the transfers. When addSubjects is set, it
		/// also expands each of those sources to its subjects, and that expansion relies on the
		/// source having just been added.
		/// </summary>
		private void ExpandExternalRepositorywithSources(bool addSubjects, long reposID)
		{
			List<ExtSourceModel> listRel = _ExtDBAccess.GetListSourcesFromRepositoryID(reposID, _configService.GetOptions().SourceTitlingMode);

			if (listRel != null)
			{
				foreach (ExtSourceModel item in listRel)
				{
					_sourceTransfers.AddObject(item.SourceID, false, item.SourceName, item.ReposID);

					if (addSubjects)
					{
						ExpandExternalSourceWithSubjects(item.SourceID);
					}
				}
			}
		}

		/// <summary>
		/// Adds each subject linked to the source and records the link on the source's transfer
		/// object, merging detail text the same way as the subject expansion.
		/// </summary>
		private void ExpandExternalSourceWithSubjects(long sourceID)
		{
			List<TLinkModel> blinklist = _ExtDBAccess.GetListSubjectIDsFromSourceID(sourceID);

			if (blinklist != null)
			{
				foreach (TLinkModel item in blinklist)
				{
					_subjectTransfers.AddObject(item.LinkID, false, "", 0);

					// Indexes XferDict directly, so the source must already have been added to
					// _sourceTransfers before this call, as the repository expansion does.
					TransferObj transferObj = _sourceTransfers.XferDict[sourceID];

					TLinkModel xlinkModel = transferObj.FindLink(item.LinkID);

					if (xlinkModel == null)
					{
						transferObj.Links.Add(new TLinkModel() { LinkID = item.LinkID, TargetDetail = item.TargetDetail });
					}
					else
					{
						if (!xlinkModel.TargetDetail.Contains(item.TargetDetail))
						{
							if (!string.IsNullOrEmpty(xlinkModel.TargetDetail))
								xlinkModel.TargetDetail += Environment.NewLine;

							xlinkModel.TargetDetail += item.TargetDetail;
						}
					}
				}
			}
		}

		#endregion

		/// <summary>
		/// Set by Initialize, cleared when the chosen file is missing, and passed to the transfer
		/// log setup in PerformExport.
		/// </summary>
		string _externalFilePath = "";
		long _syncFileID = -1;

		// constructor
		public ExtDataService(IFenvalixDialogService dialogService, IDataService dataService, IConfigService configService, IMediaService mediaService)
		{
			// The four injected services are kept for the lifetime of the instance. The media and
			// config services are later passed to the second native database service.
			_dialogService = dialogService;
			_dataService = dataService;
			_configService = configService;
			_mediaService = mediaService;

			// don't really reset ...
			_ExtDBAccess = null;
			// The access object, the path and all transfer structures start empty. Initialize
			// prepares them, and PerformExport uses them.
			_externalFilePath = "";
			_subjectTransfers = null;
			_sourceTransfers = null;
			_documentTransfers = null;
			_repositoryTransfers = null;
			_projectTransfers = null;
			_objectiveTransfers = null;
			_taskTransfers = null;

			// The three message handlers are registered against this instance, so every instance
			// receives these messages.
			Messenger.Default.Register<ImportExportLogMessage>(this, ImptExptLogMessage);
			Messenger.Default.Register<FenvalixDataChangeMessage>(this, OnFenvalixDataChange);
			Messenger.Default.Register<InputErrorStatusMessage>(this, ShowInputErrorStatus);

			if (_fenvalix2DataService != null)
			{
				Cleanup();
			}
		}

		/// <summary>
		/// Any data change message marks the service dirty, just as starting an export does.
		/// </summary>
		private void OnFenvalixDataChange(FenvalixDataChangeMessage obj)
		{
			IsDirty = true; // November 10, 2024
		}

		/// <summary>
		/// Returns false when selection is cancelled, the extension does not match, the file is
		/// missing, the native database is chosen as its own source, an export to a native file is
		/// requested, or the access object cannot be created or opened.
		/// </summary>
		public bool Initialize(object sender, EFileInterfaceType fileType, bool? isExport, bool exportOnlyMode, string extFilePath = "")
		{
			_fileType = fileType;

			// Only two titles exist: four types get the to/from wording, and every other type gets
			// the from-only wording.
			string dialogTitle;
			switch (fileType)
			{
				case EFileInterfaceType.FTMDirect:
				case EFileInterfaceType.LegacyFamilyTreeDB:
				case EFileInterfaceType.FTMSyncLink:
				case EFileInterfaceType.AncestralQuest5:
					dialogTitle = "Select file to transfer data to/from";
					break;
				case EFileInterfaceType.Fenvalix_42:
				case EFileInterfaceType.GEDCOM_RM:
				case EFileInterfaceType.PastPerfectJourneyDB:
				case EFileInterfaceType.FTMSyncFile:
					dialogTitle = "Select file to transfer data from";
					break;
				default:
					dialogTitle = "Select file to transfer data from";
					break;
			}

			_exportOnlyMode = exportOnlyMode;

			// The picker runs only when no path was given and the mode is not export-only. In
			// export-only mode with an empty path, the code goes straight to creating the access
			// object with that empty path.
			if (string.IsNullOrEmpty(extFilePath) && !_exportOnlyMode)
			{
				#region Setup Variables

				string selstr = "";
				string selectionstr = "";

				// Each type gets a default extension and a filter. DataService leaves both empty.
				switch (_fileType)
				{
					case EFileInterfaceType.Fenvalix_42:
						selstr = ".clz";
						selectionstr = "Fenvalix 4/5 databases (*.clz)|*.clz";
						break;
					case EFileInterfaceType.LegacyFamilyTreeDB:
						selstr = ".fdb";
						selectionstr = "Legacy Family Tree (*.fdb)|*.fdb";
						break;
					case EFileInterfaceType.GEDCOM_RM:
					case EFileInterfaceType.PastPerfectJourneyDB:
						selstr = ".ged";
						selectionstr = "GEDCOM files (*.ged)|*.ged";
						break;
					case EFileInterfaceType.FTMDirect:
						selstr = ".rmtree";
						selectionstr = "RootsMagic (*.rmtree;*.rmgc)|*rmtree;*.rmgc";
						break;
					case EFileInterfaceType.FTMSyncFile:

						selstr = ".PJC";
						selectionstr = "TMG Projects (*.PJC)|*.PJC";

						break;
					case EFileInterfaceType.FTMSyncLink:
						selstr = ".ged";
						selectionstr = "Family Historian (*.ged)|*.ged";
						break;
					case EFileInterfaceType.AncestralQuest5:

						selstr = ".aq";
						selectionstr = "Ancestral Quest (*.aq)|*.aq";

						break;
					case EFileInterfaceType.DataService:
						// Do nothing ...
						break;
				}
				#endregion

				#region Selecting the Database
				bool? result = false;
				// The current cursor is saved and cleared so the dialogs are usable, then restored
				// once selection finishes normally.
				Cursor oldCursor = Mouse.OverrideCursor;
				Mouse.OverrideCursor = null;

				// FTMSyncFile and DataService have no case here, so no dialog opens and
				// extFilePath stays empty. The file-preparation block below is then skipped.
				switch (_fileType)
				{
					// File Choosing Logic ...
					case EFileInterfaceType.Fenvalix_42:
					case EFileInterfaceType.LegacyFamilyTreeDB:
					case EFileInterfaceType.GEDCOM_RM:
					case EFileInterfaceType.FTMDirect:
					case EFileInterfaceType.AncestralQuest5:
					case EFileInterfaceType.PastPerfectJourneyDB:
						OpenFileDialog dialog = new OpenFileDialog();

						dialog.DefaultExt = selstr;
						dialog.Filter = selectionstr;
						dialog.FileName = extFilePath;
						dialog.Title = dialogTitle;
						dialog.CheckFileExists = true;
						dialog.CheckPathExists = true;

						// Do not use a SelectFileDialog here as we need to use the result
						result = dialog.ShowDialog();

						// The picked file's extension must match its type, ignoring case. For
						// FTMDirect both ".rmtree" and ".rmgc" pass, so "Tree.RMGC" is accepted.
						if (result == true) // Copy if it exists
						{
							extFilePath = dialog.FileName;
							string exts = System.IO.Path.GetExtension(extFilePath);
							bool extok = false;
							// A file with no extension leaves extok false and is rejected with an
							// error message.
							if (!string.IsNullOrEmpty(exts))
							{
								switch (_fileType)
								{
									case EFileInterfaceType.DataService:
										break;
									case EFileInterfaceType.Fenvalix_42:
										extok = string.Compare(exts, ".clz", true) == 0;
										break;
									case EFileInterfaceType.LegacyFamilyTreeDB:
										extok = string.Compare(exts, ".fdb", true) == 0;
										break;
									case EFileInterfaceType.GEDCOM_RM:
									case EFileInterfaceType.PastPerfectJourneyDB:
										extok = string.Compare(exts, ".ged", true) == 0;
										break;
									case EFileInterfaceType.FTMDirect:
										extok = string.Compare(exts, ".rmtree", true) == 0 || string.Compare(exts, ".rmgc", true) == 0;
										break;
									case EFileInterfaceType.FTMSyncFile:
										extok = string.Compare(exts, ".PJC", true) == 0;
										break;
									case EFileInterfaceType.FTMSyncLink:
										extok = string.Compare(exts, ".ged", true) == 0;
										break;
									case EFileInterfaceType.AncestralQuest5:
										extok = string.Compare(exts, ".aq", true) == 0;
										break;
								}
							}

							if (!extok)
							{
								LogUtil.Log($"ExtDataService.Initialize;  Invalid external file selection: {extFilePath}", ELogPriority.Error);
								_dialogService.ShowErrorMessage("The file selected does not appear to be the correct type.", "Invalid External File Selection");
								return false;
							}
						}
						else
						{
							LogUtil.Log("ExtDataService.Initialize - Open File Dialog cancelled or failed.", ELogPriority.Information);
							return false;
						}
						break;

					case EFileInterfaceType.FTMSyncLink: // Family Historian Project Selection

						// This type uses a project selector owned by the main window. Its
						// Projdatapath becomes the external path.
						FHistProjectSelector projectSelectorDialog = new FHistProjectSelector();
						projectSelectorDialog.Owner = System.Windows.Application.Current.MainWindow;

						if (projectSelectorDialog.ShowDialog() == true)
						{
							extFilePath = projectSelectorDialog.Projdatapath;
						}
						else
						{
							LogUtil.Log("ExtDataService.Initialize - Family Historian Project selection cancelled or failed.", ELogPriority.Information);
							return false;
						}
						break;
				}

				Mouse.OverrideCursor = oldCursor;

				if (string.IsNullOrEmpty(extFilePath))  // Check for cancel
					result = false;

				#endregion
			}

			// Stored even when empty, so a later missing-file check can clear it again.
			_externalFilePath = extFilePath;

			bool appendMode = false;

			if (!string.IsNullOrEmpty(extFilePath))
			{
				#region Preparing to Work with the selected File.

				// The GEDCOM source line is read only for ".ged" paths. A PastPerfectJourneyDB
				// file whose source starts with "FTM", or a DataService file whose source starts
				// with "FAMILY", is reclassified, both checks ignoring case.
				if (File.Exists(extFilePath))
				{
					string oldgedsrc = String.Empty;

					if (extFilePath.ToLower().EndsWith(".ged"))
					{
						oldgedsrc = MGEDCommon.GetGedSource(extFilePath);
					}

					if (_fileType != EFileInterfaceType.GEDCOM_RM) // check for FTM
					{
						if (_fileType == EFileInterfaceType.PastPerfectJourneyDB)
						{
							if (oldgedsrc.ToUpper().StartsWith("FTM"))
							{
								_fileType = EFileInterfaceType.GEDCOM_RM;
							}
						}
						else if (_fileType == EFileInterfaceType.DataService)
						{
							if (oldgedsrc.ToUpper().StartsWith("FAMILY"))
							{
								_fileType = EFileInterfaceType.FTMSyncLink;
							}
						}
					}

					// Append mode is on only when the file already exists and the mode is
					// export-only.
					appendMode = _exportOnlyMode;
				}
				else
				{
					// A missing file clears the stored path and ends initialization with an error.
					_dialogService.ShowErrorMessage("The external file does not exist at the location specified.", "File Not Found");
					_externalFilePath = "";
					return false;
				}

				// transfers/dictionaries
				ResetTransferStructures(isExport.GetValueOrDefault(), _fileType != EFileInterfaceType.Fenvalix_42, sender, sender == null);

				#endregion
			}

			// Native database files are read through a second SQLite service rather than an
			// external access object, and they support import only.
			if (_fileType == EFileInterfaceType.Fenvalix_42) // Special Fenvalix Database access
			{
				#region Setting up for Import on Fenvalix Native Db File as Data Source


				// Check if it is our database ...
				if (string.Compare(extFilePath, _dataService.GetDbPath(), true) == 0)
				{
					// The two paths are compared ignoring case, which blocks importing the open
					// database into itself.
					_dialogService.ShowErrorMessage("The external file chosen is the one Fenvalix currently has open.  You cannot import data into itself.", "Invalid File Choice");
					return false;
				}

				if (isExport == true)
				{
					_dialogService.ShowErrorMessage("Exports to external Fenvalix database files are not supported.", "Invalid File Choice");
					return false;
				}

				// The external Fenvalix service is created once and reused on later calls, then
				// opened against the newly chosen path.
				if (_fenvalix2DataService == null)
				{
					// create new one
					_fenvalix2DataService = new SQLiteDataService(_dialogService, _configService, _mediaService);
					_fenvalix2DataService.SetAsExternalDatabase(true);
				}

				// The database is opened only if setup succeeds, but FenvalixDBReady alone decides
				// whether initialization continues.
				if (_fenvalix2DataService.SetupOpenExistingDatabase(_externalFilePath, false))
				{
					_fenvalix2DataService.OpenExistingDatabase();
				}

				if (!_fenvalix2DataService.FenvalixDBReady())
				{
					return false;
				}

				#endregion
			}
			else if (CreateExternalDBAccess(_fileType, _exportOnlyMode, _externalFilePath))
			{
				// Even when CreateExternalDBAccess reports success, a null access object still
				// fails initialization.
				if (_ExtDBAccess == null)
				{
					LogUtil.Log("ExtDataService: Null ExtDBAccess Failure", ELogPriority.Information);
					return false;
				}

				// Append mode is applied only to the external access object and never to the
				// native database path.
				_ExtDBAccess.InAppendMode = appendMode;
			}
			else
			{
				LogUtil.Log("ExtDataService: Failed to open db during Initialize.", ELogPriority.Information);
				return false;
			}

			LogUtil.Log("ExtDataService: Initialization Completed.", ELogPriority.Information);
			return true;
		}

	}
}
