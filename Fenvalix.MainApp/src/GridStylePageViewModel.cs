/*
 * Holds the state behind a grid-style page: column definitions, header bands and a content data
 * set of dynamic rows, each of which is validated when the set is assigned. Selection changes go
 * through SelectedSubject, which finishes work on the outgoing row before switching to the new one
 * and then broadcasts the change. The constructor subscribes to four messenger message types and
 * builds three commands. The copy command is guarded by _CommandInProgress. It runs
 * ApplyRowDataCopy and then sends a refresh message carrying the selected subject's ID.
 * UpdateCommands must follow each change of that flag so bound controls re-query CanExecute.
 */
namespace Fenvalix.MainApp
{
    using System;
    using System.Collections.ObjectModel;
    using System.Media;
    using System.Windows;
    using System.Windows.Media;

    using Fenvalix;

    using Fenvalix.Common;
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using Fenvalix.ReportService;

    using DevExpress.Data;
    using DevExpress.Data.Filtering;
    using DevExpress.Mvvm;
    using DevExpress.Xpf.Grid;

    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        #region properties

        #region Not presented

        private readonly IDataService _DataService;

        private readonly IConfigService _ConfigService;

        /// <summary>
        /// Set to a fresh GUID per instance and written into log messages so entries from different
        /// page instances can be told apart.
        /// </summary>
        private Guid _GridStylePageVMGuid;

        private bool _cleanupInProgress;
        private double _fixedContentWidth;
        private bool _detailCopyMode;
        private string _surnameInfoDesc;
        private string _givennameInfoDesc;
        private string _prefixInfoDesc;
        private string _suffixInfoDesc;
        private bool _hasBirthDateColumn;
        private bool _hasDeathDateColumn;
        private bool _hasBurialDateColumn;

        #endregion

        public Typeface Typeface { get; set; }

        public double TypeFontSize { get; set; }

        public double DpiScale { get; set; }

        public SortComparers SortComparers { get; set; }

        public IFenvalixDialogService DialogService { get; set; }

        private ChangeTrackingCollection<FieldModelVM> _columnsCollection;
        private DynChangeTrackingCollection<object> _contentData;

        private ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> _bands;
        /// <summary>
        /// Declared dynamic but cast to ValidatingExpandoVM and ExpandoVM where members are used,
        /// so any row stored here must be one of those types.
        /// </summary>
        private dynamic _selectedSubject;
        private ObservableCollection<object> _selectedSubjects;

        /// <summary>
        /// Compared against _selectedSubject in CanExecuteCopyAction. Copy is enabled only when
        /// both are set and refer to different rows.
        /// </summary>
        private dynamic _prevSelectedItem;
        private bool _canDeleteSubject;

        public bool CanDeleteSubject
        {
            get { return _canDeleteSubject; }
            set
            {
                _canDeleteSubject = value;
                RaisePropertyChanged("CanDeleteSubject");
            }
        }

        public ObservableCollection<object> SelectedSubjects
        {
            get
            {
                // Lazily created so the getter never returns null, even before any binding assigns
                // a collection.
                if (_selectedSubjects == null)
                    _selectedSubjects = new ObservableCollection<object>();
                return _selectedSubjects;
            }
            set
            {
                _selectedSubjects = value;
                RaisePropertyChanged("SelectedSubjects");
            }
        }

        public dynamic SelectedSubject
        {
            get { return _selectedSubject; }
            set
            {
                // Same-value assignments return early, so the outgoing row is not re-validated and
                // no change message is sent.
                if (_selectedSubject != value)
                {
                    // At this point _selectedSubject still holds the outgoing row, so the name
                    // update and sex update act on the row being left, not the new one.
                    // UpdateSubjectSex is called even when that row is null.
                    UpdateNameItems();
                    _DataService.UpdateSubjectSex(_selectedSubject);

                    // Turning on group-required checks and validating the outgoing row makes its
                    // errors visible once the user has moved off it.
                    if (_selectedSubject != null)
                    {
                        ((ValidatingExpandoVM)_selectedSubject).ApplyGroupRequired = true;
                        ((ValidatingExpandoVM)_selectedSubject).Validate();
                    }
                    // this might be changed after above methods - so overwrite value for it
                    // but track change before assignment otherwise will set _selectedSubject to null
                    // if value is null since this is OneWayToSource data bind to GridControl  
                    _selectedSubject = value;
                    RaisePropertyChanged("SelectedSubject");
                    SendChangeSelectionMsg(false); // do not select in GridControl during content change
                }
            }
        }

        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> Bands
        {
            get { return _bands; }
            set
            {
                _bands = value;
                RaisePropertyChanged("Bands");
            }
        }

        public ChangeTrackingCollection<FieldModelVM> ColumnsCollection
        {
            get { return _columnsCollection; }
            set
            {
                _columnsCollection = value;
                RaisePropertyChanged("ColumnsCollection");
            }
        }

