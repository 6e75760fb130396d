using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System.Dynamic;
using System.Linq;
using System.Windows;
using System.Media;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Set the "copy source" flag as required.  This is called directly from the view to manage the items displayed in the PivotGrid control.
        /// </summary>
        /// <param name="row">If called from the view in 'detail copy mode', this is the currently selected subject VM; otherwise it is null.</param>
        public void SetCopySourceFlag(object row)
        {
            if (_subjectCollection != null)
            {
                // The row is remembered even when detail-copy mode is off or the row is null.
                _prevSelectedSubject = row;
                // Every subject is reset to false first, so at most one row carries COPYSOURCE and
                // a stale flag from an earlier selection never survives.
                foreach (dynamic subj in _subjectCollection)
                {
                    subj["COPYSOURCE"] = false;
                    // The match is by reference, so only the exact subject object passed from the
                    // view becomes the copy source.
                    if (_detailCopyMode && row != null && subj == row)
                        subj["COPYSOURCE"] = true;
                }
            }
        }

        public void Cleanup()
        {
            // This flag stays set while references are released and handlers are unregistered, and
            // is cleared only at the end.
            _cleanupInProgress = true;

            _selectedSubject = null;
            _prevSelectedSubject = null;
            // The list is emptied before the reference is dropped.
            if (_subjectCollection != null)
                _subjectCollection.Clear();
            _subjectCollection = null;

            if (SupportedViews != null) SupportedViews.Clear();
            SupportedViews = null;
            ChangeViewCommand = null;

            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<NewSubjDocLinkMessage>(this, NewSubjDocLink);
            Messenger.Default.Unregister<CopyModeChangeMessage>(this, CopyModeChange);
            Messenger.Default.Unregister<FormFieldChangeMessage>(this, FieldDataChange);

            OpenFormDetailsCommand = null;
            UnlinkSubjectCommand = null;


            _cleanupInProgress = false;
        }
    }
}
