/*
 * Recomputes the selected subject's display name from four name parts and rebuilds its row header.
 * The data service builds the name according to the subject's type. The header appends the subject
 * ID, or "New" when that ID is missing or not positive. A ContentDataSet change notification
 * follows so bound views can refresh.
 */
using System;
using System.Linq;
using DevExpress.Xpf.Dialogs;
using DevExpress.Xpf.Grid;
using Fenvalix.MainApp;
using Fenvalix.DataService;
using Fenvalix.DataAccess;
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Printing;
using System.Windows;
using DevExpress.Utils;
using DevExpress.Spreadsheet;
using Kjs.AppLife.Update;
using Fenvalix.Common;
using DevExpress.Data;
using Microsoft.Win32;
using DevExpress.Xpf.PropertyGrid;
using System.Windows.Threading;
using Fenvalix.AccessSupport;

namespace Fenvalix.MainApp
{
    #region Data Model
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Returns early, with no notification, when nothing is selected or the name is locked;
        /// otherwise it writes NAME and ROWHEADER on the selected subject.
        /// </summary>
        private void UpdateFullName(string name1, string name2, string name3, string name4)
        {
            if (_selectedSubject == null)
                return;

            // prevents losing the locked state when user does a copy/paste from another RowHeader
            if (((ExpandoVM)_selectedSubject).NameLocked)
                return;

            // Yields null when the SUBJECTID entry holds null; the check below can still replace
            // it with "New".
            string subjectID = SelectedSubject["SUBJECTID"]?.ToString();

            // Check to see if SUBJECTID is new so we don't include the SUBJECTID in the NAME
            if ((SelectedSubject.SubjectID ?? 0) <= 0)
                subjectID = "New";

            // Every type except Company gets the same two steps, passing its own type to
            // BuildFullName; a value matching no case writes nothing.
            switch ((ESubjectType)((ExpandoVM)_selectedSubject).SubjectType)
            {
                case ESubjectType.Person:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);  // re-calculate full name
                    // Two spaces separate the name from the bracketed ID, so a built name "Jane
                    // Doe" with ID 42 becomes "Jane Doe  [42]", and an unsaved one becomes "Jane
                    // Doe  [New]".
                    SelectedSubject["ROWHEADER"] = String.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectID);
                    break;
                case ESubjectType.Group:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Group);  // re-calculate full name
                    SelectedSubject["ROWHEADER"] = String.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectID);
                    break;
                case ESubjectType.Organization:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Organization);  // re-calculate full name
                    SelectedSubject["ROWHEADER"] = String.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectID);
                    break;
                case ESubjectType.Subgroup:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Subgroup);  // re-calculate full name
                    SelectedSubject["ROWHEADER"] = String.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectID);
                    break;
                case ESubjectType.Class:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Class);  // re-calculate full name
                    SelectedSubject["ROWHEADER"] = String.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectID);
                    break;
                // Company leaves NAME and ROWHEADER as they were.
                case ESubjectType.Company:
                    break;
            }

            // Raised after every switch path, including Company and unmatched types, even when
            // nothing was written.
            RaisePropertyChanged("ContentDataSet");
        }
    }
    #endregion
}
