/*
 * Drives the upgrade dialog: the start command runs the data service's upgrade to version 3, then
 * runs its 3-to-4 step only if the first call returns true. Both calls receive _DbPath by ref.
 * Progress arrives as UpgradeStatusMessage through the default Messenger, and UpdateStatusView
 * dispatches each message to helpers that update the bound progress, count and text properties.
 * Flags raised by log messages pick the final text in EndConversion. pEndConvertingFlag and
 * _UpgradeUnderway decide which command is enabled. Most helpers call DBUtils.DoEvents after
 * changing state.
 */
using System;
using System.Linq;
using System.Collections.ObjectModel;

using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using System.Windows;
using Microsoft.Win32;

namespace Fenvalix.MainApp {
    public class V3to4UpgradeViewModel : ViewModelBase {
        #region Private Fields

        private readonly IDataService IDataService;
        private readonly IFenvalixDialogService IDialogService;
        private readonly IConfigService IConfigService;

        private String _pInputDBName;                       //  name of the Fenvalix v1 database we are converting from
        private String _pOutputFenvalixDBName;                 //  name of the Fenvalix v2 or v3 database we are converting to
        private String _pOutputLegacyDBName;                //  name of any v3 database we are converting to a v4 database at the end!

        /// <summary>
        /// Set only by con_LogMessage according to message priority; EndConversion checks error
        /// first, then warning, then success, so one error outweighs any number of successes.
        /// </summary>
        private bool _pErrorFlag;
        private bool _pWarningFlag;
        private bool _pSuccessfulFlag;
        private bool _pEndConvertingFlag;

        ObservableCollection<MsgListItem> _MessageList;

        private int _PBar1Value;
        private int _PBar2Value;

        /// <summary>
        /// Used only by the cvBeginLongDoc, DOCLINKTICKER and cvEndLongDoc messages for the
        /// secondary document-linking bar.
        /// </summary>
        private bool _PBarDocLblVis;          
        private bool _PBarDocVis;             
        private int _PBarDocValue;            
        private string _DocMessage;

        /// <summary>
        /// Filled from COUNT messages according to their count type.
        /// </summary>
        private Int64 _TotSubjects;
        private Int64 _TotMedia;
        private Int64 _TotRepos;
        private Int64 _TotSources;
        private Int64 _TotDocuments;
        /// <summary>
        /// Initial texts match what Reset restores, so a fresh and a reset dialog look alike.
        /// </summary>
        private string _FilepathText = "Upgrading Fenvalix database to version 5.";
        private string _ProgressText = "Press Start Button to begin...";


        private int _PBar1Max = 100;
        private int _PBar2Max = 100;
        private int _PBarDocMax = 100;
        private bool _CleanVis;
        /// <summary>
        /// Holds the managed heap size as text with a " MB" suffix, refreshed on every status
        /// message.
        /// </summary>
        private string _TotRAM = "0";

        private string _DbPath = "";

        /// <summary>
        /// _TaskCount counts TABLEEND messages and _TaskCountB counts TABLEBEGIN messages; both are
        /// zeroed at each phase start and written to the log by EndConversion.
        /// </summary>
        private Int64 _TaskCount;
        private Int64 _TaskCountB;
        /// <summary>
        /// incValuePerTable is how far the overall bar advances per finished table or task;
        /// convertMode holds the current phase digit, with 0 meaning no phase has begun yet.
        /// </summary>
        private int incValuePerTable;
        private int convertMode;
        #endregion

        #region Properties
        // This Observable Command is for the UI to connect to.
        public DelegateCommand UpgradeFenvalix3DBCommand { get; set; }

        // This Observable Command is for the UI to connect to.
        public DelegateCommand CancelUpgradeCommand { get; set; }

        /// <summary>
        /// True only while ExecuteUpgdDB3Command is running; it enables Cancel and disables Start.
        /// </summary>
        private bool _UpgradeUnderway;

        /// <summary>
        /// Raises no change notification; the backing field is what the upgrade calls receive by
        /// ref.
        /// </summary>
        public String DbPath { get { return _DbPath; } set { _DbPath = value; } }

        public String pInputDBName {
            get { return _pInputDBName; }
            set { SetValue(ref _pInputDBName, value); }
        }
        public string pOutputFenvalixDBName {
            get { return _pOutputFenvalixDBName; }
            set { SetValue(ref _pOutputFenvalixDBName, value); }
        }
        public string pOutputLegacyDBName {
            get { return _pOutputLegacyDBName; }
            set { SetValue(ref _pOutputLegacyDBName, value); }
        }

