/*
 * Runs the backup-then-import workflow of the data transfer screen. PerformDataTransfer either
 * starts an archive of the open database through the backup service or goes straight to
 * ExecuteActualImport. When archiving, the database is closed and the import waits until
 * BackupOperationCompleted receives the service's result, reopens the file and starts the matching
 * transfer. ExecuteActualImport protects the work with a temporary file copy made by
 * MakeTemporaryCopy; after a failure RestoreDB moves that copy back over the database, and after
 * success ClearTemporaryBackup deletes it. The fields _FilePath and _TempBUFilePath carry the
 * database and copy paths between these steps. For research imports, ShowResearchImportWizard
 * prepares project defaults, summary texts and wizard pages before it shows a modal wizard.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using PROJECT = Fenvalix.Models.PROJECT;

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
		/// <summary>
		/// Reads the open database path into _FilePath, then either archives the database first or
		/// imports at once. When PerformPreImportBackup returns true, nothing more happens here,
		/// because the import is started later by BackupOperationCompleted. When it returns false,
		/// the transfer is abandoned and the database, which may have been closed for archiving, is
		/// reopened. With no database path, nothing is run.
		/// </summary>
		public void PerformDataTransfer(EDataTransferType dtType)
		{
			_FilePath = "";

			if (!string.IsNullOrEmpty(_DataService.GetDbPath()))
			{
				_FilePath = _DataService.GetDbPath() ?? "";
            }

            if (!string.IsNullOrEmpty(_FilePath))
			{
				if (DoBackup)
				{
					if (!PerformPreImportBackup(dtType))
					{
						TransferInProgress = false;
						//attempt to open the current database
						if (_DataService.SetupOpenExistingDatabase(_FilePath, false))
						{
							_DataService.OpenExistingDatabase();
						}
						
						return;
					}
				}
				else
				{
					ExecuteActualImport(dtType);
				}
			}
		}
        #region Backup
		
		/// <summary>
		/// Archives the database as a .clzbu file before an import. Returns true when the zip
		/// action was started or when the user chose to import without an archive; both cases end
		/// in a BackupSvcResultMessage for BackupOperationCompleted. Returns false when the import
		/// must not go ahead, and PerformDataTransfer then reopens the database.
		/// </summary>
		private bool PerformPreImportBackup(EDataTransferType dtType)
		{
			//DTM can be called only if a file is currently open, so don't need to test open for BU operation.

			_BUFolderPath = _ConfigService.GetOptions().BackupFolderPath;
			// An empty configured folder falls back to the default backup path.
			if (string.IsNullOrEmpty(_BUFolderPath))
			{
				_BUFolderPath = SystemInfo.DefaultFenvalixBackupPath(true);
			}
         	char sc = System.IO.Path.DirectorySeparatorChar;
			
			try
			{
				// This check runs while the database is still open; a missing file aborts the
				// import with a warning.
				if (!File.Exists(_FilePath))
				{
					_DialogService.ShowWarningMessage("The backup of the current database file could not be performed (file not found).  Import will be aborted.", "File not found", OwnerWindow);
					return false;
				}
				
				string filename = System.IO.Path.GetFileNameWithoutExtension(_FilePath);

				string BUfilename = filename;
				// datelen counts the characters added after the base file name. It ends up holding
				// the stamp length plus the extension length and is passed to CheckBackupCount
				// together with the base name. For example, if the stamped name is 11 characters
				// longer than the base, datelen becomes 11 + 6 = 17.
				int datelen = 0;

				if (_ConfigService.GetOptions().AppendDateToBUFilename)
				{
					BUfilename = _BackupService.StampFilename(filename);
					datelen = BUfilename.Length - filename.Length;
				}

				// The folder path is later joined to the file name by plain concatenation, so it
				// needs a trailing separator.
				if (!_BUFolderPath.EndsWith(sc.ToString()))
				{
					_BUFolderPath = _BUFolderPath + sc.ToString();
				}
				
				if (!Directory.Exists(_BUFolderPath))
				{
					// Declining leaves the database open and aborts the import.
					if (_DialogService.ShowYesNoMessage("The archive folder does not exist, create it?", "Archive Folder Does Not Exist",  MessageBoxButtonDefault.No, OwnerWindow))
					{
						System.IO.Directory.CreateDirectory(_BUFolderPath);
					}
					else
					{
						return false;
					}
				}

				LogUtil.Log("PreImport Backup requested for: ", _FilePath, ELogPriority.Information);

				BUfilename = BUfilename + ".clzbu";
				datelen += ".clzbu".Length;

				LogUtil.Log(string.Format("Backing up {0} to {1}   Folder: {2}", filename, BUfilename, _BUFolderPath), ELogPriority.Information);

				// From here on the database is closed. Every return path below relies on a later
				// reopen, either by BackupOperationCompleted or by PerformDataTransfer after a
				// false result.
				_DataService.CloseFenvalixDatabase(); //Close physical connection so file can be archived.

				// Loops until the file can be accessed. OK in the retry dialog re-checks the file;
				// Cancel leads to the prompt below, which always leaves the loop with a return.
				while (!DBUtils.CanAccessFile(_FilePath, out string pid))
				{
					//Show dialog to let user select Retry or Continue connection counter
					if (_DialogService.ShowRetrySkipBackupMessage(
						$"The data file appears to be in use by another instance of Fenvalix or another program.  To continue with archiving, close the other program and select OK. Otherwise, select Cancel to skip archiving the file.", "Backup File in Use", OwnerWindow))
						continue;
					
						if (_DialogService.ShowYesNoMessage($"Continue to import the external data without first making an archived copy?", "Import Without Archiving", MessageBoxButtonDefault.No, OwnerWindow))
						{
							EBackupSvcOperation oType;

							// The skipped archive is reported with the same operation type a real
							// zip would use, so BackupOperationCompleted picks the same import
							// path.
							switch (dtType)
							{
								case EDataTransferType.Full: oType = EBackupSvcOperation.FullImportBackup;
									break;
								case EDataTransferType.Partial: oType = EBackupSvcOperation.PartialImportBackup;
									break;
								case EDataTransferType.Import: oType = EBackupSvcOperation.ImportBackup;
									break;
								// An unknown transfer type returns false with the database closed,
								// which makes the caller reopen it.
								default: return false;
							}
							
							// Posted at Input priority rather than sent directly, so the success
							// message, with an empty result path, is handled only after this
							// method and PerformDataTransfer have returned.
							Application.Current.Dispatcher.InvokeAsync(
								() =>
								{
									DevExpress.Mvvm.Messenger.Default.Send(new BackupSvcResultMessage
									{
										Exception = null,
										IsSuccessful = true,
										OperationType = oType,
										ResultingFilePath = ""
									});
								}, DispatcherPriority.Input);

							// DoBackup is cleared both when the user continues and when the import
							// is abandoned.
							DoBackup = false;
							return true;
						}

						DoBackup = false;
						return false;
				}

				// Passes the configured maximum, the folder, the base name, the suffix length and
				// the extension to the backup service before a new archive is added.
				_BackupService.CheckBackupCount(_ConfigService.GetOptions().MaxBackups, _BUFolderPath, filename, datelen, ".clzbu");

				Messenger.Default.Send(new UserMessage() { Message = "Making archive copy of database." });
				
				// Only these three types start a zip. SetBackupFromTools(false) is undone in
				// BackupOperationCompleted or in the catch below.
				switch (dtType)
				{
					case EDataTransferType.Full: 
						_BackupService.SetBackupFromTools(false);
						_BackupService.StartZipAction(_FilePath, _BUFolderPath + BUfilename, EBackupSvcOperation.FullImportBackup);
						break;
					case EDataTransferType.Partial:
						_BackupService.SetBackupFromTools(false);
						_BackupService.StartZipAction(_FilePath, _BUFolderPath + BUfilename, EBackupSvcOperation.PartialImportBackup);
						break;
					case EDataTransferType.Import:
						_BackupService.SetBackupFromTools(false);
						_BackupService.StartZipAction(_FilePath, _BUFolderPath + BUfilename, EBackupSvcOperation.ImportBackup);
						break;
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred during the backup operation.  Import will be aborted.", "Contact Fenvalix support.", ex, true, OwnerWindow);
				// Restores the flag that the switch above may already have changed.
				_BackupService.SetBackupFromTools(true);
				TransferInProgress = false;
				return false;
			}

			return true;
		}
		
		/// <summary>
		/// Handles the backup service result. On success it reopens the database closed for
		/// archiving and then runs the matching import. If the database cannot be made ready, it
		/// returns the UI to the landing screen and closes the transfer screen. A failed result
		/// restores the "from tools" flag, reopens the database and ends the transfer.
		/// </summary>
		private void BackupOperationCompleted(BackupSvcResultMessage obj)
		{
			string logMsg = @"DTM.BackupOperationCompleted: {0}  {1}  ";
			LogUtil.Log(string.Format(logMsg, obj.OperationType.ToString(), obj.IsSuccessful.ToString()), ELogPriority.Information);

			// Reset before the success check, so the flag is restored for either outcome.
			_BackupService.SetBackupFromTools(true);
			
			if (obj.IsSuccessful)
			{
				// The database was closed before zipping, so _FilePath is reopened before the
				// readiness check.
				if (_DataService.SetupOpenExistingDatabase(_FilePath, false))
				{
					_DataService.OpenExistingDatabase();
				}

				if (_DataService.FenvalixDBReady())
				{
					// Maps each backup operation back to its transfer type; any other operation
					// type returns without importing.
					switch (obj.OperationType)
					{
						case EBackupSvcOperation.FullImportBackup:
							ExecuteActualImport(EDataTransferType.Full);
							break;
						case EBackupSvcOperation.ImportBackup:
							ExecuteActualImport(EDataTransferType.Import);
							break;
						case EBackupSvcOperation.PartialImportBackup:
							ExecuteActualImport(EDataTransferType.Partial);
							break;
						default:
							break;
					}

					return;
				}

				// Switching to the home screen is queued on the dispatcher, so it runs after the
				// close message below has been sent.
				Application.Current.Dispatcher.InvokeAsync(
					() =>
					{
						SwitchPanels();
					}, DispatcherPriority.Input);

				Messenger.Default.Send("CLOSE DTM SCREEN");	//this tells MainWindow to close - perhaps unnecessary.
			}
			else
			{
				TransferInProgress = false;
				//attempt to open the current database
				if (_DataService.SetupOpenExistingDatabase(_FilePath, false))
				{
					_DataService.OpenExistingDatabase();
				}
			}
		}
		
		private void SwitchPanels()
		{
			// Requests the home screen with the status list as the previous list type; used when
			// no database could be reopened after a backup.
			ScreenChangeMessage scMess = new ScreenChangeMessage() { OldValue = EClzScreenTypes.Home, NewValue = EClzScreenTypes.Home, OldListType = EListControlTypes.status, ForceView =  0};
			
			LogUtil.Log($"SCREEN CHANGE to {scMess.NewValue.ToString()} due to no open database", ELogPriority.Information);
			Messenger.Default.Send(scMess);
		}		
		#endregion

		#region X-Fer
		
        /// <summary>
        /// Runs the transfer against the open database, protected by a temporary file copy.
        /// forceError, or an exception after the copy was made, marks a failed transfer: the temporary
        /// copy then replaces the database file. Otherwise the copy is deleted. TransferInProgress is
        /// always cleared at the end, even after an exception.
        /// </summary>
        private void ExecuteActualImport(EDataTransferType dtType)
		{
			// Declared outside the try so the general catch knows whether a restore is possible.
			bool tempCopyMade = false;
			try
			{
				InitConflictProperties(false);

				bool forceError = false;
				string msg = "";
				string title = "";

				int warningCt = 0;
				int errorCt = 0;

				// When the copy fails, no transfer runs and no completion dialog is shown, but the
				// code below still ends the transfer log, clears the temporary path and records
				// the activity.
				tempCopyMade = MakeTemporaryCopy(_FilePath);
				if (tempCopyMade)
				{
					LogUtil.SetupXferLog(_DataService.GetDbPath(), OtherFilename, dtType);
					//do transfer here
					
					//Alert user to start of import operation in the status bar		
					switch (dtType)
					{
						case EDataTransferType.Partial: 
							LogUtil.Log("Beginning merge of selected items into Fenvalix", ELogPriority.Information);
							Messenger.Default.Send(new UserMessage() { Message = "Beginning merge of selected items into Fenvalix" });
							Mouse.OverrideCursor = Cursors.Wait;
							
							// The busy indicator is raised only for more than 200 selected items;
							// 200 or fewer run with just the wait cursor.
							if (_selectedOtherGridItems.Count > 200)
							{
								Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = true, Header = "Merge of selected items in progress.", ForMainWindow = false });
							}

							// On failure, the external link model's changes are rejected, and
							// forceError makes the file restore run after the dialog.
							if (_ExtDataService.FenvalixToFenvalixPartialMerge(_rules, _selectedOtherGridItems))
							{
								//Refresh visible data for FenvalixGrid - we want to pick up modifications to OME only from the merge
								FenvalixGridItemsSet = _ExtDataService.GetCurrentFenvalixDataService().GetDTMGridSync(_rootRecordType, _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID, _otherType, false);

								msg = "The data transfer was successfully completed.";
								title = "Data Transfer Completed";
							}
							else
							{
								msg = "The data transfer failed.  The original file will be restored.";
								title = "Data Transfer Completed";
								forceError = true;
								_ExtDataService?.GetExternalLinkModelVM().RejectChanges();
							}
							Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = false });
							Mouse.OverrideCursor = null;
							break;
						case EDataTransferType.Full: 
							LogUtil.Log("Beginning full merge of Fenvalix databases", ELogPriority.Information);
							Messenger.Default.Send(new UserMessage() { Message = "Beginning full merge of Fenvalix databases" });
							Mouse.OverrideCursor = Cursors.Wait;
							Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = true, Header = "Merge in progress.", ForMainWindow = false });

							// A full merge always shows the busy indicator; on success the grid is
							// refreshed with the same query as after a partial merge.
							if (_ExtDataService.FenvalixToFenvalixFullMerge())
							{
								msg = "The data transfer was successfully completed.";
								title = "Data Transfer Completed";

								//Refresh visible data for FenvalixGrid - we want to pick up modifications to OME only from the merge
								FenvalixGridItemsSet = _ExtDataService.GetCurrentFenvalixDataService().GetDTMGridSync(_rootRecordType, _ExtDataService.GetExternalLinkModelVM().ExternalFile.SYNCFILEID, _otherType, false);
							}
							else
							{
								msg = "The data transfer failed.  The original file will be restored.";
								title = "Data Transfer Completed";
								forceError = true;
								_ExtDataService?.GetExternalLinkModelVM().RejectChanges();
							}
							Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = false });
							Mouse.OverrideCursor = null;
							break;
						case EDataTransferType.Import: 
							LogUtil.Log("Beginning import of data from external file", ELogPriority.Information);
							Messenger.Default.Send(new UserMessage() { Message = "Beginning import of data from external file" });
							Messenger.Default.Send(new BusyIndicatorStatusMessage() { ForMainWindow = false, IsBusy = true, Header = "Preparing for import..." });

							// The busy indicator is cleared right after setup and before any
							// wizard is shown; the wait cursor is set again only once the import
							// itself starts.
							_ResearchImportParams = _ExtDataService.SetupImportFromExternal(_rules, _selectedOtherGridItems);

							Messenger.Default.Send(new BusyIndicatorStatusMessage() { ForMainWindow = false, IsBusy = false, Header = "" });
							Mouse.OverrideCursor = null;

							// The wizard is shown only when setup returned parameters that ask for
							// research planning. Cancelling it is not an error: forceError stays
							// false, so the temporary copy is deleted rather than restored. A null
							// result skips the wizard and is passed on to DoImportFromExternal.
							if (_ResearchImportParams is {DoResearchPlanning: true} && !ShowResearchImportWizard())
							{
								//In this case, the wizard was overriden or failed
								Messenger.Default.Send(new TransferStatusMessage() { ActionText = "", BarValue = -1, IsVisible = false});
								msg = "The data import was cancelled.";
								title = "Data Transfer Cancelled";
							}
							else
							{
								Mouse.OverrideCursor = Cursors.Wait;

								if (_ExtDataService != null && _ExtDataService.DoImportFromExternal(_rules, _ResearchImportParams))
								{
									ResetFenvalixGridData();
									ResetOtherGridData(true);
									MarkLinkedInOther(""); //Call to call code that will cause linked items to be labeled.
									
									// Assigning null and then the same collection makes the setter
									// run with a changed value, so the grid sees a new value even
									// though the reference is the same.
									var tempOtherGridItems = OtherGridItemsSet;

									OtherGridItemsSet = null;
									OtherGridItemsSet = tempOtherGridItems;

									InvalidateCommands();

									Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = false });
									Mouse.OverrideCursor = null;
								}
								else
								{
									Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = false });
									Mouse.OverrideCursor = null;
									forceError = true;
									_ExtDataService?.GetExternalLinkModelVM().RejectChanges();
								}

								// Cleared whether or not the import succeeded.
								SelectedOtherGridItems.Clear();

								if (_ExtDataService != null)
								{
									warningCt = _ExtDataService.GetWarningCount();
									errorCt = _ExtDataService.GetErrorCount();

									// Errors take precedence over warnings in the message; for
									// example, 2 errors and 5 warnings give "2 errors and 5
									// warnings were recorded during the import operation." The
									// title is set only when both counts are zero, because the
									// counted case uses a different dialog.
									if (errorCt > 0)
									{
										msg = $"{errorCt.ToString()} errors and {warningCt.ToString()} warnings were recorded during the import operation.";
									}
									else if (warningCt > 0)
									{
										msg = $"{warningCt.ToString()} warnings were recorded during the import operation.";
									}
									else
									{
										msg = "The data import was successfully completed.";
										title = "Data Transfer Completed";
									}
								}
							}
							
							break;
					}

					// The counts are filled only by the Import branch, so partial and full merges
					// always end with the info dialog.
					if (errorCt > 0 || warningCt > 0)
					{
						//if warning or errors, turn on errors flag and show message in all cases (else log will be huge!)
						_DialogService.ShowImpExpCompletionMessage(msg, "View the log file for more specific information.  For assistance, contact Fenvalix support.", "", true);
					}
					else
					{
						_DialogService.ShowInfoMessage(msg, title);
					}
				}

				Mouse.OverrideCursor = null;

				LogUtil.EndXLog("");

				// Cleared before restoring or deleting, so if a later step such as AddActivity
				// throws, the general catch does not restore again over the finished result.
				tempCopyMade = false;
				if (forceError)
				{
					if (RestoreDB())
					{
						_DialogService.ShowInfoMessage("The original database has been restored.", "Data Transfer Failed");
					}
				}
				else
				{
					ClearTemporaryBackup();
				}
				
				//add the activity log entry
				_DataService.AddActivity(EActivityAction.Imported, Path.GetFileName(OtherFilename), OtherFileType);
			}
			catch (AbortDTMException adtmex)
			{
				// An abort skips the restore, and execution continues to the TransferInProgress
				// reset below.
				Mouse.OverrideCursor = null;
				Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = false });
				_DialogService.ShowWarningMessage(adtmex.Message, "Operation aborted", OwnerWindow);
				//After this catch block exits, continues as if the operation is complete.  This is in case it is triggered by a possible invalid file, but where it doesn't warrant leaving the transfer mode.
			}
			catch (Exception ex)
			{
				Mouse.OverrideCursor = null;
				Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = false });
				LogUtil.Log(string.Format(@"DTM: Error during execution of data transfer or import ({0})", dtType.ToString()), ELogPriority.Information);
				LogUtil.LogException(ex);

				_DialogService.ShowExceptionMessage("An error occurred while executing the data import operation.", "Contact Fenvalix Support", ex, true);

				// Restores only if the copy was made and the flag had not yet been cleared above.
				if (tempCopyMade && RestoreDB())
				{
					_DialogService.ShowInfoMessage("The original database has been restored.", "Data Transfer Failed");
				}
			}

			TransferInProgress = false;
		}
		
		/// <summary>
		/// Copies the database file to the program data folder under its full file name plus
		/// .RTempCopyBU, so "a.b" becomes "a.b.RTempCopyBU". The folder path and the file name are
		/// joined by concatenation. Any earlier copy at that path is deleted first. When any step
		/// throws, the error is logged and shown and the method returns false; _TempBUFilePath then
		/// holds either the target path or an empty string.
		/// </summary>
		public bool MakeTemporaryCopy(string currentFilePath)
		{
			try
			{
				Messenger.Default.Send(new UserMessage() { Message = "Making temporary backup copy of Fenvalix database." });
				
				//zero out old value
				_TempBUFilePath = "";

				var defDataFolderPath = SystemInfo.FenvalixProgDataPath(true);
				var filename = Path.GetFileName(currentFilePath);

				_TempBUFilePath = defDataFolderPath + filename + ".RTempCopyBU";
				//Overwrites existing file if present.
				if (File.Exists(_TempBUFilePath))
				{
					File.Delete(_TempBUFilePath);
				}

				File.Copy(currentFilePath, _TempBUFilePath);

				return true;
			}
			catch (Exception ex)
			{
				string logMsg = @"DTM.MakeTemporaryCopy: {0}  {1}  ";
				LogUtil.Log(string.Format(logMsg, currentFilePath, _TempBUFilePath), ELogPriority.Information);

				_DialogService.ShowExceptionMessage("An error occurred while creating the temporary backup database copy.", "Contact Fenvalix Support", ex, true);
				return false;
			}
		}

		/// <summary>
		/// Puts the temporary copy back in place of the database file and reopens it. Returns false
		/// without any message when either path is empty. When both files exist, the database is
		/// closed first so its file can be deleted; when only the copy exists, it is moved into
		/// place. In both cases the copy is moved, not copied, so it is gone afterwards. Exceptions
		/// are logged and shown, and the method returns false.
		/// </summary>
		public bool RestoreDB()
		{
			bool success = false;

			try
			{
				if (!string.IsNullOrEmpty(_TempBUFilePath) && !string.IsNullOrEmpty(_FilePath))
				{
					success = false;
					if (File.Exists(_FilePath) && File.Exists(_TempBUFilePath))
					{
						if(_DataService.FenvalixDBReady())
						{ 
							_DataService.CloseFenvalixDatabase();	//forces disconnection so restore can occur
						}

						File.Delete(_FilePath);
						File.Move(_TempBUFilePath, _FilePath);
						success = true;
					}
					else if (File.Exists(_TempBUFilePath))
					{
						File.Move(_TempBUFilePath, _FilePath);
						success = true;
					}
					else
					{
						_DialogService.ShowErrorMessage("Temporary backup file could not be located.", "File Restoration Aborted");
					}

					//Reopen the same file.
					if (File.Exists(_FilePath))
					{
						if (_DataService.SetupOpenExistingDatabase(_FilePath, false))
						{
							_DataService.OpenExistingDatabase();
						}
					}
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred during the file recovery operation.", "Contact Fenvalix support.", ex.Message, true);
				
				Messenger.Default.Send(new UserMessage() { Message = "Restore failed." });

				success = false;
			}

			return success;
		}

		/// <summary>
		/// Always refuses to abort: it shows the alert and returns false.
		/// </summary>
		public bool CanAbortTransfer()
		{
			_DialogService.ShowAlertMessage("A transfer operation is in progress. Please wait to close.", "Transfer in Progress");

			return false; //Can't abort due to a running background task.
		}

		/// <summary>
		/// Deletes the temporary copy if it is still on disk and empties _TempBUFilePath. Errors
		/// are logged and shown but not rethrown, and the path is then left unchanged.
		/// </summary>
		public void ClearTemporaryBackup()
		{
			try
			{
				if (!string.IsNullOrEmpty(_TempBUFilePath))
				{
					if (File.Exists(_TempBUFilePath))
					{
						File.Delete(_TempBUFilePath);
					}

					_TempBUFilePath = "";
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred while cleaning up the temporary backup.", "Contact Fenvalix support.", ex.Message, true); ;
			}
		}

		/// <summary>
		/// Fills the project, option and count-text properties, builds the pages, then shows the
		/// wizard as a modal dialog owned by the main window. Returns true only when the wizard
		/// reports FinishOK. Otherwise _ResearchImportParams is set to null, which
		/// ExecuteActualImport reads as a cancelled import.
		/// </summary>
		public bool ShowResearchImportWizard()
		{
			string lastPName = _DataService.GetLastProjectName();	//set this as default project
			SelectedProject = null;	//for now, reset the property to work with multi-project feature

			_ResearchImportParams.ProjectList = _DataService.ProjectNameList(false);

			// An empty project list clears the default name, so a new project is assumed.
			if (ProjectList == null || ProjectList.Count == 0)
			{
				lastPName = string.Empty;	//in the case of no projects, new name must be used or user should be warned they can continue but cannot proceed to create objectives/tasks.
			}

			SetupPages();
			// CreateNewProject is true while InitResearchFieldDefaults runs. It is then set from
			// the last project name, and ends up true only when that name is empty.
			CreateNewProject = true;	//assume new project is needed - reset when existing project is chosen
			InitResearchFieldDefaults();
			CreateNewProject = string.IsNullOrEmpty(lastPName);

			if (!string.IsNullOrEmpty(lastPName))
			{
				// Names are compared ignoring case; if several match, the last one in the list is
				// selected.
				foreach (IndexedNameListItem prj in _ResearchImportParams.ProjectList)
				{
					if (string.Compare(prj.Name, lastPName, true) == 0)
					{
						SelectedProject = prj;
					}
				}
			}

			// These two wizard options start from the saved configuration.
			OnlyCreateObjectivesUndocumentedSource = _ConfigService.GetOptions().CreateObjUndocumentedSource;
			UseExistingObjectives = _ConfigService.GetOptions().UseExistingObjectives;

			_SourceListRuleChanged = false;
			string entityType = "";
			// The selection count picks singular or plural wording; for example, 3 sources give
			// "You have selected 3 sources for import." A root type not listed below leaves
			// entityType empty and LinkedCountText unchanged.
			int selCount = _ResearchImportParams.SelectedCount;

			switch (RootRecordType)
			{
				case ESyncType.Subject:
					//Subject
					if (selCount == 1)
					{
						entityType = "subject";
					}
					else
					{
						entityType = "subjects";
					}

					LinkedCountText = $"These subjects have information citing {_ResearchImportParams.SourceCount} sources.";
					break;

				case ESyncType.Source:
					//Source
					if (selCount == 1)
					{
						entityType = "source";
					}
					else
					{
						entityType = "sources";
					}

					LinkedCountText = $"These sources were cited by information in {_ResearchImportParams.SubjectCount} subjects.";
					break;

				case ESyncType.Repository:
					//Repository
					if (selCount == 1)
					{
						entityType = "repository";
					}
					else
					{
						entityType = "repositories";
					}

					LinkedCountText = $"";
					break;
			}

			SelectedCountText = $"You have selected {selCount.ToString()} {entityType} for import.";

			ResearchImportWizardView wizardView = new ResearchImportWizardView() {Owner = Application.Current.MainWindow};
			
			// Raised before ShowDialog so the wizard's bindings read the values set above when it
			// opens.
			RaisePropertyChanged("SelectedProject");
			RaisePropertyChanged("SourceList");	
			RaisePropertyChanged("SelectedSources");
			RaisePropertyChanged("EnableNext");
			RaisePropertyChanged("EnableFinish");
			
			LogUtil.Log(@"Opening Research Import Wizard.", ELogPriority.Information);
		
			wizardView.ShowDialog();

			if (wizardView.FinishOK)
			{
				LogUtil.Log(@"Wizard closed, OK", ELogPriority.Information);
			}
			else
			{
				//reset flag so ResearchOpName will be reset at beginning of operation.
				_SelectAllItemsFlag = null;
				_ResearchImportParams = null;
				LogUtil.Log(@"Wizard closed: Failed or Cancelled", ELogPriority.Information);
			}

			wizardView.Owner = null;
			wizardView.Close();

			//Linked cached list that was used here was already updated at this point.

			return _ResearchImportParams != null;
		}

		/// <summary>
		/// Builds the same four pages, Project, Objective, Task and Finish, for subject, source and
		/// repository roots and keeps them in rspm1 to rspm4. For any other root type it returns
		/// after creating an empty Pages collection and raises no change notifications.
		/// </summary>
		private void SetupPages()
		{
			Pages = new ObservableCollection<ResearchImportPageModel>();

			switch (RootRecordType)
			{
				case ESyncType.Subject:
					rspm1 = new ResearchImportPageModel() { Title = "Project", PanelControl = new RIWizPage1(), PageNo = 1 };
					Pages.Add(rspm1);
					rspm2 = new ResearchImportPageModel() { Title = "Objective", PanelControl = new RIWizPage2(), PageNo = 2 };
					Pages.Add(rspm2);
					rspm3 = new ResearchImportPageModel() { Title = "Task", PanelControl = new RIWizPage3(), PageNo = 3 };
					Pages.Add(rspm3);
					rspm4 = new ResearchImportPageModel() { Title = "Finish", PanelControl = new RIWizPage4(), PageNo = 4 };
					Pages.Add(rspm4);
					break;
				case ESyncType.Source:
					rspm1 = new ResearchImportPageModel() { Title = "Project", PanelControl = new RIWizPage1(), PageNo = 1 };
					Pages.Add(rspm1);
					rspm2 = new ResearchImportPageModel() { Title = "Objective", PanelControl = new RIWizPage2(), PageNo = 2 };
					Pages.Add(rspm2);
					rspm3 = new ResearchImportPageModel() { Title = "Task", PanelControl = new RIWizPage3(), PageNo = 3 };
					Pages.Add(rspm3);
					rspm4 = new ResearchImportPageModel() { Title = "Finish", PanelControl = new RIWizPage4(), PageNo = 4 };
					Pages.Add(rspm4);
					break;
				case ESyncType.Repository:
					rspm1 = new ResearchImportPageModel() { Title = "Project", PanelControl = new RIWizPage1(), PageNo = 1 };
					Pages.Add(rspm1);
					rspm2 = new ResearchImportPageModel() { Title = "Objective", PanelControl = new RIWizPage2(), PageNo = 2 };
					Pages.Add(rspm2);
					rspm3 = new ResearchImportPageModel() { Title = "Task", PanelControl = new RIWizPage3(), PageNo = 3 };
					Pages.Add(rspm3);
					rspm4 = new ResearchImportPageModel() { Title = "Finish", PanelControl = new RIWizPage4(), PageNo = 4 };
					Pages.Add(rspm4);
					break;
				default: return;
			}

			SelectedProject = null;	//for now, reset the property to work with multi-project feature

			RaisePropertyChanged("Pages");
			RaisePropertyChanged("SelectedProject");
		}
		#region UI Display functions

		/// <summary>
		/// _SelectAllItemsFlag has three states: null means select-all has not been requested, true
		/// means it is pending, and false means it was consumed. Only null turns into true here, so
		/// once DoSelectAllItems has consumed the flag, this method cannot re-enable it until the
		/// flag is reset to null when the wizard is cancelled.
		/// </summary>
		public void SelectAllItems()
		{
			//Set flag so the name option will produce a unique indication of what the user selected.
			if (!_SelectAllItemsFlag.HasValue)
			{
				_SelectAllItemsFlag = true;
			}

			base.RaisePropertyChanged("SourceList");
		}

		/// <summary>
		/// Returns true once for a null or true flag and then stores false. For example, starting
		/// from null, SelectAllItems sets true, DoSelectAllItems returns true and stores false, a
		/// later SelectAllItems keeps false, and DoSelectAllItems then returns false.
		/// </summary>
		public bool DoSelectAllItems()
		{
			if (_SelectAllItemsFlag.GetValueOrDefault(true))
			{
				_SelectAllItemsFlag = false;	//so next call returns false
				return true;
			}

			return false;
		}

		/// <summary>
		/// Rebuilds the research sources list only after a rule change, then requests select-all,
		/// which takes effect only if the flag is still null.
		/// </summary>
		public void UpdateSourceResearchList()
		{
			if (_SourceListRuleChanged)
			{
				//only update if rule(s) have changed.
				_ExtDataService.UpdateResearchSourcesList(_ResearchImportParams.SourceList);

				SelectAllItems(); //update the source list to select all
				_SourceListRuleChanged = false;
			}
		}

		/// <summary>
		/// Overwrites any edits in the project fields with the stored values of the project that
		/// has this ID.
		/// </summary>
		private void ResetProjectFields(long selectedID)
		{
			PROJECT prj = _DataService.GetFenvalixEntity<PROJECT>(selectedID);

			ProjectTitle = prj.TITLE;
			ProjectComment = prj.COMMENTS;
			ProjectPurpose = prj.PURPOSE;
			ProjectDescription = prj.DESCRIPTION;
		}
		#endregion
		
		/// <summary>
		/// Builds the Finish page summary. The loop finds the selected source with the most links,
		/// and ties keep the first one because the comparison is strict; for example, link counts
		/// 3, 7 and 7 give a max of 7 and the name of the first source with 7. Each entry must be a
		/// boxed long key of XferDict, and a null entry is looked up as ID 0.
		/// </summary>
		private void ResetFinalCountText()
		{
			string maxName = "";
			int max = 0;

			if (SelectedSources != null)
			{
				foreach (object obj in SelectedSources)
				{
					long ID = (long)(obj ?? 0L);
					List<TLinkModel> linkList = _ResearchImportParams.SourceTransfers.XferDict[ID].Links;

					if (linkList.Count > max)
					{
						max = linkList.Count;
						maxName = _ResearchImportParams.SourceTransfers.XferDict[ID].SourceName;
					}
				}
			}

			ProjectText = $"Research objectives and tasks will be in project: {_ExtDataService.FillTokens(ProjectTitle, "")}";

			// The objective count comes from the parameters' SelectedSources, not from the
			// SelectedSources property iterated above. A null list is replaced by an empty one, so
			// the count below becomes 0.
			_ResearchImportParams.SelectedSources ??= new List<object>();
			
			// With 0 sources, ObjectiveCountText keeps its previous value, and the warning below
			// is set instead.
			if (_ResearchImportParams.SelectedSources.Count == 1)
			{
				ObjectiveCountText = $"{_ResearchImportParams.SelectedSources.Count} research objective will be created with a search task.";
			}
			else if (_ResearchImportParams.SelectedSources.Count > 1)
			{
				ObjectiveCountText = $"{_ResearchImportParams.SelectedSources.Count} research objectives will be created, each with a search task.";
			}

			if (max > 0)
			{
				SubjectText = $"The maximum number of subjects targeted by an objective is {max}, \r\nassociated with source '{maxName}'.";
			}
			else
			{
				SubjectText = "";
			}

			if (_ResearchImportParams.SelectedSources.Count == 0)
			{
				WarningText6 = "No research planning items will be added. (No sources were selected to be included.)";
			}
			else
			{
				WarningText6 = "";
			}
		}
        #endregion
    }
}
