using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Forms;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// View model for the backup, restore and compaction tools; the backup service runs the zip
	/// work and reports back through a BackupSvcResultMessage handled in BackupOperationCompleted.
	/// </summary>
	public class BackupViewModel : FenvalixPanelViewModel
	{
		IDataService _DataService;
		IFenvalixDialogService _DialogService;
		IConfigService _ConfigService;
		IBackupService _BackupService;

		string _FilePath;
		string _BUFolderPath;
		string _ArchiveFilePath;
		string _extractionFolderPath;
		/// <summary>
		/// Holds the renamed copy of the database during an overwriting restore; empty when no copy
		/// was made, and cleared at the start of each backup or restore.
		/// </summary>
		string _TempFilePath;
		/// <summary>
		/// Full path the archive entry will be extracted to; the failure handler uses it to put the
		/// renamed copy back.
		/// </summary>
		string _extractedDBPath;
		/// <summary>
		/// Set while a compaction waits for its backup's zip to finish, with the database that was
		/// open before it (empty when none was); BackupOperationCompleted compacts and reopens it.
		/// </summary>
		bool _compactAfterBackup;
		string _compactReopenPath;

		bool _openRecoveredDB = true;

		#region properties
		public DelegateCommand SelectFileCommand { get; set; }
		public DelegateCommand SelectArchiveFolderCommand { get; set; }
		public DelegateCommand PerformBackupCommand { get; set; }
		public DelegateCommand SelectArchiveFileCommand { get; set; }
		public DelegateCommand SelectExtractionFolderCommand { get; set; }
		public DelegateCommand PerformRestoreCommand { get; set; }
		public DelegateCommand PerformCompactionCommand { get; set; }


		public string FilePath
		{
			get { return _FilePath; }
			set
			{
				_FilePath = value;
				RaisePropertyChanged("FilePath");
			}
		}

		public string BUFolderPath
		{
			get { return _BUFolderPath; }
			set
			{
				_BUFolderPath = value;
				RaisePropertyChanged("BUFolderPath");
			}
		}

		public string ArchiveFilePath
		{
			get { return _ArchiveFilePath; }
			set
			{
				_ArchiveFilePath = value;
				RaisePropertyChanged("ArchiveFilePath");
			}
		}

		public string ExtractionFolderPath
		{
			get { return _extractionFolderPath; }
			set
			{
				_extractionFolderPath = value;
				RaisePropertyChanged("ExtractionFolderPath");
			}
		}

		public bool OpenRecoveredDB
		{
			get { return _openRecoveredDB; }
			set
			{
				_openRecoveredDB = value;
				RaisePropertyChanged("OpenRecoveredDB");
			}
		}
		#endregion
		public BackupViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IBackupService backupService)
		{
			_DataService = dataService;
			_DialogService = dialogService;
			_ConfigService = configService;
			_BackupService = backupService;

			SelectFileCommand = new DelegateCommand(ExecuteFileSelection, CanExecFileSelectCommand);
			SelectArchiveFolderCommand = new DelegateCommand(ExecuteArchiveFolderSelection, CanExecArchiveFolderCommand);
			PerformBackupCommand = new DelegateCommand(ExecuteBackupCommand, CanExecuteBackupCommand);

			// Registered before the paths are set, so results for every service operation arrive
			// here, including ones not started from this screen.
			Messenger.Default.Register<Common.BackupSvcResultMessage>(this, BackupOperationCompleted);

			//set the db path
			// set the default - if one is open, use it, if not, use the last one opened
			if (!string.IsNullOrEmpty(_DataService.GetDbPath()))
			{
				// Writes the backing fields directly, so no property change is raised while the
				// view model is still being built.
				_FilePath = _DataService.GetDbPath() ?? "";
			}
			else if (!string.IsNullOrEmpty(_ConfigService.GetOptions().LastDBPath))
			{
				_FilePath = _ConfigService.GetOptions().LastDBPath;
			}

			// An empty configured folder falls back to a default backup path; a configured one is
			// used as is, without checking it exists.
			_BUFolderPath = _ConfigService.GetOptions().BackupFolderPath;
			if (string.IsNullOrEmpty(_BUFolderPath))
			{
				//build a default path for the user
				_BUFolderPath = SystemInfo.DefaultFenvalixBackupPath(true);
			}

			//restore
			SelectArchiveFileCommand = new DelegateCommand(ExecuteArchiveFileSelection, CanExecArchiveFileSelectCommand);
			SelectExtractionFolderCommand = new DelegateCommand(ExecuteExtractionFolderSelection, CanExecExtractionFolderCommand);
			PerformRestoreCommand = new DelegateCommand(ExecuteRestoreCommand, CanExecuteRestoreCommand);
			
			_ArchiveFilePath = "";

			if (!string.IsNullOrEmpty(_DataService.GetDbPath()))
			{
				// Restore defaults to the folder of the open database, then of the last opened
				// one; with neither, the restore command stays disabled until a folder is chosen.
				_extractionFolderPath = Path.GetDirectoryName(_DataService.GetDbPath());
			}
			else if (!string.IsNullOrEmpty(_ConfigService.GetOptions().LastDBPath))
			{
				_extractionFolderPath = Path.GetDirectoryName(_ConfigService.GetOptions().LastDBPath);
			}
			else
			{
				_extractionFolderPath = "";
			}

            //compaction command
            PerformCompactionCommand = new DelegateCommand(ExecuteCompactionCommand, CanExecuteCompactionCommand);
        }

        #region backup/zip

        /// <summary>
        /// message handler when back/unzip service completes and posts the result
        /// </summary>
        /// <param name="obj"></param>
        private void BackupOperationCompleted(BackupSvcResultMessage obj)
		{
			// Existence checks need no follow-up here and must not reset the database status
			// below.
			if (obj.OperationType == EBackupSvcOperation.None)
			{
				//do nothing with this type
				return;
			}

			try
			{
				if (obj.IsSuccessful)
				{
					// Marks the last opened database path, not FilePath, whenever any operation
					// succeeds.
					_DataService.SetDatabaseStatus(_ConfigService.GetOptions().LastDBPath, false);
				}

				switch (obj.OperationType)
				{
					case EBackupSvcOperation.ZipWithDOWN:
					case EBackupSvcOperation.ZipWithUpDown:
						if (obj.IsSuccessful)
						{
							Messenger.Default.Send(new UserMessage() { Message = "Backup completed successfully." });
							LogUtil.Log("Backup completed successfully.");
						}
						else
						{
							if (obj.Exception != null)
							{
								LogUtil.LogException(obj.Exception);

								// Matches on the exception text, so a differently worded sharing
								// error falls through to the generic exception dialog.
								if (obj.Exception.Message.Contains("used by another process"))
								{
									_DialogService.ShowErrorMessage("Backup could not be completed.  File in use by another program or another instance of Fenvalix.", "Backup Failure", null);
								}
								else
								{
									_DialogService.ShowExceptionMessage("An error occurred while attempting the backup operation.", "Contact Fenvalix Support", obj.Exception.Message, true, null);
								}

								//notify the user of fail
								Messenger.Default.Send(new UserMessage() { Message = "Backup failed." });
							}
							else
							{
								// A failure with no exception is treated as a user cancellation.
								Messenger.Default.Send(new UserMessage() { Message = "Backup cancelled by user." });
								LogUtil.Log("Backup cancelled by user.");
							}
						}

						//handle open of db after up/down operation
						if (obj.OperationType == EBackupSvcOperation.ZipWithUpDown)
						{
							// Only the up/down variant closed the database before zipping, so only
							// it reopens, and it does so whether or not the backup succeeded.
							if (_DataService.SetupOpenExistingDatabase(FilePath, false))
							{
								_DataService.OpenExistingDatabase();
							}
						}

						//a compaction waits until its backup's zip has finished reading the file
						if (_compactAfterBackup && obj.OperationType == EBackupSvcOperation.ZipWithDOWN)
						{
							_compactAfterBackup = false;
							if (obj.IsSuccessful)
							{
								LogUtil.Log("Performing d/b Compaction and Analysis");

								//then do the actual compaction
								_DataService.CompactDB(_FilePath);

								LogUtil.Log("Compaction completed");

								//notify the user of completion
								Messenger.Default.Send(new UserMessage() { Message = "Database backup with compaction completed successfully." });
							}

							//then open db if it was open before the compaction operation
							if (!string.IsNullOrEmpty(_compactReopenPath) && _DataService.SetupOpenExistingDatabase(_compactReopenPath, false))
							{
								_DataService.OpenExistingDatabase();
							}
						}
						break;
					case EBackupSvcOperation.Recovery:  //restore
						if (obj.IsSuccessful)
						{
							//notify the user of completion
							Messenger.Default.Send(new UserMessage() { Message = "Database recovery completed successfully." });

							//if operation successful, remove temp file if it exists
							if (File.Exists(obj.ResultingFilePath))
							{
								// The renamed copy is only removed once the extracted file is
								// confirmed to exist.
								if (File.Exists(_TempFilePath))
								{
									File.Delete(_TempFilePath);
								}

								if (OpenRecoveredDB && !string.IsNullOrEmpty(obj.ResultingFilePath))
								{
									//post message and open the file thru here
									System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
									{
										Messenger.Default.Send(new OpenDBMessage() { DBPath = obj.ResultingFilePath });
									},
									System.Windows.Threading.DispatcherPriority.Input);
								}
							}
						}
						else
						{
							//restore it so its still where it was
							bool restored = false;
							if (!string.IsNullOrEmpty(_TempFilePath))
							{
								restored = false;
								// Puts the renamed copy back under the original name, deleting any
								// partial extract first, since File.Move fails when the target
								// exists.
								if (File.Exists(_extractedDBPath) && File.Exists(_TempFilePath))
								{
									File.Delete(_extractedDBPath);
									File.Move(_TempFilePath, _extractedDBPath);
									restored = true;
								}
								else if (File.Exists(_TempFilePath))
								{
									File.Move(_TempFilePath, _extractedDBPath);
									restored = true;
								}
							}

							if (obj.Exception != null)
							{
								LogUtil.LogException(obj.Exception);
								LogUtil.Log("Original file restored: {0}", restored.ToString());
								_DialogService.ShowExceptionMessage("An error occurred while extracting the file from the archive.", "Contact Fenvalix Support.", obj.Exception.Message, true, null);
							}

							//notify the user of problem
							Messenger.Default.Send(new UserMessage() { Message = "Database recovery failed." });
						}
						break;
				}
				

			}
			catch (System.Exception ex)
			{
				// Post-processing failures are logged with the operation and result, not rethrown.
				LogUtil.Log($"BackupVM.BackupOperationCompleted: {obj.OperationType.ToString()}  {obj.IsSuccessful.ToString()}  ");
				_DialogService.ShowExceptionMessage("An error occurred during post-backup/recovery operations.", "Contact Fenvalix Support", ex, true, null);
			}
		}

		/// <summary>
		/// verify existence of required info to perform command
		/// </summary>
		/// <returns></returns>
		private bool CanExecFileSelectCommand()
		{
			return true;
		}

		/// <summary>
		/// use file open dialog to get the file name of the d/b to be backed up
		/// </summary>
		private void ExecuteFileSelection()
		{
			Microsoft.Win32.OpenFileDialog txmlDialog =
				new Microsoft.Win32.OpenFileDialog();

			txmlDialog.DefaultExt = ".clz";
			txmlDialog.Filter = "Fenvalix databases (.clz)|*.clz";

			txmlDialog.FileName = _FilePath;
			if (!string.IsNullOrEmpty(_FilePath))
			{
				txmlDialog.InitialDirectory = Path.GetDirectoryName(_FilePath);
			}

			txmlDialog.Title = "Select file to backup";

			if (txmlDialog.ShowDialog() == true)
			{
				FilePath = txmlDialog.FileName;
			}
		}

		/// <summary>
		/// verify existence of required info to perform command
		/// </summary>
		/// <returns></returns>
		private bool CanExecArchiveFolderCommand()
		{
			return true;
		}

		/// <summary>
		/// uses folder browser control to select the folder where the backup file will be placed
		/// </summary>
		private void ExecuteArchiveFolderSelection()
		{
			//set the private variable so the backup service uses the right default folder when prompting to create it
			_BackupService.SetBackupFromTools(true);

			using (FolderBrowserDialog folderBrowserDialog1 = new FolderBrowserDialog())
			{
				folderBrowserDialog1.Description = "Choose the folder where the backup/archive copy is to be saved.";
				DialogResult result = folderBrowserDialog1.ShowDialog();

				if (result == DialogResult.OK)
				{
					BUFolderPath = folderBrowserDialog1.SelectedPath;
				}
			}
		}

		/// <summary>
		/// determines whether the current environment is ready to execute backup command
		/// </summary>
		/// <returns></returns>
		private bool CanExecuteBackupCommand()
		{
			//if there is an archive name and folder, command can be executed
			return !string.IsNullOrEmpty(BUFolderPath) && !string.IsNullOrEmpty(FilePath);
		}

		/// <summary>
		/// executes the backup/archive operation
		/// </summary>
		private void ExecuteBackupCommand()
		{
			LogUtil.Log("Backup command executing.");

			//set the private variable so the backup service uses the right default folder when prompting to create it
			_BackupService.SetBackupFromTools(true);

			PerformBackup();
		}

		/// <summary>
		/// performs the backup
		/// </summary>
		/// <param name="doUpDown"></param>
		/// <returns></returns>
		private bool PerformBackup(bool doUpDown = true)
		{
			try
			{
				bool doOpenDB = false;
				_TempFilePath = "";

				if (!File.Exists(_FilePath))
				{
					_DialogService.ShowWarningMessage("The file specified could not be found.  Recheck location.", "File not found", null);
					return false;
				}

				string thefilename = Path.GetFileNameWithoutExtension(_FilePath);
				string theArchFilename = thefilename;

				int sizeAdjust = 0;

				if (_ConfigService.GetOptions().AppendDateToBUFilename)
				{
					theArchFilename = _BackupService.StampFilename(thefilename);
					// sizeAdjust is the number of characters the archive name adds to the bare
					// file name: the stamp length here, plus 6 for ".clzbu" below. For example, a
					// name of 5 characters stamped to 16 characters gives 11 + 6 = 17.
					sizeAdjust = theArchFilename.Length - thefilename.Length;
				}

				char sep = Path.DirectorySeparatorChar;

				//make sure last character is path separator
				if (!_BUFolderPath.EndsWith(sep.ToString()))
				{
					// Guarantees a trailing separator, because the archive path is built by plain
					// string concatenation.
					_BUFolderPath += sep.ToString();
				}

				//see if archive folder exists
				if (!Directory.Exists(_BUFolderPath))
				{
					if (_DialogService.ShowYesNoMessage("The archive folder does not exist, create it?", "Archive Folder Does Not Exist", MessageBoxButtonDefault.Button2, null))
					{
						LogUtil.Log($"Attempting to create backup folder path: {_BUFolderPath}");
						Directory.CreateDirectory(_BUFolderPath);
					}
					else
					{
						return false;
					}
				}

				LogUtil.Log("Backup requested for: ", _FilePath);
				theArchFilename += ".clzbu";
				sizeAdjust += ".clzbu".Length;

				LogUtil.Log($"Backing up {thefilename} to {theArchFilename}   Folder: {_BUFolderPath}");


				//determine if current db is open, if it is, flag for down up operation
				if (doUpDown && _DataService.FenvalixDBReady() && (string.Compare(_DataService.GetDbPath(), _FilePath, true) == 0))
				{
					doOpenDB = true;
					_DataService.CloseFenvalixDatabase();
				}

				//at this point, we want to try to remind the user that they need the file, before
				//performing the zip operation
				string errmsg;
				// Repeats until the file can be accessed or the user cancels; when the database
				// was closed above, cancelling reopens it.
				while (!DBUtils.CanAccessFile(_FilePath, out errmsg))
				{
					if (!_DialogService.ShowOKCancelMessage("The data file appears to be in use by another instance of Fenvalix or another program.  To continue with backup, close the other program and select OK. Otherwise, select Cancel to skip the backup.", "Backup File in Use", null))
					{
						if (doOpenDB && _DataService.SetupOpenExistingDatabase(_FilePath, false))
						{
							_DataService.OpenExistingDatabase();
						}
						return false;
					}
				}

				// Old copies are pruned to the configured maximum before the new archive is
				// written, matched by base name, length adjustment and extension.
				_BackupService.CheckBackupCount(_ConfigService.GetOptions().MaxBackups, _BUFolderPath, thefilename, sizeAdjust, ".clzbu");

				//perform the operation
				//start the service which will notify viewmodel when complete
				if (doOpenDB)
				{
					_BackupService.StartZipAction(_FilePath, _BUFolderPath + theArchFilename, EBackupSvcOperation.ZipWithUpDown);
				}
				else
				{
					_BackupService.StartZipAction(_FilePath, _BUFolderPath + theArchFilename, EBackupSvcOperation.ZipWithDOWN);
				}
			}
			catch (System.Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred during the backup operation.", "Contact Fenvalix support.", ex.Message, true, null);
				return false;
			}
			return true;
		}
		#endregion

		#region restore

		/// <summary>
		/// verify existence of required info to perform command
		/// </summary>
		/// <returns></returns>
		private bool CanExecArchiveFileSelectCommand()
		{
			return true;
		}

		/// <summary>
		/// user selects the archive file from the filesystem
		/// </summary>
		private void ExecuteArchiveFileSelection()
		{
			Microsoft.Win32.OpenFileDialog fileDialog =
				new Microsoft.Win32.OpenFileDialog();

			fileDialog.DefaultExt = ".clzbu";
			fileDialog.Filter = "Fenvalix backup files (.clzbu)|*.clzbu";

			fileDialog.FileName = _ArchiveFilePath;
			if (!string.IsNullOrEmpty(_ArchiveFilePath))
			{
				fileDialog.InitialDirectory = Path.GetDirectoryName(_ArchiveFilePath);
			}

			fileDialog.Title = "Select file to restore";

			if (fileDialog.ShowDialog() == true)
			{
				ArchiveFilePath = fileDialog.FileName;
			}
		}

		/// <summary>
		/// verify existence of required info to perform command
		/// </summary>
		/// <returns></returns>
		private bool CanExecExtractionFolderCommand()
		{
			return true;
		}

		/// <summary>
		/// uses folder browser control to data file
		/// </summary>
		private void ExecuteExtractionFolderSelection()
		{
			using (FolderBrowserDialog folderBrowserDialog1 = new FolderBrowserDialog())
			{
				folderBrowserDialog1.Description = "Choose the folder where the restored file is to be placed.";
				DialogResult result = folderBrowserDialog1.ShowDialog();

				if (result == DialogResult.OK)
				{
					ExtractionFolderPath = folderBrowserDialog1.SelectedPath;
				}
			}
		}

		/// <summary>
		/// determines whether the current environment is ready to execute restore command
		/// </summary>
		/// <returns></returns>
		private bool CanExecuteRestoreCommand()
		{
			//if there is an archive name and folder, command can be executed
			return !string.IsNullOrEmpty(ExtractionFolderPath) && !string.IsNullOrEmpty(ArchiveFilePath);
		}

		/// <summary>
		/// executes the restore operation - extracts from archive file and places 
		/// in the selected location.
		/// </summary>
		private void ExecuteRestoreCommand()
		{
			try
			{
				_TempFilePath = "";
				string destFileName = "";
				bool overwriteFlag = false;

				//see if the archive exists
				if (!File.Exists(_ArchiveFilePath))
				{
					_DialogService.ShowWarningMessage("The archive file specified could not be found.  Recheck location and name.", "File not found", null);
					return;
				}

				//get the file name in the archive
				//if the archive file does not exist, this will stop the action
				List<string> entries = _BackupService.GetArchiveFileName(_ArchiveFilePath);
				// Only the first entry is restored; any others in the archive are ignored.
				if (entries.Count > 0)
				{
					//archives should only have one entry
					//entry 0 is the file
					destFileName = entries[0];
				}
				else
				{
					_DialogService.ShowWarningMessage("Archive file is empty.  Recovery aborted.", "Empty Archive file", null);
					return;
				}

				//determine new file name
				//verify the destination folder exists
				if (!_extractionFolderPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
				{
					// A trailing separator is needed because the destination is built by
					// concatenation. This also rewrites the backing field without raising a
					// property change.
					_extractionFolderPath = _extractionFolderPath + Path.DirectorySeparatorChar.ToString();
				}
				_extractedDBPath = _extractionFolderPath + destFileName;

				//check if folder we are extracting to exists, and if not, offer to create it
				if (!Directory.Exists(_extractionFolderPath))
				{
					if (_DialogService.ShowYesNoMessage("Folder to be used for restore does not exist, create it?", "Restore Folder Does Not Exist", MessageBoxButtonDefault.Button2, null))
					{
						Directory.CreateDirectory(_extractionFolderPath);
					}
					else
					{
						return;
					}
				}

				//check if the d/b exists 
				if (File.Exists(_extractedDBPath))
				{
					//overwrite it?
					if (_DialogService.ShowYesNoMessage("The file being restored already exists.  Overwrite the current file?", "File Already Exists", MessageBoxButtonDefault.Button2, null))
					{
						overwriteFlag = true;
					}
					else
					{
						return;
					}
				}


				//determine if current db is open, if it is, close it down... also, verify the file will
				//be able to be accessed when the recovery is completed - we don't want a condition where
				//the database name is no longer open when the restoration is completed
				bool doOpenDB = false;
				// Closes the open database only when it is the file being replaced, so the
				// extraction can overwrite it.
				if (_DataService.FenvalixDBReady() && (string.Compare(_DataService.GetDbPath(), _extractedDBPath, true) == 0))
				{
					doOpenDB = true;
					_DataService.CloseFenvalixDatabase();
				}
				// Access is checked once, and again after the user answers OK; the operation is
				// abandoned if the file is still locked, and the database is reopened if it had
				// been closed.
				if (File.Exists(_extractedDBPath) && !DBUtils.CanAccessFile(_extractedDBPath, out string errmsg))
				{
					if (!_DialogService.ShowOKCancelMessage("The data file being replaced appears to be in use by another instance of Fenvalix or another program.  To continue with restoration, close the other program and select OK. Otherwise, select Cancel to skip restoration.", "File in Use", null))
					{
						//cancelled by the user - re-open if needed
						if (doOpenDB && _DataService.SetupOpenExistingDatabase(_extractedDBPath, false))
						{
							_DataService.OpenExistingDatabase();
						}

						return;
					}

					if (File.Exists(_extractedDBPath) && !DBUtils.CanAccessFile(_extractedDBPath, out string errmessage))
					{
						//no override of overwriting file
						_DialogService.ShowWarningMessage("The data file being replaced is in use by another instance of Fenvalix or another program.  Restore operation cancelled.", "File in Use", null);

						//re-open if needed
						if (doOpenDB && _DataService.SetupOpenExistingDatabase(_extractedDBPath, false))
						{
							_DataService.OpenExistingDatabase();
						}

						return;
					}
				}

				//rename the old file so it can be restored if something goes wrong
				if (overwriteFlag)
				{
					// Before extraction the existing file is moved aside with a fixed suffix, and
					// any stale copy is removed first. On failure the result handler moves it
					// back; on success it is deleted.
					_TempFilePath = _extractedDBPath + ".RTempCopyZ";

					//if temp file exists, remove it
					if (File.Exists(_TempFilePath))
					{
						File.Delete(_TempFilePath);
					}

					//rename the D/b file
					File.Move(_extractedDBPath, _TempFilePath);
				}

				//start the service which will notify viewmodel when complete
				_BackupService.StartUnZipAction(_ArchiveFilePath, _extractionFolderPath, overwriteFlag, EBackupSvcOperation.Recovery);

			}
			catch (System.Exception ex)
			{
				LogUtil.LogException(ex);
				_DialogService.ShowExceptionMessage("An error occurred during the file recovery operation.", "Contact Fenvalix support.", ex.Message, true, null);

				//notify the user of failure
				Messenger.Default.Send(new UserMessage() { Message = "Restore failed." });
			}
		}
		#endregion

		#region compact

		/// <summary>
		/// determines whether the current environment is ready to execute backup command
		/// </summary>
		/// <returns></returns>
		private bool CanExecuteCompactionCommand()
		{
			//if there is an archive name and folder, command can be executed
			return !string.IsNullOrEmpty(BUFolderPath) && !string.IsNullOrEmpty(FilePath);
		}

		private void ExecuteCompactionCommand()
		{
			// Runs a backup without the up/down reopen. The backup service zips asynchronously;
			// when it reports success, BackupOperationCompleted compacts and reports it, and either
			// way it reopens the database that was open before.
			bool wasOpen = false;
			string currentOpenDbPath = "";
			//check if db is currently open - we need to close it up to do the compaction process
			//after compaction, we will reopen it if it was open
			if (_DataService.FenvalixDBReady())
			{
				wasOpen = true;
				currentOpenDbPath = _DataService.GetDbPath();
				_DataService.CloseFenvalixDatabase();
			}
			//perform the backup; set first, as the service may report before PerformBackup returns
			_compactAfterBackup = true;
			_compactReopenPath = wasOpen ? currentOpenDbPath : "";
			if (PerformBackup(false) == false)
			{
				_compactAfterBackup = false;
				if (wasOpen && _DataService.SetupOpenExistingDatabase(currentOpenDbPath, false))
				{
					_DataService.OpenExistingDatabase();
				}
				return;
			}
		}
		#endregion
	}
}
