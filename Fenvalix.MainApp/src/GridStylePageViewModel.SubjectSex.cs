/*
 * Copies a sex value found by the data service onto the selected subject, but only for unlocked
 * person subjects. A found value starting with F or M replaces a blank or non-M/F current value,
 * and any other found value only fills a blank one. The result is then mirrored into the subject's
 * "SEX" entry.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        public void UpdateSubjectSex()
        {
            string sex = null;
            if (SelectedSubject != null && !SelectedSubject.SexLocked)
            {
                if (_DataService.FindDocSubjSex(SelectedSubject, out sex))
                {
                    // The type is checked only after the lookup, so non-person subjects return
                    // unchanged, "SEX" entry included.
                    if ((ESubjectType)SelectedSubject.SubjectType != ESubjectType.Person)
                        return;

                    if (!string.IsNullOrEmpty(sex))
                    {
                        // This comparison is case-sensitive, so a found "f" is handled by the else
                        // branch and only fills a blank field.
                        string first = sex.Substring(0, 1);
                        if (first == "F" || first == "M")
                        {
                            // For example, a current "Unknown" is replaced by a found "F", but a
                            // current "male" is kept because it is upper-cased before the test.
                            if (string.IsNullOrEmpty(SelectedSubject.Sex))
                                SelectedSubject.Sex = sex;
                            else if (!(SelectedSubject.Sex.ToUpper().StartsWith("M") || SelectedSubject.Sex.ToUpper().StartsWith("F")))
                                SelectedSubject.Sex = sex;
                        }
                        else if (string.IsNullOrEmpty(SelectedSubject.Sex))
                            SelectedSubject.Sex = sex;
                    }
                    // Runs even when sex is empty. It also runs when nothing was assigned, as
                    // long as Sex is not null.
                    if (SelectedSubject.Sex != null)
                        SelectedSubject["SEX"] = string.Copy(SelectedSubject.Sex);
                }
            }
        }
    }
}
