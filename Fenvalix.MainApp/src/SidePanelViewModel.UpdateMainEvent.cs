/*
 * Checks a date or location from an edited record against the matching main events of the current
 * document and can update those events after a yes/no prompt. The record's edit flag is cleared on
 * entry and set again on both the early return and the normal exit. Each main event with the same
 * target type is searched for principal subgroups whose first subject is the record's subject. A
 * matching value ends the method at once. A differing value switches the side panel tab and may
 * ask to replace the value. An accepted change rebuilds the event tree and broadcasts a refresh.
 */
using System;
using System.Globalization;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp;

public partial class SidePanelViewModel : FenvalixPanelViewModel
{
    private void UpdateMainEvent(
        AssertedTargetModelVM modEvt,
        string key,
        bool primeSource,
        string evtName,
        dynamic contentData,
        bool askToReplace)
    {
        ((ExpandoVM)contentData).UserEditMode = false;

        var evtName1 = string.Empty;
        var value1 = string.Empty;
        // Builds the person's display name, which is used only in the prompt text.
        var evtName2 = _DataService.BuildFullName(
            ((ExpandoVM)contentData).Surname,
            ((ExpandoVM)contentData).GivenName,
            ((ExpandoVM)contentData).Title,
            ((ExpandoVM)contentData).Suffix,
            ESubjectType.Person);
        // A null subject id becomes 0, so only subgroups whose first subject id is exactly 0 can
        // match.
        long srcSubjectID = ((ExpandoVM)contentData).SubjectID ?? 0;

        // If the key has neither DATE nor LOCATION, both values stay empty. The comparison below
        // then finds them equal and returns on the first matching subgroup.
        if (key.Contains("DATE"))
        {
            evtName1 = modEvt.TargetDATE;
            value1 = "date";
        }
        else if (key.Contains("LOCATION"))
        {
            evtName1 = modEvt.PLACESUMMARY ?? string.Empty;
            value1 = "location";
        }

        if (_DataService.GetCurrentDocument().Events.Count > 0)
        {
            foreach (var existingMainEvent in _DataService.GetCurrentDocument().Events)
            {
                if (!existingMainEvent.IsMainEvent)
                    continue;

                if (existingMainEvent.TargetTypeCode
                    != modEvt.TargetTypeCode)
                    continue;

                // One main event can hold several matching subgroups, and each one can raise its
                // own prompt.
                foreach (var existingSubEvent in existingMainEvent.SubGroups.Where(
                             existingSubEvent => existingSubEvent.ISPRINCIPAL
                                                 && existingSubEvent.SUBJECT1ID != null
                                                 && existingSubEvent.SUBJECT1ID ==
                                                 srcSubjectID))
                {
                    var val1 = string.Empty;
                    if (key.Contains("DATE"))
                    {
                        val1 = existingMainEvent.TargetDATE;
                    }
                    else if (key.Contains("LOCATION"))
                    {
                        val1 = existingMainEvent.PLACESUMMARY ?? string.Empty;
                    }

                    // The values count as the same if they are equal ignoring case, or if the
                    // existing value contains the revised one (case-sensitive). For example, an
                    // existing "12 Mar 1850" and a revised "1850" match, so no later event is
                    // checked.
                    if (string.Compare(
                            val1,
                            evtName1,
                            CultureInfo.CurrentCulture,
                            CompareOptions.IgnoreCase) == 0
                        || (!string.IsNullOrEmpty(val1)
                            && !string.IsNullOrEmpty(evtName1)
                            && val1.Contains(evtName1))
                       )
                    {
                        ((ExpandoVM)contentData).UserEditMode = true;
                        return;
                    }

                    // The tab switches even when no prompt will be shown.
                    Messenger.Default.Send(new SwitchSidePanelMessage {  TabIndex = 3 });

                    var sMess = askToReplace
                        ? $"There is an event which now differs from this information record." +
                          $"{Environment.NewLine}Do you want to update the {evtName} {value1} " +
                          $"{Environment.NewLine}in the event for {evtName2}?" +
                          $"{Environment.NewLine}Current Value: {val1}" +
                          $"{Environment.NewLine}Revised Value: {evtName1}"
                        : string.Empty;

                    // When askToReplace is false, the && skips the dialog, so the result is false
                    // and nothing changes.
                    var result = askToReplace
                                 && _DialogService.ShowYesNoMessage(sMess, "Event Change");

                    if (result)
                    {
                        if (key.Contains("DATE"))
                        {
                            existingMainEvent.TargetDATE = evtName1;
                        }
                        else if (key.Contains("LOCATION"))
                        {
                            existingMainEvent.PLACESUMMARY = evtName1 ?? string.Empty;
                        }

                        EventItemsSet = _EventService.GetDocEventTree();
                        // The freshness flag is true only while the refresh message is sent, so
                        // handlers can see that the tree was just rebuilt.
                        _eventItemsFresh = true;
                        Messenger.Default.Send(
                            new RefreshAssertedTreesMessage
                            {
                                TargetClass = EAssertedTargetClass.Events
                            });
                        _eventItemsFresh = false;
                    }
                }
            }
        }

        ((ExpandoVM)contentData).UserEditMode = true;
    }
}
