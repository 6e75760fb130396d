/*
 * Derives the selected subject's name fields from its name parts, or, when the name is locked,
 * passes the subject to the data service to refresh its actual name instead. Unsaved subjects get
 * default names filled first and show "New" as their ID in the row header. Person subjects hand
 * four name parts to UpdateFullName, while the other listed types copy only the surname into NAME
 * and build ROWHEADER inline.
 */
using System.Windows;
using DevExpress.Mvvm;
using DevExpress.Xpf.Dialogs;
using DevExpress.XtraRichEdit;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataAccess;
using Fenvalix.AccessSupport;
using Microsoft.Win32;
using DevExpress.XtraPrinting;
using Fenvalix.ReportService;
using DevExpress.Data;
using DevExpress.Xpf.Core;
using WindowsInput;
using WindowsInput.Native;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors.Popups;

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {

        #region FillSubjectName

        /// <summary>
        /// Does nothing when no subject is selected; otherwise the lock flag chooses between
        /// deriving names here and refreshing through the data service.
        /// </summary>
        public void UpdateNameItems()
        {
            if (SelectedSubject != null && !SelectedSubject.NameLocked)
            {
                string subjectId = SelectedSubject["SUBJECTID"]?.ToString();
                // A null, zero or negative SubjectID marks an unsaved subject, so "New" replaces
                // the stored SUBJECTID text. FillDefaultName runs before the switch, so any name
                // values it sets are what the copies below read.
                if ((SelectedSubject.SubjectID ?? 0) <= 0)
                {
                    subjectId = "New";
                    _DataService.FillDefaultName(SelectedSubject, SelectedSubject.NameLocked);
                }

                // Subject types without a case here leave Name1, NAME and ROWHEADER unchanged.
                switch ((ESubjectType)SelectedSubject.SubjectType)
                {
                    case ESubjectType.Person:
                        // string.Copy throws on null, so each name part copied here must be
                        // non-null.
                        SelectedSubject["Name1"] = string.Copy(SelectedSubject.Surname);
                        SelectedSubject["Name2"] = string.Copy(SelectedSubject.GivenName);
                        SelectedSubject["Name3"] = string.Copy(SelectedSubject.Title);
                        SelectedSubject["Name4"] = string.Copy(SelectedSubject.Suffix);
                        UpdateFullName(
                            SelectedSubject["Name1"],
                            SelectedSubject["Name2"],
                            SelectedSubject["Name3"],
                            SelectedSubject["Name4"]);
                        break;
                    case ESubjectType.Business:
                        SelectedSubject["Name1"] = string.Copy(SelectedSubject.Surname);
                        SelectedSubject["NAME"] = SelectedSubject["Name1"];
                        // Surname "Anchor Works" with subjectId "42" gives "Anchor Works  [42]",
                        // with two spaces before the bracket.
                        SelectedSubject["ROWHEADER"] = string.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectId);
                        break;
                    case ESubjectType.Building:
                        SelectedSubject["Name1"] = string.Copy(SelectedSubject.Surname);
                        SelectedSubject["NAME"] = SelectedSubject["Name1"];
                        SelectedSubject["ROWHEADER"] = string.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectId);
                        break;
                    case ESubjectType.Ship:
                        SelectedSubject["Name1"] = string.Copy(SelectedSubject.Surname);
                        SelectedSubject["NAME"] = SelectedSubject["Name1"];
                        SelectedSubject["ROWHEADER"] = string.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectId);
                        break;
                    case ESubjectType.Artifact:
                        SelectedSubject["Name1"] = string.Copy(SelectedSubject.Surname);
                        SelectedSubject["NAME"] = SelectedSubject["Name1"];
                        SelectedSubject["ROWHEADER"] = string.Format("{0}  [{1}]", SelectedSubject["NAME"], subjectId);
                        break;
                }

                //HasDetails.
                if (!string.IsNullOrEmpty(SelectedSubject.Surname) || !string.IsNullOrEmpty(SelectedSubject.GivenName))
                {
                    // Only ever set to true here and never cleared, based on Surname or GivenName
                    // for every subject type.
                    SelectedSubject["HASDETAILS"] = true;
                }
            }
            else if (SelectedSubject != null)
            {
                // A locked name skips all derivation above.
                _DataService.UpdateActualName(SelectedSubject);
            }
        }

        #endregion

    }
}
