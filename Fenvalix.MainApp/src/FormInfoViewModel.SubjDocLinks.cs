/*
 * Handles requests to add subject-document links when the current template is a spreadsheet. The
 * new subject, taken as the last item of the collection, gets validation rules from the first page
 * of the details layout. Depending on the batch size, it may receive copied common fields or a
 * copy of an earlier row, and the details form opens after the last item of a new-link batch. The
 * file also broadcasts the current selection and maps the first page's relation-type fields to
 * fixed column keys.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        private void NewSubjDocLink(NewSubjDocLinkMessage msg)
        {

            // Nothing happens unless a subject collection exists and the template format is
            // Spreadsheet.
            if (SubjectCollection != null && _DataService.CurrentTemplateFormat() == ETemplateFormatType.Spreadsheet)
            {
                Messenger.Default.Send(new UserMessage() { Message = "Adding new subject." }); ;
                _isNewMode = true;
                var subjectModel = ((dynamic)SubjectCollection[SubjectCollection.Count - 1]).Model;
                // The newest subject is expected at the end of the collection, so an empty
                // collection would throw here on index -1.
                SelectedSubject = SubjectCollection[SubjectCollection.Count - 1];
                ((ValidatingExpandoVM)SelectedSubject).Validations.Clear();
                // Validations are rebuilt from scratch from the first layout page. Fields with an
                // empty rule are skipped, and for a repeated INFODESCCODE the first rule found is
                // kept.
                foreach (var _fieldVM in _DataService.GetCurrentDetailsLayout().Pages[0].Fields)
                {
                    if (!string.IsNullOrEmpty(_fieldVM.VALIDATION))
                    {
                        if (((ValidatingExpandoVM)SelectedSubject).Validations.ContainsKey(_fieldVM.INFODESCCODE.ToString())==false)
                            ((ValidatingExpandoVM)SelectedSubject).Validations.Add(_fieldVM.INFODESCCODE.ToString(), _fieldVM.VALIDATION);
                    }
                }
                // A one-item batch marks the subject for copying. Common fields are copied in only
                // when it is the sole subject and CopyMode is set.
                if (msg.TotalCount == 1)
                {
                    ((ExpandoVM)SelectedSubject).CopyFlag = true;
                    if (SubjectCollection.Count == 1)
                    {
                        if (msg.CopyMode)
                            _DataService.CommonFieldsToDetails( SelectedSubject);
                    }
                    // If no previous subject is remembered, the loop keeps overwriting, so the
                    // last item flagged COPYSOURCE becomes the copy source.
                    if (_prevSelectedSubject == null && (_subjectCollection!=null))
                        foreach (dynamic item in _subjectCollection)
                            if (item["COPYSOURCE"])
                                _prevSelectedSubject = item;
                    if (_prevSelectedSubject != null)
                        ApplyRowDataCopy();
                }
                else
                    if (msg.TotalCount > 1)
                {
                    // In a multi-item batch the subject is not marked for copying and no row data
                    // is copied, though common fields still go to a sole subject in CopyMode.
                    if (SubjectCollection.Count == 1)
                    {
                        if (msg.CopyMode)
                            _DataService.CommonFieldsToDetails(SelectedSubject);
                    }
                    ((ExpandoVM)SelectedSubject).CopyFlag= false;
                }

                // The details form opens once per batch, at its final item. For example, with
                // TotalCount 3 it opens when ItemNumber is 3 and NewLink is true.
                if ((msg.NewLink) && (msg.TotalCount == msg.ItemNumber))
                {
                    _isNewMode = msg.NewLink;
                    ExecuteOpenFormDetails();
                }
            }
        }

        private void SendChangeSelectionMsg(bool isClosing = false)
        {
            // Sends the current selection together with the cleanup state; isClosing is false
            // unless the caller says otherwise.
            ChangeSubjDocMessage msg = new ChangeSubjDocMessage { CurrentSubjDocLink = this.SelectedSubject, CleanupInProgress = _cleanupInProgress, IsClosing = isClosing };
            Messenger.Default.Send(msg);
        }

        #region relationMappingNames
        public Dictionary<string, string> GetMappingNames()
        {
            Dictionary<string, string> _dicrelationMappingNames = new Dictionary<string, string>();
            var _infoDesignView = _DataService.GetCurrentDetailsLayout();
            // With no layout or no pages the result is an empty dictionary.
            if (_infoDesignView != null && _infoDesignView.Pages.Count > 0)
            {
                foreach (var _fieldVM in _infoDesignView.Pages[0].Fields)
                {
                    // Each info type fills one fixed key with that field's INFODESCCODE text; for
                    // repeated types only the first field counts, and fields of other types are
                    // ignored.
                    switch (_fieldVM.INFOTYPECODE)
                    {
                        case Constants.SUBJ_DOC_RELATION_INFOTYPECODE: //relation type
                            if (!_dicrelationMappingNames.ContainsKey("RelationCol"))
                                _dicrelationMappingNames.Add("RelationCol", _fieldVM.INFODESCCODE.ToString());
                            break;
                        case Constants.SUBJ_DOC_PAGE_INFOTYPECODE: //page
                            if (!_dicrelationMappingNames.ContainsKey("PageCol"))
                                _dicrelationMappingNames.Add("PageCol", _fieldVM.INFODESCCODE.ToString());
                            break;
                        case Constants.SUBJ_DOC_LINE_INFOTYPECODE: //line
                            if (!_dicrelationMappingNames.ContainsKey("LineCol"))
                                _dicrelationMappingNames.Add("LineCol", _fieldVM.INFODESCCODE.ToString());
                            break;
                        case Constants.SUBJ_DOC_ROLE_INFOTYPECODE: //line role
                            if (!_dicrelationMappingNames.ContainsKey("RoleCol"))
                                _dicrelationMappingNames.Add("RoleCol", _fieldVM.INFODESCCODE.ToString());
                            break;
                        case Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE: // principal 
                            if (!_dicrelationMappingNames.ContainsKey("PrincipalCol"))
                                _dicrelationMappingNames.Add("PrincipalCol", _fieldVM.INFODESCCODE.ToString());
                            break;
                        case Constants.SUBJ_DOC_COLUMN_INFOTYPECODE: //detail Col number
                            if (!_dicrelationMappingNames.ContainsKey("ColNumberCol"))
                                _dicrelationMappingNames.Add("ColNumberCol", _fieldVM.INFODESCCODE.ToString());
                            break;
                    }
                }
            }
            return _dicrelationMappingNames;
        }
        #endregion
    }
}
