using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Docking;
using Microsoft.Win32;
using System;
using System.Dynamic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows;
using WindowsInput;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// update Subject record with the primary data element
        /// </summary>
        private void UpdateSubjectEvent(AssertedTargetModelVM evt, string key, bool primeSource, string evtName, dynamic contentData, bool askToReplace)
        {
            ((ExpandoVM)contentData).UserEditMode = false;

            var update = false;   // indicate whether or not the subject record should be updated   
            // Snapshot of the event's change flag, taken before any prompt; in the branch where
            // the user has already changed this field, it decides whether the user is asked at
            // all.
            var dateChanges = evt.HadChanges; // indicates if the date is considered to have been updated by the user
            var locationValue = "";
            var locationDesc = "";

            var fullName = _DataService.BuildFullName(((ExpandoVM)contentData).Surname, ((ExpandoVM)contentData).GivenName,
                ((ExpandoVM)contentData).Title, ((ExpandoVM)contentData).Suffix, ESubjectType.Business);

            // Key matching is by substring, so the DATE check runs first; a key holding neither
            // DATE nor LOCATION compares against an empty string.
            if (key.Contains("DATE"))
            {
                locationValue = evt.TargetDATE;
                locationDesc = "date";
            }

            else if (key.Contains("LOCATION"))
            {
                locationValue = evt.PLACESUMMARY;
                locationDesc = "location";
            }

            // determine if there are any changes at all
            var equals = string.Compare(contentData[key].ToString(), locationValue,
                CultureInfo.CurrentCulture, CompareOptions.IgnoreCase);

            // For dates only, a second comparison against the formatted text catches values stored
            // raw that would otherwise show as a spurious difference.
            if (equals != 0 && key.Contains("DATE"))
            {
                // In some cases the text is being stored without formatting so compaire with formattin
                var newField = new DateField(locationValue, _ConfigService, _DialogService, false); 
                // Example: stored text in display format and incoming raw text differ as strings
                // but compare equal once the incoming value is formatted.
                var newFieldText = newField.GetFormatedText();
                equals = string.Compare(contentData[key].ToString(), newFieldText,
                    CultureInfo.CurrentCulture, CompareOptions.IgnoreCase);
            }

            // A stored value that merely contains the incoming text is also treated as unchanged,
            // so a shorter incoming value never overwrites a longer stored one. An empty incoming
            // value is contained in any string, so it always returns here.
            if (equals == 0 || contentData[key].ToString().Contains(locationValue))
            {
                // no changes were found do not update the record
                ((ExpandoVM)contentData).UserEditMode = true;
                // UserEditMode must be restored on every exit; it is cleared at the top so the
                // field writes below are not recorded as user edits.
                return;
            }

            // the incoming PLACE or DATE is not null, but is it different than what is already there
            // if the source data’s timestamp is after the data in the subject record, update it (already done by the fact that we are in this method)
            // if the locationValue is NULL and the source field is blank, update it
            // ask the user the first time we see a change in the record
            if (((ExpandoVM)contentData).UserLastChange(key) == null)
            {
                // is the locationValue NULL and the source field is blank and setting /auto fill vitals if blank is set
                var temp = contentData[key];
                // A blank field is filled silently only when the AutoFillVitalsIfBlank option is
                // on; otherwise it falls through to the prompt rules.
                if (String.IsNullOrEmpty(temp.ToString()) && _ConfigService.GetOptions().AutoFillVitalsIfBlank)
                    // if yes, then automatically make the update
                    update = true;

                else if (primeSource && equals != 0 && askToReplace)     // having askToReplace be true means that we are adding a new entry 
                {
                    // Show an alert to make users aware when data priming is about to happen
                    Messenger.Default.Send(new SwitchSidePanelMessage { TabIndex = 1 });   // set the details tab
                    string message = string.Format("Do you want to update the {0} {1} " + System.Environment.NewLine +
                            "in the subject record for {2}?" + System.Environment.NewLine +
                            "Current Value: {3}" + System.Environment.NewLine +
                            "Revised Value: {4}", 
                            evtName, locationDesc, fullName, contentData[key].ToString(), locationValue);
                    // The user's answer alone decides the update; answering No leaves the record
                    // untouched.
                    update = _DialogService.ShowYesNoMessage(message, "Subject Event Change");
                }
                else
                    update = false;
            }
            else // source data tstp is after the data in the subject record, update it
            {
                // but we need to check for a change in the date or place
                // check if the record has changed
                if (((ExpandoVM)contentData).UserLastChange(key) ?? true)
                {
                    // is the locationValue NULL and the source field is blank
                    var temp = contentData[key];
                    // Same blank-field auto-fill rule as above, applied when the field has a
                    // recorded change.
                    if (String.IsNullOrEmpty(temp.ToString()) && _ConfigService.GetOptions().AutoFillVitalsIfBlank) // if yes, then automatically make the update
                        update = true;
                    else
                    {
                        // Package up the message being passed back to the user and their current entry and show the MessageBox to the user.  
                        if (primeSource && dateChanges && askToReplace)    // having askToReplace be true means that we are adding a new entry 
                        {
                            // Show an alert to make users aware when data priming is about to happen
                            Messenger.Default.Send(new SwitchSidePanelMessage {TabIndex = 1}); // set the details tab  
                            // This prompt also needs the event to carry changes, so an unchanged
                            // event never asks here.
                            string message = string.Format("Do you want to update the subject's {0} {1}?" + System.Environment.NewLine +
                                    "Current Value: {2}" + System.Environment.NewLine +
                                    "Revised Value: {3}",
                                evtName, locationDesc, contentData[key].ToString(), locationValue);
                            update = _DialogService.ShowYesNoMessage(message, "Subject Event Change");
                        }
                        else
                            update = false;
                    }
                }
                else
                    update = true;
            }

            // The value written is read again from the event rather than from the locationValue
            // used in the comparison.
            if (update)
            {
                // update the appropriate field with the primary source data passed in
                if (key.Contains("DATE"))
                    contentData[key] = evt.TargetDATE;

                else if (key.Contains("LOCATION"))
                    contentData[key] = evt.PLACESUMMARY;
            }

            ((ExpandoVM)contentData).UserEditMode = true;
        }
    }
}