        public bool pErrorFlag {  // True for an errenous return from a conversion method
            get { return _pErrorFlag; }
            set { SetValue(ref _pErrorFlag, value); }
        }
        public bool pWarningFlag {  // True for a warning return from a conversion method
            get { return _pWarningFlag; }
            set { SetValue(ref _pWarningFlag, value); }
        }
        public bool pSuccessfulFlag {  // True for a successful return from a conversion method
            get { return _pSuccessfulFlag; }
            set { SetValue(ref _pSuccessfulFlag, value); }
        }
        public bool pEndConvertingFlag {  // If true, conversion has completed
            get { return _pEndConvertingFlag; }
            set { SetValue(ref _pEndConvertingFlag, value); }
        }

        public ObservableCollection<MsgListItem> MessageList {
            get { return _MessageList; }
            set { SetValue(ref _MessageList, value); }
        }

        public string FilepathText {
            get { return _FilepathText; }
            set { SetValue(ref _FilepathText, value); }
        }

        public string ProgressText {
            get { return _ProgressText; }
            set { SetValue(ref _ProgressText, value); }
        }

        public int PBar1Max {
            get { return _PBar1Max; }
            set { SetValue(ref _PBar1Max, value); }
        }
        public int PBar2Max {
            get { return _PBar2Max; }
            set { SetValue(ref _PBar2Max, value); }
        }

        public int PBar1Value {
            get { return _PBar1Value; }
            set { SetValue(ref _PBar1Value, value); }
        }
        public int PBar2Value {
            get { return _PBar2Value; }
            set { SetValue(ref _PBar2Value, value); }
        }

        public bool PBarDocLblVis {
            get { return _PBarDocLblVis; }
            set { SetValue(ref _PBarDocLblVis, value); }
        }
        public bool PBarDocVis {
            get { return _PBarDocVis; }
            set { SetValue(ref _PBarDocVis, value); }
        }
        public int PBarDocMax {
            get { return _PBarDocMax; }
            set { SetValue(ref _PBarDocMax, value); }
        }
        public int PBarDocValue {
            get { return _PBarDocValue; }
            set { SetValue(ref _PBarDocValue, value); }
        }
        public string DocMessage {
            get { return _DocMessage; }
            set { SetValue(ref _DocMessage, value); }
        }

        public Int64 TotSubjects {
            get { return _TotSubjects; }
            set { SetValue(ref _TotSubjects, value); }
        }
        public Int64 TotMedia {
            get { return _TotMedia; }
            set { SetValue(ref _TotMedia, value); }
        }
        public Int64 TotRepos {
            get { return _TotRepos; }
            set { SetValue(ref _TotRepos, value); }
        }
        public Int64 TotSources {
            get { return _TotSources; }
            set { SetValue(ref _TotSources, value); }
        }
        public Int64 TotDocuments {
            get { return _TotDocuments; }
            set { SetValue(ref _TotDocuments, value); }
        }
        public string TotRAM {
            get { return _TotRAM; }
            set { SetValue(ref _TotRAM, value); }
        }

        public bool CleanVis {
            get { return _CleanVis; }
            set { SetValue(ref _CleanVis, value); }
        }

        #endregion

        #region Constructors and Init

        public V3to4UpgradeViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService) {
            LogUtil.Log("V3to4UpgradeViewModel: Starting Constructor.", ELogPriority.Information);

            IDataService = dataService;
            IDialogService = dialogService;
            IConfigService = configService;


            pEndConvertingFlag = false;

            MessageList = new ObservableCollection<MsgListItem>();

            UpgradeFenvalix3DBCommand = new DelegateCommand(ExecuteUpgdDB3Command, CanExecuteUpgdDB3Command);
            CancelUpgradeCommand = new DelegateCommand(ExecuteCancelUpgradeCommand, CanExecuteCancelUpgradeCommand);

            // Every status message reaches UpdateStatusView; the view registers for the same type
            // separately.
            Messenger.Default.Register<UpgradeStatusMessage>(this, UpdateStatusView);
        }

