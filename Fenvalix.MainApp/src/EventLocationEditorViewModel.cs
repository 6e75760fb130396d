/*
 * Groups every EVENT record by its place-summary text into a location list, shows a two-level tree
 * of information records and their events for the chosen location, and lets the user rename a
 * location across all of its events. BuildEventLocationList reads all events into
 * EventLocationList and fills _placeSummaryToListItemDict, which maps each place text to its list
 * index. Selecting a location calls BuildInfoRecTree and copies the location's text into
 * EventLocationText. ReplaceLocationText writes the new text to each event in the database, merges
 * or renames the list entry, then rebuilds the index map. Messenger string messages mark the
 * content dirty or reset it, and the list is rebuilt only when the screen switches to the event
 * list editor while dirty.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    public class EventLocationEditorViewModel : FenvalixPanelViewModel
    {
        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IConfigService _ConfigService;

        private ObservableCollection<EventInfoRecTreeModel> _listIRTree;
        private EventInfoRecTreeModel _selectedIRTreeItem;

        private ObservableCollection<EventLocationListModel> _eventLocationList;
        private EventLocationListModel _selectedEventLocationItem;
        public DelegateCommand ReplaceLocationCommand { get; set; }
        public DelegateCommand EditInfoRecordCommand { get; set; }

        private string _eventLocationText;
        /// <summary>
        /// Set when messages report that stored data changed; OnScreenChange checks it to decide
        /// whether to reload the list from the database.
        /// </summary>
        private bool _DirtyContent = false;

        /// <summary>
        /// True while a document editor opened from this panel is open; ExecuteEditInfoRecCommand
        /// refuses to start another edit until MsgMonitor receives a closing message.
        /// </summary>
        protected bool _EditorInUse;

        public EventLocationEditorViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            this._DataService = dataService;
            this._DialogService = dialogService;
            this._ConfigService = configService;

            ReplaceLocationCommand = new DelegateCommand(ExecuteReplaceLocationCommand, CanReplaceLocationCommand);
            EditInfoRecordCommand = new DelegateCommand(ExecuteEditInfoRecCommand, CanEditInfoRecCommand);

            // Listens only for Action<bool> messages sent with the "CONFIRMING SHUTDOWN" token;
            // the false argument excludes messages of derived types.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, new Action<Action<bool>>(ShutdownActionMessageMonitor));
            Messenger.Default.Register<string>(this, (action) =>
            {
                MsgMonitor(action);
            });
            Messenger.Default.Register<ScreenChangeMessage>(this, OnScreenChange);

            // With no stored width, or a stored "0", the right column starts at a third of the
            // main window width, e.g. a 1200-wide window gives 400.
            if (string.IsNullOrEmpty(Properties.Settings.Default.EvtLocEditorRightColWidth) ||
               Properties.Settings.Default.EvtLocEditorRightColWidth == "0")
            {
                _RightColWidth = XTools.GetGridLength(Application.Current.MainWindow.Width / 3, false);
            }
            else
            {
                _RightColWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.EvtLocEditorRightColWidth);
            }

            //build the list after the defining the res width
            BuildEventLocationList();
        }

        #region Properties

        public bool DirtyContent
        {
            get { return _DirtyContent; }
            set { _DirtyContent = value; }
        }

        public ObservableCollection<EventLocationListModel> EventLocationList
        {
            get { return _eventLocationList; }
            set { _eventLocationList = value; RaisePropertiesChanged("EventLocationList"); }
        }

        /// <summary>
        /// The tree is rebuilt before the text is set, so a null selection leaves an empty tree and
        /// a null EventLocationText, which disables ReplaceLocationCommand.
        /// </summary>
        public EventLocationListModel SelectedEventLocationItem
        {
            get { return this._selectedEventLocationItem; }
            set
            {
                this._selectedEventLocationItem = value;

                BuildInfoRecTree(value);    // set the Info Rec List

                if (value != null)
                {
                    EventLocationText = value.LocationText;
                }
                else
                {
                    EventLocationText = null;
                }

                RaisePropertiesChanged("SelectedEventLocationItem");
            }
        }

        ///<summary>
        /// Gets or sets the InfoRecTreeList
        /// </summary>
        public ObservableCollection<EventInfoRecTreeModel> ListIRTree
        {
            get { return _listIRTree; }
            set { _listIRTree = value; RaisePropertiesChanged("ListIRTree"); }
        }

        public EventInfoRecTreeModel SelectedIRTreeItem
        {
            get { return this._selectedIRTreeItem; }
            set { this._selectedIRTreeItem = value; RaisePropertiesChanged("SelectedIRTreeItem"); }
        }

        public string EventLocationText
        {
            get { return _eventLocationText; }
            set { _eventLocationText = value; RaisePropertiesChanged("EventLocationText"); }
        }

        private GridLength _RightColWidth;

        public GridLength RightColWidth
        {
            get { return _RightColWidth; }
            set { _RightColWidth = value; RaisePropertiesChanged("RightColWidth"); }
        }

        #endregion Properties

        /// <summary>
        /// Index of each place text's entry in EventLocationList; any change that shifts list
        /// positions must be followed by UpdatePlaceSummaryDict or lookups reach the wrong entry.
        /// </summary>
        private Dictionary<string, int> _placeSummaryToListItemDict = new Dictionary<string, int>();

        /// <summary>
        /// Editing needs a non-empty tree and no editor already open from this panel; the selected
        /// node is checked only when the command runs.
        /// </summary>
        private bool CanEditInfoRecCommand()
        {
            return (ListIRTree != null && ListIRTree.Count > 0) && !_EditorInUse;
        }

        private void ExecuteEditInfoRecCommand()
        {
            if (_EditorInUse)
            {
                return;
            }

            if (SelectedIRTreeItem != null)
            {
                _EditorInUse = true;

                // Tree nodes for information records hold the record ID with ParentID 0, while
                // event nodes hold the negated event ID with the record as parent; e.g. event 42
                // under record 7 has ID -42 and ParentID 7, so editing it opens record 7.
                long _recID = SelectedIRTreeItem.ID;
                if (SelectedIRTreeItem.ID < 0)      // ID < 0 indicates that the selected item is an event
                {
                    _recID = SelectedIRTreeItem.ParentID;   // event IDs are < 0, so convert it to the INFORECID in order to edit it
                }

                // The record's TEMPLATECODE travels as RecordType in the edit request.
                long? _InfoRecType = _DataService.GetDataAccess().GetDocResultInfo(_recID).TEMPLATECODE;

                //  Start editing this document
                EditRecordRequestMessage _msg = new EditRecordRequestMessage
                {
                    RecordClass = EOverlayScreenType.Document,
                    RecordID = _recID,
                    RecordType = _InfoRecType,
                    IsNewItem = false
                };

                // _EditorInUse stays true after sending, until "DOCUMENT CLOSING" or "CLOSE SAVED
                // DOCUMENT WINDOW" arrives.
                Messenger.Default.Send(_msg);
            }
        }

        private bool CanReplaceLocationCommand()
        {
            // Reads the fields directly; an empty string still counts as text, so only a missing
            // selection or null text blocks the command.
            return (_selectedEventLocationItem != null) && (_eventLocationText != null);
        }

        private void ExecuteReplaceLocationCommand()
        {
            ReplaceLocationText(SelectedEventLocationItem, _eventLocationText);
        }

        private void OnScreenChange(ScreenChangeMessage message)
        {
            // Reloading waits until the editor screen is shown, so data changes made elsewhere
            // cost no database reads while this screen is hidden.
            if (_DirtyContent && message.NewValue == EClzScreenTypes.EventListEditor)
            {
                BuildEventLocationList();
            }
        }

        protected void MsgMonitor(string action)
        {
            if (action == "DOCUMENT CLOSING" || action == "CLOSE SAVED DOCUMENT WINDOW")
            {
                _EditorInUse = false;
            }

            if (action == "REFRESH THE DOCUMENTS LIST")
            {
                _DirtyContent = true;
            }
            else if (action == "DB OPEN" || action == "DB CLOSE")
            {
                _DirtyContent = true;
                EventLocationList = new ObservableCollection<EventLocationListModel>();
                ListIRTree = new ObservableCollection<EventInfoRecTreeModel>();   
                SelectedIRTreeItem = null;
                SelectedEventLocationItem = null;
                _placeSummaryToListItemDict.Clear();
                EventLocationText = string.Empty;
            }
        }

        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            // Unregister our handlers once we've done our part ...
            Messenger.Default.Unregister(this);

            // Saves the current column width as a settings string so the constructor can restore
            // it on the next start.
            Properties.Settings.Default.EvtLocEditorRightColWidth = XTools.ConvertGLToSettingsStr(RightColWidth);

            Properties.Settings.Default.Save();

        }

        /// <summary>
        /// Clears all state first, then groups events by PLACESUMMARY with null treated as an empty
        /// string. Example: events A "Paris", B null, C "Paris" give entries "Paris" with 2 events
        /// and "" with 1, and the map {"Paris":0, "":1}.
        /// </summary>
        public void BuildEventLocationList()
        {
            EventLocationList = new ObservableCollection<EventLocationListModel>();
            ListIRTree = new ObservableCollection<EventInfoRecTreeModel>();
            SelectedIRTreeItem = null;
            SelectedEventLocationItem = null;
            _placeSummaryToListItemDict.Clear();
            EventLocationText = string.Empty;

            IEnumerable<EVENT> _events = _DataService.GetDataAccess().GetAllRecords<EVENT>();

            foreach (EVENT _event in _events)
            {
                string _placeKey = _event.PLACESUMMARY ?? string.Empty;
                if (!_placeSummaryToListItemDict.ContainsKey(_placeKey))
                {
                    EventLocationListModel _locListItemModel = new EventLocationListModel();
                    _locListItemModel.LocationText = _placeKey;
                    _locListItemModel.EventIRs = new List<EventInfoRecModel>();
                    // Null event or document IDs become 0 through GetValueOrDefault.
                    _locListItemModel.EventIRs.Add(new EventInfoRecModel(_event.EVENTID.GetValueOrDefault(), _event.DOCUMENTID.GetValueOrDefault()));
                    _locListItemModel.EventCount = _locListItemModel.EventIRs.Count;
                    EventLocationList.Add(_locListItemModel);
                    // The entry was just appended, so its index is Count - 1.
                    _placeSummaryToListItemDict.Add(_placeKey, EventLocationList.Count - 1);  // save the index of the item in the dictionary
                }
                else
                {
                    var _locListModelFromDict = _placeSummaryToListItemDict[_placeKey];
                    EventLocationListModel _locListItemModel = EventLocationList[_locListModelFromDict];
                    _locListItemModel.EventIRs.Add(new EventInfoRecModel(_event.EVENTID.GetValueOrDefault(), _event.DOCUMENTID.GetValueOrDefault()));
                    _locListItemModel.EventCount = _locListItemModel.EventIRs.Count;
                }

            }
        }

        /// <summary>
        /// Rebuilds the text-to-index map from the current list order, after entries have been
        /// removed or renamed.
        /// </summary>
        public void UpdatePlaceSummaryDict()
        {
            _placeSummaryToListItemDict.Clear();

            int _indexer = 0;

            foreach (EventLocationListModel item in EventLocationList)
            {
                if (!_placeSummaryToListItemDict.ContainsKey(item.LocationText))
                {
                    _placeSummaryToListItemDict.Add(item.LocationText, _indexer);
                    _indexer++;
                }
            }
        }

        /// <summary>
        /// Always replaces ListIRTree, so a null location or one with no events yields an empty
        /// tree. Events are first grouped by information record ID, then each record node is added
        /// followed directly by its event nodes in one flat list, linked through ParentID.
        /// </summary>
        public void BuildInfoRecTree(EventLocationListModel EventLocationListItem)
        {
            ListIRTree = new ObservableCollection<EventInfoRecTreeModel>();

            if (EventLocationListItem != null)
            {
                if (EventLocationListItem.EventCount > 0)
                {
                    /// save the eventIDs associated with the same Information Record ID so the ...
                    /// ... IDs can be added to the tree after the Information Record is added 
                    Dictionary<long, List<long>> _dictInfoRecEvent = new Dictionary<long, List<long>>();

                    foreach (EventInfoRecModel evtInfoRecItem in EventLocationListItem.EventIRs)
                    {
                        if (!_dictInfoRecEvent.ContainsKey(evtInfoRecItem.InfoRecID))
                        {
                            _dictInfoRecEvent.Add(evtInfoRecItem.InfoRecID, new List<long>());
                        }
                        _dictInfoRecEvent[evtInfoRecItem.InfoRecID].Add(evtInfoRecItem.EventID);
                    }

                    foreach (var InfoRecGroup in _dictInfoRecEvent)
                    {
                        long _infoRecID = InfoRecGroup.Key;
                        EventInfoRecTreeModel _infoRecTreeModel = new EventInfoRecTreeModel();

                        // One lookup per information record gives the display name of the record
                        // node.
                        DocListItemModel _docResultInfo = _DataService.GetDataAccess().GetDocResultInfo(_infoRecID);

                        _infoRecTreeModel.ID = _infoRecID;
                        _infoRecTreeModel.ParentID = 0;
                        _infoRecTreeModel.Text = _docResultInfo.DISPLAYNAME;

                        ListIRTree.Add(_infoRecTreeModel);

                        foreach (long eventID in InfoRecGroup.Value)
                        {
                            EventInfoRecTreeModel _eventTreeModel = new EventInfoRecTreeModel();
                            // One database read per event supplies the node text as subject title,
                            // a dash, and title.
                            EVENT _event = _DataService.GetDataAccess().GetRecord<EVENT>(eventID);

                            // Negating the ID keeps event nodes apart from record nodes, which
                            // ExecuteEditInfoRecCommand relies on when it maps an event node back
                            // to its parent record.
                            _eventTreeModel.ID = -1 * eventID;  /// event IDs are negative, this is how we'll know that it's an event recID and not an Information Rec.
                            _eventTreeModel.ParentID = InfoRecGroup.Key;
                            _eventTreeModel.Text = _event.SUBJECTTITLE + " - " + _event.TITLE;

                            ListIRTree.Add(_eventTreeModel);
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Does nothing when the new text equals the current one under a case-sensitive culture
        /// comparison. Asks for confirmation only when more than one event is affected; otherwise
        /// every event gets the new PLACESUMMARY, a UTC update time and the current researcher ID,
        /// each saved with its own update call.
        /// </summary>
        public void ReplaceLocationText(EventLocationListModel SelectedItem, string newText)
        {
            if (string.Compare(SelectedItem.LocationText, newText, false) != 0)
            {
                // If multiple events, allow confirmation of change
                if (SelectedItem.EventIRs.Count > 1)
                {
                    string _replacementMsg = $"Are you sure you want to change the {SelectedItem.EventIRs.Count} affected events?";

                    if (!_DialogService.ShowYesNoMessage(_replacementMsg, "Change of Event Location", MessageBoxButtonDefault.No))
                    {
                        return;
                    }
                }

                /// get the events for this place summary.  update the database and change the place summary text ///

                foreach (EventInfoRecModel _evtInfoRecItem in SelectedItem.EventIRs)
                {
                    long _eventID = _evtInfoRecItem.EventID;

                    EVENT _dbEvent = _DataService.GetDataAccess().GetRecord<EVENT>(_eventID);
                    _dbEvent.PLACESUMMARY = newText;
                    _dbEvent.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                    _dbEvent.UPDATEDBYID = _DataService.GetCurrentResearcher().RESEARCHERID;

                    _DataService.GetDataAccess().UpdateRecord(_dbEvent);
                }

                /// if the new text is an existing place summary, move this event to that place summary stack ///

                if (_placeSummaryToListItemDict.ContainsKey(newText))
                {
                    // The new text matches another location, so the two groups merge; e.g.
                    // renaming "Paris, FR" with 3 events to an existing "Paris" with 2 leaves
                    // "Paris" with 5 and removes "Paris, FR".
                    var _locListModelFromDict = _placeSummaryToListItemDict[newText];
                    EventLocationListModel _listItemToMoveTo = EventLocationList[_locListModelFromDict];

                    foreach (var _evtInfoRecItem in SelectedItem.EventIRs)
                    {
                        _listItemToMoveTo.EventIRs.Add(_evtInfoRecItem);
                        // EventCount is kept equal to EventIRs.Count, as BuildEventLocationList
                        // sets it.
                        _listItemToMoveTo.EventCount++;
                    }

                    // remove the old place summary with all of its events
                    EventLocationList.Remove(SelectedItem);

                    // Removing the old entry shifts every later entry down by one, so the stored
                    // indices have to be rebuilt.
                    UpdatePlaceSummaryDict();
                }
                else    /// otherwise change the current place summary text ///
                {
                    // Renaming in place keeps the list order, but the map still holds the old text
                    // as a key until it is rebuilt.
                    SelectedItem.LocationText = newText;
                    UpdatePlaceSummaryDict();
                }

                // Notifies bindings about the collection property even though the instance is
                // unchanged, so views pick up the renamed or merged entries.
                RaisePropertiesChanged("EventLocationList");

                // Asks the information records screen to reload its data so it shows the updated
                // place summaries.
                RefreshMainDisplayMessage _msg = new RefreshMainDisplayMessage
                {
                    ShowMatchesRowStyle = false,
                    ListType = EListControlTypes.DocIRListControl,
                    ScreenType = EClzScreenTypes.Information_Records,
                    RefreshDataNeeded = true
                };

                Messenger.Default.Send(_msg);
            }
        }
    }
}
