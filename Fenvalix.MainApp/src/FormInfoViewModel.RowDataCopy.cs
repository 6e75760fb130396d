/*
 * Copies detail data from the previously selected subject onto the currently selected one when
 * detail copy mode is on, then rebuilds the selected subject's name parts from the copied values.
 * The flow is as follows: check that a subject is selected, stop if the two subjects' types
 * differ, and have the data service prepare the detail data. Then read the name fields listed on
 * the first page of the current details layout, broadcast the new names in a message, and write
 * the row's name columns unless the name is locked. The method relies on shared state set
 * elsewhere: _selectedSubject, _prevSelectedSubject, _detailCopyMode and _DataService.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Charts;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Spreadsheet;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Threading;
using DevExpress.Xpf.RichEdit;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        public void ApplyRowDataCopy()
        {
            // Without a selected subject there is nothing to copy to
            //
            if (_selectedSubject == null) return;

            // If SUBJECTTYPE does not parse as a number, SubjType stays ALL and that value takes
            // part in the comparison below.
            long currentST = 0;
            ESubjectType SubjType = ESubjectType.ALL;
            if (Int64.TryParse(_selectedSubject["SUBJECTTYPE"].ToString(), out currentST))
                SubjType = (ESubjectType)currentST;

            // Nothing is copied between subjects of different types
            //
            if (_prevSelectedSubject!=null)
            {
                // If the previous subject's type does not parse, the type check is skipped and
                // copying may go on; for example, types 2 and 3 stop here, while 2 and 2 continue.
                long savedST = -1;
                if (Int64.TryParse(_prevSelectedSubject["SUBJECTTYPE"].ToString(), out savedST))
                    if ((int)SubjType != (int)savedST)
                    {
                        return;
                    }
            }

            // Copying happens only in detail copy mode, with a previous subject that differs from
            // the selected one.
            if (_detailCopyMode && _prevSelectedSubject!=null && _prevSelectedSubject!=_selectedSubject)
            {
                long subjectId = 0;
                // The first argument is true only for a SUBJECTID that parses to a positive
                // number; a null, empty, non-numeric or zero id passes false.
                string subjectIdText = _selectedSubject["SUBJECTID"]?.ToString();
                if (long.TryParse(subjectIdText, out subjectId))
                    _DataService.PrepareDetailData(subjectId > 0, _detailCopyMode, _prevSelectedSubject, _selectedSubject);
                else
                    _DataService.PrepareDetailData(false, _detailCopyMode, _prevSelectedSubject, _selectedSubject);

                // Update the name fields of the subject from the copied detail values
                var detailFields = _DataService.GetCurrentDetailsLayout().Pages.First().Fields;

                // Keys of this dictionary are field codes, so only fields present on the selected
                // subject's model are considered below.
                IDictionary<string, object> srcModel = _selectedSubject.Model as IDictionary<string, object>;

                // In a multi-subject-type template each field's own SUBJECTTYPE decides its role;
                // otherwise the template's single type applies to every field.
                bool isMulti = _DataService.GetCurrentTemplate().ISMULTISUBJTYPE;
                ESubjectType subjType = (ESubjectType)_DataService.GetCurrentTemplate().SUBJECTTYPE;
                foreach (var field in detailFields)
                {
                    var key = field.INFODESCCODE.ToString();
                    if (srcModel.ContainsKey(key))
                    {
                        ESubjectType type = (isMulti) ? (ESubjectType)field.SUBJECTTYPE : subjType;
                        switch (type)
                        {
                            // ALL and any unlisted type give no name part.
                            case ESubjectType.ALL:
                            default:
                                {
                                    break;
                                }
                            case ESubjectType.Person:
                                {
                                    // Person fields are ignored unless the selected subject itself
                                    // is a person.
                                    if ((ESubjectType)_selectedSubject.SubjectType != ESubjectType.Person)
                                        continue;

                                    // The four infotype codes map onto the four name parts; a
                                    // field matching none of them changes nothing.
                                    if (field.INFOTYPECODE == Constants.SUBJ_DOC_SURNAME_INFOTYPECODE)
                                        //MAIN_NAME_SURNAME
                                        _selectedSubject.Surname = _selectedSubject[key].ToString();
                                    else if (field.INFOTYPECODE == Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE)
                                        //MAIN_NAME_FIRST_NAME
                                        _selectedSubject.GivenName = _selectedSubject[key].ToString();
                                    else if (field.INFOTYPECODE == Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE)
                                        _selectedSubject.Title = _selectedSubject[key].ToString();
                                    else if (field.INFOTYPECODE == Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE)
                                        _selectedSubject.Suffix = _selectedSubject[key].ToString();
                                    break;
                                }
                            case ESubjectType.Nonindividual:
                                {
                                    // Non-person types carry a single name, which is stored in
                                    // Surname.
                                    if ((ESubjectType)_selectedSubject.SubjectType == ESubjectType.Nonindividual
                                        && field.INFOTYPECODE == Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE)
                                        _selectedSubject.Surname = _selectedSubject[key].ToString();
                                    break;
                                }
                            case ESubjectType.Firearm:
                                {
                                    if ((ESubjectType)_selectedSubject.SubjectType == ESubjectType.Firearm
                                        && field.INFOTYPECODE == Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE)
                                        _selectedSubject.Surname = _selectedSubject[key].ToString();
                                    break;
                                }
                            case ESubjectType.Ship:
                                {
                                    if ((ESubjectType)_selectedSubject.SubjectType == ESubjectType.Ship
                                        && field.INFOTYPECODE == Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE)
                                        _selectedSubject.Surname = _selectedSubject[key].ToString();
                                    break;
                                }
                            case ESubjectType.Artifact:
                                {
                                    if ((ESubjectType)_selectedSubject.SubjectType == ESubjectType.Artifact
                                        && field.INFOTYPECODE == Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE)
                                        _selectedSubject.Surname = _selectedSubject[key].ToString();
                                    break;
                                }
                        }
                    }
                }

                // The message carries all four name parts, even those not set above, together with
                // the selected record, at document level in the brief editor context.
                UpdateActualNameMessage msg = new UpdateActualNameMessage()
                { Level = ETemplateLevelType.Document, EditorContext = EEditorContext.Brief,
                    ContentRecord = this.SelectedSubject,
                    Name1 = _selectedSubject.Surname,
                    Name2 = _selectedSubject.GivenName,
                    Name3 = _selectedSubject.Title,
                    Name4 = _selectedSubject.Suffix
                };
                // The message is sent whether or not the name is locked.
                Messenger.Default.Send(msg);

                // A locked name keeps its row columns unchanged, although the Surname and the
                // other name properties above were already updated.
                if (!SelectedSubject.NameLocked)
                {
                    string fullname;
                    fullname = SelectedSubject["SUBJECTID"]?.ToString();
                    // An unsaved subject (SubjectID null or not positive) is labelled "New"
                    // instead of showing its id.
                    if ((SelectedSubject.SubjectID ?? 0) <= 0)
                        fullname = "New";
                    SelectedSubject["Name1"] = _selectedSubject.Surname;
                    SelectedSubject["Name2"] = _selectedSubject.GivenName;
                    SelectedSubject["Name3"] = _selectedSubject.Title;
                    SelectedSubject["Name4"] = _selectedSubject.Suffix;
                    // The display name is built by the data service from the four parts and the
                    // subject's type.
                    SelectedSubject["NAME"] = _DataService.BuildFullName(_selectedSubject.Surname,
                        _selectedSubject.GivenName,
                        _selectedSubject.Title,
                        _selectedSubject.Suffix,
                        (ESubjectType)_selectedSubject.SubjectType);
                    // With NAME "Smith, John" and id 57 the header reads "Smith, John  [57]", with
                    // two spaces before the bracket.
                    SelectedSubject["ROWHEADER"] = String.Format("{0}  [{1}]", SelectedSubject["NAME"], fullname);
                }

                // Called last, after the name updates, on both the locked and the unlocked path.
                SetCopySourceFlag(_selectedSubject);
            }
        }
    }
}
