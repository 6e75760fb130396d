/*
 * Holds the side panel's bindable state: the selected subject, the event and family rows with
 * their selections, the relation option arrays, the participants and the user field headers. Most
 * setters store the backing field and raise a change notification. The single-selection setters
 * also call UpdateCommands, so which commands are available follows the current selection. Moving
 * SelectedSubject first uppercases the outgoing person's Name1 when the AllCapsForSURNAME option
 * is on.
 */
#nullable disable
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        public dynamic SelectedSubject
        {
            get => _selectedSubject;
            set
            {
                // Assigning the subject that is already selected does nothing, so no uppercasing,
                // overlay change or notification follows.
                if (_selectedSubject != value)
                {
                    // Uppercasing applies to the subject being left, not the new one, so edits
                    // made while it was selected are normalised when the selection moves. A null
                    // previous subject skips it.
                    if (_selectedSubject != null && _ConfigService.GetOptions().AllCapsForSURNAME)
                    {
                        // Blanket some fields to uppercase when proper name fields change.
                        if ((int)_selectedSubject.SubjectType == (int)ESubjectType.Person)
                        {
                            // Only Person subjects are changed. Name1 is rewritten in place
                            // through the indexer, then all four name parts go to UpdateFullName
                            // so the combined name matches.
                            _selectedSubject["Name1"] = _selectedSubject["Name1"].ToString().ToUpper();
                            UpdateFullName(_selectedSubject["Name1"], _selectedSubject["Name2"],
                                _selectedSubject["Name3"], _selectedSubject["Name4"]);
                        }
                    }
                    _selectedSubject = value;
                    // The overlay is shown whenever a subject is selected and hidden when the
                    // selection is cleared to null.
                    Set_SubjectOverlay(_selectedSubject != null);
                    UpdateCommands();
                    RaisePropertyChanged(nameof(SelectedSubject));
                }
            }
        }
        public ObservableCollection<TreeGridRecordVM> EventItemsSet
        {
            get => _EventItemsSet;
            set
            {
                _EventItemsSet = value;
                RaisePropertyChanged(nameof(EventItemsSet));
                // A notification for "Children" is raised as well, so bindings on that name
                // refresh when the event set is replaced.
                RaisePropertyChanged("Children");
            }
        }
        public TreeGridRecordVM SelectedEvent
        {
            get => _selectedEvent;
            set
            {
                // Unlike SelectedSubject there is no equality check, so every assignment reruns
                // UpdateCommands and raises the notification.
                _selectedEvent = value;
                UpdateCommands();
                RaisePropertyChanged(nameof(SelectedEvent));
            }
        }
        public List<string> EventTypeFillList
        {
            get => _EventTypeFillList;
            set
            {
                _EventTypeFillList = value;
                RaisePropertyChanged(nameof(EventTypeFillList));
            }
        }
        public ObservableCollection<TreeGridRecordVM> FamilyItemsSet
        {
            get => _FamilyItemsSet;
            set { _FamilyItemsSet = value; RaisePropertyChanged(nameof(FamilyItemsSet)); }
        }

        public TreeGridRecordVM SelectedFamily
        {
            get => _selectedFamily;
            set
            {
                _selectedFamily = value;
                UpdateCommands();
                RaisePropertyChanged(nameof(SelectedFamily));
            }
        }
        #region MultiSelection Code examples 
        public ObservableCollection<object> SelectedEvents
        {
            get
            {
                // Created lazily so the getter never returns null; if the setter stores null, the
                // next read replaces it with an empty collection without raising a notification.
                if (_selectedEvents == null) {
                    _selectedEvents = new();
                }
                return _selectedEvents;
            }
            set
            {
                _selectedEvents = value;
                RaisePropertyChanged(nameof(SelectedEvents));
            }
        }

        public ObservableCollection<object> SelectedFamilys
        {
            get
            {
                if (_selectedFamilys == null) {
                    _selectedFamilys = new();
                }
                return _selectedFamilys;
            }
            set
            {
                _selectedFamilys = value;
                RaisePropertyChanged(nameof(SelectedFamilys));
            }
        }

        #endregion
        /// <summary>
        /// Read-only with no notification, so bindings will not see a later change to the backing
        /// array.
        /// </summary>
        public KeyValuePair<int, string>[] ParentChildOpts
        {
            get
            {
                return _ParentChildOpts;
            }
        }
        public KeyValuePair<int, string>[] ParentChildRelationList
        {
            get
            {
                return _ParentChildRelationList;
            }
            set
            {
                _ParentChildRelationList = value;
                RaisePropertyChanged(nameof(ParentChildRelationList));
            }
        }

        /// <summary>
        /// A plain auto-property that raises no change notification when set.
        /// </summary>
        public int SelectedLineType { get; set; }

        public DynChangeTrackingCollection<object> Participants
        {
            get
            {
                // Participants is backed by the field named _SortedParticipants.
                return _SortedParticipants;
            }
            set
            {
                _SortedParticipants = value;
                RaisePropertyChanged(nameof(Participants));
            }
        }
        public string UserField1HdrText
        {
            get
            {
                // Read from the options on each get; nothing notifies, so a changed header shows
                // only when the binding reads it again.
                return _ConfigService.GetOptions().UserField1Header;
            }
        }
        public string UserField2HdrText
        { 
            get
            {
                return _ConfigService.GetOptions().UserField2Header;
            }
        }
    }
}