        /// <summary>
        /// Restores the defaults for a new run and raises CanExecuteChanged on both commands, since
        /// their conditions read _UpgradeUnderway, DbPath and pEndConvertingFlag, which change
        /// here.
        /// </summary>
        public void Reset(string dbPath) {
            LogUtil.Log("V3to4UpgradeViewModel: Reseting values.", ELogPriority.Information);

            MessageList.Clear();
            _UpgradeUnderway = false;
            CancelUpgradeCommand.RaiseCanExecuteChanged();
            FilepathText = "Upgrading Fenvalix database to version 5.";
            ProgressText = "Press Start Button to begin...";
            PBar1Max = 100;
            PBar2Max = 100;
            PBar1Value = 0;
            PBar2Value = 0;
            TotSubjects = 0;
            TotRepos = 0;
            TotSources = 0;
            TotDocuments = 0;
            _TaskCount = 0;
            _TaskCountB = 0;
            incValuePerTable = 0;
            convertMode = 0;
            DbPath = dbPath;
            pEndConvertingFlag = false;
            pErrorFlag = false;
            pWarningFlag = false;
            pSuccessfulFlag = false;
            UpgradeFenvalix3DBCommand.RaiseCanExecuteChanged();
        }

        public void SetupDbPath() {
            // Formatted before any dialog, so an empty DbPath shows a blank name here until the
            // lines below replace the text.
            FilepathText = string.Format("Upgrading Fenvalix database: {0} to version 5.", DbPath);

            if (string.IsNullOrEmpty(DbPath)) {
                //  Open the database search form
                OpenFileDialog dlg = new OpenFileDialog {
                    Filter = "All previous Fenvalix databases|*.cdb;*.mdb" + "|Fenvalix 2 & 3 (*.cdb)|*.cdb|Fenvalix 1.23 (*.mdb)|*.mdb",
                    FilterIndex = 1,
                    Title = "Select The Database To Upgrade"
                };

                // ShowDialog returns a nullable bool; only true takes the chosen file, while
                // cancel and false leave DbPath empty.
                if(dlg.ShowDialog() == true) {
                    DbPath = dlg.FileName;
                }
            }

            // With no path, the error lines are added, and CanExecuteUpgdDB3Command then keeps
            // Start disabled.
            if(string.IsNullOrEmpty(DbPath)) {
                AddItem("Error", "No Fenvalix database has been selected. ");
                AddItem("", "Close this window and retry with a selection.");
                FilepathText = "No Fenvalix database has been selected.";
            }
        }
        #endregion

        #region Commands

        private bool CanExecuteCancelUpgradeCommand() {
            return _UpgradeUnderway;
        }

        private void ExecuteCancelUpgradeCommand() {
            IDataService.CancelDBUpgrade(true);
        }


        /// <summary>
        /// Start is allowed only with a path, before any run has ended and while none is underway;
        /// once EndConversion sets pEndConvertingFlag, only Reset re-enables it.
        /// </summary>
        private bool CanExecuteUpgdDB3Command() {
            return !string.IsNullOrEmpty(DbPath) && !pEndConvertingFlag && !_UpgradeUnderway;
        }

        private void ExecuteUpgdDB3Command() {
            _UpgradeUnderway = true;
            CancelUpgradeCommand.RaiseCanExecuteChanged();
            // The flags are cleared here because the messages that follow set them again for this
            // run.
            pErrorFlag = false;
            pWarningFlag = false;
            pSuccessfulFlag = false;
            convertMode = 0;
            AddItem("START", "Beginning the Fenvalix database upgrade process.");

            // Passing _DbPath by ref means any path the service writes back is what the 3-to-4
            // step receives and what DbPath reports afterwards.
            if (IDataService.UpgradeDatabaseTo3(ref _DbPath)) {
                IDataService.UpgradeDatabase3To4(ref _DbPath);
            }

            // Runs after both calls return, so Cancel stays enabled for the whole run.
            _UpgradeUnderway = false;
            CancelUpgradeCommand.RaiseCanExecuteChanged();
        }
        #endregion

        #region Private methods

        private void AddItem(string cat, string msg) {
            MessageList.Add(new MsgListItem {
                Category=cat, Message=msg, Content = msg
            });
        }

