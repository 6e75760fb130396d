/*
 * Supplies the side panel's family-setup commands: guards that enable them, a handler that adds
 * the selected subject as a child member of the selected family tree's root record, and a helper
 * that builds a role label from code lookups. The add guard and handler share the
 * _CommandInProgress flag, and UpdateCommands runs after each change to it, so a running add
 * disables the command until it finishes. After a successful add, the family tree is reloaded, a
 * property change is raised, and a refresh message is sent to the family asserted trees.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Printing;
using DevExpress.Xpf.RichEdit;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.UI;
using DevExpress.XtraRichEdit;
using Kjs.AppLife.Update.Controller;
using System;
using System.Collections.Generic;
using System.Windows;
using Fenvalix.ReportService;
using Fenvalix.DataAccess;
using System.Collections;


namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        #region  -- FamilySetup ---
        private bool CanExecAddFamilyMemberCmd()
        {
            if (_CommandInProgress)
                return false;

            // Exactly one selected family record is required, so the root walk in the handler
            // targets a single tree.
            return _selectedFamily != null && _selectedSubject != null
                && _selectedFamilys != null && _selectedFamilys.Count == 1;
        }

        private void ExecutesAddFamilyMemberCommand()
        {
            if (_CommandInProgress)
                return;

            // Setting the flag before UpdateCommands makes the guard return false, disabling the
            // command while this handler runs.
            _CommandInProgress = true;
            UpdateCommands();

            try
            {
                // find target class asserted record.
                if (_selectedFamily != null)
                {
                    var rootsel = _selectedFamily;

                    // Follows ParentRec links up to the top-level record, whose grid model wraps
                    // the AssertedTargetModelVM that receives the new member.
                    while (rootsel != null && rootsel.ParentRec != null)
                        rootsel = rootsel.ParentRec;

                    if (rootsel != null)
                        _TargetATM = (((FamilyGridModel)rootsel.Model).SourceObject) as AssertedTargetModelVM;
                }

                // If the subject id is missing or not a whole number, TryParse fails and no member
                // is added, but the refresh message is still sent.
                string sid = _selectedSubject["SUBJECTID"]?.ToString();

                long iid = 0;
                // update the SubjectId content
                _DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());

                if (long.TryParse(sid, out iid))
                {
                    _TargetATM.IsUserdefineable = true;
                    _FamilyService.AddFamilyMember(_TargetATM, iid, EParentChild.Child);

                    FamilyItemsSet = _FamilyService.GetFamilyTree(false, null, null);

                    // The fresh flag stays true only while the change notification and refresh
                    // message run, and is reset straight after.
                    _familyItemsFresh = true;
                    RaisePropertyChanged("FamilyItemsSet");
                }

                Messenger.Default.Send(new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Families });
                _familyItemsFresh = false;

            }
            catch (Exception exc)
            {
                // The flag is cleared again and UpdateCommands runs after the catch, so the
                // command re-enables after a failure.
                _CommandInProgress = false;

                LogUtil.LogException(exc);

                _DialogService.ShowExceptionMessage("An error occured while adding a family member. ",
                    "Contact Fenvalix support for assistance.", exc, true);
            }

            _CommandInProgress = false;
            UpdateCommands();
        }

        /// <summary>
        /// Looks up both codes as string keys in the participant's Model when it is a string-keyed
        /// dictionary, ignoring codes of zero or less; any other Model gives an empty string.
        /// Example: role "Parent" and relation "Guardian" give "Parent, Guardian"; values equal
        /// ignoring case give just "Parent"; with no role text the relation text alone is returned.
        /// </summary>
        private string FindRoleText(dynamic participant, long rolecode, long relationcode)
        {
            string role = string.Empty;
            string rel = string.Empty;

            string p = rolecode.ToString();
            string r = relationcode.ToString();

            IDictionary<string, object> codes = null;

            if (participant.Model is IDictionary<string, object>)
                codes = (IDictionary<string, object>)(participant.Model);
            else
                return role;

            if (rolecode > 0 && codes.ContainsKey(p))
                role = (codes[p] ?? string.Empty).ToString();

            if (relationcode > 0 && codes.ContainsKey(r))
            {
                rel = (codes[r] ?? string.Empty).ToString();

                if (string.IsNullOrEmpty(role))
                    role = rel;
                else if (string.Compare(role, rel, true) != 0)
                    role = role + ", " + rel;
            }

            return role;
        }

        #endregion

        #region -- ManageFamily methods --

        private bool CanExecManageFamilyMemberCmd()
        {
            // Uses its own _CommandInProgress2 flag, so a running add does not block it, and
            // unlike the add guard it needs no selected subject.
            if (_CommandInProgress2)
                return false;

            return _selectedFamily != null && _selectedFamilys != null && _selectedFamilys.Count == 1;
	    }

        #endregion
    }
}
