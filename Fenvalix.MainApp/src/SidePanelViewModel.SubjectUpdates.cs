/*
 * Refreshes subject vitals by applying events and then handling each detail record of the current
 * document, follows the selected subject from change messages, toggles the no-subject overlay, and
 * locks the selected subject's sex once it has a value.
 */
using Fenvalix.Common;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        private void UpdateSubjectVitals()
        {
            ApplyEventsToSubjects();

            foreach (dynamic entry in _DataService.GetCurrentDocument().DetailContent.Records)
            {
                // A record with a null SubjectID is passed on with subject ID 0.
                ProcessSubjDocLinkChange(entry.SubjectID ?? 0, entry);
            }
        }



        private void ChangedSubjDocLink(ChangeSubjDocMessage msg)
        {
            SelectedSubject = msg.CurrentSubjDocLink;
        }

        private void Set_SubjectOverlay(bool subjectSelected)
        {
            // The overlay shows only when no subject is selected; its text is set either way.
            ShowOverlay = !subjectSelected;
            SubjectOverlayText = "No subject has been selected.";
        }



        public void LockSubjectSex()
        {
            if (_selectedSubject == null)
                return;

            // lock once a sex value is set; an existing lock is kept
            SelectedSubject.SexLocked = !string.IsNullOrEmpty(SelectedSubject["SEX"].ToString()) || SelectedSubject.SexLocked;
        }
    }
}
