/*
 * Rebuilds the selected subject's NAME from up to four name parts through the data service,
 * refreshes its ROWHEADER, and locks the name when it changed to a non-empty value. The resulting
 * name is then broadcast through the default DevExpress messenger.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        public void UpdateFullName(string name1, string name2 = "", string name3 = "", string name4 = "")
        {
            // With no selected subject nothing changes and no message is sent.
            if (_selectedSubject == null)
                return;
            // The previous NAME is kept so the lock check below can detect a change.
            string tempType = SelectedSubject["NAME"].ToString();
            //get to the databinding names "NAME", "SUBJECTID" - these are already there in memory and bound to the panel;
            string reason = SelectedSubject["SUBJECTID"]?.ToString();
            // A null or non-positive SubjectID shows "New" instead of the ID, so a NAME of X with
            // ID 42 gives "X  [42]", and with ID 0 gives "X  [New]".
            if ((SelectedSubject.SubjectID ?? 0) <= 0)
                reason = "New";
            switch ((ESubjectType)_selectedSubject.SubjectType)
            {
                case ESubjectType.Person:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                    SelectedSubject["ROWHEADER"] = $"{SelectedSubject["NAME"]}  [{reason}]";
                    break;
                case ESubjectType.Pedigree:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Pedigree);
                    SelectedSubject["ROWHEADER"] = $"{SelectedSubject["NAME"]}  [{reason}]";
                    break;
                case ESubjectType.Half_Brother_Sister:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Half_Brother_Sister);
                    SelectedSubject["ROWHEADER"] = $"{SelectedSubject["NAME"]}  [{reason}]";
                    break;
                case ESubjectType.Live_In:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Live_In);
                    SelectedSubject["ROWHEADER"] = $"{SelectedSubject["NAME"]}  [{reason}]";
                    break;
                case ESubjectType.NonBlood_Relation:
                    SelectedSubject["NAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.NonBlood_Relation);
                    SelectedSubject["ROWHEADER"] = $"{SelectedSubject["NAME"]}  [{reason}]";

                    break;
                // Unknown and any unlisted type leave NAME and ROWHEADER untouched, so no lock
                // happens, but the current name is still broadcast.
                case ESubjectType.Unknown:
                    break;
            }

            //if manually changed then flag as locked
            if (tempType != SelectedSubject["NAME"].ToString())
                SelectedSubject.NameLocked = !string.IsNullOrEmpty(SelectedSubject["NAME"].ToString()) || SelectedSubject.NameLocked;

            // The message is sent whether or not the name changed.
            UpdateSubjectNameMessage msg = new UpdateSubjectNameMessage() { FullName = SelectedSubject["NAME"].ToString() };
            DevExpress.Mvvm.MessengerExtensions.Send(DevExpress.Mvvm.Messenger.Default, msg);
        }
    }
}
