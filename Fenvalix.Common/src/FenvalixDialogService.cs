/*
 * Shows the application's dialogs: standard message boxes through ClzMessageBox, custom WPF
 * windows for validation errors, support reports, export results and logs, and file pickers for
 * database paths. Most public methods first check whether the caller is on the WPF dispatcher
 * thread. If it is, the dialog runs directly; if not, the same work goes through
 * Dispatcher.Invoke, which blocks the caller until the dialog closes. The owner window is chosen
 * in a fixed order: a window passed by the caller, then the one stored by SetOwnerWindow, and for
 * the custom windows finally the application's main window. Several message methods return false
 * or do nothing when no WPF Application exists.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;


namespace Fenvalix.Common
{
    public class FenvalixDialogService : IFenvalixDialogService
    {
        /// <summary>
        /// Used only by GetDBPath, to read the configured starting data folder.
        /// </summary>
        private IConfigService _configService;
        /// <summary>
        /// Fallback owner for every dialog, set by SetOwnerWindow. It stays null until then, so
        /// message boxes may open without an owner.
        /// </summary>
        private Window _currentWindow;
        private SampleErrorMsgDelegate errorDelegate = new SampleErrorMsgDelegate();
        /// <summary>
        /// Set once in the constructor; the value passed to ClzMessageBox is its inverse, so true
        /// means boxes are not silent.
        /// </summary>
        private bool playSystemSounds;

        /// <summary>
        /// ClzMessageBox is called through its type name, so the reset and the silent flag change
        /// settings held by ClzMessageBox rather than by this instance. Creating a second service
        /// resets them again.
        /// </summary>
        public FenvalixDialogService(IConfigService configService)
        {
            _configService = configService;
            ClzMessageBox.ResetToDefaults();
            playSystemSounds = true;
            ClzMessageBox.SetAsSilent(!playSystemSounds);
        }

        /// <summary>
        /// The stored window becomes the default owner for later dialogs. Passing null clears it,
        /// and the methods then fall back as described per method.
        /// </summary>
        public void SetOwnerWindow(Window oWin)
        {
            _currentWindow = oWin;
        }

        /// <summary>
        /// Shows an OK box with the information icon. When Application.Current is null nothing is
        /// shown and no error is raised.
        /// </summary>
        public void ShowInfoMessage(string msg, string title, Window ownerWindow = null)
        {
            if (Application.Current != null)
            {
                if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
                {
                    //Execute code on UI dispatcher.
                    if(ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OK, MessageBoxImage.Information);
                }
                else
                {
                    // Invoke is synchronous: the calling thread waits here until the user closes
                    // the box. The lambda captures the ownerWindow parameter, so the fallback
                    // assignment inside it replaces the caller-supplied null.
                    Application.Current.Dispatcher.Invoke (() => 
                    {
                        if (ownerWindow == null && _currentWindow != null)
                        {
                            ownerWindow = _currentWindow;
                        }

                        ClzMessageBox.Show (msg, title, ownerWindow, MessageBoxButton.OK, MessageBoxImage.Information);
                    });
                }
            }

            return;
        }
        /// <summary>
        /// Same flow as ShowInfoMessage but with the exclamation icon. Without a WPF Application it
        /// returns at once.
        /// </summary>
        public void ShowAlertMessage(string msg, string title, Window ownerWindow = null)
        {
            if (Application.Current == null)
            {
                return;
            }
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
            else
            {
                Application.Current.Dispatcher.Invoke (() => 
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                });
            }

            return;
        }
        /// <summary>
        /// Looks the same to the user as ShowAlertMessage. The only difference is the extra
        /// MessageBoxResult.OK argument passed to ClzMessageBox.Show.
        /// </summary>
        public void ShowWarningMessage(string msg, string title, Window ownerWindow = null)
        {
            if (Application.Current == null)
            {
                return;
            }

            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK);
            }
            else
            {
                Application.Current.Dispatcher.Invoke (() => 
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK);
                });
            }

            return;
        }
        /// <summary>
        /// Asks a Yes/No question with No preselected, so pressing Enter declines. It returns true
        /// only for Yes; No, closing the box, or having no Application all give false.
        /// </summary>
        public bool ShowWarningMessageWithOverride(string msg, string title, Window ownerWindow = null)
        {
            if (Application.Current == null)
            {
                return false;
            }

            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                MessageBoxResult lBtn = ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.YesNo, MessageBoxButtonDefault.No, MessageBoxImage.Exclamation);
                if(lBtn == MessageBoxResult.Yes)
                {
                    return true;
                }

                return false;
            }
            else
            {
                // Invoke<bool> hands the lambda's answer back to the waiting caller, so both
                // thread paths return the same result.
                return Application.Current.Dispatcher.Invoke<bool> (() => 
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    MessageBoxResult lBtn = ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.YesNo, MessageBoxButtonDefault.No, MessageBoxImage.Exclamation);
                    if (lBtn == MessageBoxResult.Yes)
                    {
                        return true;
                    }

                    return false;
                });
            }
        }

        /// <summary>
        /// Uses MessageBoxButtonEx.OK, which selects a different ClzMessageBox.Show overload from
        /// the info and alert boxes. The exception and import/export paths fall back to this method
        /// when their support window is turned off.
        /// </summary>
        public void ShowErrorMessage(string msg, string title, Window ownerWindow = null)
        {
            if (Application.Current == null)
            {
                return;
            }

            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButtonEx.OK, MessageBoxImage.Error);
            }
            else
            {
                Application.Current.Dispatcher.Invoke (() => 
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButtonEx.OK, MessageBoxImage.Error);
                });
            }
            
            return;
        }

        /// <summary>
        /// Must run on the dispatcher thread because it creates a window. Each message in every
        /// list becomes one line of the on-screen text, while the dictionary keys go only to the
        /// log. For example, {"Name": ["Required"], "Date": ["Invalid", "Too early"]} shows three
        /// lines under the header and logs "Name - Required", "Date - Invalid" and "Date - Too
        /// early". An empty dictionary shows only the header.
        /// </summary>
        void ExecuteShowValidationErrorMsgWithList(string msg, Dictionary<string, List<string>> Errors, Window ownerWindow = null)
        {
            StringBuilder errMsg = new StringBuilder("The following error(s) were found: " + Environment.NewLine);

            LogUtil.Log("The following errors were found when trying to save a document:", ELogPriority.Information);

            foreach (KeyValuePair<string, List<string>> val in Errors)
            {
                List<string> eList = val.Value;
                string prop = val.Key;

                foreach (string e in eList)
                {
                    errMsg.Append (string.Format("{0}" + Environment.NewLine, e));
                    LogUtil.Log (string.Format("{0} - {1}", prop, e), ELogPriority.Information);
                }
            }

            ValidationErrorListView ErrorList = new ValidationErrorListView(this);

            // Setting Owner throws in WPF when the chosen window cannot own this one, for example
            // a window that was never shown. The empty catch lets the dialog open without an owner
            // instead.
            try
            {
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }
                else if (ownerWindow == null)
                {
                    // Custom windows get one more fallback than the message boxes: the
                    // application's main window.
                    ownerWindow = Application.Current.MainWindow;
                }
                ErrorList.Owner = ownerWindow;
            }
            catch (Exception) { }

            ErrorList.MessageBlock.Text = msg + Environment.NewLine + "The information you entered needs to be corrected before saving.";
            ErrorList.ErrMessageBlock.Text = errMsg.ToString();
            // ShowDialog blocks until the user closes the list window.
            ErrorList.ShowDialog();
            ErrorList.Close();
        }

        /// <summary>
        /// Public entry point that moves the work onto the dispatcher thread when needed. It does
        /// nothing without a WPF Application.
        /// </summary>
        public void ShowValidationErrorMsgWithList(string msg, Dictionary<string, List<string>> Errors, Window ownerWindow = null)
        {
            if (Application.Current == null)
            {
                return;
            }

            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                ExecuteShowValidationErrorMsgWithList(msg, Errors, ownerWindow);
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ExecuteShowValidationErrorMsgWithList(msg, Errors, ownerWindow);
                });
            }

            return;
        }
        /// <summary>
        /// defaultBtn chooses the preselected button, No unless the caller says otherwise. It
        /// returns true only for Yes.
        /// </summary>
        public bool ShowYesNoMessage(string msg, string title, MessageBoxButtonDefault defaultBtn = MessageBoxButtonDefault.No, Window ownerWindow = null)
        {
            if (Application.Current == null)
            {
                return false;
            }

            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                MessageBoxResult lBtn = ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.YesNo, MessageBoxImage.Question, defaultBtn);
                // On the dispatcher-thread path, any answer other than Yes falls through to the
                // final return false.
                if (lBtn == MessageBoxResult.Yes)
                {
                    return true;
                }
            }
            else
            {
                return Application.Current.Dispatcher.Invoke(() =>
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    MessageBoxResult lBtn = ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.YesNo, MessageBoxImage.Question, defaultBtn);
                    if (lBtn == MessageBoxResult.Yes)
                    {
                        return true;
                    }

                    return false;
                });
            }

            return false;
        }

        /// <summary>
        /// Lets a caller reuse one chkBoxData object across calls. While CheckBoxIsChecked is false
        /// the box is shown, and the answer is stored in ButtonResponse. Once it is true, no box is
        /// shown and the stored answer is returned again. A null chkBoxData returns false without
        /// showing anything.
        /// </summary>
        bool ExecuteShowYesNoChkBoxMessage(string msg, string title, MsgBoxExCheckBoxData chkBoxData = null, Window ownerWindow = null)
        {
            if (ownerWindow == null && _currentWindow != null)
            {
                ownerWindow = _currentWindow;
            }

            if (chkBoxData != null)
            {
                if (!chkBoxData.CheckBoxIsChecked)
                {
                    MsgBoxExtendedFunctionality extFunctionality =
                        new MsgBoxExtendedFunctionality()
                        {
                            CheckBoxData = chkBoxData
                        };

                    // ShowEx receives the check box data through MsgBoxExtendedFunctionality. Its
                    // result is written back so that a later call can return it without asking
                    // again.
                    MessageBoxResultEx lBtn = ClzMessageBox.ShowEx(msg, title, ownerWindow, MessageBoxButtonEx.YesNo, MessageBoxButtonDefault.No, extFunctionality);
                    chkBoxData.ButtonResponse = lBtn;
                }

                if (chkBoxData.ButtonResponse == MessageBoxResultEx.Yes)
                {
                    return true;
                }

                return false;
            }

            return false;
        }

        /// <summary>
        /// Application.Current is used here without a null check, so this method needs a running
        /// WPF Application.
        /// </summary>
        public bool ShowYesNoChkBoxMessage(string msg, string title, MsgBoxExCheckBoxData chkBoxData = null, Window ownerWindow = null)
        {
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                return ExecuteShowYesNoChkBoxMessage(msg, title, chkBoxData, ownerWindow);
            }
            else
            {
                return Application.Current.Dispatcher.Invoke<bool>(() =>
                {
                    return ExecuteShowYesNoChkBoxMessage(msg, title, chkBoxData, ownerWindow);
                });
            }
        }

        /// <summary>
        /// Cancel is preselected, and the method returns true only for OK. Like
        /// ShowYesNoChkBoxMessage, it needs Application.Current to be non-null.
        /// </summary>
        public bool ShowOKCancelMessage(string msg, string title, Window ownerWindow = null)
        {
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                MessageBoxResult lBtn = ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OKCancel, MessageBoxImage.Question, MessageBoxButtonDefault.Cancel);
                if (lBtn == MessageBoxResult.OK)
                {
                    return true;
                }
            }
            else
            {
                return Application.Current.Dispatcher.Invoke(() =>
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    MessageBoxResult lBtn = ClzMessageBox.Show(msg, title, ownerWindow, MessageBoxButton.OKCancel, MessageBoxImage.Question, MessageBoxButtonDefault.Cancel);
                    if (lBtn == MessageBoxResult.OK)
                    {
                        return true;
                    }

                    return false;
                });
            }

            return false;
        }

        /// <summary>
        /// Uses the extended ContBUSkipBU button set with the first button preselected. It returns
        /// true only when ShowEx reports MessageBoxResultEx.OK; any other result, including closing
        /// the box, returns false.
        /// </summary>
        public bool ShowRetrySkipBackupMessage(string msg, string title, Window ownerWindow = null)
        {
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                //Execute code on UI dispatcher.
                if (ownerWindow == null && _currentWindow != null)
                {
                    ownerWindow = _currentWindow;
                }

                MessageBoxResultEx lBtn = ClzMessageBox.ShowEx(msg, title, ownerWindow, MessageBoxButtonEx.ContBUSkipBU, MessageBoxImage.Question, MessageBoxButtonDefault.Button1);
                if (lBtn == MessageBoxResultEx.OK)
                {
                    return true;
                }

                return false;
            }
            else
            {
                return Application.Current.Dispatcher.Invoke(() =>
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }

                    MessageBoxResultEx lBtn = ClzMessageBox.ShowEx(msg, title, ownerWindow, MessageBoxButtonEx.ContBUSkipBU, MessageBoxImage.Question, MessageBoxButtonDefault.Button1);
                    if (lBtn == MessageBoxResultEx.OK)
                    {
                        return true;
                    }

                    return false;
                });
            }
        }

        /// <summary>
        /// When showSupport is true, builds the import/export completion window with a log button,
        /// an instruction line and error details. When it is false, msg and emsg are joined into a
        /// single plain error box.
        /// </summary>
        void ExecuteShowImpExpCompletionMessage(string msg, string instruction, string emsg, bool showSupport = true, Window ownerWindow = null)
        {
            if (showSupport)
            {
                ShowImpExpCompletionWindow _view = new ShowImpExpCompletionWindow(this);

                try
                {
                    if(ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }
                    else if(ownerWindow == null)
                    {
                        ownerWindow = Application.Current.MainWindow;
                    }
                    _view.Owner = ownerWindow;
                }
                catch(Exception)
                {
                }

                // Hides the log button when the transfer log path is empty or the file does not
                // exist, so it never points at a missing file. Hidden keeps the button's layout
                // space.
                if (string.IsNullOrEmpty(LogUtil.XferLogFilePath) || !System.IO.File.Exists(LogUtil.XferLogFilePath))
                {
                    _view.LogBtn.Visibility = Visibility.Hidden;
                }
                
                _view.MessageBlock.Text = msg;

                // An empty or null instruction is replaced with the built-in support text.
                if (string.IsNullOrEmpty(instruction))
                {
                    _view.InstructionBlock.Text = "Report this issue to support@helpdesk.example for assistance.";
                }
                else
                {
                    _view.InstructionBlock.Text = instruction;
                }
                _view.ErrMessageBlock.Text = emsg;
                _view.ShowDialog();
                _view.Close();
            }
            else
            {
                // Already on the dispatcher thread here, so ShowErrorMessage shows the box
                // directly.
                ShowErrorMessage(msg + Environment.NewLine + emsg + Environment.NewLine + "Contact support@helpdesk.example", "Fenvalix Import/Export Issue");
            }
        }

        public void ShowImpExpCompletionMessage(string msg, string instruction, string emsg, bool showSupport = true, Window ownerWindow = null)
        {
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                ExecuteShowImpExpCompletionMessage(msg, instruction, emsg, showSupport, ownerWindow);
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() => 
                {
                    ExecuteShowImpExpCompletionMessage(msg, instruction, emsg, showSupport, ownerWindow);
                });
            }
        }

        /// <summary>
        /// Shared body of every exception dialog. allowContinue controls whether the Continue
        /// button is offered, and showSupport chooses between the full support window and a plain
        /// error box. Unlike the import/export window, the log button here depends on LogFilePath.
        /// </summary>
        void ExecuteShowExceptionMessage(string msg, string instruction, string emsg, bool allowContinue, bool showSupport = true, Window ownerWindow = null)
        {
            if (showSupport)
            {
                ShowSupportWindow _view = new ShowSupportWindow(this);

                try
                {
                    if (ownerWindow == null && _currentWindow != null)
                    {
                        ownerWindow = _currentWindow;
                    }
                    else if (ownerWindow == null)
                    {
                        ownerWindow = Application.Current.MainWindow;
                    }
                    _view.Owner = ownerWindow;
                }
                catch (Exception) { }

                if (string.IsNullOrEmpty(LogUtil.LogFilePath) || !System.IO.File.Exists(LogUtil.LogFilePath))
                {
                    _view.LogBtn.Visibility = Visibility.Hidden;
                }

                _view.MessageBlock.Text = msg;

                if (string.IsNullOrEmpty(instruction))
                {
                    _view.InstructionBlock.Text = "Report this error to support@helpdesk.example for assistance.";
                }
                else
                {
                    _view.InstructionBlock.Text = instruction;
                }

                if (allowContinue)
                {
                    _view.ContinueBtn.Visibility = Visibility.Visible;
                }
                else
                {
                    // Collapsed, unlike Hidden, also removes the button's layout space.
                    _view.ContinueBtn.Visibility = Visibility.Collapsed;
                }
                _view.ErrMessageBlock.Text = emsg;
                _view.ShowDialog();
                _view.Close();
            }
            else
            {
                if(string.IsNullOrEmpty(instruction))
                {
                    instruction = "Contact support@helpdesk.example";
                }
                // Without the support window, the title shows whether the user may continue: the
                // non-critical title is used when allowContinue is true.
                string titleStr = "Fenvalix Error";
                if(allowContinue)
                {
                    titleStr = "Fenvalix Non-Critical Error";
                }
                ShowErrorMessage(msg + Environment.NewLine + emsg + Environment.NewLine + instruction, titleStr);
            }
        }

        /// <summary>
        /// Always passes allowContinue as true, so the user is offered Continue.
        /// </summary>
        public void ShowNonCriticalExceptionMessage(
            string msg,
            string instruction,
            string emsg,
            bool showSupport = true,
            Window ownerWindow = null)
        {
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                ExecuteShowExceptionMessage(msg, instruction, emsg, true, showSupport, ownerWindow);
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ExecuteShowExceptionMessage(msg, instruction, emsg, true, showSupport, ownerWindow);
                });
            }
        }

        /// <summary>
        /// Inspects the error text before choosing the dialog, so emsg must not be null. The
        /// Contains checks are case-sensitive. For example, "Access to the path 'x' is denied."
        /// makes critical false. That gives allowContinue true and showSupport false, so a plain
        /// error box with the non-critical title appears.
        /// </summary>
        public void ShowExceptionMessage(
            string msg, 
            string instruction, 
            string emsg, 
            bool showSupport = true,
            Window ownerWindow = null )
        {
            if (emsg.Contains("disk I/O error"))
            {
                // Adds advice after whatever instruction was given. A null instruction becomes
                // just the advice text, because string concatenation treats null as empty.
                instruction += " It is recommended the Fenvalix database not be located on a network data server.";
            }

            bool critical = true;
            if(emsg.Contains("Access to"))
            {
                critical = false;
            }

            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                // The non-short-circuit & lets a non-critical error turn the support window off
                // even when the caller asked for it.
                ExecuteShowExceptionMessage(msg, instruction, emsg, !critical, showSupport & critical, ownerWindow);
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ExecuteShowExceptionMessage(msg, instruction, emsg, !critical, showSupport & critical, ownerWindow);
                });
            }
        }

        /// <summary>
        /// Builds the error text from e.Message and then appends each inner exception's message,
        /// walking the InnerException chain to its end. The text is then handed to the string
        /// overload, which applies the same checks for disk and access errors. Nothing is shown
        /// unless both Application.Current and its Dispatcher exist.
        /// </summary>
        public void ShowExceptionMessage(
            string msg, 
            string instruction, 
            Exception e, 
            bool showSupport = true, 
            Window ownerWindow = null)
        {
            StringBuilder errMsg = new StringBuilder(e.Message);

            if (e.InnerException != null)
            {
                for (Exception ie = e.InnerException; ie != null; ie = ie.InnerException)
                {
                    errMsg.AppendLine(ie.Message);
                }
            }

            if ((Application.Current != null) && (Application.Current.Dispatcher != null))
            {
                if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
                {
                    ShowExceptionMessage(msg, instruction, errMsg.ToString(), showSupport, ownerWindow);
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        this.ShowExceptionMessage(msg, instruction, errMsg.ToString(), showSupport, ownerWindow);
                    });
                }
            }
        }

        /// <summary>
        /// Logs the exception first, so it is recorded even when no Application exists to show a
        /// window. The user then sees the support window without a Continue button, with only the
        /// outer exception's message as details.
        /// </summary>
        public void ShowUnhandledExceptionMessage(Exception e) 
        {
            LogUtil.Log("An Unhandled Exception Occurred.", ELogPriority.Error);
            LogUtil.LogException(e);

            string msgstr = "Fenvalix has experienced an unhandled error and will shutdown.";
            string instructionstr = "Contact Fenvalix Support";
            if(Application.Current != null)
            {
                if(Thread.CurrentThread == Application.Current.Dispatcher.Thread)
                {
                    ExecuteShowExceptionMessage(msgstr, instructionstr, e.Message, false, true);
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        ExecuteShowExceptionMessage(msgstr, instructionstr, e.Message, false, true);
                    });
                }
            }
        }

        /// <summary>
        /// Returns the chosen path, or an empty string when the dialog is cancelled. ShowDialog
        /// returns bool?, and comparing it with true treats null as a cancel.
        /// </summary>
        string ExGetNewDBPath(string filename = "", string lastFolder = "")
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog()
            {
                Filter = "Fenvalix 4/5 databases (*.clz)|*.clz",
                Title = "Enter name you would like to use for the new Fenvalix database",
                FileName = filename,
                InitialDirectory = lastFolder
            };

            if (saveFileDialog.ShowDialog() == true)
            {
                return saveFileDialog.FileName;
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Opens the picker on the calling thread; this method does no dispatcher marshalling.
        /// </summary>
        public string GetNewDBPath(string filename = "", string lastFolder = "")
        {
            return ExGetNewDBPath(filename, lastFolder);
        }

        /// <summary>
        /// FilterIndex is 1-based, so the first entry, for current databases, is selected while the
        /// two older formats stay available. It returns an empty string on cancel.
        /// </summary>
        string ExGetDBPath(string lastFolder = "")
        {
            OpenFileDialog openFileDialog = new OpenFileDialog()
            {
                Filter = "Fenvalix 4/5 databases (*.clz)|*.clz|Fenvalix 2 & 3 (*.cdb)|*.cdb|Fenvalix 1.23 (*.mdb)|*.mdb",
                FilterIndex = 1,
                Title = "Select an existing database to open",
                InitialDirectory = lastFolder,
            };

            if (openFileDialog.ShowDialog() == true)
            {
                return openFileDialog.FileName;
            }
            else
            {
                return "";
            }
        }



        public string GetDBPath(string lastFolder = "")
        {
            string DBFilePath = "";

            // The configured starting folder is used only when the caller passed no folder.
            // When that configured folder is missing, the caller's empty folder
            // is kept and an error is shown before the picker opens.
            if(string.IsNullOrEmpty(lastFolder))
            {
                // Directory.Exists returns false for a null or empty path, so an unset option also
                // produces the error below.
                string startingDataFolderPath = _configService.GetOptions().StartingDataFolderPath;
                if (Directory.Exists(startingDataFolderPath))
                {
                    lastFolder = startingDataFolderPath;
                }
                else
                {
                    ShowErrorMessage("The starting data folder designated in Options does not exist." + Environment.NewLine + String.Format("Folder path: {0}", startingDataFolderPath), "Invalid Configuration", Application.Current.MainWindow);
                }
            }

            // DBFilePath is assigned inside the lambda. Because Invoke waits for it to finish, the
            // value is ready before the return.
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                DBFilePath = ExGetDBPath(lastFolder);
            }
            else
            {
                Application.Current.Dispatcher.Invoke(() => 
                {
                    DBFilePath = ExGetDBPath(lastFolder);
                });
            }

            return DBFilePath;
        }

        /// <summary>
        /// When bFilterFile is true, the generic filter is replaced by one that matches only
        /// legacyFileName. For example, "family.fdb" gives "Legacy Databases
        /// (family.fdb)|family.fdb", so only files with that exact name are listed. It returns an
        /// empty string on cancel.
        /// </summary>
        string ExGetLegacyDBPath(string lastFolder, bool bFilterFile, string legacyFileName = "")
        {
            OpenFileDialog openFileDialog = new OpenFileDialog()
            {
                Filter = "Legacy Databases (*.fdb)|*.fdb",
                FilterIndex = 1,
                Title = "Select a Legacy 6.0 (or higher) database to open",
                InitialDirectory = lastFolder,
            };

            if (bFilterFile)
            {
                openFileDialog.Filter = $"Legacy Databases ({legacyFileName})|{legacyFileName}";
            }

            if (openFileDialog.ShowDialog() == true)
            {
                return openFileDialog.FileName;
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// Like GetNewDBPath, this runs on the calling thread with no dispatcher check.
        /// </summary>
        public string GetLegacyDBPath(string lastFolder, bool bFilterFile, string legacyFileName = "")
        {
            return ExGetLegacyDBPath(lastFolder, bFilterFile, legacyFileName);
        }

        /// <summary>
        /// An empty docList returns All at once, without showing any UI. Otherwise the dialog is
        /// owned by the main window, and selectedResult is read after it closes.
        /// </summary>
        public EApplySourceChange ShowSourceChangeDialog(List<DocListItemModel> docList, EEditorContext editorContext)
        {
            if (docList.Count == 0)
            {
                return EApplySourceChange.All;
            }

            SourceChangeDialog sourceChangeDialog = new SourceChangeDialog(docList, editorContext)
            {
                Owner = Application.Current.MainWindow
            };
            sourceChangeDialog.ShowDialog();
            // Clears the owner link once the dialog has closed.
            sourceChangeDialog.Owner = null;

            return sourceChangeDialog.selectedResult;
        }

       

        /// <summary>
        /// Shows export results modally. A DialogResult the view never set stays null, which
        /// GetValueOrDefault turns into false.
        /// </summary>
        public bool ShowRootsMagicExportStatus(string statusMsg, string filePath)
        {
            RMExportStatusView rmExportStatusResults = new RMExportStatusView(statusMsg, filePath)
            {
                Owner = Application.Current.MainWindow
            };
            bool ? result = rmExportStatusResults.ShowDialog();
            rmExportStatusResults.Owner = null;
            rmExportStatusResults.Close();
            return result.GetValueOrDefault();
        }

        /// <summary>
        /// Same flow as the export status method above, with a different view type.
        /// </summary>
        public bool ShowAncQuestExportStatus(string statusMsg, string filePath)
        {
            AQExportStatusView aqExportStatusResults = new AQExportStatusView(statusMsg, filePath)
            {
                Owner = Application.Current.MainWindow
            };
            bool? result = aqExportStatusResults.ShowDialog();
            aqExportStatusResults.Owner = null;
            aqExportStatusResults.Close();
            return result.GetValueOrDefault();
        }
        /// <summary>
        /// Passes both log lists to the view and blocks until it closes. Nothing is returned.
        /// </summary>
        public void ShowLogList(List<string> logList1, List<string> logList2)
        {
            LogListView logList = new LogListView(logList1, logList2)
            {
                Owner = Application.Current.MainWindow
            };
            logList.ShowDialog();
            logList.Owner = null;
            logList.Close();
        }
    }
}
