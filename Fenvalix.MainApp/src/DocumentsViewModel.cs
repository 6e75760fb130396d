/*
 * Drives the document list screen: it loads document rows through the data service, shows them in
 * a grid or a composite tree, and turns menu commands into dialogs (merge, clone, convert, bulk
 * edit, delete) or into Messenger requests that other screens handle. After a document is deleted
 * it works out which linked subjects have become orphans and lets the user delete them, keeping
 * the candidates in shared collections that the orphan dialog binds to. It also keeps a
 * "favorites" branch of the navigation tree in step with the stored favorites list. GetNavData
 * must run before the favorites commands, because it fills the favorites list and finds the parent
 * tree node that they both use.
 */
using Fenvalix;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// View model for the documents list, fixed to the document navigation class and the record
    /// screen type in its constructor. Most members override hooks of NavigatedViewModel, which
    /// supplies selection state, the data and dialog services and the command wiring.
    /// </summary>
    public class DocumentsViewModel : NavigatedViewModel<DocListItemModel>, INavigatedViewModel
    {
        #region Properties
        /// <summary>
        /// Every orphan subject the data service reports, rebuilt on each orphan check; shown when
        /// ShowAllOrphanSubjects is true.
        /// </summary>
        private ObservableCollection<OrphanSubjectModel> _allOrphanSubjects;
        /// <summary>
        /// Subset of _allOrphanSubjects whose IDs were linked to the deleted document and whose
        /// names are not blank; shown by default.
        /// </summary>
        private ObservableCollection<OrphanSubjectModel> _delOrphanSubjects;
        /// <summary>
        /// Backing field for OrphanSubjects, which always points at one of the two collections
        /// above after ResetOrphanSubjects.
        /// </summary>
        private ObservableCollection<OrphanSubjectModel> _orphanSubjects;
        /// <summary>
        /// Explanatory text shown at the top of the orphan subjects dialog.
        /// </summary>
        private string _orphanSubjectsText;
        /// <summary>
        /// Lazily created selection list; stays null until CheckedItems is first read.
        /// </summary>
        private IList<object> checkedItems;
        /// <summary>
        /// Navigation tree node whose ItemID equals Constants.FAVORITE_RECS_GROUP; its SubGroups
        /// hold the favorite template nodes. It is set only in GetNavData.
        /// </summary>
        private NavTreeModel _favoriteParent;
        /// <summary>
        /// Bound flags that tell the orphan dialog's check list whether to group and whether to
        /// sort its entries.
        /// </summary>
        private Boolean _groupChecklist = false;
        private Boolean _sortChecklist = false;
        /// <summary>
        /// Selects which orphan collection OrphanSubjects exposes: false for the deleted document's
        /// subjects, true for every orphan.
        /// </summary>
        private Boolean _showAllOrphanSubjects = false;
        /// <summary>
        /// Favorites loaded from the data access layer; the add and remove commands change it and
        /// then save it back.
        /// </summary>
        private Favorites favoriteNavItems;

        /// <summary>
        /// The tree context menu uses these two commands with the clicked NavTreeModel as the
        /// parameter; both are enabled only for leaf (non-group) nodes.
        /// </summary>
        public DelegateCommand<object> AddToFavoritesCommand { get; set; }
        public DelegateCommand<object> RemoveFromFavoritesCommand { get; set; }
        /// <summary>
        /// Bindable text; each assignment raises PropertyChanged, even when the value is the same.
        /// </summary>
        public String OrphanSubjectsText
        {
            get { return _orphanSubjectsText; }
            set
            {
                _orphanSubjectsText = value;
                RaisePropertyChanged("OrphanSubjectsText");
            }
        }
        /// <summary>
        /// Bindable collection that the orphan dialog shows; ResetOrphanSubjects points it at
        /// _delOrphanSubjects or _allOrphanSubjects.
        /// </summary>
        public ObservableCollection<OrphanSubjectModel> OrphanSubjects
        {
            get { return _orphanSubjects; }

            set
            {
                _orphanSubjects = value;
                RaisePropertyChanged("OrphanSubjects");
            }
        }
        /// <summary>
        /// Items the user has checked, exposed as plain objects so that any bound list control can
        /// fill it.
        /// </summary>
        public IList<Object> CheckedItems
        {
            get
            {
                if (checkedItems == null)        // Pattern 1, completely lazy, but not thread safe
                {
                    // Starts as an empty ObservableCollection so that bindings can add to it
                    // before anything is assigned.
                    checkedItems = new ObservableCollection<Object>();
                }

                return checkedItems;
            }
            set
            {
                this.checkedItems = value;
                RaisePropertyChanged("CheckedItems");
            }
        }
        /// <summary>
        /// Raises PropertyChanged on every assignment; CheckOrphanSubjects sets it to false before
        /// it shows the dialog.
        /// </summary>
        public Boolean Group_CheckList
        {
            get { return _groupChecklist; }

            set
            {
                _groupChecklist = value;
                RaisePropertyChanged("Group_CheckList");
            }
        }
        /// <summary>
        /// Raises PropertyChanged on every assignment; CheckOrphanSubjects sets it to true before
        /// it shows the dialog.
        /// </summary>
        public Boolean Sort_CheckList
        {

            get { return _sortChecklist; }

            set
            {
                _sortChecklist = value;
                RaisePropertyChanged("Sort_CheckList");
            }
        }
        /// <summary>
        /// Toggling this switches the orphan list between the deleted document's subjects and all
        /// orphan subjects.
        /// </summary>
        public Boolean ShowAllOrphanSubjects
        {
            get { return _showAllOrphanSubjects; }

            set
            {
                // Raises the change notification only when the value really changes.
                if (_showAllOrphanSubjects != value)
                {
                    _showAllOrphanSubjects = value;
                    RaisePropertyChanged("ShowAllOrphanSubjects");
                }
                // Runs even when the value is unchanged, so assigning false again still points
                // OrphanSubjects at the freshly built collections after CheckOrphanSubjects
                // rebuilds them.
                ResetOrphanSubjects();
            }
        }
        /// <summary>
        /// Plain get/set with no change notification; bindings will not see a replaced instance.
        /// </summary>
        public Favorites FavoriteNavItems
        {
            get { return favoriteNavItems; }
            set { favoriteNavItems = value; }
        }
        #endregion
        #region Constructor
        /// <summary>
        /// Passes all services to the base class, sets this view's screen type, navigation class
        /// and tree title, subscribes to orphan check messages, and creates the favorites commands.
        /// </summary>
        public DocumentsViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IReportService reportService) :
            base(dataService, dialogService, configService, mediaService, reportService)
        {
            // The screen type and NavClass identify this as the document list; MergeItems and
            // MergeItems2 read NavClass later.
            _ThisViewDataType = EClzScreenTypes.ctCTRecord;
            NavClass = ENavigation_Class.ncDocument;
            NavTreeTitle = "Record Types";
            // Any sender of CheckOrphansSubjectsMessage starts the orphan subject check here;
            // DeleteItem calls the same handler directly instead.
            Messenger.Default.Register<CheckOrphansSubjectsMessage>(this, CheckOrphanSubjects);
            // Each command gets a paired CanExecute method, so the commands disable themselves
            // when the parameter is a group node or not a NavTreeModel.
            AddToFavoritesCommand = new DelegateCommand<object>(ExecuteAddToFavoritesCommand, CanExecuteAddToFavoritesCommand);
            RemoveFromFavoritesCommand = new DelegateCommand<object>(ExecuteRemoveFromFavoritesCommand, CanExecuteRemoveFromFavoritesCommand);
        }
        #endregion

        #region MVVM Handling
        /// <summary>
        /// Only defers to the base class; it stays an override so this class can add command state
        /// refreshes later.
        /// </summary>
        public override void InvalidateCommands()
        {
            base.InvalidateCommands();
        }
        /// <summary>
        /// Handles plain string broadcasts. The base class handles the message first, then this
        /// view reloads its list when it receives the documents refresh text.
        /// </summary>
        protected override void MsgMonitor(string msg)
        {
            base.MsgMonitor(msg);
            if (msg == "REFRESH THE DOCUMENTS LIST")
            {
                // Passes false, whose meaning is defined by the base RefreshDisplay.
                RefreshDisplay(false);
            }
        }
        /// <summary>
        /// Picks the index of the search option that matches the configured default search field,
        /// and falls back to index 0.
        /// </summary>
        protected override void SetupDefaultOptionID()
        {
            String s1 = _ConfigService.GetOptions().InfoRecSearchDefault.ToString().ToUpper();
            // Renames two configured field names to this list's column names. For example, a
            // configured INFORECORDID becomes DOCUMENTID and PERSONALFILEID becomes ALTERNATEID;
            // any other value is searched for as it is.
            switch (s1)
            {
                case "INFORECORDID":
                    s1 = "DOCUMENTID";
                    break;
                case "PERSONALFILEID":
                    s1 = "ALTERNATEID";
                    break;
            }
            // A null or empty option list skips the search and the method ends with
            // DefaultOptionID 0.
            if (_OptionItemList != null && _OptionItemList.Count > 0)
            {
                for (int i = 0; i < _OptionItemList.Count; i++)
                {
                    // Compares case-insensitively, so an option mapped to "DocumentID" matches the
                    // converted "DOCUMENTID".
                    if (String.Compare(_OptionItemList[i].MappingName, s1, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        // The first matching option wins; later duplicates are ignored.
                        DefaultOptionID = i;
                        return;
                    }
                }
            }
            // Reached when nothing matched or no options exist.
            DefaultOptionID = 0;
        }

        /// <summary>
        /// Points OrphanSubjects at the collection chosen by _showAllOrphanSubjects and raises its
        /// change notification.
        /// </summary>
        private void ResetOrphanSubjects()
        {
            // Clears the backing field directly, without a notification, before the property
            // setter below assigns the new collection and notifies.
            _orphanSubjects = null;
            if (_showAllOrphanSubjects)
            {
                // Either collection may still be null if no orphan check has run yet.
                OrphanSubjects = _allOrphanSubjects;
            }
            else
            {
                OrphanSubjects = _delOrphanSubjects;
            }
        }

        /// <summary>
        /// Runs after a document is deleted. It finds the subjects from msg.RemovedSubjectIDs that
        /// are now orphans, and if there are any it shows a modal dialog where the user picks which
        /// of them to delete.
        /// </summary>
        private void CheckOrphanSubjects(CheckOrphansSubjectsMessage msg)
        {

            // Asks the data service for the current orphan subjects; the 0 argument is passed
            // through unchanged.
            List<OrphanSubjectModel> tmp = _DataService.GetOrphanSubjects(0);
            // Rebuilt on every call, so the collection never holds orphans left over from an
            // earlier deletion.
            _allOrphanSubjects = new ObservableCollection<OrphanSubjectModel>(tmp);
            
            _delOrphanSubjects = new ObservableCollection<OrphanSubjectModel>();
            // Builds the default list from the subjects that were linked to the deleted document.
            // An ID that appears twice in the message adds the same model twice.
            foreach (long subjectID in msg.RemovedSubjectIDs)
            {
                // Only orphans with a name that is not blank after trimming are offered;
                // FirstOrDefault takes the first row with that SubjectId.
                OrphanSubjectModel orphan = _allOrphanSubjects.Where(sm => sm.SubjectId == subjectID && !string.IsNullOrEmpty(sm.Name.Trim())).FirstOrDefault();
                if (orphan != null)
                {
                    _delOrphanSubjects.Add(orphan);
                }

            }

            // None of the removed subjects is an orphan, so no dialog is shown and nothing else
            // changes.
            if (_delOrphanSubjects.Count == 0)
            {
                return;
            }

            // Setting this to false always runs ResetOrphanSubjects, which points OrphanSubjects
            // at the non-empty _delOrphanSubjects, so the check below passes.
            ShowAllOrphanSubjects = false;
            // Guards the dialog; after the assignment above, _orphanSubjects refers to
            // _delOrphanSubjects, whose count was already checked to be above zero.
            if (_orphanSubjects != null && _orphanSubjects.Count > 0)
            {
                OrphanSubjectsText = "After deleting this item, the subjects listed below are not linked to any documents or external files. Select any subjects you would like to delete.";
                Group_CheckList = false;
                Sort_CheckList = true;
                // The dialog gets the document ID and subject type from the message; DeleteItem
                // sends a null document ID and ESubjectType.ALL.
                OrphanSubjectsView oView = new OrphanSubjectsView(msg.DocumentID, msg.SubjectType);
                oView.Owner = Application.Current.MainWindow;
                // Raises the notifications again so the new dialog's bindings read the current
                // values once it is created.
                RaisePropertyChanged("OrphanSubjects");
                RaisePropertyChanged("Group_CheckList");
                RaisePropertyChanged("Sort_CheckList");
                // Subjects are deleted only when the dialog returns true; cancelling leaves all
                // orphans in place.
                if (oView.ShowDialog() == true)
                {
                    if (oView.CheckedItems != null)
                    {
                        // Walks the checked items from last to first and deletes each one whose
                        // exact runtime type is OrphanSubjectModel; items of any other type are
                        // skipped.
                        for (int i = oView.CheckedItems.Count - 1; i >= 0; i--)
                        {
                            if (oView.CheckedItems[i].GetType() == typeof(OrphanSubjectModel))
                            {
                                // Deletes by subject ID and passes the name along with it.
                                _DataService.DeleteSubject((oView.CheckedItems[i] as OrphanSubjectModel).SubjectId, (oView.CheckedItems[i] as OrphanSubjectModel).Name);
                            }
                        }
                    }
                }
                // Runs whether or not the dialog was accepted.
                oView.Close();
            }
        }

        /// <summary>
        /// Merges the selected documents through the merge wizard. Afterwards it may select the
        /// surviving record and open it for editing, then refreshes the lists.
        /// </summary>
        protected override void MergeItems(ObservableCollection<object> items)
        {
            List<long> ids = new List<long>();
            // The typed foreach casts each element, so every item must be a DocListItemModel or
            // the cast throws.
            foreach (DocListItemModel doc in items)
            {
                ids.Add(doc.DOCUMENTID);
            }

            MergeWizardView mView = new MergeWizardView();
            mView.Owner = Application.Current.MainWindow;
            // If Setup returns false the wizard is never shown and no refresh is sent, but the
            // view is still closed below.
            if (mView.Setup(ids, NavClass))
            {
                mView.ShowDialog();

                // A positive RecordID is the record that was kept after the merge; zero or less
                // means no merge result to show.
                if (mView.RecordID > 0)
                {
                    switch (_CurrentListType)
                    {
                        case EListControlTypes.Grid:
                            // Searches for the merged record only when nothing is selected; an
                            // existing selection is kept and its TEMPLATECODE is used below.
                            if (SelectedGridItem == null)
                            {
                                foreach (DocListItemModel doc in GridItemsSet)
                                {
                                    if (doc.DOCUMENTID == mView.RecordID)
                                    {
                                        SelectedGridItem = doc;
                                        break;
                                    }
                                }
                            }
                            if (SelectedGridItem != null)
                            {
                                // Opens the merged record in the editor only if the wizard asked
                                // for it.
                                if (mView.DisplayRecord)
                                {
                                    Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                    { RecordClass = EOverlayScreenType.Document, RecordID = mView.RecordID, RecordType = SelectedGridItem.TEMPLATECODE, IsNewItem = false });
                                }
                            }
                            break;

                        // In tree mode the selected item can be a non-document node, so the type
                        // checks below limit the lookup and the edit request to documents.
                        case EListControlTypes.Tree:
                            if (SelectedCompItem == null)
                            {
                                foreach (DocListItemModel doc in GridItemsSet)
                                {
                                    if (doc.GetType() == typeof(DocListItemModel) && doc.DOCUMENTID == mView.RecordID)
                                    {
                                        SelectedCompItem = doc;
                                        break;
                                    }
                                }
                            }
                            // A selected subject node fails this check, so no edit request is sent
                            // for it.
                            if (SelectedCompItem != null && SelectedCompItem.GetType() == typeof(DocListItemModel))
                            {
                                if (mView.DisplayRecord)
                                {
                                    Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                    { RecordClass = EOverlayScreenType.Document, RecordID = mView.RecordID, RecordType = (SelectedCompItem as DocListItemModel).TEMPLATECODE, IsNewItem = false });
                                }
                            }
                            break;
                    }
                }

                // Broadcasts the refresh text, which MsgMonitor of any documents view receives,
                // and then reloads this view's own data.
                Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
                RefreshDataList();

            }
            // Detaches the owner before closing so the main window no longer refers to the wizard.
            mView.Owner = null;
            mView.Close();
            mView = null;
        }

        /// <summary>
        /// Shared merge path for composite view selections that may hold documents, subjects,
        /// sources or repositories. The type of the first selected item decides how every item is
        /// read and which navigation class the wizard gets.
        /// </summary>
        protected override void MergeItems2(ObservableCollection<object> items)
        {
            List<long> ids = new List<long>();
            long? templateCD = null;
            ENavigation_Class tClass = ENavigation_Class.ncHome;
            // The calling routine has to make some up front assumptions about what type of items are selected
            // So at the time this routine is reached (since it is shared), we know to process based on the type of SelectedCompItems[0]
            foreach (Object o in items)
            {

                // Checks the type of SelectedCompItems[0] on every loop pass, so each item is cast
                // as that type; an item of another type makes the as-cast return null.
                if (SelectedCompItems[0].GetType() == typeof(DocListItemModel))
                {
                    // templateCD ends up holding the value from the last item in the list.
                    templateCD = (o as DocListItemModel).TEMPLATECODE;
                    ids.Add((o as DocListItemModel).DOCUMENTID);
                    tClass = ENavigation_Class.ncDocument;
                }
                else if (SelectedCompItems[0].GetType() == typeof(SubjListItemModel))
                {
                    templateCD = (o as SubjListItemModel).SUBJECTTYPE;
                    ids.Add((o as SubjListItemModel).SUBJECTID);
                    tClass = ENavigation_Class.ncSubject;
                }
                else if (SelectedCompItems[0].GetType() == typeof(SourceListItemModel))
                {
                    templateCD = (o as SourceListItemModel).SOURCETEMPLATECODE;
                    ids.Add((o as SourceListItemModel).SOURCEID);
                    tClass = ENavigation_Class.ncSource;
                }
                else if (SelectedCompItems[0].GetType() == typeof(ReposListItemModel))
                {
                    // Repositories have no template code here, so templateCD stays null.
                    ids.Add((o as ReposListItemModel).REPOSITORYID);
                    tClass = ENavigation_Class.ncRepository;
                }
            }
            // ncHome is still set only when the list was empty or the first item matched none of
            // the four types; nothing is merged then.
            if (tClass == ENavigation_Class.ncHome)
            {
                return;
            }

            MergeWizardView mView = new MergeWizardView();
            mView.Owner = Application.Current.MainWindow;
            if (mView.Setup(ids, tClass))
            {

                mView.ShowDialog();

                if (mView.RecordID > 0)
                {
                    // Only document and subject merges select or open the resulting record; source
                    // and repository merges go straight on to the refresh.
                    switch (tClass)
                    {
                        case ENavigation_Class.ncDocument:
                            // Unlike MergeItems, this always searches and replaces
                            // SelectedGridItem when a document with the merged ID is in the list.
                            foreach (DocListItemModel doc in GridItemsSet)
                            {
                                if (doc.DOCUMENTID == mView.RecordID)
                                {
                                    SelectedGridItem = doc;
                                    break;
                                }
                            }
                            if (SelectedGridItem != null && mView.DisplayRecord)
                            {
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                { RecordClass = EOverlayScreenType.Document, RecordID = mView.RecordID, RecordType = SelectedGridItem.TEMPLATECODE, IsNewItem = false });
                            }
                            break;
                        case ENavigation_Class.ncSubject:
                            // Clears the grid selection because a subject ID cannot match a
                            // document row.
                            SelectedGridItem = null;
                            if (mView.DisplayRecord)
                            {
                                // Opens the merged subject with the subject type taken from the
                                // last selected item.
                                Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                                { RecordClass = EOverlayScreenType.Subject, RecordID = mView.RecordID, RecordType = templateCD, IsNewItem = false });
                            }
                            break;
                    }

                    // Refreshes only when a merge result exists, unlike MergeItems, which
                    // refreshes whenever the wizard was set up.
                    RefreshDataList();
                    // Each refresh is broadcast when either the merged type or this view's
                    // NavClass matches. NavClass is set to ncDocument in the constructor, so while
                    // that holds the documents refresh is always sent.
                    if (tClass == ENavigation_Class.ncDocument || NavClass == ENavigation_Class.ncDocument)
                    {
                        Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
                    }
                    if (tClass == ENavigation_Class.ncSubject || NavClass == ENavigation_Class.ncSubject)
                    {
                        Messenger.Default.Send("REFRESH THE SUBJECTS LIST");

                    }
                }
            }
            // Closes before clearing the owner, the reverse of the order used in MergeItems.
            mView.Close();
            mView.Owner = null;
            mView = null;
        }

        /// <summary>
        /// Clones only the first selected document and reloads the list if the data service reports
        /// success.
        /// </summary>
        protected override void CloneItems(ObservableCollection<object> items)
        {
            if (items == null || items.Count == 0)
            {
                return;
            }
            // Any further selected items are ignored; the cast assumes the first item is a
            // DocListItemModel.
            long docID = (items[0] as DocListItemModel).DOCUMENTID;
            if (_DataService.CloneDocument(docID))
            {
                // Tells the user to edit both records, since the clone keeps all the original's
                // links.
                _DialogService.ShowInfoMessage("Edit both the original and cloned information records to eliminate links that do not apply.", "Successful Clone Operation", null);
                RefreshDataList();
            }

        }

        /// <summary>
        /// Lets the user pick a different template for the selected document, then asks the record
        /// editor to open the first selected document for conversion to that template.
        /// </summary>
        protected override void ConvertItems(ObservableCollection<object> items)
        {
            List<long> ids = new List<long>();
            foreach (Object o in items)
            {
                // Builds a list of all selected IDs, but only ids[0] is used in the requests
                // below.
                ids.Add((o as DocListItemModel).DOCUMENTID);
            }
            long? newTemplate = null;

            TemplateSelectorView view = new TemplateSelectorView();
            view.Owner = Application.Current.MainWindow;
            (view.DataContext as TemplateSelectorViewModel).SetupTemplateSelection(ViewNavigation, _DataService.GetLastInfoRecID());
            if (view.ShowDialog() == true)
            {
                // The target template is read only when the dialog is accepted; otherwise
                // newTemplate stays null.
                newTemplate = (view.DataContext as TemplateSelectorViewModel).SelectedTargetTemplate.ItemID;
            }
            view.Owner = null;
            view.Close();

            // A cancelled dialog or a template ID of zero or below stops the conversion before any
            // message is sent.
            if (newTemplate == null || newTemplate <= 0)
            {
                return;
            }

            // The request carries the old TEMPLATECODE as RecordType and the chosen one as
            // NewTemplateCode, so the editor can convert between them.
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItem != null)
                    {
                        Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                        { RecordClass = EOverlayScreenType.Document, RecordID = ids[0], RecordType = (items[0] as DocListItemModel).TEMPLATECODE, IsNewItem = false, NewTemplateCode = newTemplate });
                    }
                    break;
                case EListControlTypes.Tree:
                    // In tree mode the conversion is requested only when the focused node is a
                    // document.
                    if (SelectedCompItem != null && SelectedCompItem.GetType() == typeof(DocListItemModel))
                    {
                        Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                        { RecordClass = EOverlayScreenType.Document, RecordID = ids[0], RecordType = (SelectedCompItem as DocListItemModel).TEMPLATECODE, IsNewItem = false, NewTemplateCode = newTemplate });
                    }
                    break;
            }

            // Reloads even when no request was sent because nothing was selected.
            RefreshDataList();
        }

        /// <summary>
        /// Sends a RunReportMessage for the selected records. The template group comes from the
        /// list type and, in tree mode, from the model type of the first selection.
        /// </summary>
        protected override void RunReportItem()
        {
            List<long> idList = new List<long>();

            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItems == null)
                    {
                        return;
                    }
                    foreach (var item in SelectedGridItems)
                    {
                        // Uses each row's ID property, not DOCUMENTID, as the record selection.
                        idList.Add((item as DocListItemModel).ID);
                    }
                    Messenger.Default.Send<RunReportMessage>(new RunReportMessage()
                    {
                        ForceAllRecords = false,
                        RecordSelections = idList.ToArray(),
                        ReportID = null,
                        EnableSelections = true,
                        ReportType = EReportTypes.Special,
                        ReportTemplateGroup = DocListItemModel.RECORD_TEMPLATE_GROUP,
                        SpecialTemplateGroup = _SelectedTreeItem.ItemID == Constants.ALL_DOCUMENTS ? 0 : _SelectedTreeItem.ItemID,
                        ApplyFilter = _FilterActive
                    });

                    break;
                case EListControlTypes.Tree:
                    if (SelectedCompItems == null)
                    {
                        return;
                    }
                    // The first selected item's ModelType picks the template group for the whole
                    // report, even if other selected items are of another type.
                    EListModelType t = (EListModelType)(SelectedCompItems[0] as BaseListItemModel).ModelType;
                    long templateGroup = 0;
                    long spclTemplateGroup = 0;
                    int lVal = 0;

                    // A model type not listed here leaves templateGroup at 0.
                    switch (t)
                    {
                        case EListModelType.document:
                            templateGroup = DocListItemModel.RECORD_TEMPLATE_GROUP;
                            break;
                        case EListModelType.MT_PERSON:
                            templateGroup = SubjListItemModel.PERSON_TEMPLATE_GROUP;
                            break;
                        case EListModelType.MT_CORPORATION:
                            templateGroup = SubjListItemModel.CORP_TEMPLATE_GROUP;
                            break;
                        case EListModelType.source:
                            templateGroup = SourceListItemModel.SOURCE_TEMPLATE_GROUP;
                            break;
                        case EListModelType.repos:
                            templateGroup = ReposListItemModel.REPOS_TEMPLATE_GROUP;
                            break;
                        case EListModelType.MT_MEDIA:
                            templateGroup = MediaListItemModel.MEDIA_TEMPLATE_GROUP;
                            break;
                        case EListModelType.MT_EVENT:
                            templateGroup = EventLocationListModel.EVENT_TEMPLATE_GROUP;
                            break;
                    }

                    foreach (var item in SelectedCompItems)
                    {
                        idList.Add((item as BaseListItemModel).ID);
                        // lVal ends as the deepest tree level among the selected items.
                        lVal = Math.Max((item as BaseListItemModel).Level, lVal);
                    }
                    // The tree node filter is applied only when every selected item is at level 1
                    // or less. For example, levels 1 and 2 give lVal 2, so spclTemplateGroup stays
                    // 0.
                    if (lVal == 1)
                    {
                        spclTemplateGroup = _SelectedTreeItem.ItemID == Constants.ALL_DOCUMENTS ? 0 : _SelectedTreeItem.ItemID;
                    }
                    Messenger.Default.Send<RunReportMessage>(new RunReportMessage()
                    {
                        ForceAllRecords = false,
                        RecordSelections = idList.ToArray(),
                        ReportID = null,
                        EnableSelections = true,
                        ReportType = EReportTypes.Special,
                        ReportTemplateGroup = templateGroup,
                        SpecialTemplateGroup = spclTemplateGroup,
                        ApplyFilter = _FilterActive
                    });
                    break;
            }
        }
        /// <summary>
        /// Works out which record and record type the media viewer should open, then hands over to
        /// the base implementation.
        /// </summary>
        protected override void OpenMediaViewer()
        {
            // Reset first so a stale record from an earlier call cannot open the viewer.
            _currentRecord = 0;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItem != null)
                    {
                        _currentRecord = SelectedGridItem.DOCUMENTID;
                        _CurrentsDataRecordType = EDataRecordTypes.InfoRecord;
                    }

                    break;
                case EListControlTypes.Tree:
                    if (SelectedCompItem != null)
                    {
                        // Subjects and documents are the only tree node types with linked media
                        // here; other node types leave _currentRecord at 0.
                        if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
                        {
                            _currentRecord = SelectedCompItem.ID;
                            _CurrentsDataRecordType = EDataRecordTypes.Subject;
                        }
                        else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
                        {
                            _currentRecord = SelectedCompItem.ID;
                            _CurrentsDataRecordType = EDataRecordTypes.InfoRecord;
                        }
                    }
                    break;
            }
            // The base viewer opens only when a record with a positive ID was found.
            if (_currentRecord > 0)
            {
                base.OpenMediaViewer();
            }
        }
        /// <summary>
        /// Opens the early census worksheet as a non-modal window for the current selection, but
        /// only when the worksheet reports data.
        /// </summary>
        protected override void DisplayEarlyCensusWksht()
        {
            EarlyCensusWorksheet ecView = null;
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    ecView = new EarlyCensusWorksheet(SelectedGridItems);
                    break;
                case EListControlTypes.Tree:
                    ecView = new EarlyCensusWorksheet(SelectedCompItems);
                    break;
                // An unrecognised list type returns before any window is created.
                default:
                    return;
            }
            ecView.Owner = Application.Current.MainWindow;
            // Show rather than ShowDialog keeps the worksheet open next to the main window.
            if (ecView != null && ecView.HasData)
            {
                ecView.Show();
                return;
            }
            ecView = null;
        }

        /// <summary>
        /// Tells listeners whether a filter is active, always tagging the message with the document
        /// template group and a special group of 0.
        /// </summary>
        protected override void SendFilterActivityMessage(bool filterActive)
        {
            Messenger.Default.Send<FilterActivityMessage>(new FilterActivityMessage()
            {
                FilterActive = filterActive,
                ReportTemplateGroupCode = DocListItemModel.RECORD_TEMPLATE_GROUP,
                SpecialTemplateGroup = 0
            });
        }

        /// <summary>
        /// Registers the two views this view model can drive. SetContextMenuItems relies on the
        /// order: index 0 is the grid, index 1 the composite view.
        /// </summary>
        protected override void SetupSupportedViews()
        {
            SupportedViews.Add(new ViewVM()
            {
                View = new MainGridView(),
                ViewDisplay = "DocGridView",
                ViewType = typeof(MainGridView),
                ViewModelType = typeof(DocumentsViewModel)
            });
            SupportedViews.Add(new ViewVM()
            {
                View = new CompositeView(),
                ViewDisplay = "DocCompositeView",
                ViewType = typeof(CompositeView),
                ViewModelType = typeof(DocumentsViewModel)
            });
        }
        /// <summary>
        /// Gives the grid and composite views a small control context menu and builds the full
        /// ContextMenuItems list with captions, commands and keyboard gestures.
        /// </summary>
        protected override void SetContextMenuItems()
        {
            if (SupportedViews.Count > 0)
            {
                (SupportedViews[0].View as MainGridView).ContextMenu = GetCtrlContextMenuItems();
                // A new list on each call, so calling this again replaces the menu instead of
                // adding to it.
                ContextMenuItems = new List<ContextMenuItem>();
                // Each entry pairs a display gesture string with the key and modifiers that
                // actually trigger it; both must be changed together.
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Edit Item", Command = EditItemCommand, IsSeparator = false,
                                      Gesture = "Ctrl+E", GestureKey = Key.E, GestureModifiers = ModifierKeys.Control, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Bulk Edit Item(s)...", Command = BulkEditCommand, Gesture = "Ctrl+B", GestureKey = Key.B, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Delete Item(s)", Command = DeleteItemCommand, Gesture = "Delete", GestureKey = Key.Delete, GestureModifiers = ModifierKeys.None,
                                      IsSeparator = false, IsCheckable = false});
                // Entries with IsSeparator true and a null command draw divider lines between
                // groups.
                ContextMenuItems.Add(new ContextMenuItem(){Caption="", Command = null, IsSeparator = true});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Export Item to Genealogy Programs", Command = ExportItemCommand, Gesture = "Ctrl+X", GestureKey = Key.X, GestureModifiers = ModifierKeys.Control,
                                       IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Generate Report", Command = RunReportCommand, Gesture = "Ctrl+R", GestureKey = Key.R, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Export All Items to Excel", Command = RunAllExcelCommand, Gesture = "Ctrl+A", GestureKey = Key.A, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Export Selected Item(s) to Excel", Command = RunSelectedExcelCommand, Gesture = "Ctrl+S", GestureKey = Key.S, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="", Command = null, IsSeparator = true});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Merge Item(s)", Command = MergeItemsCommand, Gesture = "Ctrl+M", GestureKey = Key.M, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Clone (to split into multiple records)", Command = CloneItemCommand, Gesture = "Ctrl+C", GestureKey = Key.C, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Convert Information Record", Command = ConvertItemCommand, Gesture = "Ctrl+V", GestureKey = Key.V, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="", Command = null, IsSeparator = true, IsCheckable = false});
                // AltCaption gives an alternative caption for the same command; which one is shown
                // is decided by the menu's consumer.
                ContextMenuItems.Add(new ContextMenuItem(){Caption="View all linked media", AltCaption = "Collect and view all linked media", Command = OpenMediaViewCommand, IsSeparator = false, IsCheckable = false,
                                      Gesture = "Ctrl+K", GestureKey = Key.K, GestureModifiers = ModifierKeys.Control});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Open Media Explorer", AltCaption = "Open Media Explorer", Command = MediaUseViewerCommand, IsSeparator = false, IsCheckable = false,
                                      Gesture = "Ctrl+U", GestureKey = Key.U, GestureModifiers = ModifierKeys.Control});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Display Early Censuses", AltCaption = "Open Early Census Worksheet", Command = OpenEarlyCensusWorksheetCommand, IsSeparator = false,
                                     IsCheckable = false, Gesture = "Ctrl+W", GestureKey = Key.W, GestureModifiers = ModifierKeys.Control});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="", Command = null, IsSeparator = true, IsCheckable = false});
                // Checkable entries get their captions from base-class fields and are bound by
                // name through CheckProperty to ShowToolBar and ShowGroupBy.
                ContextMenuItems.Add(new ContextMenuItem(){Caption=_toolBarCaption, AltCaption = _toolBarAltCaption, Command = ShowToolbarCommand, IsSeparator = false, IsCheckable = true,
                                      CheckProperty = "ShowToolBar"});
                ContextMenuItems.Add(new ContextMenuItem(){Caption=_groupByCaption, AltCaption = _groupByAltCaption, Command = ShowGroupByCommand, IsSeparator = false, IsCheckable = true,
                                      CheckProperty = "ShowGroupBy"});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Choose Columns to display", Command = ChooseColumnsCommand, Gesture = "Ctrl+L", GestureKey = Key.L, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
                ContextMenuItems.Add(new ContextMenuItem(){Caption="Apply Best Fit - All Columns", Command = BestFitColumnsCommand, Gesture = "Ctrl+F", GestureKey = Key.F, GestureModifiers = ModifierKeys.Control,
                                      IsSeparator = false, IsCheckable = false});
            }
            // The composite view gets its menu only if the second supported view was registered.
            if (SupportedViews.Count > 1)
            {
                CompositeView cv = (CompositeView)SupportedViews[1].View;
                cv.ContextMenu = GetCtrlContextMenuItems();
            }

        }

        /// <summary>
        /// Builds a new three-item context menu on each call, so the grid and the composite view
        /// each get their own instance instead of sharing one element.
        /// </summary>
        public ContextMenu GetCtrlContextMenuItems()
        {
            ContextMenu contextMenu = new ContextMenu()
            {
                Items =
                {
                    new MenuItem { Header = "Open Media Explorer", Command = MediaUseViewerCommand },
                    new MenuItem { Header = "Choose Columns to display", Command = ChooseColumnsCommand },
                    new MenuItem { Header = "Apply Best Fit - All columns", Command = BestFitColumnsCommand},
                }
            };
            return contextMenu;
        }
        #endregion
        /// <summary>
        /// Returns the data service's current grid list; RefreshDataList fills that list before it
        /// is read.
        /// </summary>
        protected override ObservableCollection<DocListItemModel> GetGridList()
        {
            return _DataService.GetGridListItems();
        }

        /// <summary>
        /// Reloads the documents for the selected tree node inside a busy indicator, then tells
        /// bindings that GridItemsSet has changed.
        /// </summary>
        protected override void RefreshDataList()
        {
            SetBusyIndicator(true, true, "Loading Data...");
            // A group node passes its own ID and 0. A template leaf passes its parent group ID and
            // its own ID, so the leaf's records are loaded within its group.
            if (_SelectedTreeItem.IsGroupItem)
            {
                _DataService.RefreshDocumentsList(_CurrentListType, _SelectedTreeItem.ItemID, 0);
            }
            else
            {
                _DataService.RefreshDocumentsList(_CurrentListType, _SelectedTreeItem.ParentItemID, _SelectedTreeItem.ItemID);
            }

            // Commands are re-evaluated before the notification, so their enabled state reflects
            // the reloaded data.
            InvalidateCommands();
            base.RaisePropertiesChanged(new[] { "GridItemsSet" });
            // The indicator is turned off after the notification, even though RefreshDocumentsList
            // has already returned.
            SetBusyIndicator(false, true, "Loading Data...");
        }
        /// <summary>
        /// Selects the first top-level navigation node whose image file name contains the given
        /// text; nothing changes if none matches.
        /// </summary>
        public void SetNavTreeSelectionFromImage(string imageName)
        {
            NavTreeModel navItem = null;
            foreach (NavTreeModel ntm in ViewNavigation)
            {
                // Only nodes at level 2 or higher up are considered, and Contains is
                // case-sensitive, so the text must match the file name's casing.
                if (ntm.Level <= 2 && ntm.ImageFilename.Contains(imageName))
                {
                    navItem = ntm;
                    break;
                }
            }
            if (navItem != null)
            {
                SelectedTreeItem = navItem;
            }
        }
        /// <summary>
        /// Applies up to four bulk edits chosen in the bulk editor (personal file ID, user field 1,
        /// user field 2, source) to the selected documents. For each edit it first asks which
        /// conflicting records may be overwritten.
        /// </summary>
        protected override void BulkEditItem(ObservableCollection<Object> items)
        {
            if (items == null || items.Count == 0)
            {
                return;
            }
            // The editor is built for this view's NavClass and is told how many records will be
            // changed.
            BulkEditorView bulkEditor = new BulkEditorView(NavClass);
            bulkEditor.Owner = Application.Current.MainWindow;
            BulkEditorViewModel bvm = (BulkEditorViewModel)bulkEditor.DataContext;
            bvm.RecordCount = items.Count;
            // A cancelled editor applies no edit, but the cleanup, close and refresh below still
            // run.
            if (bulkEditor.ShowDialog() == true)
            {
                // Each block runs only when its field is ticked and its new value is not null; an
                // empty string is allowed and clears the field.
                if (bvm.UserIDChecked && bvm.FixedDocText != null)
                {
                    ObservableCollection<DocListItemModel> editItems = new ObservableCollection<DocListItemModel>();
                    ObservableCollection<DocListItemModel> conflictItems = new ObservableCollection<DocListItemModel>();
                    // Trims the new value once, so stored values and comparisons use the trimmed
                    // text.
                    String tmpVal = bvm.FixedDocText.Trim();
                    foreach (DocListItemModel doc in items)
                    {
                        // Records with no current value are always edited; the conflict dialog
                        // lists only records that already hold a different value.
                        if (string.IsNullOrEmpty(doc.ALTERNATEID))
                        {
                            editItems.Add(doc);
                        }
                        else if (String.Compare(doc.ALTERNATEID, tmpVal, true) == 0)
                        {
                            editItems.Add(doc);
                        }
                        else
                        {
                            conflictItems.Add(doc);
                        }
                    }
                    if (conflictItems.Count > 0)
                    {
                        BulkEditConflictsView beView = new BulkEditConflictsView();
                        beView.Owner = Application.Current.MainWindow;
                        // ItemPsn stores each conflict's index in conflictItems so that the rows
                        // the user picks can be mapped back to documents.
                        bvm.ConflictsList = new ObservableCollection<BulkEditConflictModel>();
                        int count2 = 0;
                        foreach (DocListItemModel doc in conflictItems)
                        {
                            bvm.ConflictsList.Add(new BulkEditConflictModel()
                            {
                                ID = doc.ID,
                                NavClass = ENavigation_Class.ncDocument,
                                OrigValue = doc.ALTERNATEID,
                                NewValue = tmpVal,
                                ItemPsn = count2
                            });
                            count2++;
                        }
                        // Cleared before the dialog so picks from an earlier field's dialog do not
                        // carry over.
                        bvm.SelectedConflicts = null;
                        bvm.ConflictsHeader = "The following records already have a Personal File ID that will be overwritten by the new value. Select (checkbox) those records which should still be changed.";
                        if (beView.ShowDialog() == true)
                        {
                            // For example, picking the conflict rows with ItemPsn 0 and 2 adds
                            // conflictItems[0] and conflictItems[2] to the records to edit.
                            foreach (BulkEditConflictModel bcm in bvm.SelectedConflicts)
                            {
                                editItems.Add(conflictItems[bcm.ItemPsn]);
                            }
                        }
                        beView.Close();
                    }
                    // Updates the in-memory row and the database; the third argument 0 goes with
                    // ALTERNATEID here, 1 with USERFIELD1 and 2 with USERFIELD2.
                    foreach (DocListItemModel doc in editItems)
                    {
                        doc.ALTERNATEID = tmpVal;
                        _DataService.UpdateDocumentBulkEditUserID(doc.DOCUMENTID, doc.ALTERNATEID, 0);
                    }
                }
                // Same flow as the personal file ID block, applied to USERFIELD1.
                if (bvm.UserFld1Checked && bvm.FixedUFld1Text != null)
                {
                    ObservableCollection<DocListItemModel> editItems = new ObservableCollection<DocListItemModel>();
                    ObservableCollection<DocListItemModel> conflictItems = new ObservableCollection<DocListItemModel>();
                    String tmpVal = bvm.FixedUFld1Text.Trim();
                    foreach (DocListItemModel doc in items)
                    {
                        if (string.IsNullOrEmpty(doc.USERFIELD1))
                        {
                            editItems.Add(doc);
                        }
                        else if (String.Compare(doc.USERFIELD1, tmpVal, true) == 0)
                        {
                            editItems.Add(doc);
                        }
                        else
                        {
                            conflictItems.Add(doc);
                        }
                    }
                    if (conflictItems.Count > 0)
                    {
                        BulkEditConflictsView beView = new BulkEditConflictsView();
                        beView.Owner = Application.Current.MainWindow;
                        bvm.ConflictsList = new ObservableCollection<BulkEditConflictModel>();
                        int count2 = 0;
                        foreach (DocListItemModel doc in conflictItems)
                        {
                            bvm.ConflictsList.Add(new BulkEditConflictModel()
                            {
                                ID = doc.ID,
                                NavClass = ENavigation_Class.ncDocument,
                                OrigValue = doc.USERFIELD1,
                                NewValue = tmpVal,
                                ItemPsn = count2
                            });
                            count2++;
                        }
                        bvm.SelectedConflicts = null;
                        // The conflict header uses the user field label from the configuration.
                        bvm.ConflictsHeader = "The following records already have a  " + _ConfigService.GetOptions().IRUserField1Header + " value that will be overwritten by the new value. Select (checkbox) those records which should still be changed.";
                        if (beView.ShowDialog() == true)
                        {
                            foreach (BulkEditConflictModel bcm in bvm.SelectedConflicts)
                            {
                                editItems.Add(conflictItems[bcm.ItemPsn]);
                            }
                        }
                        beView.Close();
                    }
                    foreach (DocListItemModel doc in editItems)
                    {
                        doc.USERFIELD1 = tmpVal;
                        // The third argument 1 sends the change to USERFIELD1.
                        _DataService.UpdateDocumentBulkEditUserID(doc.DOCUMENTID, doc.USERFIELD1, 1);
                    }
                }
                // Same flow as above, applied to USERFIELD2.
                if (bvm.UserFld2Checked && bvm.FixedUFld2Text != null)
                {
                    ObservableCollection<DocListItemModel> editItems = new ObservableCollection<DocListItemModel>();
                    ObservableCollection<DocListItemModel> conflictItems = new ObservableCollection<DocListItemModel>();
                    String tmpVal = bvm.FixedUFld2Text.Trim();
                    foreach (DocListItemModel doc in items)
                    {
                        if (string.IsNullOrEmpty(doc.USERFIELD2))
                        {
                            editItems.Add(doc);
                        }
                        else if (String.Compare(doc.USERFIELD2, tmpVal, true) == 0)
                        {
                            editItems.Add(doc);
                        }
                        else
                        {
                            conflictItems.Add(doc);
                        }
                    }
                    if (conflictItems.Count > 0)
                    {
                        BulkEditConflictsView beView = new BulkEditConflictsView();
                        beView.Owner = Application.Current.MainWindow;
                        bvm.ConflictsList = new ObservableCollection<BulkEditConflictModel>();
                        int count2 = 0;
                        foreach (DocListItemModel doc in conflictItems)
                        {
                            bvm.ConflictsList.Add(new BulkEditConflictModel()
                            {
                                ID = doc.ID,
                                NavClass = ENavigation_Class.ncDocument,
                                OrigValue = doc.USERFIELD2,
                                NewValue = tmpVal,
                                ItemPsn = count2
                            });
                            count2++;
                        }
                        bvm.SelectedConflicts = null;
                        bvm.ConflictsHeader = "The following records already have a " + _ConfigService.GetOptions().IRUserField2Header + " value that will be overwritten by the new value. Select (checkbox) those records which should still be changed.";
                        if (beView.ShowDialog() == true)
                        {
                            foreach (BulkEditConflictModel bcm in bvm.SelectedConflicts)
                            {
                                editItems.Add(conflictItems[bcm.ItemPsn]);
                            }
                        }
                        beView.Close();
                    }
                    foreach (DocListItemModel doc in editItems)
                    {
                        doc.USERFIELD2 = tmpVal;
                        // The third argument 2 sends the change to USERFIELD2.
                        _DataService.UpdateDocumentBulkEditUserID(doc.DOCUMENTID, doc.USERFIELD2, 2);
                    }
                }
                // Source reassignment compares numeric source IDs instead of text.
                if (bvm.SrcChgChecked)
                {
                    if (bvm.DocSrcTypeSelection == null)
                    {
                        // With no source chosen, ID 0 and an empty name are used, so every
                        // selected document would be set to source ID 0.
                        bvm.DocSrcTypeSelection = new IndexedNameListItem() { ID = 0, Name = string.Empty };
                    }
                    ObservableCollection<DocListItemModel> editItems = new ObservableCollection<DocListItemModel>();
                    ObservableCollection<DocListItemModel> conflictItems = new ObservableCollection<DocListItemModel>();
                    long tmpSrcID = bvm.DocSrcTypeSelection.ID;
                    string tmpConflict = bvm.DocSrcTypeSelection.Name;
                    foreach (DocListItemModel doc in items)
                    {
                        // A missing source ID, or one of zero or below, counts as empty and is
                        // always replaced.
                        if (doc.SOURCEID == null || doc.SOURCEID <= 0)
                        {
                            editItems.Add(doc);
                            continue;
                        }
                        // A document that already has the chosen source is rewritten without
                        // asking; any other positive source ID is a conflict.
                        if (doc.SOURCEID != tmpSrcID)
                        {
                            conflictItems.Add(doc);
                        }
                        else
                        {
                            editItems.Add(doc);
                        }
                    }
                    if (conflictItems.Count > 0)
                    {
                        BulkEditConflictsView beView = new BulkEditConflictsView();
                        beView.Owner = Application.Current.MainWindow;
                        bvm.ConflictsList = new ObservableCollection<BulkEditConflictModel>();
                        int count2 = 0;
                        foreach (DocListItemModel doc in conflictItems)
                        {
                            bvm.ConflictsList.Add(new BulkEditConflictModel()
                            {
                                ID = doc.ID,
                                NavClass = ENavigation_Class.ncDocument,
                                OrigValue = string.IsNullOrEmpty(doc.SourceLabel) ? doc.SourceTitle : doc.SourceLabel,
                                NewValue = tmpConflict,
                                ItemPsn = count2
                            });
                            count2++;
                        }
                        bvm.SelectedConflicts = null;
                        bvm.ConflictsHeader = "The following records already have sources that will be overwritten by the new value. Select (checkbox) those records which should still be changed.";
                        if (beView.ShowDialog() == true)
                        {
                            foreach (BulkEditConflictModel bcm in bvm.SelectedConflicts)
                            {
                                editItems.Add(conflictItems[bcm.ItemPsn]);
                            }
                        }
                        beView.Close();
                    }
                    foreach (DocListItemModel doc in editItems)
                    {
                        // Updates the in-memory row before the database call, which is passed that
                        // same value.
                        doc.SOURCEID = tmpSrcID;
                        _DataService.UpdateDocumentBulkEditSrc(doc.DOCUMENTID, doc.SOURCEID);
                    }
                }
            }
            // Releases the editor's view model and closes it whether or not the dialog was
            // accepted, then reloads the list.
            bvm.Cleanup();
            bulkEditor.Close();

            RefreshDataList();
        }
        /// <summary>
        /// Asks the export screen to export exactly one selected record: a document, or in tree
        /// mode a subject of type 1.
        /// </summary>
        protected override void ExportItem()
        {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItem != null)
                    {
                        // More than one selected row is refused with a warning before any message
                        // is sent.
                        if (SelectedGridItems.Count > 1)
                        {
                            _DialogService.ShowWarningMessage("Only one item can be exported at a time.", "Selection Warning", null);
                            return;
                        }
                        Messenger.Default.Send<ExportRecordRequestMessage>(new ExportRecordRequestMessage()
                        {
                            RecordClass = EOverlayScreenType.Document,
                            RecordID = SelectedGridItem.DOCUMENTID,
                            RecordType = SelectedGridItem.TEMPLATECODE,
                            LastExport = SelectedGridItem.ExportDate,
                            LastUpdate = SelectedGridItem.UPDATEDDATE
                        });
                    }
                    break;
                case EListControlTypes.Tree:
                    if (SelectedCompItem != null)
                    {
                        if (SelectedCompItems.Count > 1)
                        {
                            _DialogService.ShowWarningMessage("Only one item can be exported at a time.", "Selection Warning", null);
                            return;
                        }
                        if (SelectedCompItem.GetType() == typeof(DocListItemModel))
                        {
                            Messenger.Default.Send<ExportRecordRequestMessage>(new ExportRecordRequestMessage()
                            {
                                RecordClass = EOverlayScreenType.Document,
                                RecordID = SelectedCompItem.ID,
                                RecordType = (SelectedCompItem as DocListItemModel).TEMPLATECODE,
                                LastExport = (SelectedCompItem as DocListItemModel).ExportDate,
                                LastUpdate = (SelectedCompItem as DocListItemModel).UPDATEDDATE
                            });
                        }
                        else if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
                        {
                            // Only subjects whose SUBJECTTYPE equals 1 are exported; any other
                            // type shows the warning below.
                            if ((SelectedCompItem as SubjListItemModel).SUBJECTTYPE == 1)
                            {
                                Messenger.Default.Send<ExportRecordRequestMessage>(new ExportRecordRequestMessage()
                                {
                                    RecordClass = EOverlayScreenType.Subject,
                                    RecordID = (SelectedCompItem as SubjListItemModel).SUBJECTID,
                                    RecordType = (SelectedCompItem as SubjListItemModel).SUBJECTTYPE,
                                    LastExport = (SelectedCompItem as SubjListItemModel).ExportDate,
                                    LastUpdate = (SelectedCompItem as SubjListItemModel).UPDATEDDATE
                                });
                            }
                            else
                            {
                                _DialogService.ShowWarningMessage("Only people can be exported, not businesses or other subject types.", "Invalid Request Warning", null);
                            }
                        }
                    }
                    break;
            }
        }
        /// <summary>
        /// Opens the editor for a new document, using the selected tree node's ItemID as the record
        /// type.
        /// </summary>
        protected override void AddNewItem()
        {
            Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
            {
                RecordClass = EOverlayScreenType.Document,
                RecordID = null,
                RecordType = _SelectedTreeItem.ItemID,
                IsNewItem = true
            });
        }

        /// <summary>
        /// Opens the focused record in the editor: a document in grid mode, or a document or
        /// subject node in tree mode.
        /// </summary>
        protected override void EditExistingItem()
        {
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    if (SelectedGridItem != null)
                    {
                        Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                        {
                            RecordClass = EOverlayScreenType.Document,
                            RecordID = SelectedGridItem.DOCUMENTID,
                            RecordType = SelectedGridItem.TEMPLATECODE,
                            IsNewItem = false
                        });
                    }

                    break;
                case EListControlTypes.Tree:
                    if (SelectedCompItem != null)
                    {
                        // Subject nodes open the subject editor with their subject type; document
                        // nodes use their template code.
                        if (SelectedCompItem.GetType() == typeof(SubjListItemModel))
                        {
                            Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                            {
                                RecordClass = EOverlayScreenType.Subject,
                                RecordID = (SelectedCompItem as SubjListItemModel).SUBJECTID,
                                RecordType = (SelectedCompItem as SubjListItemModel).SUBJECTTYPE,
                                IsNewItem = false
                            });
                        }
                        else if (SelectedCompItem.GetType() == typeof(DocListItemModel))
                        {
                            Messenger.Default.Send<EditRecordRequestMessage>(new EditRecordRequestMessage()
                            {
                                RecordClass = EOverlayScreenType.Document,
                                RecordID = SelectedCompItem.ID,
                                RecordType = (SelectedCompItem as DocListItemModel).TEMPLATECODE,
                                IsNewItem = false
                            });
                        }
                    }
                    break;
            }
        }
        /// <summary>
        /// Deletes one document after confirmation, refreshes surnames for its linked subjects,
        /// offers to delete subjects that became orphans, and broadcasts a subjects refresh.
        /// totalCount is the size of the whole batch.
        /// </summary>
        protected override void DeleteItem(object item, int totalCount)
        {
            if (item == null)
            {
                return;
            }

            // Have to know what's at the other end of the switch before it happens
            DocListItemModel doc = null;
            // Both list types cast the item the same way; any list type not named here leaves doc
            // null and returns.
            switch (_CurrentListType)
            {
                case EListControlTypes.Grid:
                    doc = item as DocListItemModel;
                    break;
                case EListControlTypes.Tree:
                    doc = item as DocListItemModel;
                    break;
            }

            if (doc == null)
            {
                return;
            }

            var docSubjs = _DataService.GetDataAccess().GetDocSubjects(doc.DOCUMENTID);
            List<long> relatedStructures = new List<long>();
            // The query returns dynamic rows; each row's SUBJECTID must convert to long.
            foreach (dynamic dq in docSubjs)
            {
                relatedStructures.Add((long)dq.SUBJECTID);
            }
            String msg = "Any links subjects or other items have to this document will be deleted.";

            msg += System.Environment.NewLine + "Continue to delete this document?";
            bool delete = false;
            // In a batch, the dialog offers a checkbox to reuse the answer; its state is kept in
            // msgCheckBoxData, which the base class owns.
            if (totalCount > 1)
            {
                msgCheckBoxData.CheckBoxText = "Use same answer for all other remaining documents";
                if (_DialogService.ShowYesNoChkBoxMessage(msg, "Warning Message", msgCheckBoxData, null))
                {
                    delete = true;
                }
            }
            else
            {
                // A single deletion defaults to the second button, so pressing Enter does not
                // delete.
                if (_DialogService.ShowYesNoMessage(msg, "Warning Message", MessageBoxButtonDefault.Button2, null))
                {
                    delete = true;
                }
            }
            if (delete)
            {
                // The document is deleted before the surname updates and the orphan check, which
                // read the links as they are after deletion.
                _DataService.DeleteDocument(doc.DOCUMENTID, doc);
                foreach (long i in relatedStructures)
                {
                    // Each formerly linked subject has its other surnames rebuilt once its link to
                    // this document is gone.
                    _DataService.UpdateOtherSurnames(i);
                }
                // The message is built here and handled directly, so the orphan dialog opens
                // before this method returns instead of going through the Messenger.
                CheckOrphansSubjectsMessage csm = new CheckOrphansSubjectsMessage()
                {
                    DocumentID = null,
                    SubjectType = ESubjectType.ALL,
                    AllowDelete = true,
                    RemovedSubjectIDs = relatedStructures,
                    DocumentDeleted = true
                };
                CheckOrphanSubjects(csm);

                // Sent only when the deletion went ahead, because subjects may have lost links or
                // been deleted.
                Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
            }
        }
        /// <summary>
        /// Extends navigation loading by rebuilding the favorites branch from the stored favorites,
        /// matched against all templates; favorites whose template no longer exists are dropped.
        /// </summary>
        public override void GetNavData(Boolean includeNoShows)
        {
            base.GetNavData(includeNoShows);

            // Without a ready database the favorites state keeps whatever it held before.
            if (_DataService.FenvalixDBReady())
            {
                favoriteNavItems = _DataService.GetDataAccess().GetFavorites();
                _favoriteParent = null;
                // Loops over every node, so if several share the favorites group ID the last one
                // wins.
                foreach (var nt in _ViewNavigation)
                {
                    if (nt.ItemID == Constants.FAVORITE_RECS_GROUP)
                    {
                        _favoriteParent = nt;
                    }
                }

                var allItems = _DataService.GetAllTemplates();

                // Each favorite gets a favorite-flagged clone of the template node with the same
                // ItemID; unmatched favorites keep NavModel null.
                foreach (var itm in favoriteNavItems.FavNavItems)
                {
                    foreach (var itm2 in allItems)
                    {
                        if (itm2.ItemID == itm.TemplateCode)
                        {
                            itm.NavModel = itm2.CloneFavorite();
                            itm.NavModel.IsFavorite = true;
                            break;
                        }
                    }
                }

                // Cleared before rebuilding so repeated calls do not add the same nodes twice.
                if (_favoriteParent.SubGroups.Count > 0)
                {
                    _favoriteParent.SubGroups.Clear();
                }
                foreach (var itm in favoriteNavItems.FavNavItems)
                {
                    if (itm.NavModel != null)
                    {
                        _favoriteParent.SubGroups.Add(itm.NavModel);
                    }
                    else
                    {
                        // A favorite without a node is marked with -1 and removed in the next
                        // loop; the list cannot be changed while foreach runs over it.
                        itm.TemplateCode = -1;
                    }
                }

                // Removes from the end backwards so indexes stay valid. For example, with marks at
                // positions 1 and 3, removing 3 first leaves position 1 pointing at the same item.
                for (int i = favoriteNavItems.FavNavItems.Count - 1; i >= 0; i--)
                {
                    if (favoriteNavItems.FavNavItems[i].TemplateCode == -1)
                    {
                        favoriteNavItems.FavNavItems.RemoveAt(i);
                    }
                }

            }

        }

        /// <summary>
        /// Enabled only for a NavTreeModel parameter that is a template leaf, not a group.
        /// </summary>
        private bool CanExecuteAddToFavoritesCommand(object arg)
        {
            NavTreeModel selItem = arg as NavTreeModel;
            if (selItem != null && !selItem.IsGroupItem)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Adds a favorite-flagged clone of the clicked template to the stored favorites and to the
        /// tree branch, then saves. Both need the state that GetNavData prepares.
        /// </summary>
        private void ExecuteAddToFavoritesCommand(object obj)
        {
            NavTreeModel selItem = (obj as NavTreeModel).CloneFavorite();
            selItem.IsFavorite = true;
            favoriteNavItems.AddNewItem(selItem);
            _favoriteParent.SubGroups.Add(selItem);

            // The whole favorites object is saved after each change.
            _DataService.GetDataAccess().SetFavorites(favoriteNavItems);
        }

        /// <summary>
        /// Uses the same test as adding, so any leaf node enables removal, including one not in the
        /// favorites.
        /// </summary>
        private bool CanExecuteRemoveFromFavoritesCommand(object arg)
        {
            NavTreeModel selItem = arg as NavTreeModel;
            if (selItem != null && !selItem.IsGroupItem)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Clears the clicked node's favorite flag, removes it from the stored list, rebuilds the
        /// tree branch from the remaining favorites, and saves.
        /// </summary>
        private void ExecuteRemoveFromFavoritesCommand(object obj)
        {
            NavTreeModel selItem = obj as NavTreeModel;
            selItem.IsFavorite = false;
            favoriteNavItems.RemoveItem(selItem);
            // The branch is rebuilt in full rather than having one node removed, so it always
            // matches the favorites list.
            _favoriteParent.SubGroups.Clear();
            foreach (var itm in favoriteNavItems.FavNavItems)
            {
                if (itm.NavModel != null)
                {
                    _favoriteParent.SubGroups.Add(itm.NavModel);
                }
            }
            _DataService.GetDataAccess().SetFavorites(favoriteNavItems);
        }
        /// <summary>
        /// Overrides the base behavior with no action, so the documents view shows no overview
        /// group.
        /// </summary>
        public override void DisplayOverviewGroup()
        {
        }

        /// <summary>
        /// Finds the grid row with the same DOCUMENTID by linear search; returns -1 when there is
        /// none.
        /// </summary>
        public override int GetListIndex(object o)
        {
            for (int i = 0; i < GridItemsSet.Count; i++)
            {
                if (GridItemsSet[i].DOCUMENTID == (o as DocListItemModel).DOCUMENTID)
                {
                    return i;
                }
            }
            return -1;
        }
        /// <summary>
        /// Returns -1 for null; any other object is read as a DocListItemModel.
        /// </summary>
        protected override long GetIDNumber(object o)
        {
            if (o == null)
            {
                return -1;
            }
            return (o as DocListItemModel).DOCUMENTID;
        }
        /// <summary>
        /// Builds the default column layout for the composite view. The description and filename
        /// columns are shown only when the selected tree node is the images group or one of the
        /// map, photo, video or audio templates.
        /// </summary>
        protected override MainGridSettings GetDefaultCompositeColumnSettings()
        {
            // The settings object holds these two lists, so columns added to columnDefaults later
            // become part of cgs.
            List<MainGridColumnSettings> columnDefaults = new List<MainGridColumnSettings>();
            List<GridSortSettings> sortGridDefaults = new List<GridSortSettings>();
            MainGridSettings cgs = new MainGridSettings()
            {
                Columns = columnDefaults,
                SortDescriptions = sortGridDefaults
            };

            // The selected tree node's ItemID decides whether the media columns are shown.
            long selectedInfoType = _SelectedTreeItem.ItemID;

            Console.WriteLine(string.Format("Selected Tree Item InfoTypeCode: {0}", selectedInfoType));
            // Record ID
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Information" + Environment.NewLine + "Record ID",
                FieldName = "COLUMN0",
                Width = 115,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 6,
                Visible = true,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 0,
                PositionIndex = 0,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            // Personal File #
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Personal File #" + Environment.NewLine + "(Names)",
                FieldName = "COLUMN1",
                Width = 175,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = true,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 1,
                PositionIndex = 1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });


            // Year
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Year & Event/Record Type" + Environment.NewLine + "(Name Appearing, Role/Relation  Age)",
                FieldName = "COLUMN2",
                Width = 300,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 2,
                PositionIndex = 2,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            // Location, Vital Dates
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Location" + Environment.NewLine + "(Vital Dates)",
                FieldName = "COLUMN3",
                Width = 300,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 3,
                PositionIndex = 3,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            // Description
            if (selectedInfoType == Constants.IMAGES_GROUP ||
                selectedInfoType == Constants.MAP_TEMPLATE ||
                selectedInfoType == Constants.PHOTO_TEMPLATE ||
                selectedInfoType == Constants.VIDEO_TEMPLATE ||
                selectedInfoType == Constants.AUDIO_TEMPLATE)
            {
                // Media case: Description is visible at position 4, after the four fixed columns.
                columnDefaults.Add(new MainGridColumnSettings()
                {
                    HeaderText = "Description",
                    FieldName = "DESCRIPTION",
                    Width = 250,
                    TextAlignment = System.Windows.TextAlignment.Left,
                    TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                    ToolPanelConditionType = 0,
                    SortComparerType = 0,
                    Visible = true,
                    CtrlType = EInfoControlType.Editbox,
                    AllowEditing = false,
                    AllowSorting = true,
                    ColumnID = 4,
                    PositionIndex = 4,
                    SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                    DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
                });
            }
            else
            {
                // Other nodes: Description is hidden, and PositionIndex -1 marks it as having no
                // display position.
                columnDefaults.Add(new MainGridColumnSettings()
                {
                    HeaderText = "Description",
                    FieldName = "DESCRIPTION",
                    Width = 250,
                    TextAlignment = System.Windows.TextAlignment.Left,
                    TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                    ToolPanelConditionType = 0,
                    SortComparerType = 0,
                    Visible = false,
                    CtrlType = EInfoControlType.Editbox,
                    AllowEditing = false,
                    AllowSorting = true,
                    ColumnID = 4,
                    PositionIndex = -1,
                    SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                    DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
                });
            }

            // Filename
            if (selectedInfoType == Constants.IMAGES_GROUP ||
                selectedInfoType == Constants.MAP_TEMPLATE ||
                selectedInfoType == Constants.PHOTO_TEMPLATE ||
                selectedInfoType == Constants.VIDEO_TEMPLATE ||
                selectedInfoType == Constants.AUDIO_TEMPLATE)
            {
                // Media case: Filename is visible at position 5; User Rating, always visible,
                // takes position 6.
                columnDefaults.Add(new MainGridColumnSettings()
                {
                    HeaderText = "Filename",
                    FieldName = "FILENAME",
                    Width = 150,
                    TextAlignment = System.Windows.TextAlignment.Left,
                    TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                    ToolPanelConditionType = 0,
                    SortComparerType = 0,
                    Visible = true,
                    CtrlType = EInfoControlType.Editbox,
                    AllowEditing = false,
                    AllowSorting = true,
                    ColumnID = 5,
                    PositionIndex = 5,
                    SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                    DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
                });
            }
            else
            {
                // Other nodes: Filename is hidden with PositionIndex -1, like every other optional
                // column below.
                columnDefaults.Add(new MainGridColumnSettings()
                {
                    HeaderText = "Filename",
                    FieldName = "FILENAME",
                    Width = 150,
                    TextAlignment = System.Windows.TextAlignment.Left,
                    TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                    ToolPanelConditionType = 0,
                    SortComparerType = 0,
                    Visible = false,
                    CtrlType = EInfoControlType.Editbox,
                    AllowEditing = false,
                    AllowSorting = true,
                    ColumnID = 5,
                    PositionIndex = -1,
                    SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                    DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
                });
            }

            // Alternate ID
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Alternate ID",
                FieldName = "ALTERNATEID",
                Width = 130,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 6,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // Page
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Page",
                FieldName = "PAGE",
                Width = 65,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 7,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // Line
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Line",
                FieldName = "LINE",
                Width = 65,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 8,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // RIN
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "External ID (RIN)",
                FieldName = "RIN",
                Width = 135,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 2,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 9,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // UserID
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "User ID/ Reference",
                FieldName = "USERID",
                Width = 135,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 7,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 10,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // AFN
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Ancestral File No.",
                FieldName = "AFN",
                Width = 125,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 11,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // FSFT ID
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "FamilySearch Family Tree ID",
                FieldName = "FSFT",
                Width = 130,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 0,
                SortComparerType = 0,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 12,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // UserFld1
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = GetUserFieldText(3),
                FieldName = "USERFIELD1",
                Width = 130,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 13,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // UserFld2
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = GetUserFieldText(4),
                FieldName = "USERFIELD2",
                Width = 130,
                TextAlignment = System.Windows.TextAlignment.Left,
                TextTrimming = System.Windows.TextTrimming.CharacterEllipsis,
                ToolPanelConditionType = 0,
                SortComparerType = 1,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 14,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // User Rating
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "User Rating",
                FieldName = "USERRATING",
                Width = 100,
                TextAlignment = System.Windows.TextAlignment.Center,
                ToolPanelConditionType = 2,
                SortComparerType = 0,
                Visible = true,
                CtrlType = EInfoControlType.Combobox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 15,
                PositionIndex = 6,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Default,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center
            });

            // Date Updated
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Date Updated",
                FieldName = "UpdatedDateStr",
                Width = 120,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 1,
                SortComparerType = 5,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 16,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            // Export Date
            columnDefaults.Add(new MainGridColumnSettings()
            {
                HeaderText = "Export Date",
                FieldName = "ExportDateStr",
                Width = 120,
                TextAlignment = System.Windows.TextAlignment.Left,
                ToolPanelConditionType = 1,
                SortComparerType = 5,
                Visible = false,
                CtrlType = EInfoControlType.Editbox,
                AllowEditing = false,
                AllowSorting = true,
                ColumnID = 17,
                PositionIndex = -1,
                SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom,
                DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left
            });

            // Returns the settings with all eighteen columns, ColumnID 0 to 17, whichever node is
            // selected; only visibility and position differ.
            return cgs;
        }
    }
}
