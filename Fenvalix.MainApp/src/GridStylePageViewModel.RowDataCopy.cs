/*
 * Tracks which row of ContentDataSet is the copy source in detail copy mode, and copies detail
 * data from that row into a newly selected subject. SetCopySourceFlag saves the row in
 * _prevSelectedItem, and ApplyRowDataCopy later uses it as the source. The copied-to subject then
 * becomes the next source.
 */
using System.Windows;
using System.Windows.Controls;


using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : Fenvalix.Common.FenvalixPanelViewModel 
    {
        public void SetCopySourceFlag(object row)
        {
            if (ContentDataSet != null)
            {
                _prevSelectedItem = row;
                foreach (dynamic e in ContentDataSet)
                {
                    e["COPYSOURCE"] = false;    //이렇게 하는 이유는 copymode가 아닐때 flag를 false로 세팅하기 위해
                    // Only the matching row is flagged, and only in copy mode; with a null row no
                    // row is flagged.
                    if (_detailCopyMode && row != null && e == row)
                    {
                        e["COPYSOURCE"] = true;
                    }
                }
            }


        }

        public void ApplyRowDataCopy()
        {
            // Selecting the same subject again, or having no saved source, copies nothing.
            if (_detailCopyMode && _prevSelectedItem != null && _selectedSubject != null && _prevSelectedItem != _selectedSubject)
            {
                long SUBJECTID;
                // A missing or non-numeric SUBJECTID is treated like an id of zero or less; for
                // example "15" passes true, while "0" or null passes false.
                if (long.TryParse((string)_selectedSubject["SUBJECTID"]?.ToString(), out SUBJECTID))
                    _DataService.PrepareDetailData(SUBJECTID > 0, _detailCopyMode, _prevSelectedItem, _selectedSubject);
                else
                    _DataService.PrepareDetailData(false, _detailCopyMode, _prevSelectedItem, _selectedSubject);
                UpdateNameItems();

                _DataService.UpdateSubjectSex(_selectedSubject);
                // Makes the subject just copied into the new saved source.
                this.SetCopySourceFlag(_selectedSubject);
            }
        }
    }
}
