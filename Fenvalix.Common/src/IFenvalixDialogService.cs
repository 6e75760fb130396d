/*
 * Declares the dialog contract: message boxes by severity, yes/no and other choice prompts that
 * return bool, exception reports, database path pickers, a source change dialog and export status
 * windows. The message and prompt methods take an optional owner Window that defaults to null.
 */
using DevExpress.Mvvm;
using System.Collections.Generic;
using System.Windows;

namespace Fenvalix.Common
{
    public interface IFenvalixDialogService
    {
        void SetOwnerWindow(Window oWin);
        void ShowInfoMessage(string msg, string title, Window ownerWindow = null);
        void ShowAlertMessage(string msg, string title, Window ownerWindow = null);
        void ShowWarningMessage(string msg, string title, Window ownerWindow = null);
        bool ShowWarningMessageWithOverride(string msg, string title, Window ownerWindow = null);
        void ShowErrorMessage(string msg, string title, Window ownerWindow = null);
        void ShowValidationErrorMsgWithList(string msg, Dictionary<string, List<string>> Errors, Window ownerWindow = null);
        /// <summary>
        /// The No button is the default unless a caller passes another MessageBoxButtonDefault.
        /// </summary>
        bool ShowYesNoMessage(string msg, string title, MessageBoxButtonDefault defaultBtn = MessageBoxButtonDefault.No,
                                            Window ownerWindow = null);
        bool ShowYesNoChkBoxMessage(string msg, string title, MsgBoxExCheckBoxData chkBoxData, Window ownerWindow = null);
        bool ShowOKCancelMessage(string msg, string title, Window ownerWindow = null);
        bool ShowRetrySkipBackupMessage(string msg, string title, Window ownerWindow = null);
        void ShowNonCriticalExceptionMessage(string msg, string instruction, string emsg, bool showSupport = true, Window ownerWindow = null);
        /// <summary>
        /// The two overloads differ in the third argument: error text, which is optional here, or
        /// an Exception, which the other overload requires.
        /// </summary>
        void ShowExceptionMessage(string msg, string instruction, string emsg = null, bool showSupport = true, Window ownerWindow = null);
        void ShowExceptionMessage(string msg, string instruction, System.Exception e, bool showSupport = true, Window ownerWindow = null);
        void ShowImpExpCompletionMessage(string msg, string instruction, string emsg, bool showSupport = true, Window ownerWindow = null);
        void ShowUnhandledExceptionMessage(System.Exception e);
        /// <summary>
        /// The file name and the starting folder both default to empty strings.
        /// </summary>
        string GetNewDBPath(string filename = "", string lastFolder ="");
        string GetDBPath(string lastFolder = "");
        string GetLegacyDBPath(string lastfolder, bool bFilterFile, string strLegacyPath);
        /// <summary>
        /// Returns an EApplySourceChange for a list of DocListItemModel items in a given editor
        /// context.
        /// </summary>
        EApplySourceChange ShowSourceChangeDialog(List<DocListItemModel> docList,  EEditorContext editorContext);
        bool ShowRootsMagicExportStatus(string statusMsg, string filePath);
        bool ShowAncQuestExportStatus(string statusMsg, string filePath);
        void ShowLogList(List<string> logList1, List<string> logList2);
    }
}
