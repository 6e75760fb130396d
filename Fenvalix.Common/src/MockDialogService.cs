/*
 * Implements IFenvalixDialogService with bodies that show nothing and return fixed answers, so
 * code calling the interface runs without any window. Void messages do nothing. Yes/No, check-box
 * Yes/No, OK/Cancel and Retry/Skip/Backup prompts always answer true, and the warning with
 * override always answers false. Path pickers return an empty string, and the source-change dialog
 * returns Cancel.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Fenvalix.Common;

namespace Fenvalix.Common
{
    // Usage:
    //The primary purpose of a Mock Dialog Service is to allow the View Model to be unit tested
    //without opening any visible dialogs.  
    //Mock methods are essentially empty stubs, which return whatever value is required to
    //execute the flow being tested.

    class MockDialogService : IFenvalixDialogService
    {
        /// <summary>
        /// Owner windows are ignored throughout, since nothing is displayed.
        /// </summary>
        public void SetOwnerWindow(Window oWin) { }
        public void ShowInfoMessage(string msg, string title, Window ownerWindow = null) { }
        public void ShowAlertMessage(string msg, string title, Window ownerWindow = null) { }
        public void ShowWarningMessage(string msg, string title, Window ownerWindow = null) { }
        /// <summary>
        /// Returning false declines the override, so a tested flow follows the path where the
        /// warning stops the action.
        /// </summary>
        public bool ShowWarningMessageWithOverride(string msg, string title, Window ownerWindow = null) { return false; }
        public void ShowErrorMessage(string msg, string title, Window ownerWindow = null) { }
        public void ShowValidationErrorMsgWithList(string msg, Dictionary<string, List<string>> Errors, Window ownerWindow = null) { }
        /// <summary>
        /// Returns true whatever defaultBtn is, so the tested flow always takes the Yes branch.
        /// </summary>
        public bool ShowYesNoMessage(string msg, string title, MessageBoxButtonDefault defaultBtn = MessageBoxButtonDefault.No, Window ownerWindow = null) { return true; }
        public bool ShowYesNoChkBoxMessage(string msg, string title, MsgBoxExCheckBoxData chkBoxData, Window ownerWindow = null) { return true; }
        public bool ShowOKCancelMessage(string msg, string title, Window ownerWindow = null) { return true; }
        public bool ShowRetrySkipBackupMessage(string msg, string title, Window ownerWindow = null) { return true; }
        public void ShowExceptionMessage(string msg, string instruction, string emsg, bool showSupport = true, System.Windows.Window ownerWindow = null) { }
        public void ShowExceptionMessage(string msg, string instruction, Exception e, bool showSupport = true, System.Windows.Window ownerWindow = null) { }
        public void ShowNonCriticalExceptionMessage(string msg, string instruction, string emsg, bool showSupport = true, System.Windows.Window ownerWindow = null) { }
        public void ShowImpExpCompletionMessage(string msg, string instruction, string emsg, bool showSupport = true, System.Windows.Window ownerWindow = null) { }

        public void ShowUnhandledExceptionMessage(Exception e) { }
        /// <summary>
        /// An empty path stands in for a dialog the user cancelled or left blank; callers that test
        /// for empty take that branch.
        /// </summary>
        public string GetNewDBPath(string filename = "", string lastFolder = "") { return ""; }
        public string GetDBPath(string lastFolder = "") { return ""; }
        public string GetLegacyDBPath(string lastfolder, bool bFilterFile, string strLegacyPath) { return ""; }
        /// <summary>
        /// Cancel is returned regardless of docList or editorContext, so no source change is
        /// applied in tests.
        /// </summary>
        public EApplySourceChange ShowSourceChangeDialog(List<DocListItemModel> docList, EEditorContext editorContext) { return EApplySourceChange.Cancel; }
        /// <summary>
        /// Both export status prompts report true without reading statusMsg or filePath.
        /// </summary>
        public bool ShowRootsMagicExportStatus(string statusMsg, string filePath) { return true; }
        public bool ShowAncQuestExportStatus(string statusMsg, string filePath) { return true; }
        public void ShowLogList(List<string> logList1, List<string> logList2) { }
    }
}