        public DynChangeTrackingCollection<object> ContentDataSet
        {
            get { return _contentData; }
            set
            {
                _contentData = value;
                // Recalculated on every assignment, including when the set is null, before the
                // rows are validated.
                RowHeaderWidth = CalculateRowHeaderWidth();
                if (_contentData != null)
                {
                    // Every row is cast to ValidatingExpandoVM. A row of any other type throws
                    // InvalidCastException and stops the assignment before ContentDataSet is
                    // raised.
                    foreach (var item in _contentData)
                    {
                        ((ValidatingExpandoVM)item).Validate();
                    }
                }
                RaisePropertyChanged("ContentDataSet");
            }
        }

        /// <summary>
        /// Stays at 180 until a content data set assignment recalculates it.
        /// </summary>
        private double _rowHeaderWidth = 180;
        /// <summary>
        /// Gets or sets the property to represent the overall width of the row header column...
        /// </summary>
        public double RowHeaderWidth
        {
            get { return _rowHeaderWidth; }
            set
            {
                _rowHeaderWidth = value;
                RaisePropertyChanged("RowHeaderWidth");
            }
        }

        public int CurrentPage { get; set; }

        #endregion properties

        #region Commands

        public DelegateCommand DeleteSubjectDocCommand { get; set; }
        public DelegateCommand<object> SelectCopySourceCommand { get; set; }
        public DelegateCommand CopyActionCommand { get; set; }
        #endregion  Commands

        #region methods

        public GridStylePageViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _GridStylePageVMGuid = Guid.NewGuid();
            LogUtil.Log(string.Format("GridStylePageVM {0} constructed.", _GridStylePageVMGuid.ToString()), ELogPriority.Information);
            _DataService = dataService;
            DialogService = dialogService;
            _ConfigService = configService;
            // Registrations are keyed to this instance. Each handler runs whenever any sender
            // posts a message of that type through Messenger.Default.
            Messenger.Default.Register<NewSubjDocLinkMessage>(this, NewSubjDocLink);
            Messenger.Default.Register<UpdateSubjectNameMessage>(this, UpdateRowHeader);
            Messenger.Default.Register<CopyModeChangeMessage>(this, CopyModeChange);
            Messenger.Default.Register<ChangeSubjDocMessage>(this, SyncSubjDocSelection);

            // Each command pairs an execute method with a CanExecute predicate. The predicates are
            // re-evaluated only when UpdateCommands raises CanExecuteChanged.
            DeleteSubjectDocCommand = new DelegateCommand(ExecuteDeleteSubjectDoc, CanExecuteDeleteSubjectDoc);
            SelectCopySourceCommand = new DelegateCommand<object>(ExecuteSelectCopySource, CanExecuteSelectCopySource);
            CopyActionCommand = new DelegateCommand(ExecuteCopyAction, CanExecuteCopyAction);
        }

        /// <summary>
        /// Raise CanExecuteChanged on commands.
        /// </summary>
        public void UpdateCommands()
        {
            DeleteSubjectDocCommand.RaiseCanExecuteChanged();
            SelectCopySourceCommand.RaiseCanExecuteChanged();
            CopyActionCommand.RaiseCanExecuteChanged();
        }

        private bool CanExecuteCopyAction()
        {
            // Both rows must exist and differ, and no copy may be running. Selecting the same row
            // as the copy source therefore leaves the command disabled.
            return _selectedSubject != null && _prevSelectedItem != null
                && _selectedSubject != _prevSelectedItem
                && !_CommandInProgress;
        }

        private void ExecuteCopyAction()
        {
            // Re-entrancy guard: a second invocation while a copy is in progress returns without
            // doing anything.
            if (_CommandInProgress)
                return;
            _CommandInProgress = true;
            // Raising CanExecuteChanged right after setting the flag disables the copy command in
            // the UI for the duration of the copy.
            UpdateCommands();
            try
            {
                ApplyRowDataCopy();

                // ResortLinks is false, so the refresh keeps the existing link order. The message
                // also carries the current subject's ID and the current template format.
                var msg = new RefreshSubjDocLinkMessage()
                {
                    ResortLinks = false,
                    SelectSubjectID = ((ExpandoVM)_selectedSubject).SubjectID,
                    TemplateType = _DataService.CurrentTemplateFormat()
                };
                Messenger.Default.Send(msg);
            }
            catch (Exception exc)
            {
                // The flag is cleared here and again after the try/catch. In both the success and
                // the failure path it ends false and the commands are re-queried.
                _CommandInProgress = false;
                LogUtil.LogException(exc);
                DialogService.ShowExceptionMessage("An error occured while performing data copy operation. ", "Contact Fenvalix support for assistance.", exc);
            }
            _CommandInProgress = false;
            UpdateCommands();
        }

        #region UI Operations Message Triggers

        /// <summary>
        /// Shared by CanExecuteCopyAction and ExecuteCopyAction: the first reads it to disable the
        /// copy command and the second sets it to block overlapping runs.
        /// </summary>
        private bool _CommandInProgress = false;

        #endregion UI Operations Message Triggers

        #endregion Methods
    }
}
