/*
 * Drives the editor for one information record, whose document and template are held by the data
 * service rather than by this class. The constructor reads the editor layout sizes from user
 * settings, subscribes handlers on the default messenger and creates the commands. The view then
 * calls Initialize, and a caller loads a record with OpenDocument or ConvertDocument. Each command
 * checks the in-progress flags and calls UpdateCommands around its work so that buttons are
 * enabled or disabled. Saving runs through PerformDocumentSave, which validates, saves, updates
 * any parent research task link and broadcasts a RecordChangeMessage. Cleanup removes the
 * subscriptions and drops the commands.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Dynamic;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Fenvalix.ReportService;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Keeps editor-level state such as busy flags, layout sizes, subject type and initial source.
    /// Record data is read from the data service on each access; only the template is cached, in
    /// Template.
    /// </summary>
    public class DocumentEditorViewModel : FenvalixPanelViewModel
    {
        #region Fields

        /// <summary>
        /// Source of the current document, template and layouts. The getters in the current-record
        /// region query it on every read instead of caching the result.
        /// </summary>
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private readonly IReportService _ReportService;
        private enum DesignerTypes
        {
            Form = 0,
            Grid = 1
        }


        /// <summary>
        /// Loaded once by GetNavData and kept for later documents. GetNavData reads only the child
        /// group whose index equals the integer value of NavClass.
        /// </summary>
        protected NavTreeModel _FullNavTree;
        /// <summary>
        /// The visible children of the NavClass group. GetNavData rebuilds it, and
        /// ExecuteNewDocument hands it to the template selector.
        /// </summary>
        protected ObservableCollection<NavTreeModel> _ViewNavigation;
        /// <summary>
        /// Written by PerformDocumentSave. ExecuteNewDocument reads it after calling
        /// ExecuteSaveDocument to decide whether to go on to template selection.
        /// </summary>
        private bool _LastSaveCompleted = true;
        /// <summary>
        /// Cached from the data service by OpenDocument and ConvertDocument. Cleanup clears the
        /// data service's current template only while this is non-null.
        /// </summary>
        private TEMPLATEVM Template;
        private bool _DetailCopyMode;
        private long _ActiveSubjType;
        private bool _ActiveSubjEnabled;
        private long _ActiveSubjTypeIcon;
        /// <summary>
        /// Set from MediaActivityInProgressMessage. While it is true the new, save and cancel
        /// commands are disabled.
        /// </summary>
        private bool _MediaActivityInProgress;
        /// <summary>
        /// The button shows this text for ordinary records. SetInitialSource switches to
        /// newDocText2 when the initial source carries a parent task.
        /// </summary>
        private string newDocText1 = "Save and Start New Record";
        private string newDocText2 = "Save and Start New Record";
        private string newDocToolTip = "Saves current information record and starts a new one.";
        /// <summary>
        /// Re-entrancy guard shared by export, report, save and cancel. While it is true those
        /// commands refuse to start, and CanCloseEditor refuses to close unless an unstable
        /// shutdown is under way.
        /// </summary>
        private bool _CommandInProgress;
        /// <summary>
        /// Stays Internal until Initialize applies the configured startup mode.
        /// </summary>
        private EMediaViewerUseModes _CurrentViewerUseMode = EMediaViewerUseModes.Internal;
        /// <summary>
        /// Passed to the SubjectSelectorView constructor. It is set back to true when the window
        /// loads, closes or is confirmed closing, and in Cleanup. It is cleared after each selector
        /// dialog, so only the first link after one of those events passes true.
        /// </summary>
        private bool _resetSelector = true;
        private string _newDocButtonText;
        private string _newDocToolTip;
        /// <summary>
        /// Per-instance identifier included in log lines, so that entries from different editor
        /// instances can be told apart.
        /// </summary>
        private Guid _DocEditVMGuid;
        /// <summary>
        /// Separate busy flag for adding and linking subjects, independent of _CommandInProgress.
        /// Subject actions and save/export can therefore be blocked separately.
        /// </summary>
        private bool _actionInProgress;

        /// <summary>
        /// Set by SetInitialSourceMessage and cleared by OpenDocument and cancel. When it has a
        /// ParentTask, saving adds or refreshes the record's link in that task. ExecuteNewDocument
        /// also copies its source and repository into the new record request.
        /// </summary>
        private SetInitialSourceMessage _InitialSource = null;
        /// <summary>
        /// Document ID passed to OpenDocument, or -1 when a new record was created.
        /// PerformDocumentSave reports the record as new when this is zero or less.
        /// </summary>
        private long _OriginalID;
        /// <summary>
        /// These four sizes are read from user settings in the constructor and written back by
        /// SaveHgtSettings.
        /// </summary>
        private GridLength _DocInfoViewHgt;
        private GridLength _DocDetailsHgt;
        private GridLength _DocSubjectsHgt;
        private GridLength _DocTabCtrlWidth;

        #endregion

        #region Properties


        ///////////////////////////////////////////////////
        #region Commands
        public DelegateCommand NewDocumentCommand { get; set; }
        public DelegateCommand SaveDocumentCommand { get; set; }
        public DelegateCommand<bool> CancelDocumentEditCommand { get; set; }
        public DelegateCommand NewSubjectDocumentCommand { get; set; }
        public DelegateCommand LinkSubjectDocumentCommand { get; set; }
        public DelegateCommand<int> ExportRecordCommand { get; set; }
        public DelegateCommand RunReportCommand { get; set; }
        #endregion
        ///////////////////////////////////////////////////


        public ENavigation_Class NavClass { get; set; }

        /// <summary>
        /// Set to true by each of the four layout setters and cleared by SaveHgtSettings.
        /// PerformDocumentSave writes the sizes early only while it is true.
        /// </summary>
        public bool DirtyHgtSettings { get; set; }
        public long? ResearchObjectiveID { get; set; }

        /// <summary>
        /// The setter stores the mode in user settings as an int, so the AsLast startup option in
        /// Initialize can restore it. It raises no property change notification.
        /// </summary>
        public EMediaViewerUseModes CurrentMediaViewerUseMode
        {
            get { return _CurrentViewerUseMode; }
            set
            {
                _CurrentViewerUseMode = value;
                Properties.Settings.Default.ViewerUseMode = (int)value;
            }
        }

        /// <summary>
        /// Every assignment broadcasts a CopyModeChangeMessage, including one that repeats the
        /// current value, so listening editors follow the copy mode.
        /// </summary>
        public bool DetailCopyMode
        {
            get { return _DetailCopyMode; }
            set
            {
                _DetailCopyMode = value;
                this.Send(new CopyModeChangeMessage() { CopyFields = _DetailCopyMode });
                RaisePropertyChanged("DetailCopyMode");
            }
        }



        #region New Document Button Text
        public string NewDocText
        {
            get { return _newDocButtonText; }
            set
            {
                _newDocButtonText = value;
                RaisePropertyChanged("NewDocText");
            }
        }

        public string NewDocToolTip
        {
            get { return _newDocToolTip; }
            set
            {
                _newDocToolTip = value;
                RaisePropertyChanged("NewDocToolTip");
            }
        }
        #endregion


        #region Active Subect Info
        /// <summary>
        /// Setting the type also sets ActiveSubjTypeIcon to the same number, so the icon binding
        /// follows the selected subject type.
        /// </summary>
        public long ActiveSubjType
        {
            get { return _ActiveSubjType; }
            set
            {
                _ActiveSubjType = value;
                ActiveSubjTypeIcon = value;
                RaisePropertyChanged("ActiveSubjType");
            }
        }
        public bool ActiveSubjEnabled
        {
            get { return _ActiveSubjEnabled; }
            set
            {
                _ActiveSubjEnabled = value;

                RaisePropertyChanged("ActiveSubjEnabled");
            }
        }
        public long ActiveSubjTypeIcon
        {
            get { return _ActiveSubjTypeIcon; }
            set
            {
                _ActiveSubjTypeIcon = value;

                RaisePropertyChanged("ActiveSubjTypeIcon");
            }
        }
        #endregion



        #region Subject Drop Down Info
        private List<EnumLabelBinder> _subjectTypes;
        /// <summary>
        /// Filled from the template's allowed subject types whenever a record is opened or
        /// converted.
        /// </summary>
        public List<EnumLabelBinder> SubjectTypes
        {
            get { return _subjectTypes; }
            set
            {
                _subjectTypes = value;
                RaisePropertiesChanged("SubjectTypes");
            }
        }
        #endregion



        #region Current Information Record Information

        /// <summary>
        /// Each of these getters calls the data service on every read, so they always reflect
        /// whatever document or template is current there.
        /// </summary>
        public long CurrentTemplateCode { get { return _DataService.CurrentTemplateCode(); } }
        public ETemplateFormatType CurrentTemplateFormat { get { return _DataService.CurrentTemplateFormat(); } }

        /// <summary>
        /// Expects a current template, because the template's TITLE is read without a null check.
        /// </summary>
        public string CurrentTemplateTitle { get { return _DataService.GetCurrentTemplate().TITLE; } }
        /// <summary>
        /// Returns null when no document is loaded. In C# a lifted comparison such as null &lt;= 0
        /// is false, so callers that test this value against 0 skip that branch for a missing
        /// document.
        /// </summary>
        public long? CurrentDocumentId
        {
            get
            {
                if (_DataService.GetCurrentDocument() == null) return null;
                return _DataService.GetCurrentDocument().DocumentID;
            }

        }
        #endregion

        #region Editor Layout
        /// <summary>
        /// Each layout setter marks the sizes dirty, so the next save writes them to user settings.
        /// </summary>
        public GridLength DocInfoViewHgt
        {
            get { return _DocInfoViewHgt; }
            set
            {
                _DocInfoViewHgt = value;
                DirtyHgtSettings = true;
                RaisePropertyChanged("DocInfoViewHgt");
            }
        }
        public GridLength DocDetailsHgt
        {
            get { return _DocDetailsHgt; }
            set
            {
                _DocDetailsHgt = value;
                DirtyHgtSettings = true;
                RaisePropertyChanged("DocDetailsHgt");
            }
        }
        public GridLength DocSubjectsHgt
        {
            get { return _DocSubjectsHgt; }
            set
            {
                _DocSubjectsHgt = value;
                DirtyHgtSettings = true;
                RaisePropertyChanged("DocSubjectsHgt");
            }
        }
        public GridLength DocTabCtrlWidth
        {
            get { return _DocTabCtrlWidth; }
            set
            {
                _DocTabCtrlWidth = value;
                DirtyHgtSettings = true;
                RaisePropertyChanged("DocTabCtrlWidth");
            }
        }
        #endregion

        /// <summary>
        /// GetNavData assigns the backing field directly and raises the change itself, which
        /// bypasses this setter.
        /// </summary>
        public ObservableCollection<NavTreeModel> ViewNavigation
        {
            get { return _ViewNavigation; }
            set { SetValue(ref _ViewNavigation, value, () => ViewNavigation); }
        }

        /// <summary>
        /// Set from outside this class. SetupMediaViewer does nothing while it is below 0.5, so a
        /// height of 0 skips viewer setup.
        /// </summary>
        public double FullContentHgt { get; set; }
        /// <summary>
        /// Updated by ValidationChangeMessage and recomputed as a side effect each time
        /// CanSaveDocument runs. CanExecuteNewDocument reads whichever value was written last.
        /// </summary>
        public bool IsValid { get; set; }
        #endregion

        #region Constructors
        /// <summary>
        /// Registrations come before command creation. UpdateCommands checks NewDocumentCommand for
        /// null, so a message handled during construction does not touch commands that do not yet
        /// exist.
        /// </summary>
        public DocumentEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IReportService reportService)
        {
            _DocEditVMGuid = Guid.NewGuid();
            LogUtil.Log(string.Format("InfoEditorViewModel {0}: Starting Constructor.", _DocEditVMGuid.ToString()), ELogPriority.Information);

            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _ReportService = reportService;

            // Each stored settings string is converted to a GridLength, with null passed as the
            // second argument to the converter.
            _DocInfoViewHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocInfoViewHgt, null);
            _DocDetailsHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocDetailsHgt, null);
            _DocSubjectsHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocSubjectsHgt, null);
            _DocTabCtrlWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocTabCtrlWidth, null);

            // Selects which branch of the navigation tree GetNavData shows, through the enum's
            // integer value.
            NavClass = ENavigation_Class.ncDocument;
            
            // Starts with the plain button text. SetInitialSource may change it later.
            NewDocText = newDocText1;
            NewDocToolTip = newDocToolTip;

            #region Messages
            // String messages carry control signals, which MsgMonitor tells apart by their exact
            // text.
            this.Register<string>(MsgMonitor);
            this.Register<ShowMediaItemMessage>(ShowMedia);
            this.Register<AddLinkSubjectMessage>(AddLinkSubject);

            this.Register<ReadyToGenEventsMessage>(EventGenerationMonitor);

            this.Register<EditorDataLoadedMessage>(DataLoadedMonitor);
            this.Register<ValidationChangeMessage>(UpdateValidation);

            this.Register<MediaActivityInProgressMessage>(MediaActionUpdate);

            this.Register<SetInitialSourceMessage>(SetInitialSource);
            #endregion

            #region Commands
            // Each command pairs an execute method with a can-execute method. UpdateCommands
            // raises CanExecuteChanged on all seven after any change to the busy or validity
            // state.
            NewDocumentCommand = new DelegateCommand(ExecuteNewDocument, CanExecuteNewDocument);
            SaveDocumentCommand = new DelegateCommand(ExecuteSaveDocument, CanSaveDocument);
            CancelDocumentEditCommand = new DelegateCommand<bool>(ExecuteCancelDocument, CanCancelDocument);
            NewSubjectDocumentCommand = new DelegateCommand(ExecuteNewSubjectDocument, CanNewSubjectDocument);
            LinkSubjectDocumentCommand = new DelegateCommand(ExecuteLinkSubjectDocument, CanLinkSubjectDocument);
            ExportRecordCommand = new DelegateCommand<int>(ExecuteExportRecordCmd, CanExportRecord);
            RunReportCommand = new DelegateCommand(ExecuteRunReportCmd, CanRunReport);
            #endregion

            IsValid = true;
        }
        #endregion

        #region Methods

        #region Commands and Actions

        /// <summary>
        /// Export needs an idle editor and both a current template and a current document. The
        /// final test on CurrentDocumentId reads the same document again.
        /// </summary>
        private bool CanExportRecord(int arg)
        {
            if (_CommandInProgress) return false;

            TEMPLATEVM templateInfo = _DataService.GetCurrentTemplate();
            DocumentDataModelVM documentInfo = _DataService.GetCurrentDocument();


            if ((templateInfo != null) && (documentInfo != null))
            {
                return (CurrentDocumentId != null);
            }

            return false;
        }

        /// <summary>
        /// Makes sure the record is saved before asking for an export. A new record (ID zero or
        /// less) or a changed record triggers an offer to save. If the user cancels or the save
        /// does not fix the state, the method returns quietly. The busy flag is cleared and the
        /// commands are refreshed on every exit path.
        /// </summary>
        private void ExecuteExportRecordCmd(int obj)
        {
            if (_CommandInProgress) return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {
                // A null ID compares false here, so a missing ID falls through to the IsChanged
                // check on the else branch.
                if (CurrentDocumentId <= 0)
                {                    
                    if (_DialogService.ShowOKCancelMessage("This record is new and must be saved before exporting.  Save it now?", "Save Record"))
                    {
                        if (!PerformDocumentSave(false, false))
                        {
                            _CommandInProgress = false;
                            UpdateCommands();
                            return;
                        }
                    }
                    // Checked again after the prompt, because the user may have chosen Cancel,
                    // leaving the record unsaved with its ID still zero or less.
                    if (CurrentDocumentId <= 0)
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;
                    }
                }
                else if (_DataService.GetCurrentDocument().IsChanged)
                {
                    if (_DialogService.ShowOKCancelMessage("This record has changed and must be saved before exporting.  Save it now?", "Save Record"))
                    {
                        if (!PerformDocumentSave(false, false))
                        {
                            _CommandInProgress = false;
                            UpdateCommands();
                            return;
                        }
                    }
                    // After the prompt the record must no longer be changed. Otherwise the export
                    // is dropped without a message.
                    if (_DataService.GetCurrentDocument().IsChanged)
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;

                    }
                }



                // 0 is treated as the default choice, 1. Choice 1 sends an Excel export request and
                // choice 2 a PDF one. Any other value falls through the switch and sends nothing.
                if (obj==0)
                {
                    obj = 1;
                }
                switch (obj)
                {
                    case 1:
                        {
                            // Export requests go out as PrintRecordMessage with PrintRecord false.
                            // The listener does the actual work, using the template title as the
                            // item name.
                            this.Send(new PrintRecordMessage
                            {
                                EditorContext = EEditorContext.Document,
                                ItemName = _DataService.GetCurrentTemplate().TITLE,
                                PrintRecord = false,
                                ExportToExcel = true,
                                ExportToPdf = false
                            });
                            break;
                        }
                    case 2:
                        {
                            this.Send(new PrintRecordMessage
                            {
                                EditorContext = EEditorContext.Document,
                                ItemName = _DataService.GetCurrentTemplate().TITLE,
                                PrintRecord = false,
                                ExportToExcel = false,
                                ExportToPdf = true
                            });
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // The flag is also cleared after the catch, and that tail calls UpdateCommands.
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while exporting record. ",
                    "Contact Fenvalix support for assistance.", ex);

            }
            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Uses the same enabling rules as export: an idle editor, a template and a document.
        /// </summary>
        private bool CanRunReport()
        {
            if (_CommandInProgress) return false;

            TEMPLATEVM templateInfo = _DataService.GetCurrentTemplate();
            DocumentDataModelVM documentInfo = _DataService.GetCurrentDocument();


            if ((templateInfo != null) && (documentInfo != null))
            {
                return (CurrentDocumentId != null);
            }

            return false;
        }

        /// <summary>
        /// Follows the same save-first flow as export, with two additions. A saved record first has
        /// its subject content refreshed, and a saved, unchanged record has its grid and document
        /// settings stored. A RunReportMessage for this one record is then sent.
        /// </summary>
        private void ExecuteRunReportCmd()
        {
            if (_CommandInProgress) return;

            _CommandInProgress = true;
            UpdateCommands();
            try
            {

                {

                    // Runs before the IsChanged check below, so that check sees the document after
                    // this refresh.
                    if (CurrentDocumentId > 0)
                    {
                        _DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());
                    }

                    if (CurrentDocumentId <= 0)
                    {
                        if (_DialogService.ShowOKCancelMessage("This record is new and must be saved before generating reports.  Save it now?", "Save Record"))
                        {
                            if (!PerformDocumentSave(false, false))
                            {
                                _CommandInProgress = false;
                                UpdateCommands();
                                return;
                            }
                        }
                        if (CurrentDocumentId <= 0)
                        {
                            _CommandInProgress = false;
                            UpdateCommands();
                            return;
                        }

                    }
                    else if (_DataService.GetCurrentDocument().IsChanged)
                    {
                        if (_DialogService.ShowOKCancelMessage("This record has changed and must be saved before generating reports.  Save it now?", "Save Record"))
                        {
                            if (!PerformDocumentSave(false, false))
                            {
                                _CommandInProgress = false;
                                UpdateCommands();
                                return;
                            }
                        }
                        if (_DataService.GetCurrentDocument().IsChanged)
                        {
                            _CommandInProgress = false;
                            UpdateCommands();
                            return;

                        }
                    }
                    else
                    {
                        // Reached only for a saved, unchanged record. Listeners are asked to
                        // serialize their grids before the document settings are saved.
                        this.Send("SERIALIZE DOCUMENT GRIDS");
                        _DataService.SaveDocSettings();
                    }

                    // The report is limited to this single record, so a missing ID ends the
                    // command without sending anything.
                    List<long> docIDs = new List<long>();
                    if (CurrentDocumentId.HasValue)
                    {
                        docIDs.Add(CurrentDocumentId.Value);
                    }
                    else
                    {
                        _CommandInProgress = false;
                        UpdateCommands();
                        return;
                    }
                    // Asks for a table report from the information record report group for exactly
                    // the IDs given. Filtering, cached mode and user selection are turned off, and
                    // no specific report is chosen.
                    this.Send(new RunReportMessage
                    {
                        ForceAllRecords = false,
                        RecordSelections = docIDs.ToArray(),
                        ReportID = null,
                        EnableSelections = false,
                        ReportType = EReportTypes.Table,
                        ReportTemplateGroup = Constants.INFOREC_REPORTS_GROUP,
                        ApplyFilter = false,
                        UseCachedMode = false,
                    });
                }

            }
            catch (Exception ex)
            {
                _CommandInProgress = false;
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while running report. ",
                    "Contact Fenvalix support for assistance.", ex);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Updates the media busy flag and refreshes the commands so that new, save and cancel
        /// follow it.
        /// </summary>
        private void MediaActionUpdate(MediaActivityInProgressMessage obj)
        {
            _MediaActivityInProgress = obj.CriticalActionInProgress;
            UpdateCommands();
        }
        private void UpdateValidation(ValidationChangeMessage msg)
        {
            IsValid = msg.IsValid;
            UpdateCommands();
        }
        /// <summary>
        /// Only a data-loaded message for the document context triggers viewer setup. Other
        /// editors' loads are ignored.
        /// </summary>
        private void DataLoadedMonitor(EditorDataLoadedMessage msg)
        {
            if (msg.EditorContext != EEditorContext.Document) return;
            SetupMediaViewer();
        }

        /// <summary>
        /// Writes the answer back into the received message, so the sender reads DenyAction after
        /// Send returns. Generation is denied when any subject has an empty NAME.
        /// </summary>
        private void EventGenerationMonitor(ReadyToGenEventsMessage msg)
        {
            msg.DenyAction = !CurrentDocSubjectsValidation();
        }
        /// <summary>
        /// Broadcasts a callback under the token. Every listener that calls it with true makes the
        /// result false. For example, replies of false and true OR together to true, so the method
        /// returns false. With no listeners the method returns true. This relies on handlers
        /// running during Send.
        /// </summary>
        private bool OKToChangeSubjects()
        {
            bool shouldWaitToChange = false;
            this.Send<Action<bool>>((shouldWait) => { shouldWaitToChange |= shouldWait; }, "OKAY TO CHANGE SUBJECTS");
            return !shouldWaitToChange;
        }
        /// <summary>
        /// Same callback pattern as OKToChangeSubjects, under the save token. PerformDocumentSave
        /// uses it when asked to check first.
        /// </summary>
        private bool OKToSaveSubjects()
        {
            bool shouldWaitToSave = false;
            this.Send<Action<bool>>((shouldWait) => { shouldWaitToSave |= shouldWait; }, "OKAY TO SAVE SUBJECTS");
            return !shouldWaitToSave;
        }

        /// <summary>
        /// Initializes viewmodel (should be called from view)
        /// </summary>
        public void Initialize()
        {
            // Resets the command flag and applies the configured default copy mode and Person as
            // the subject type. The viewer mode comes from options: PreConfigure gives Internal,
            // AllMaximized gives External, AsLast restores the stored int. Any other startup value
            // leaves the current mode.
            LogUtil.Log(string.Format("InfoEditorViewModel {0}: Initialize.", _DocEditVMGuid.ToString()), ELogPriority.Information);
            DetailCopyMode = _ConfigService.GetOptions().DefaultCodeMode4DocDetails;
            ActiveSubjType = (long)ESubjectType.Person;
            ActiveSubjEnabled = true;
            _CommandInProgress = false;
            switch (_ConfigService.GetOptions().MediaViewerStartup)
            {
                case EMediaViewerStartup.PreConfigure:
                    {
                        CurrentMediaViewerUseMode = EMediaViewerUseModes.Internal;
                        break;
                    }
                case EMediaViewerStartup.AllMaximized:
                    {
                        CurrentMediaViewerUseMode = EMediaViewerUseModes.External;
                        break;
                    }
                case EMediaViewerStartup.AsLast:
                    {
                        CurrentMediaViewerUseMode = (EMediaViewerUseModes)Properties.Settings.Default.ViewerUseMode;
                        break;
                    }
            }
        }

        /// <summary>
        /// Reacts only to media owned by a document, asking the viewer to show itself. Other owner
        /// types are ignored.
        /// </summary>
        private void ShowMedia(ShowMediaItemMessage obj)
        {

            if (obj.OwnerType == EMediaOwnerType.DOCUMENT)
            {
                if (_CurrentViewerUseMode == EMediaViewerUseModes.External)
                {
                    this.Send(new ViewerActionMessage
                    {
                        EditorType = EMediaOwnerType.DOCUMENT,
                        ViewerAction = EViewerActions.ShowViewer
                    });
                }
                else
                {
                    this.Send(new ViewerActionMessage
                    {
                        EditorType = EMediaOwnerType.DOCUMENT,
                        ViewerAction = EViewerActions.ShowViewer
                    });
                }
            }



        }
        /// <summary>
        /// Dispatches control strings by exact text; unknown strings are ignored. On closing
        /// confirmation CanCloseEditor may prompt to save. The layout sizes are saved only when
        /// closing is allowed.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "DOCUMENT WINDOW LOADED")
            {
                UpdateCommands();
                SetupMediaViewer(); //Ensures initial event while DocEditor window open is handled correctly
                _resetSelector = true;
            }
            else if (msg == "DOCUMENT DATA UPDATE")
            {
                UpdateCommands();

            }

            else if (msg == "DOCUMENT CLOSING")
            {
                _resetSelector = true;
            }
            else if (msg == "CONFIRMING DOCUMENT CLOSING")
            {
                bool saved;
                if (CanCloseEditor(out saved))
                {
                    _resetSelector = true;
                    SaveHgtSettings();

                }
            }

        }
        /// <summary>
        /// Stores the source for later saves and new-record requests. OpenDocument clears
        /// _InitialSource, so this message only takes effect if it arrives after OpenDocument.
        /// </summary>
        public void SetInitialSource(SetInitialSourceMessage obj)
        {
            _InitialSource = obj;

            if (_InitialSource.ParentTask != null)
            {
                NewDocText = newDocText2;
            }
            else
            {
                NewDocText = newDocText1;
            }
        }


        /// <summary>
        /// ensures media viewer on and configured correctly
        /// (Also sends an Event message if a mediapath is set.)
        /// </summary>
        public void SetupMediaViewer()
        {
            // Sends the viewer mode first, then looks for the media whose MEDIAID equals
            // DISPLAYONEDIT. It searches the document's own links, then the source's links if none
            // matched. For example, with DISPLAYONEDIT 7 and a match only among the source links,
            // one ShowMediaItemMessage is sent for that source link. With no match, or no positive
            // DISPLAYONEDIT, the viewer is switched to cache media mode.
            LogUtil.Log(
                    string.Format("DocEditrVM.SetupMediaView: FullContentHgt {0} ", FullContentHgt.ToString())
                        , ELogPriority.Information);
            if (FullContentHgt < 0.5)
                return;


            this.Send(new ViewerUseModeMessage
            {
                OwnerType = EMediaOwnerType.DOCUMENT,
                ViewerUseMode = CurrentMediaViewerUseMode
            });

            DocumentDataModelVM infoDoc = _DataService.GetCurrentDocument();

            bool displayMediaItem = false;
            // DISPLAYONEDIT is nullable, and only a positive value names media to display.
            if ((infoDoc != null) && (infoDoc.DISPLAYONEDIT != null) && (infoDoc.DISPLAYONEDIT > 0) )
            {
                // The loop does not stop at the first match, so each link with the matching
                // MEDIAID sends its own message.
                foreach (MediaLinkModelVM mediaLink in infoDoc.MediaLinks)
                {
                    if (mediaLink.Media.MEDIAID == (long)infoDoc.DISPLAYONEDIT)
                    {
                        ShowMediaItemMessage msg = new ShowMediaItemMessage
                        {
                            OwnerType = EMediaOwnerType.DOCUMENT,
                            MediaItemVM = mediaLink
                        };
                        this.Send(msg);
                        displayMediaItem = true;
                    }
                }
                // Source links are searched only when the document's own links produced no match
                // and the document has a source.
                if ((!displayMediaItem) && ( infoDoc.SOURCE != null))
                {
                    foreach (MediaLinkModelVM mediaLink in infoDoc.SOURCE.SourceMediaLinks)
                    {
                        if (mediaLink.Media.MEDIAID == (long)infoDoc.DISPLAYONEDIT)
                        {
                            ShowMediaItemMessage msg = new ShowMediaItemMessage
                            {
                                OwnerType = EMediaOwnerType.DOCUMENT,
                                MediaItemVM = mediaLink
                            };
                            this.Send(msg);
                            displayMediaItem = true;
                        }
                    }
                }
                if (!displayMediaItem)
                {
                    this.Send(new ViewerActionMessage
                    {
                        EditorType = EMediaOwnerType.DOCUMENT,
                        ViewerAction = EViewerActions.SetToCacheMediaMode
                    });
                }

            }
            else
            {
                this.Send(new ViewerActionMessage()
                {
                    EditorType = EMediaOwnerType.DOCUMENT,
                    ViewerAction = EViewerActions.SetToCacheMediaMode
                });
            }
        }
        /// <summary>
        /// The null check covers calls made during construction and after Cleanup. It assumes all
        /// seven commands are created and cleared together.
        /// </summary>
        public void UpdateCommands()
        {
            if (NewDocumentCommand != null)
            {
                NewDocumentCommand.RaiseCanExecuteChanged();
                SaveDocumentCommand.RaiseCanExecuteChanged();
                CancelDocumentEditCommand.RaiseCanExecuteChanged();

                NewSubjectDocumentCommand.RaiseCanExecuteChanged();
                LinkSubjectDocumentCommand.RaiseCanExecuteChanged();
                ExportRecordCommand.RaiseCanExecuteChanged();
                RunReportCommand.RaiseCanExecuteChanged();

            }

        }

        /// <summary>
        /// Loads an information document
        /// </summary>
        /// <param name="templateCode">Loads a new document in the template</param>
        /// <returns></returns>
        public bool OpenDocument(long? templateCode, long? documentID = null)
        {
            // Set before the try, so even a failed open records the requested ID, or -1 when none
            // was given.
            this._OriginalID = documentID ?? -1;
            try
            {

                // Both nullable codes are logged with GetValueOrDefault, so a missing value
                // appears as 0.
                LogUtil.Log(string.Format("Opening Document File... Template Code: {0}  DocID: {1}", templateCode.GetValueOrDefault().ToString(), documentID.GetValueOrDefault().ToString()), ELogPriority.Information);
                // Starting a record drops any earlier initial source and restores the plain button
                // text.
                _InitialSource = null;
                NewDocText = newDocText1;

                // There are three cases. A positive template code with no document ID creates a
                // new record. A positive document ID loads that record, even if a template code
                // was also given. Anything else, such as template 0 with no ID, clears the
                // document and returns false.
                if (templateCode != null && templateCode > 0 && documentID == null)
                {
                    _DataService.CreateNewDocument(templateCode.Value);
                    // Creation can leave no current document. In that case the method returns
                    // false before Template or the subject settings are touched.
                    if (_DataService.GetCurrentDocument() == null)
                    {
                        return false;
                    }
                    Template = _DataService.GetCurrentTemplate();
                    _DataService.GetCustomDocSettings();
                    this.SubjectTypes = Template.GetAllowedSubjectTypes();
                    this.ActiveSubjType = Template.GetActiveSubjectType();
                    this.ActiveSubjEnabled = Template.ISMULTISUBJTYPE;
                }
                else if (documentID != null && documentID > 0)
                {
                    _DataService.LoadCurrentDocument(documentID.Value);
                    Template = (_DataService.GetCurrentTemplate());
                    _DataService.GetCustomDocSettings();

                    this.SubjectTypes = Template.GetAllowedSubjectTypes();
                    this.ActiveSubjType = Template.GetActiveSubjectType();
                    this.ActiveSubjEnabled = Template.ISMULTISUBJTYPE;
                }
                else
                {
                    LogUtil.Log("Opening Document File...  Aborted due to null template or docID.", ELogPriority.Information);
                    _DataService.ClearCurrentDocument();
                    return false;
                }
                // A template that reports no active subject type falls back to Person, matching
                // the default set in Initialize.
                if (ActiveSubjType == 0)
                    ActiveSubjType = (long)ESubjectType.Person;


                // Navigation data is fetched after the template is known, because
                // ExecuteNewDocument later passes ViewNavigation to the template selector.
                GetNavData();
                UpdateCommands();
                LogUtil.Log(string.Format("Opening Document Completed... Template Code: {0}", Template.TEMPLATECODE.ToString()), ELogPriority.Information);
                return true;

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while opening the document. ",
                    "Contact Fenvalix support for assistance.", ex);
                // On failure both the document and the template are cleared, so no half-loaded
                // state is left in the data service.
                _DataService.ClearCurrentDocument();
                _DataService.ClearCurrentTemplate();
            }
            return false;
        }

        /// <summary>
        /// Expects a current document. Converting to the record's own template warns, clears the
        /// current document and returns false. Otherwise the method builds the source title,
        /// converts, reloads the subject settings exactly as OpenDocument does, builds the target
        /// title and shows both titles to the user.
        /// </summary>
        public bool ConvertDocument(long templateCode)
        {
            try
            {
                if (_DataService.GetCurrentDocument().TEMPLATECODE == templateCode)
                {
                    _DialogService.ShowWarningMessage("Information Record already is the type selected.", "Information Record Conversion Skipped");
                    _DataService.ClearCurrentDocument();
                    return false;
                }

                // Placeholders in the short label are filled from the record. For example, "
                // <event> Record " with event type Birth becomes "Birth Record", and becomes
                // "Record" when no event type is found.
                string fromTempTitle = _DataService.GetCurrentTemplate().SHORTLABEL.Trim();
                if (_DataService.GetCurrentTemplate().SHORTLABEL.Contains("<event>"))
                {
                    EVENTTYPELOOKUP evtType = _DataService.GetEventType(_DataService.GetCurrentDocument().EVENTTYPECODE ?? 0);
                    if (evtType != null)
                    {
                        fromTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<event>", evtType.EVENTTYPENAME)).Trim();
                    }
                    else
                    {
                        fromTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<event>", "")).Trim();
                    }
                }
                else if (_DataService.GetCurrentTemplate().SHORTLABEL.Contains("<subevt>"))
                {
                    // The sub-event text comes from the list value whose ID is SUBEVENTID, with a
                    // missing ID looked up as 0.
                    string evtTypeName = _DataService.GetListValue(_DataService.GetCurrentDocument().SUBEVENTID ?? 0).VALUE.ToString();

                    fromTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<subevt>", evtTypeName)).Trim();
                }

                // After conversion the data service's current template is the target, so the reads
                // that follow describe the new template.
                _DataService.ConvertCurrentDocument(templateCode);
                Template = (_DataService.GetCurrentTemplate());
                _DataService.GetCustomDocSettings();

                this.SubjectTypes = Template.GetAllowedSubjectTypes();
                this.ActiveSubjType = Template.GetActiveSubjectType();
                this.ActiveSubjEnabled = Template.ISMULTISUBJTYPE;


                if (ActiveSubjType == 0)
                    ActiveSubjType = (long)ESubjectType.Person;


                // Built from the target template. Both placeholders here are filled from the
                // record's event type, or removed when none is found.
                string toTempTitle = _DataService.GetCurrentTemplate().SHORTLABEL.Trim();
                if (_DataService.GetCurrentTemplate().SHORTLABEL.Contains("<event>"))
                {
                    EVENTTYPELOOKUP evtType = _DataService.GetEventType(_DataService.GetCurrentDocument().EVENTTYPECODE ?? 0);
                    if (evtType != null)
                    {
                        toTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<event>", evtType.EVENTTYPENAME)).Trim();
                    }
                    else
                    {
                        toTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<event>", "")).Trim();
                    }
                }
                else if (_DataService.GetCurrentTemplate().SHORTLABEL.Contains("<subevt>"))
                {
                    EVENTTYPELOOKUP evtType = _DataService.GetEventType(_DataService.GetCurrentDocument().EVENTTYPECODE ?? 0);
                    if (evtType != null)
                    {
                        toTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<subevt>", evtType.EVENTTYPENAME)).Trim();
                    }
                    else
                    {
                        toTempTitle = (_DataService.GetCurrentTemplate().SHORTLABEL.Replace("<subevt>", "")).Trim();
                    }
                }

                UpdateCommands();
                string msg = string.Format("The Information Record has been converted from '{0}' to '{1}'." +
                                           Environment.NewLine + Environment.NewLine +
                                           "The new record will be opened in the editor for you to review and make adjustments. " +
                                           Environment.NewLine +
                                           "The Document Description and Remarks (of subject details) will contain content for which a field in the new template could not be identified." +
                                           Environment.NewLine +
                                           "Save the new record to complete the conversion or select Cancel in the editor to cancel the conversion.",
                                           fromTempTitle, toTempTitle);

                _DialogService.ShowInfoMessage(msg, "Information Record Conversion Completed");

                LogUtil.Log(string.Format("Document Conversion Completed... Template Code: {0}", Template.TEMPLATECODE.ToString()), ELogPriority.Information);
                return true;

            }
            catch (Exception ex)
            {
                // A failed conversion clears both the document and the template, as a failed open
                // does.
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while attempting to convert the document. ",
                    "Contact Fenvalix support for assistance.", ex);
                _DataService.ClearCurrentDocument();
                _DataService.ClearCurrentTemplate();
                return false;
            }

        }


        /// <summary>
        /// Copies the four layout sizes into the user settings properties and marks the layout as
        /// no longer dirty.
        /// </summary>
        public void SaveHgtSettings()
        {
            Properties.Settings.Default.DocInfoViewHgt = XTools.ConvertGLToSettingsStr(_DocInfoViewHgt);
            Properties.Settings.Default.DocDetailsHgt = XTools.ConvertGLToSettingsStr(_DocDetailsHgt);
            Properties.Settings.Default.DocSubjectsHgt = XTools.ConvertGLToSettingsStr(_DocSubjectsHgt);
            Properties.Settings.Default.DocTabCtrlWidth = XTools.ConvertGLToSettingsStr(_DocTabCtrlWidth);

            DirtyHgtSettings = false;
        }
        /// <summary>
        /// Returns whether the editor may close and, through savedChanges, whether this call saved
        /// the record. Saving is offered only when a document exists, has changes and no unstable
        /// shutdown is running. A successful save sends its own close message and returns here. A
        /// No answer, or a Yes while CanSaveDocument is false, continues to the plain close message
        /// below.
        /// </summary>
        public bool CanCloseEditor(out bool savedChanges)
        {
            savedChanges = false;

            if (_CommandInProgress && !ShutdownService.UnstableShutdownInProgress)
            {
                _DialogService.ShowErrorMessage("The last operation is still in progress, try again.", "Editor Busy");
                return false;
            }

            if (_DataService.GetCurrentDocument() != null &&
                _DataService.CurrentDocumentIsChanged() &&
                (!ShutdownService.UnstableShutdownInProgress) &&
                _DialogService.ShowYesNoMessage("Do you want to save your changes to this document?", "Exiting Information Record Editor"))
            {
                if (CanSaveDocument())
                {
                    if (PerformDocumentSave(false, true))
                    {
                        savedChanges = true;
                        UpdateCommands();
                        return true;
                    }
                    else
                    {
                        // The editor stays open after a failed save. The document's own error list
                        // is shown when it has errors, and a generic message otherwise.
                        if (_DataService.GetCurrentDocument().HasErrors)
                        {
                            _DialogService.ShowValidationErrorMsgWithList("Invalid data found while saving record information.", _DataService.GetCurrentDocument().Errors);
                        }
                        else
                        {
                            _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                        }
                        return false;
                    }
                }
            }
            // Reached when nothing was saved. The window is still told to close.
            this.Send<string>("CLOSE DOCUMENT WINDOW");
            LogUtil.Log("Document editor is closing.", ELogPriority.Information);
            return true;
        }

        /// <summary>
        /// Expects a current document. The check fails when any detail record's NAME is null or
        /// empty. For example, three records with one empty name give false. A null record
        /// collection passes.
        /// </summary>
        public bool CurrentDocSubjectsValidation()
        {
            bool noNames = false;
            DynChangeTrackingCollection<object> details = _DataService.GetCurrentDocument().DetailContent.Records;
            if (details != null)
            {
                foreach (dynamic rec in details)
                {
                    if (string.IsNullOrEmpty(rec["NAME"]))
                    {
                        noNames = true;
                    }
                }
            }
            return !noNames;
        }
        /// <summary>
        /// Each event needs at least one subgroup, which PerformSaveValidations reports as a
        /// participant. A null event list passes.
        /// </summary>
        public bool CurrentDocEventsValidation()
        {
            bool emptyEventGroups = false;
            var events = _DataService.GetCurrentDocument().Events;
            if (events != null)
            {
                foreach (var evt in events)
                {
                    if (evt.SubGroups.Count == 0)
                    {
                        emptyEventGroups = true;
                    }
                }
            }
            return !emptyEventGroups;
        }
        /// <summary>
        /// Each family needs at least two subgroups. A family with one member makes the check fail.
        /// </summary>
        public bool CurrentDocFamiliesValidation()
        {
            bool shortFamilyGroups = false;
            var families = _DataService.GetCurrentDocument().Families;
            if (families != null)
            {
                foreach (var fam in families)
                {
                    if (fam.SubGroups.Count < 2)
                    {
                        shortFamilyGroups = true;
                    }
                }
            }
            return !shortFamilyGroups;
        }

        /// <summary>
        /// Any family member whose PARENTCHILD is Other fails the check, whichever family it
        /// belongs to.
        /// </summary>
        public bool CurrentDocFamiliesValidation2()
        {
            bool unknownFamilyMembers = false;
            var families = _DataService.GetCurrentDocument().Families;
            if (families != null)
            {
                foreach (var fam in families)
                {
                    foreach (var member in fam.SubGroups)
                    {
                        if (member.PARENTCHILD == EParentChild.Other)
                        {
                            unknownFamilyMembers = true;
                        }
                    }
                }
            }
            return !unknownFamilyMembers;
        }

        /// <summary>
        /// Each event needs a non-empty TargetTitle, which the save message calls the event type.
        /// </summary>
        public bool CurrentDocEventTypeValidation()
        {
            bool missingEventType = false;
            var events = _DataService.GetCurrentDocument().Events;
            if (events != null)
            {
                foreach (var evt in events)
                {
                    if(string.IsNullOrEmpty(evt.TargetTitle))
                    {
                        missingEventType = true;
                    }
                }
            }
            return !missingEventType;
        }

        /// <summary>
        /// Starting a new record needs a loaded document without errors, a last-known IsValid of
        /// true and neither busy flag set.
        /// </summary>
        private bool CanExecuteNewDocument()
        {
            if ((_DataService.GetCurrentDocument() == null) ||
                (_DataService.GetCurrentDocument().HasErrors) ||
                (!IsValid))
            {
                return false;
            }
            if (_CommandInProgress) return false;
            if (_MediaActivityInProgress) return false;
            return true;

        }


        /// <summary>
        /// The tree is fetched once, with false passed to the service, and reused. The visible list
        /// is rebuilt only when the root has more than one subgroup; it holds the children of the
        /// NavClass group whose Show is true. Otherwise the previous list is kept, but the change
        /// is still raised.
        /// </summary>
        public void GetNavData()
        {
            if (_FullNavTree == null)
            {
                _FullNavTree = _DataService.GetNavTreeModel(false);
            }

            if ((_FullNavTree != null) && (_FullNavTree.SubGroups.Count > 1))
            {
                _ViewNavigation = new ObservableCollection<NavTreeModel>();
                foreach (var subgroup in _FullNavTree.SubGroups[(int)NavClass].SubGroups)
                {
                    if (subgroup.Show)
                        _ViewNavigation.Add(subgroup);
                }

            }

            RaisePropertyChanged("ViewNavigation");
        }
        /// <summary>
        /// Saves and closes the current record first, and stops if that save did not complete. It
        /// then shows the template selector modally, preselecting the current template. A positive
        /// chosen template ID produces an EditRecordRequestMessage for a new record.
        /// </summary>
        private void ExecuteNewDocument()
        {
            // Reset before saving, so that only the outcome of this save decides whether to
            // continue.
            _LastSaveCompleted = true;
            ExecuteSaveDocument();
            if (!_LastSaveCompleted) return;


            try
            {
                long? resultID = null;
                TemplateSelectorView templateSelectorView = new TemplateSelectorView();
                // Needs Template from an earlier OpenDocument or ConvertDocument, because its
                // template code seeds the selector.
                templateSelectorView.Owner = Application.Current.MainWindow;
                ((TemplateSelectorViewModel)templateSelectorView.DataContext).SetupTemplateSelection(ViewNavigation, Template.TEMPLATECODE);
                if (templateSelectorView.ShowDialog().GetValueOrDefault())
                {
                    resultID = ((TemplateSelectorViewModel)templateSelectorView.DataContext).SelectedTargetTemplate.ItemID;
                }
                // The owner is cleared before closing, releasing the dialog from the main window.
                templateSelectorView.Owner = null;
                templateSelectorView.Close();
                
                if ((resultID != null) && (resultID > 0))
                {

                    const EOverlayScreenType docOvelayType = EOverlayScreenType.Document;

                    // There are three cases. With a research task and an initial source, the
                    // request uses RecordID -1 and includes the parent task. With only an initial
                    // source, it carries the source and repository. Otherwise it is a plain new
                    // record.
                    if ((_DataService.GetCurrentResearchTask() != null) && (_InitialSource != null))
                    {
                        this.Send(new EditRecordRequestMessage
                        {
                            RecordClass = docOvelayType,
                            RecordID = -1,
                            RecordType = resultID.GetValueOrDefault(),
                            SourceID = _InitialSource.SourceID,
                            RepositoryID = _InitialSource.RepositoryID,
                            ParentTask = _InitialSource.ParentTask,
                            IsNewItem = true
                        });
                    }
                    else if (_InitialSource != null)
                    {
                        this.Send(new EditRecordRequestMessage
                        {
                            RecordClass = docOvelayType,
                            RecordID = null,
                            RecordType = resultID.GetValueOrDefault(),
                            SourceID = _InitialSource.SourceID,
                            RepositoryID = _InitialSource.RepositoryID,
                            IsNewItem = true
                        });
                    }
                    else
                    {
                        this.Send(new EditRecordRequestMessage
                        {
                            RecordClass = docOvelayType,
                            RecordID = null,
                            RecordType = resultID.GetValueOrDefault(),
                            IsNewItem = true
                        });
                    }
                }


                UpdateCommands();

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while linking the information record to the task. ",
                    "Contact Fenvalix support for assistance.", ex);

            }
        }


        /// <summary>
        /// Takes the INFODESCCODE of the last CommonContentRecs entry with the given INFOTYPECODE
        /// as the key. It then looks up that key in the first common content record's fields. For
        /// example, code 123 and fields {"123": "A-17"} give pfID "A-17", key "123" and true. A
        /// missing or empty key returns false with empty outputs, but a null content list returns
        /// true with an empty pfID.
        /// </summary>
        private bool GetPersonalFileID(out string pfID, out string pfIDKey)
        {
            DynChangeTrackingCollection<object> CommonContentList = _DataService.GetCurrentDocument().CommonContent.Records;
            string pfIDCode = "";
            foreach (DOCUMENTCOMMONCONTENTVM pfIDEntry in _DataService.GetCurrentDocument().CommonContentRecs)
            {
                if (pfIDEntry.INFOTYPECODE == 50922524713689408L)
                {
                    pfIDCode = pfIDEntry.INFODESCCODE.ToString();
                }
            }

            object val = null;
            if (CommonContentList != null)
            {
                // Requires at least one content record, whose Model is an ExpandoObject.
                // ExpandoObject implements IDictionary of string to object, so its fields can be
                // looked up by name.
                IDictionary<string, object> commonContentDictionary = (ExpandoObject)((ExpandoVM)(dynamic)CommonContentList[0]).Model;
                if (!string.IsNullOrEmpty(pfIDCode) && commonContentDictionary.ContainsKey(pfIDCode))
                {
                    val = commonContentDictionary[pfIDCode];
                }
                else
                {
                    pfID = "";
                    pfIDKey = "";
                    return false;
                }
            }
            // A found but null value becomes an empty string, which the missing-ID warning then
            // treats as not entered.
            pfID = (val ?? "").ToString();
            pfIDKey = pfIDCode;
            return true;
        }

        /// <summary>
        /// Runs the checks in a fixed order: subject names, family size, family roles, event type,
        /// event participants. The first failure shows its own message, clears the command flag,
        /// refreshes the commands and returns false. Optional personal file ID warnings follow,
        /// where answering No aborts the save the same way.
        /// </summary>
        private bool PerformSaveValidations()
        {
            if (!CurrentDocSubjectsValidation())
            {
                _DialogService.ShowErrorMessage("Subjects must have values in at least one of their name fields.  Provide names or delete the subject.", "Invalid Subject Names");
                _CommandInProgress = false;
                UpdateCommands();
                return false;
            }
            if (!CurrentDocFamiliesValidation())
            {
                _DialogService.ShowErrorMessage("Families must have at least two members.  Add family members or delete the family.", "Invalid Family Structure");
                _CommandInProgress = false;
                UpdateCommands();
                return false;
            }
            if (!CurrentDocFamiliesValidation2())
            {
                _DialogService.ShowErrorMessage("Family members must be designated as Parent or Child.  Add designation or delete the family.", "Invalid Family Structure");
                _CommandInProgress = false;
                UpdateCommands();
                return false;
            }
            if (!CurrentDocEventTypeValidation())
            {
                _DialogService.ShowErrorMessage("Events must have an event type entered.  Provide event type or delete the event.", "Missing Event Type");
                _CommandInProgress = false;
                UpdateCommands();
                return false;
            }
            if (!CurrentDocEventsValidation())
            {
                _DialogService.ShowErrorMessage("Events must have at least one subject as a participant.  Link a participant or delete the event.", "Invalid Event Participants");
                _CommandInProgress = false;
                UpdateCommands();
                return false;
            }

            if (_ConfigService.GetOptions().MissingPersFileNumWarning)
            {
                string pfID, pfIDKey;
                if (GetPersonalFileID(out pfID, out pfIDKey))//Not in template is not an error condition
                {
                    if (string.IsNullOrEmpty(pfID))
                    {
                        if (!_DialogService.ShowYesNoMessage("Warning:  You have not entered a Personal File ID." + Environment.NewLine + "Do you want to save the record without any value?", "Missing Personal File ID Warning"))
                        {
                            _CommandInProgress = false;
                            UpdateCommands();
                            return false;
                        }
                    }
                }
            }
            if (_ConfigService.GetOptions().DuplicatePersFileNumWarning)
            {
                string pfID, pfIDKey;
                if (GetPersonalFileID(out pfID, out pfIDKey) && !string.IsNullOrEmpty(pfID.Trim()))
                {

                    // Counts records that already use this ID. One is subtracted when the record's
                    // stored USERFILEID matches, ignoring case, because the record counts itself.
                    // For example, a count of 1 with stored "ab-1" and entered "AB-1" gives 0 and
                    // no warning, while a count of 2 warns.
                    long currCnt = _DataService.GetPersFileIDCount(pfID.Trim());
                    if (string.Compare(_DataService.GetCurrentDocument().USERFILEID, pfID.Trim(), true) == 0)
                    {
                        currCnt--;
                    }
                    if (currCnt > 0)
                    {
                        if (!_DialogService.ShowYesNoMessage("Warning:  The Personal File ID you have entered has already been used." + Environment.NewLine + "Do you want to save the record with the duplicate value?", "Duplicate Personal File ID Warning"))
                        {
                            _CommandInProgress = false;
                            UpdateCommands();
                            return false;
                        }

                    }
                }
            }


            return true;
        }
        /// <summary>
        /// Validates and saves the current record. It then updates any parent task link, optionally
        /// closes the window and broadcasts the change. checkIfOkay first asks listeners whether
        /// saving may proceed, and closeWindow sends a close message after saving. It returns false
        /// on refusal or failed validation. After a caught exception it returns true with
        /// _LastSaveCompleted false, the flag ExecuteNewDocument reads.
        /// </summary>
        private bool PerformDocumentSave(bool checkIfOkay, bool closeWindow)
        {
            try
            {
                _CommandInProgress = true;
                UpdateCommands();
                _LastSaveCompleted = true;

                if (checkIfOkay && !OKToSaveSubjects())
                {
                    _CommandInProgress = false;
                    _LastSaveCompleted = false;
                    UpdateCommands();
                    return false;
                }

                LogUtil.Log(string.Format("InfoEditorViewModel {0}: Saving Document.", _DocEditVMGuid.ToString()), ELogPriority.Information);
                // Layout sizes are written here only when changed. They are written again
                // unconditionally after a successful save.
                if (DirtyHgtSettings)
                {
                    SaveHgtSettings();
                }

                // PerformSaveValidations has already cleared the command flag and refreshed the
                // commands on this path.
                if (!PerformSaveValidations())
                {
                    _LastSaveCompleted = false;
                    return false;
                }

                // Sent before the change check and the save, so that listeners handle it before
                // either happens.
                this.Send("SAVING CURRENT DOCUMENT");
                // Captured before saving, because it decides which close message is sent
                // afterwards.
                bool changesMade = _DataService.CurrentDocumentIsChanged();

                //This if does not really apply for an information record but could in the future if we decide that  altenate record types for a template have different data screens
                if (_DataService.GetCurrentDetailsLayout() != null &&
                    _DataService.GetCurrentDetailsLayout().Pages != null &&
                    _DataService.GetCurrentDetailsLayout().Pages.Count > 0)
                {
                    // The primary-field flag comes from the first page of the details layout, and
                    // only when at least one page exists.
                    _DataService.GetCurrentDocument().HasPrimaryField = _DataService.GetCurrentDetailsLayout().Pages[0].HasPrimaryField;
                }

                _DataService.SaveCurrentDocument();
                // Read after SaveCurrentDocument, so the broadcast below carries the ID the record
                // has after saving.
                long newDocID = _DataService.GetCurrentDocument().DocumentID;
                // Remembers the last record per template. A record without a template code is
                // stored under 0.
                _DataService.SetLastInfoRecID(_DataService.GetCurrentDocument().TEMPLATECODE ?? 0);

                #region Update Research Task if Adding a Source to a Task
                if ((_InitialSource != null) && (_InitialSource.ParentTask != null))
                {
                    // For a new record a link with SEARCHRESULTID -1 is added to the task's
                    // in-memory results. The loop below then finds it like any existing link.
                    if (_InitialSource.IsNewDoc)
                    {
                        // add link to task edit VM ObservableCollection
                        _InitialSource.ParentTask.ResultInfoRecs.Add(new SEARCHRESULTLINKVM(new SEARCHRESULTLINK()
                        {
                            SEARCHRESULTID = -1,
                            TASKID = _InitialSource.ParentTask.TASKID,
                            DOCUMENTID = _DataService.GetCurrentDocument().DocumentID,
                        }));
                    }
                    // Only the first link whose DOCUMENTID matches the saved record is refreshed
                    // from the document list item, so the task view shows current details.
                    foreach (SEARCHRESULTLINKVM linkItem in _InitialSource.ParentTask.ResultInfoRecs)
                    {
                        if (linkItem.DOCUMENTID == this._DataService.GetCurrentDocument().DocumentID)
                        {
                            DocListItemModel docInfo = _DataService.GetDocListItem(linkItem.DOCUMENTID.GetValueOrDefault());
                            linkItem.PLACESUMMARY = docInfo.PLACESUMMARY;
                            linkItem.AdminDiv1 = docInfo.AdminDiv1;
                            linkItem.AdminDiv2 = docInfo.AdminDiv2;
                            linkItem.AdminDiv3 = docInfo.AdminDiv3;
                            linkItem.AdminDiv4 = docInfo.AdminDiv4;
                            linkItem.AdminDiv5 = docInfo.AdminDiv5;
                            linkItem.Country = docInfo.Country;
                            linkItem.CREATEDDATE = docInfo.CREATEDDATE;
                            linkItem.CreatedDateStr = docInfo.CreatedDateStr;
                            linkItem.UPDATEDDATE = docInfo.UPDATEDDATE;
                            linkItem.UpdatedDateStr = docInfo.UpdatedDateStr;
                            linkItem.CreatedBy = docInfo.CreatedBy;
                            linkItem.UpdatedBy = docInfo.UpdatedBy;
                            linkItem.TEMPLATECODE = docInfo.TEMPLATECODE;
                            linkItem.TEMPLATETITLE = docInfo.TEMPLATETITLE;
                            linkItem.SourceLabel = docInfo.SourceLabel;
                            linkItem.SourceTitle = docInfo.SourceTitle;
                            linkItem.RepositoryName = docInfo.RepositoryName;
                            linkItem.DESCRIPTION = docInfo.DESCRIPTION;
                            linkItem.YEAR = docInfo.YEAR;
                            linkItem.SORTDATE = docInfo.SORTDATE;
                            linkItem.REMARKS = docInfo.REMARKS;
                            linkItem.ALTERNATEID = docInfo.ALTERNATEID;
                            linkItem.EventType = docInfo.EventType;
                            linkItem.Country = docInfo.Country;
                            linkItem.USERRATING = docInfo.USERRATING;
                            linkItem.AUTHORED = docInfo.AUTHORED;
                            linkItem.ORIGINALITY = docInfo.ORIGINALITY;
                            linkItem.SUBJECT = docInfo.SUBJECT;
                            linkItem.INFORMANT = docInfo.INFORMANT;
                            linkItem.RECIPIENT = docInfo.RECIPIENT;
                            linkItem.FILEPATH = docInfo.FILEPATH;
                            linkItem.ACCESSDATE = docInfo.ACCESSDATE;
                            linkItem.AccessDateStr = docInfo.AccessDateStr;
                            linkItem.THUMBNAIL = docInfo.THUMBNAIL;
                            linkItem.FILENAME = docInfo.FILENAME;
                            linkItem.URL = docInfo.URL;
                            break;
                        }
                    }
                }
                #endregion

                // A save with changes and one without changes send different close messages, so
                // the window can tell the two cases apart.
                if (closeWindow)
                {
                    if (changesMade)
                    {
                        this.Send("CLOSE SAVED DOCUMENT WINDOW");
                    }
                    else
                    {
                        this.Send("CLOSE DOCUMENT WINDOW");
                    }
                }

                SaveHgtSettings();
                // IsNew depends on how the editor was opened, not on this save. OpenDocument with
                // no document ID stores -1 and reports new; opening record 12 reports not new.
                this.Send(new RecordChangeMessage
                {
                    ID = newDocID,
                    IsNew = (_OriginalID <= 0),
                    ScreenType = EClzScreenTypes.Information_Records
                });
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while saving the document. ",
                    "Contact Fenvalix support for assistance.", ex);
                _CommandInProgress = false;
                _LastSaveCompleted = false;
                UpdateCommands();
                return true;


            }
            _CommandInProgress = false;
            UpdateCommands();
            return true;
        }
        /// <summary>
        /// Bound to the Save command. It checks with listeners first and closes the window,
        /// ignoring the result. A running command makes it return without saving.
        /// </summary>
        private void ExecuteSaveDocument()
        {
            if (_CommandInProgress) return;
            PerformDocumentSave(true, true);
            LogUtil.Log("Exiting Document Editor", ELogPriority.Information);
        }

        /// <summary>
        /// Recomputes IsValid from the document's HasErrors and the IsValid of every common and
        /// detail content record. For example, no document errors but one invalid detail record
        /// gives false. With no document IsValid becomes false. Either busy flag then blocks
        /// saving.
        /// </summary>
        private bool CanSaveDocument()
        {
            if (_DataService.GetCurrentDocument() != null)
            {
                IsValid = !_DataService.GetCurrentDocument().HasErrors;
                foreach (dynamic entry in (DynChangeTrackingCollection<object>)_DataService.GetCurrentDocument().CommonContent.Records)
                {
                    IsValid = IsValid && ((ValidatingExpandoVM)entry).IsValid;
                }
                foreach (dynamic entry in (DynChangeTrackingCollection<object>)_DataService.GetCurrentDocument().DetailContent.Records)
                {
                    IsValid = IsValid && ((ValidatingExpandoVM)entry).IsValid;
                }
            }
            else
            {
                IsValid = false;
            }


            if (!IsValid)
            {
                return false;
            }
            if (_CommandInProgress) return false;
            if (_MediaActivityInProgress) return false;
            return true;
        }
        /// <summary>
        /// Clears COPYSOURCE on every detail record before the confirmation prompt. Passing false
        /// for verify skips the prompt. On confirmation the window is closed, the document and
        /// initial source are cleared and the layout sizes are saved.
        /// </summary>
        private void ExecuteCancelDocument(bool verify)
        {
            if (_CommandInProgress) return;
            _CommandInProgress = true;
            UpdateCommands();

            foreach (dynamic entry in (DynChangeTrackingCollection<object>)_DataService.GetCurrentDocument().DetailContent.Records)
            {
                entry["COPYSOURCE"] = false;
            }
            if (_DataService.CurrentDocumentIsChanged() && verify)
            {

                if (!_DialogService.ShowYesNoMessage("Are you sure you want to cancel changes to this Information Record?", "Cancel Requested", MessageBoxButtonDefault.Yes, Application.Current.MainWindow))
                {
                    _CommandInProgress = false;
                    UpdateCommands();
                    return;

                }
            }
            try
            {
                LogUtil.Log(string.Format("InfoEditorViewModel {0}: Cancel Document Information.", _DocEditVMGuid.ToString()), ELogPriority.Information);
                this.Send(new UserMessage { Message = "Information Record editing cancelled by user." });
                this.Send("CLOSE DOCUMENT WINDOW");

                _DataService.ClearCurrentDocument();

                _InitialSource = null;
                UpdateCommands();
                SaveHgtSettings();
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while closing the information editor. ",
                    "Contact Fenvalix support for assistance.", ex);

            }
            _CommandInProgress = false;
            UpdateCommands();
        }
        /// <summary>
        /// Cancel is available only when a document is loaded and neither busy flag is set, so
        /// ExecuteCancelDocument can read the document without a null check.
        /// </summary>
        private bool CanCancelDocument(bool verify)
        {
            if (_CommandInProgress || _MediaActivityInProgress) return false;

            if (_DataService.GetCurrentDocument() == null) return false;



            return true;
        }


        /// <summary>
        /// Finds the smallest SUBJECTDOCUMENTID, with a floor of 0, and returns the absolute value
        /// of one less. For example, IDs 5, -3 and -7 give a minimum of -7 and a result of 8, while
        /// no subjects or only positive IDs give 1.
        /// </summary>
        private long GetNewDetailID()
        {
            long minID = 0;
            foreach (DocumentSubjectModelVM sl in _DataService.GetCurrentDocument().DocSubjects)
            {
                minID = Math.Min(sl.SUBJDOCLINK.SUBJECTDOCUMENTID, minID);
            }
            return Math.Abs(minID - 1);
        }
        /// <summary>
        /// Asks listeners first, then adds a new subject of the active type. It announces the new
        /// link with SubjectID 0, switches the side panel to tab 1 and requests a resorted refresh
        /// selecting subject 0. A refusal from listeners returns without calling UpdateCommands.
        /// </summary>
        private void ExecuteNewSubjectDocument()
        {
            try
            {
                if (_actionInProgress) return;
                _actionInProgress = true;
                if (!OKToChangeSubjects())
                {
                    _actionInProgress = false;
                    return;
                }

                long newDetailID = GetNewDetailID();
                ESubjectType subType = (ESubjectType)ActiveSubjType;
                // ActiveSubjType passes through the ESubjectType enum to an int, the form
                // NewSubjDocument takes.
                _DataService.GetCurrentDocument().DocSubjects.Add(_DataService.NewSubjDocument(newDetailID, (int)subType));
                UpdateCommands();


                NewSubjDocLinkMessage msg = new NewSubjDocLinkMessage
                {
                    NewLink = true,
                    SubjectID = 0,
                    CopyMode = DetailCopyMode,
                    TotalCount = 1,
                    ItemNumber = 1,
                    SubjectType = (ESubjectType)ActiveSubjType
                };
                this.Send(msg);
                this.Send("NEW SUBJECT DOC LINK");

                this.Send(new SwitchSidePanelMessage() { TabIndex = 1 });
                RefreshSubjDocLinkMessage refmsg = new RefreshSubjDocLinkMessage
                {
                    ResortLinks = true,
                    SelectSubjectID = 0,
                    TemplateType = _DataService.CurrentTemplateFormat()
                };

                this.Send(refmsg);


                _actionInProgress = false;
                UpdateCommands();
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while adding a new subject to the document. ",
                    "Contact Fenvalix support for assistance.", ex);
                _actionInProgress = false;
            }

        }
        /// <summary>
        /// Checks HasDocument on the data service, while CanLinkSubjectDocument tests the current
        /// document for null.
        /// </summary>
        private bool CanNewSubjectDocument()
        {
            return (_DataService.HasDocument()) && (!_actionInProgress);
        }
        /// <summary>
        /// Asks listeners, then shows the subject selector modally for the active type and
        /// objective. The links themselves are added in AddLinkSubject when an
        /// AddLinkSubjectMessage in DocumentSubject mode arrives. After OK, listeners are told and
        /// a refresh without resorting is requested.
        /// </summary>
        private void ExecuteLinkSubjectDocument()
        {
            try
            {
                if (_actionInProgress) return;
                _actionInProgress = true;
                UpdateCommands();

                if (!OKToChangeSubjects())
                {
                    _actionInProgress = false;
                    UpdateCommands();
                    return;
                }


                SubjectSelectorView subjectSelectorView = new SubjectSelectorView(ELinkMode.DocumentSubject,
                    _resetSelector, ResearchObjectiveID)
                {
                    Owner = Application.Current.MainWindow,
                    SubjectType = (ESubjectType)_ActiveSubjType
                };
                AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(subjectSelectorView);
                bool result = subjectSelectorView.ShowDialog().GetValueOrDefault();
                subjectSelectorView.Close();
                // Only the first selector after a load or close receives true, so later dialogs in
                // the same editor session receive false.
                _resetSelector = false;

                if (result)
                {
                    UpdateCommands();
                    this.Send("NEW SUBJECT DOC LINK");

                    this.Send(new SwitchSidePanelMessage() { TabIndex = 1 });
                    RefreshSubjDocLinkMessage refmsg = new RefreshSubjDocLinkMessage
                    {
                        ResortLinks = false,
                        SelectSubjectID = null,
                        TemplateType = _DataService.CurrentTemplateFormat()
                    };
                    this.Send(refmsg);
                }
                _actionInProgress = false;
                UpdateCommands();

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while linking the subject to the document. ",
                    "Contact Fenvalix support for assistance.", ex);
                _actionInProgress = false;
            }

        }
        /// <summary>
        /// Links each selected existing subject to the current document and adds the returned view
        /// model when there is one. Every item is announced with a 1-based ItemNumber and the
        /// TotalCount. For example, three items give ItemNumbers 1, 2 and 3 with NewLink false, and
        /// a single item gives NewLink true. A resorted refresh then selects the first item's
        /// subject.
        /// </summary>
        private void AddLinkSubject(AddLinkSubjectMessage msg)
        {
            if (msg.LinkMode != ELinkMode.DocumentSubject) return;

            int itemCount = 1;
            foreach (var newLinkSubject in msg.SelectedGridItems)
            {
                // A new detail ID is computed for each item, from the subjects present at that
                // point in the loop.
                long newDetailID = GetNewDetailID();
                long newSubjectID = newLinkSubject.SUBJECTID;
                DocumentSubjectModelVM docSubjVM = _DataService.LinkExistingSubjDocument(_DataService.CurrentDocumentID(), newDetailID, newSubjectID);
                if (docSubjVM != null)
                {
                    _DataService.GetCurrentDocument().DocSubjects.Add(docSubjVM);
                }


                NewSubjDocLinkMessage newMsg = new NewSubjDocLinkMessage
                {
                    NewLink = msg.SelectedGridItems.Count == 1,
                    SubjectID = newSubjectID,
                    CopyMode = DetailCopyMode,
                    TotalCount = msg.SelectedGridItems.Count,
                    ItemNumber = itemCount,
                    SubjectType = (ESubjectType)_ActiveSubjType

                };
                this.Send(newMsg);
                itemCount++;
            }

            if (msg.SelectedGridItems.Count > 0)
            {
                RefreshSubjDocLinkMessage refmsg = new RefreshSubjDocLinkMessage { ResortLinks = true, SelectSubjectID = msg.SelectedGridItems[0].SUBJECTID, TemplateType = _DataService.CurrentTemplateFormat() };
                this.Send(refmsg);
            }

        }
        private bool CanLinkSubjectDocument()
        {

            return (_DataService.GetCurrentDocument() != null) && (!_actionInProgress);
        }

        /// <summary>
        /// Clears the data service template only if this editor loaded one. It then removes each
        /// handler the constructor registered and restores the selector reset flag. The commands
        /// are set to null, which turns UpdateCommands into a no-op.
        /// </summary>
        public void Cleanup()
        {
            if (Template != null && _DataService != null)
            {
                _DataService.ClearCurrentTemplate();
            }
            Template = null;
            this.Unregister<string>(MsgMonitor);
            this.Unregister<ShowMediaItemMessage>(ShowMedia);
            this.Unregister<AddLinkSubjectMessage>(AddLinkSubject);

            this.Unregister<ReadyToGenEventsMessage>(EventGenerationMonitor);

            this.Unregister<EditorDataLoadedMessage>(DataLoadedMonitor);
            this.Unregister<ValidationChangeMessage>(UpdateValidation);

            this.Unregister<MediaActivityInProgressMessage>(MediaActionUpdate);

            this.Unregister<SetInitialSourceMessage>(SetInitialSource);
            _resetSelector = true;
            NewDocumentCommand = null;
            SaveDocumentCommand = null;
            CancelDocumentEditCommand = null;
            NewSubjectDocumentCommand = null;
            LinkSubjectDocumentCommand = null;
            ExportRecordCommand = null;
            RunReportCommand = null;
        }
        #endregion
        #endregion

        #region Messenger helpers
        // This view model registers, unregisters and sends its messages through these, always on
        // the default messenger with itself as the recipient.
        private void Register<TMessage>(Action<TMessage> action)
        {
            // Each handler is registered with this instance as the recipient, which is what the
            // matching Unregister call in Cleanup removes.
            Messenger.Default.Register<TMessage>(this, action);
        }

        private void Unregister<TMessage>(Action<TMessage> action)
        {
            Messenger.Default.Unregister<TMessage>(this, action);
        }

        private void Send<TMessage>(TMessage message)
        {
            // Sent on the default messenger to every handler registered for TMessage without a
            // token, including this instance's own handlers.
            Messenger.Default.Send<TMessage>(message);
        }

        private void Send<TMessage>(TMessage message, object token)
        {
            // Only handlers registered under the given token receive the message. The subject save
            // and change checks rely on this to collect their callback replies.
            Messenger.Default.Send<TMessage>(message, token);
        }
        #endregion
    }
}