        /// <summary>
        /// Picks the progress text by which table names are present, then restarts the row bar with
        /// Rows as its maximum.
        /// </summary>
        private void BeginTableConversion(string TableNameConversionFrom, string TableNameConversionTo, int Rows) {
            if (string.IsNullOrEmpty(TableNameConversionFrom)) {
                if (string.IsNullOrEmpty(TableNameConversionTo))
                    ProgressText = string.Format("Writing data to table: {0}", TableNameConversionTo);
                else
                    ProgressText = string.Format("Converting data from table: {0}", TableNameConversionTo);
            }
            else
                ProgressText = string.Format("Converting data from {0} to {1}", TableNameConversionFrom, TableNameConversionTo);

            PBar1Max = Rows; PBar1Value = 0;
            _TaskCountB++;
            DBUtils.DoEvents();
        }
        private void BeginTask(string Message, int Rows) {
            ProgressText = Message;
            PBar1Max = Rows; PBar1Value = 0;
            _TaskCountB++;
            DBUtils.DoEvents();
        }
        /// <summary>
        /// Fills the row bar and advances the overall bar; in phase 2, for example, each table adds
        /// 5, so 20 tables reach the maximum of 100. Nothing here limits the value to PBar2Max.
        /// </summary>
        private void EndTableOrTask() {
            PBar1Value = PBar1Max;
            PBar2Value += incValuePerTable;
            _TaskCount++;
            DBUtils.DoEvents();
        }
        /// <summary>
        /// RowIndex is measured against the PBar1Max set by the latest table or task start.
        /// </summary>
        private void EndRowConversion(int RowIndex) {
            PBar1Value = RowIndex;
            DBUtils.DoEvents();
        }

        /// <summary>
        /// The message's first character must be the next phase digit, for example "2..." gives
        /// NextMode 2; a non-digit makes int.Parse throw FormatException. An empty message changes
        /// nothing.
        /// </summary>
        private void BeginConversion(string Message) {
            if (string.IsNullOrEmpty(Message)) return;

            int NextMode = int.Parse(Message.Substring(0, 1));

            // The counters restart with every phase, so EndConversion logs only the last phase's
            // counts.
            _TaskCount = 0; _TaskCountB = 0;
            switch (convertMode) {
                // incValuePerTable is chosen only here, from the first phase, and then kept for
                // later phases; a first digit other than 1, 2 or 3 leaves the 0 set by Reset, so
                // the overall bar does not move.
                case 0: // Starting, Initialize based on first phase
                    PBar2Max = 100;
                    switch (NextMode) {
                        case 1:
                            incValuePerTable = 2;
                            break;
                        case 2:
                            incValuePerTable = 5;
                            break;
                        case 3:
                            incValuePerTable = 4;
                            break;
                    }
                    convertMode = NextMode;
                    break;

                case 1: // Mode 1 complete, start Mode 2 - no init to do here yet
                    convertMode = NextMode;
                    break;

                case 2: // Mode 2 complete, begin mode 3
                    convertMode = NextMode;
                    break;

                case 3: // Mode 3 complete, begin mode 4
                    // The banner is added only when phase 3 is followed by another phase 3
                    // message.
                    if (NextMode == 3)
                        AddItem("******", "Beginning final conversion to version 5");
                    convertMode = NextMode;
                    break;
            }
            DBUtils.DoEvents();
        }
        /// <summary>
        /// Chooses the closing text from the flags in the order error, warning, success, and
        /// otherwise reports termination.
        /// </summary>
        private void EndConversion() {
            if (pErrorFlag)
                ProgressText = "The database conversion was completed with errors (see below).";
            else if (pWarningFlag)
                ProgressText = "The database conversion was completed with warnings (see below).";
            else if (pSuccessfulFlag)
                ProgressText = "Database conversion successfully completed!";
            else
                ProgressText = "The database conversion has been terminated.";
            // This line writes the task and begin counts to the log, leaving the result text
            // chosen just above on the dialog.
            LogUtil.Log(string.Format("Task Count: {0}  begins: {1}", _TaskCount, _TaskCountB), ELogPriority.Information);
            // The overall bar is set to 100 whatever the per-table increments reached.
            PBar1Value = 0; PBar2Value = 100;
            pEndConvertingFlag = true;  // Abandon further processing
            DBUtils.DoEvents();
            // Re-evaluates Start, which pEndConvertingFlag now disables.
            UpgradeFenvalix3DBCommand.RaiseCanExecuteChanged();
        }
        /// <summary>
        /// Each image error becomes a displayed warning, so it sets pWarningFlag; RowIndex is not
        /// read.
        /// </summary>
        private void ImageFileError(int RowIndex, string Message) {
            con_LogMessage(Message, ELogPriority.Warning, true);
            DBUtils.DoEvents();
        }

        /// <summary>
        /// Logs both texts, shows the failure dialog and then asks the data service to cancel;
        /// pErrorFlag is not set here, so the closing text depends on the log messages received.
        /// </summary>
        private void con_Error(string message, string exceptionMsg) {   // Errors immediately cease conversion
            
            LogUtil.Log(message, ELogPriority.Error);
            LogUtil.Log(exceptionMsg, ELogPriority.Error);

            IDialogService.ShowExceptionMessage(message,
                    "The upgrade has failed.  Contact Fenvalix support for assistance in resolving the issue.", exceptionMsg, true);

            IDataService.CancelDBUpgrade(true);
            DBUtils.DoEvents();
        }

