/*
 * Backs a document's subject list and lets the user switch between the common information form and
 * a detail form for the selected subject. The layout sizes are not stored here: they are read from
 * and written to the DocumentEditorViewModel fetched from the IoC container, and only this view
 * model raises their change notifications. Changing SelectedSubject validates the subject being
 * left. While the detail form is showing, it either reopens details for the new subject or goes
 * back to the common form when the selection is cleared. The constructor builds the two supported
 * views, subscribes to messenger messages, creates the commands and fetches the parent before
 * RefreshData runs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Grid;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// ViewModel of form information and subject list display
    /// </summary>
    public partial class FormInfoViewModel : FenvalixPanelViewModel {

        /// <summary>
        /// In WPF access text the underscore makes the following "w" the keyboard access key, so
        /// the caption shows as "Show" with W underlined.
        /// </summary>
        private const string ShowInfoRecText = "Sho_w Main Information Record Form";
        private const string ShowSubjDetailsText = "Sho_w Details for Selected Subject";
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        /// <summary>
        /// Starts with the subject-details caption, the same text the CommonForm case of
        /// CurrentViewType sets.
        /// </summary>
        private string _ViewDisplayButtonText =  ShowSubjDetailsText;
        private DynChangeTrackingCollection<object> _subjectCollection;
        /// <summary>
        /// Held as dynamic and cast to ValidatingExpandoVM when it is validated, so any value
        /// assigned must be of that type once validation runs.
        /// </summary>
        private dynamic _selectedSubject;
        private List<ViewVM> _SupportedViews;
        /// <summary>
        /// The command fields are typed ICommand, and the public properties cast them back with
        /// "as". A command that is not a DelegateCommand would therefore read back as null.
        /// </summary>
        private ICommand _OpenFormDetailsCommand;
        private ICommand _UnlinkSubjectCommand;
        private ICommand _ChangeViewCommand;
        private ObservableCollection<MainGridColumnSettings> _subjListColumns = new ObservableCollection<MainGridColumnSettings>();
        private ObservableCollection<object> _selectedSubjects;
        private DelegateCommand _CopyAction;
        private SortComparers _SortComparers;
        private dynamic _prevSelectedSubject;
        private bool _cleanupInProgress;
        private EFormViewTypes _CurrentViewType;
        private bool _EnableDisplayButton;
        private ICommand _SelectCopySource;
        /// <summary>
        /// Fetched in the constructor. The four Doc*Hgt/Width properties dereference it, so they
        /// only work once construction has reached that point.
        /// </summary>
        private readonly DocumentEditorViewModel parentViewModel;
        private bool _detailCopyMode;
        private bool _isNewMode;
        private bool _CommandInProgress;
        private bool _CommandInProgress2;

        /// <summary>
        /// SupportedViews - list of supported views
        /// </summary>
        public List<ViewVM> SupportedViews {
            get { return _SupportedViews; }
            set { _SupportedViews = value; }
        }

        /// <summary>
        /// OpenFormDetailsCommand - command to navigate to the Detail page
        /// </summary>
        public DelegateCommand OpenFormDetailsCommand
        {
            get
            {
                return _OpenFormDetailsCommand as DelegateCommand;
            }
            set
            {
                _OpenFormDetailsCommand = value;
            }
        }

        /// <summary>
        /// command to Unlink Subject
        /// </summary>
        public DelegateCommand UnlinkSubjectCommand
        {
            get
            {
                return _UnlinkSubjectCommand as DelegateCommand;
            }
            set
            {
                _UnlinkSubjectCommand = value;
            }
        }

        /// <summary>
        /// ChangeViewCommand
        /// </summary>
        public DelegateCommand ChangeViewCommand
        {
            get { 
                return _ChangeViewCommand as DelegateCommand; }
            set { _ChangeViewCommand = value; }
        }

        /// <summary>
        /// DocInfoViewHgt - binding to GridStar control (document info controls view) 
        /// </summary>
        public GridLength DocInfoViewHgt {
            get
            {
                // Forwards to the parent view model. The setter writes there and raises the
                // notification on this instance, so views bound to the parent are not notified by
                // this path.
                return parentViewModel.DocInfoViewHgt;
            }
            set
            {
                parentViewModel.DocInfoViewHgt = value;
                RaisePropertyChanged("DocInfoViewHgt");
            }
        }

        /// <summary>
        /// DocDetailsHgt - binding to GridStar control (document details) 
        /// </summary>
        public GridLength DocDetailsHgt
        {
            get {
                return parentViewModel.DocDetailsHgt;
            }
            set
            {
                parentViewModel.DocDetailsHgt = value;
                RaisePropertyChanged("DocDetailsHgt");
            }
        }

        /// <summary>
        /// DocSubjectsHgt - binding to GridStar control (associated subjects)
        /// </summary>
        public GridLength DocSubjectsHgt
        {
            get
            {
                return parentViewModel.DocSubjectsHgt;
            }
            set
            {
                parentViewModel.DocSubjectsHgt = value;
                RaisePropertyChanged("DocSubjectsHgt");
            }
        }

        /// <summary>
        /// DocTabCtrlWidth - width of tab control
        /// </summary>
        public GridLength DocTabCtrlWidth {
            get
            {
                return  parentViewModel.DocTabCtrlWidth;
            }
            set
            {
                parentViewModel.DocTabCtrlWidth = value;
                RaisePropertyChanged("DocTabCtrlWidth");
            }
        }

        /// <summary>
        /// CurrentViewType - set when user changes Display Information Record Form / Subject Detail button
        /// </summary>
        public EFormViewTypes CurrentViewType {
            get { return _CurrentViewType; }
            set
            {   
                // Worked case: setting CommonForm with no subject selected gives the "Show
                // Details" caption and a disabled button. DetailsForm always enables it. Any other
                // enum value leaves the caption and the enabled state untouched.
                _CurrentViewType = value;
                switch (_CurrentViewType)
                {
                    case (EFormViewTypes.CommonForm):
                        DisplayButtonText = ShowSubjDetailsText;
                        EnableDisplayButton = _selectedSubject != null; 
                        break;
                    case (EFormViewTypes.DetailsForm):
                        DisplayButtonText = ShowInfoRecText;
                        EnableDisplayButton = true;
                        break;
                }
                RaisePropertyChanged("CurrentViewType");
            }
        }

        /// <summary>
        /// DisplayButtonText - text to display on toggle button
        /// </summary>
        public string DisplayButtonText
        {
            get { return _ViewDisplayButtonText; }
            set
            {
                _ViewDisplayButtonText = value;
                RaisePropertyChanged("DisplayButtonText");
            }
        }

        public bool EnableDisplayButton
        {
            get
            {
                return _EnableDisplayButton;
            }
            set {
                _EnableDisplayButton = value;
                RaisePropertyChanged("EnableDisplayButton");
            }
        }

        /// <summary>
        /// SubjListColumns - subject list user settings (displayed in user column settings dialog)
        /// </summary>
        public ObservableCollection<MainGridColumnSettings> SubjListColumns {
            get { return _subjListColumns; }
            set
            {
                _subjListColumns = value;
                // Notifies through RaisePropertiesChanged with a single name, which raises the
                // same event for this property alone.
                RaisePropertiesChanged("SubjListColumns");
            }
        }

        /// <summary>
        /// SelectedSubjects - subjects selected in subject list display grid
        /// </summary>
        public ObservableCollection<object> SelectedSubjects
        {
            get
            {
                // Created on first read, so the getter never returns null unless null is later
                // assigned through the setter.
                if (_selectedSubjects == null)
                {
                    _selectedSubjects = new ObservableCollection<object>();
                }
                return _selectedSubjects;
            }
            set
            {
                _selectedSubjects = value;
                RaisePropertyChanged ("SelectedSubjects");
            }
        }

        public dynamic SelectedSubject {
            get { return _selectedSubject; }
            set
            {
                // Nothing happens when the same subject is reassigned or when no collection is
                // loaded, including the button and message updates further down.
                if (value != _selectedSubject && SubjectCollection != null)
                { 
                    // If the previous subject is no longer in the collection, for example after
                    // removal, it is dropped so the validation below is not run on it.
                    if (!SubjectCollection.Contains(_selectedSubject))
                    {
                        _selectedSubject = null;
                    }

                    // Before the selection moves on, the outgoing subject is validated with
                    // group-required checks switched on.
                    if (_selectedSubject != null)
                    {
                        ((ValidatingExpandoVM)_selectedSubject).ApplyGroupRequired = true;
                        ((ValidatingExpandoVM)_selectedSubject).Validate();
                    }
                    
                    _selectedSubject = value;
                    RaisePropertyChanged("SelectedSubject");
                    //trigger subject detail page if user is already on the page
                    if (_selectedSubject != null && _CurrentViewType == EFormViewTypes.DetailsForm)
                    {
                        // While the detail form is open, choosing another subject reopens details
                        // for that subject at once. The command is called directly, so
                        // CanOpenFormDetails is not consulted first.
                        OpenFormDetailsCommand.Execute(null);
                    }
                    else if (_CurrentViewType == EFormViewTypes.DetailsForm) 
                    {
                        // Index 0 is the CommonForm view added first in the constructor, so the
                        // order of that list must not change. Clearing the selection on the detail
                        // page navigates back and resets the view type, which also updates the
                        // button caption.
                        SupportedViews[0].NavigateExecute();
                        CurrentViewType = EFormViewTypes.CommonForm;
                    }

                // The toggle button is enabled only when a subject is selected, which repeats the
                // CommonForm rule for both view types.
                EnableDisplayButton = !(_selectedSubject==null);
                // A selection-change message is sent only while a current document exists, passing
                // false.
                if (_DataService.GetCurrentDocument() != null)
                    SendChangeSelectionMsg(false); 
                }
            }
        }

        /// <summary>
        /// SubjectCollection
        /// </summary>
        public DynChangeTrackingCollection<object> SubjectCollection
        {
            get
            {
                return _subjectCollection;
            }
            set
            {
                _subjectCollection = value;
                if (_subjectCollection != null)
                {
                    // Each item is validated when the collection is assigned. An item that is not
                    // a ValidatingExpandoVM makes the cast throw an InvalidCastException.
                    foreach(var subjectItem in _subjectCollection)
                    { ((ValidatingExpandoVM)subjectItem).Validate(); }
                }
                RaisePropertyChanged("SubjectCollection");
            }
        }


        /// <summary>
        /// SelectCopySourceCommand - command to copy subject
        /// </summary>
        public DelegateCommand<object> SelectCopySourceCommand {
            get
            {
                return _SelectCopySource as DelegateCommand<object>;
            }
            set
            {
                _SelectCopySource = value;
            }
        }

        /// <summary>
        /// CopyActionCommand
        /// </summary>
        public DelegateCommand CopyActionCommand {
            get
            {
                return _CopyAction;
            }
            set
            {
                _CopyAction = value;
            }
        }

        /// <summary>
        /// SortComparers
        /// </summary>
        public SortComparers SortComparers {
            get { return _SortComparers; }
            set { _SortComparers = value; }
        }

        /// <summary>
        /// ctor - set command bindings, add supported views (form common and form detail), 
        /// register to messenger
        /// </summary>
        public FormInfoViewModel(IDataService dataService, IFenvalixDialogService dialogService) {
            _DataService = dataService;
            _DialogService = dialogService;
            SupportedViews = new List<ViewVM>();
            // The insertion order sets the indices: 0 is the common form and 1 is the detail form.
            // SelectedSubject and the view creation below rely on these positions.
            SupportedViews.Add(new ViewVM { ViewDisplay = "CommonForm", ViewType = typeof(DocCommonView),ViewModelType= typeof(FormStyleViewModel) });
            SupportedViews.Add(new ViewVM { ViewDisplay = "DetailsForm", ViewType = typeof(DocDetailView), ViewModelType = typeof(FormStyleViewModel) });
            // Plain string messages are routed to MsgMonitor. The typed registrations below each
            // handle one message class.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<NewSubjDocLinkMessage>(this, NewSubjDocLink);
            // Registered under a token, so only Action<bool> messages sent with this exact token
            // arrive. The sender supplies a callback that the monitor can answer with true or
            // false.
            Messenger.Default.Register<Action<bool>>(this, "OKAY TO CHANGE SUBJECTS", false, this.ActionSubjectChangeMonitor);
            Messenger.Default.Register<Action<bool>>(this, "OKAY TO SAVE SUBJECTS", false, this.ActionSubjectSaveMonitor);
            Messenger.Default.Register<CopyModeChangeMessage>(this, this.CopyModeChange);
            Messenger.Default.Register<FormFieldChangeMessage>(this, this.FieldDataChange);
            // Each command pairs an execute method with a can-execute method. They are created
            // before RefreshData so that the refresh can use them.
            OpenFormDetailsCommand = new DelegateCommand(ExecuteOpenFormDetails, CanOpenFormDetails);
            UnlinkSubjectCommand = new DelegateCommand(ExecuteUnlinkSubject, CanExecuteUnlinkSubject);
            ChangeViewCommand = new DelegateCommand(ExecuteChangeViewCommand, CanExecuteChangeViewCommand);
            SelectCopySourceCommand = new DelegateCommand<object>(ExecuteSelectCopySource, CanExecuteSelectCopySource);
            CopyActionCommand = new DelegateCommand(ExecuteCopyAction, CanExecuteCopyAction);
            // Resolved from the shared container rather than passed in, so this instance shares
            // layout state with whatever DocumentEditorViewModel the container returns.
            parentViewModel = (DocumentEditorViewModel)Fenvalix.Common.Ioc.SimpleIoc.Default.GetInstance(typeof(DocumentEditorViewModel));
            // Only the detail view is created here. The common view entry keeps only its types
            // until navigation supplies a view.
            SupportedViews[1].View = (UserControl)Activator.CreateInstance(typeof(DocDetailView)); 
            // Runs last, after the services, views, commands and parent reference have all been
            // set.
            RefreshData();
        }
    }
}
