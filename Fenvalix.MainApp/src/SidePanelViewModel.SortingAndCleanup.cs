/*
 * Manages the side panel's subject name fields, participant ordering, grid sorting, string-message
 * reactions and teardown. ReorderParticipants rebuilds _SortedParticipants by walking
 * _participantOrder and picking matching entries out of _Participants. SetupSorting replaces
 * SortComparers and registers a comparer for the SUBJECTID column through AddSortComparer.
 * MsgMonitor reacts to document-closing and vital-event messages. Cleanup unregisters the
 * messenger handlers, including MsgMonitor, nulls the commands and empties the drop lists.
 */
#region using

using System.Collections.Generic;
using Microsoft.Win32;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.Mvvm.UI;
using System.Collections;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using WindowsInput;
using DevExpress.XtraGrid;
using DevExpress.Mvvm.Xpf;
using System.Collections.Concurrent;
#endregion

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Pairs code 1 with "Parent" and code 2 with "Child"; being static, one array is shared by
        /// every instance.
        /// </summary>
        static readonly KeyValuePair<int, string>[] _ParentChildOpts = new[]
        {
            new KeyValuePair<int, string>(1, "Parent"),
            new KeyValuePair<int, string>(2, "Child"),
        };

        #region public methods

        /// <summary>
        /// Joins the four arguments with no separator, so "A", "", "B", "C" gives "ABC". The lock
        /// is reconsidered only when that result differs from the old mash: a changed, non-empty
        /// mash sets NameLocked; a change to empty keeps the old lock state.
        /// </summary>
        public void UpdateOtherSubjFields(string name2 = "", string name3 = "", string name4 = "", string entType = "" )
        {
            if (_selectedSubject == null) return;
            // The old value is kept so that an unchanged mash leaves NameLocked untouched.
            string nm = SelectedSubject.NameMash;
            SelectedSubject.NameMash = name2 + name3 + name4+entType;
            // A subject that is already locked stays locked.
            if (nm != SelectedSubject.NameMash)
                SelectedSubject.NameLocked = !string.IsNullOrEmpty(SelectedSubject.NameMash) || SelectedSubject.NameLocked;

        }

        /// <summary>
        /// For each order entry, taken in the order's enumeration order, adds the first participant
        /// whose SubjectID equals the entry's value. Participants absent from the order are left
        /// out, entries with no match are skipped, and a repeated ID adds the same participant
        /// again.
        /// </summary>
        private void ReorderParticipants()
        {
            if (_participantOrder == null) return;
            var ordered = new List<object>();
                        
            foreach (var orderEntry in _participantOrder)
            {
                var subjId = orderEntry.Value;
                foreach (dynamic participant in _Participants)
                {
                    // SubjectID is read through dynamic binding, so a participant lacking that
                    // member or holding a value not castable to long fails at run time.
                    if (subjId == (long)participant.SubjectID)
                    {
                        ordered.Add(participant);
                        break;
                    }
                }
            }
            // A new collection instance replaces the old one instead of being filled in place.
            _SortedParticipants = new DynChangeTrackingCollection<object>(ordered);
        }

        /// <summary>
        /// Each of the three listed comparer types registers a MappedNumericTextComparer for the
        /// path "RowData.Row.Model." plus the field name (e.g. "RowData.Row.Model.SUBJECTID") and
        /// returns Custom; any other type adds nothing and returns Default.
        /// </summary>
        ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            var result = ColumnSortMode.Default;


            switch (SortComparerType)
            {
                case ESortComparerType.NumericString:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = "RowData.Row.Model." + FieldName });
                    result = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.AlphaNumericString:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = "RowData.Row.Model." + FieldName });
                    result = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.PackedDate:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = "RowData.Row.Model." + FieldName });
                    result = ColumnSortMode.Custom;
                    break;
                default:

                    break;
            }
            return result;
        }

        public void SetupSorting()
        {
            // A fresh collection keeps repeated calls from piling up duplicate comparers.
            SortComparers = new SortComparers();
            AddSortComparer(ESortComparerType.NumericString, "SUBJECTID");

        }


        #endregion public methods

        #region private methods

        void MsgMonitor( string msg)
        {
            // Messages are matched by exact text; any other string is ignored.
            if ( msg == "DOCUMENT CLOSING")
            {
                SelectedSubject = null;
                _CurrentDocument = null;
                _PriorFilePath = string.Empty;
                // Runs after the selection and document are cleared, so command availability
                // reflects the closed state.
                UpdateCommands();

            }
            else if ( msg == "Update Subject Vital Events")
            {
                UpdateSubjectVitals();
            }
        }

        public void Cleanup()
        {
            SelectedSubject = null;
            _CurrentDocument = null;
            // Each handler is removed with the same message type and delegate it was registered
            // with.
            Messenger.Default.Unregister<ChangeSubjDocMessage>(this, ChangedSubjDocLink);
            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, DocumentDataLoaded);
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<SubjectGridRowMapping>(this, ParticipantGridOrder);
            Messenger.Default.Unregister<ApplySourceDetailOverrideMessage>(this, ApplySourceDetailsOverride);

            AutoGenEventsCommand = null;
            AddEventCommand = null;
            RemoveEventCommand = null;
            AddEventPersonCommand = null;
            RemoveEventPersonCommand = null;
            ManageEventPersonCommand = null;
            AutoGenFamiliesCommand = null;
            AddFamilyCommand = null;
            RemoveFamilyCommand = null;
            AddFamilyMemberCommand = null;
            RemoveFamilyMemberCommand = null;
            ManageFamilyMembersCommand = null;
            UpdateSubjectVitalEvents = null;
            OpenEventMemoPopupCommand = null;
            OpenFamilyMemoPopupCommand = null;
            MoveEvtPersonDownCommand = null;
            MoveEvtPersonUpCommand = null;
            MoveFamMemberDownCommand = null;
            MoveFamMemberUpCommand = null;
            MoveFamilyDownCommand = null;
            MoveFamilyUpCommand = null;
            MoveEventDownCommand = null;
            MoveEventUpCommand = null;

            // Every inner list is emptied before the outer collection is cleared and the property
            // set to null.
            if (_DropListCollection != null)
            {
                foreach (var l in _DropListCollection)
                {
                    l.Clear();
                }
                _DropListCollection.Clear();
            }
            DropListCollection = null;
        }

        #endregion private methods
    }

}