        /// <summary>
        /// The priority picks the flag, the log level and the list category; Display false writes
        /// only to the log, and any other priority changes nothing.
        /// </summary>
        private void con_LogMessage(string message, ELogPriority TypeMessage, bool Display) {
            switch(TypeMessage) {
                case ELogPriority.Information:
                    pSuccessfulFlag = true;  // this method gets run for a successful test
                    LogUtil.Log(message, ELogPriority.Information);
                    if (Display) AddItem("", message);
                    break;
                case ELogPriority.Error:
                    pErrorFlag = true;
                    LogUtil.Log(message, ELogPriority.Error);
                    if (Display) AddItem("ERROR", message);
                    break;
                case ELogPriority.Warning:
                    pWarningFlag = true;  
                    LogUtil.Log(message, ELogPriority.Warning);
                    if (Display) AddItem("WARNING", message);
                    break;

            }
            DBUtils.DoEvents();
        }


        #endregion

        private void UpdateStatusView(UpgradeStatusMessage msg) {
            // Integer division drops the remainder, for example 157,286,400 bytes gives 150 MB.
            Int64 ramUsed = GC.GetTotalMemory(false) / 1024 / 1024;
            TotRAM = ramUsed.ToString() + " MB";

            switch (msg.Action) {
                case EConvMsgType.cvLog:
                    con_LogMessage(msg.Message, msg.TypeMessage, msg.Display);
                    break;
                case EConvMsgType.cvError:
                    con_Error(msg.Message, msg.ExceptionMsg);
                    break;
                // The view handles these two actions as well, switching the cursor and buttons.
                case EConvMsgType.METHODBEGIN:
                    BeginConversion(msg.Message);
                    break;
                case EConvMsgType.METHODEND:
                    EndConversion();
                    break; 
                case EConvMsgType.TABLEBEGIN:
                    // A non-empty Message marks a named task; otherwise the table names build the
                    // progress text.
                    if(!string.IsNullOrEmpty(msg.Message))
                        BeginTask(msg.Message, msg.Rows);
                    else
                        BeginTableConversion(msg.TableNameConversionFrom, msg.TableNameConversionTo, msg.Rows);
                    break;
                case EConvMsgType.TABLEEND:
                    EndTableOrTask();
                    break;
                case EConvMsgType.ROW:
                    EndRowConversion(msg.RowIndex);
                    break;
                case EConvMsgType.cvImageError:
                    ImageFileError(msg.RowIndex, msg.Message);
                    break;
                case EConvMsgType.COUNT:
                    // Count types other than these five are ignored.
                    switch (msg.CountType) {
                        case EConvCountType.Subjects:
                            TotSubjects = msg.Count;
                            break;
                        case EConvCountType.Media:
                            TotMedia = msg.Count;
                            break;
                        case EConvCountType.Repositories:
                            TotRepos = msg.Count;
                            break;
                        case EConvCountType.Sources:
                            TotSources = msg.Count;
                            break;
                        case EConvCountType.Documents:
                            TotDocuments = msg.Count;
                            break;
                    }
                    break; 
                // CleanVis is true only between the begin and end memory-clear messages.
                case EConvMsgType.cvBeginMemClear:
                    CleanVis = true;
                    break;
                case EConvMsgType.cvEndMemClear:
                    CleanVis = false;
                    break;
                case EConvMsgType.cvBeginLongDoc:
                    PBarDocLblVis = true;
                    PBarDocMax = 100;
                    PBarDocValue = 0;
                    PBarDocVis = true;
                    // RowIndex carries the subject count for the label, while the bar keeps a
                    // maximum of 100 for the ticker values that follow.
                    DocMessage = string.Format("Linking {0} subjects", msg.RowIndex.ToString());
                    DBUtils.DoEvents();
                    break;
                case EConvMsgType.DOCLINKTICKER:
                    PBarDocValue = msg.RowIndex;
                    DBUtils.DoEvents();
                    break;
                // Hides the document bar and label again and leaves the bar full.
                case EConvMsgType.cvEndLongDoc:
                    PBarDocLblVis = false;
                    PBarDocMax = 100;
                    PBarDocValue = 100;
                    PBarDocVis = false;
                    DBUtils.DoEvents();
                    break;
            }
        }
    }
}
