/*
 * Binds the form to the entity that matches a template level: LoadData fetches the current
 * document, source, project, objective or research task from the data service, then sets
 * FieldsCollection to that level's layout fields and ContentDataRecord to the record being edited,
 * and calls ReloadFormFields. The _Current* fields are not cleared here, so an entity fetched by
 * an earlier call can still decide which branch runs. The branches are tested in a fixed order
 * (document, project, objective, task, source), and the first non-null entity handles the call and
 * returns. For detail records, it also rebuilds the display name parts and the validation rules
 * from the layout fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using Fenvalix.Common;
using DevExpress.Mvvm;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataService;
using System.Dynamic;
using System.Security.Policy;
using Fenvalix.MainApp;
using static System.Windows.Forms.VisualStyles.VisualStyleElement.TrackBar;
using System.Security.Cryptography;

namespace Fenvalix.MainApp
{
    public partial class FormStyleViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// The level and editor context only decide which entity is fetched and which layout and
        /// record get bound; the rest of the work is delegated to the data service and to
        /// ReloadFormFields.
        /// </summary>
        public void LoadData(ETemplateLevelType level, EEditorContext editorContext, bool isNew = false)
        {
            this.ViewModelLevel = level;
            // Clearing both first means a branch that binds nothing leaves them null, and
            // ReloadFormFields then runs with null values in the project, objective, task and
            // source branches.
            FieldsCollection = null;
            ContentDataRecord = null;

            // Common and Document both fetch the current document; for Source, any editor context
            // other than Document, Source or Task leaves _CurrentSource as it was.
            switch (level)
            {
                // CommonDetails & Document Level    
                case ETemplateLevelType.Common:
                case ETemplateLevelType.Document:
                    _CurrentDocument = this._DataService.GetCurrentDocument();
                    break;
                case ETemplateLevelType.Source:
                    if (editorContext == EEditorContext.Document)
                        _CurrentSource = this._DataService.GetCurrentDocument().SOURCE;
                    else if (editorContext == EEditorContext.Source)
                        _CurrentSource = this._DataService.GetCurrentSource();
                    else if (editorContext == EEditorContext.Task)
                        _CurrentSource = this._DataService.GetCurrentResearchTask().Source;
                    break;
                case ETemplateLevelType.Project:
                    _CurrentProject = this._DataService.GetCurrentProject();
                    break;
                case ETemplateLevelType.Objective:
                    _CurrentObjective = this._DataService.GetCurrentResearchObjective();
                    break;
                case ETemplateLevelType.ResearchTask:
                    _CurrentTask = this._DataService.GetCurrentResearchTask();
                    break;
            }

            // A non-null document takes precedence over every other entity, even one the switch
            // just fetched for another level, if an earlier call set _CurrentDocument.
            if (_CurrentDocument != null)
            {
                // A template code of 0 ends the load with nothing bound and no reload or
                // validation run.
                if (this._DataService.GetCurrentTemplate().TEMPLATECODE == 0)
                {
                    return;
                }

                // Repopulate Field / Data
                if (level == ETemplateLevelType.Document && CurrentDetailContentDataRec > -1)
                {
                    // Detail fields come only from the first page of the details layout;
                    // CurrentDetailContentDataRec indexes the document's detail records, and -1
                    // skips this block.
                    FieldsCollection = this._DataService.GetCurrentDetailsLayout().Pages[0].Fields;
                    ContentDataRecord = _CurrentDocument.DetailContent.Records[CurrentDetailContentDataRec];

                    // Reset Validations
                    // set subject name
                    ContentDataRecord.Surname = "";
                    // Name parts are emptied so they can be rebuilt from this record's field
                    // values; a part whose field is absent, or whose subject type doesn't match,
                    // stays an empty string.
                    ContentDataRecord.GivenName = "";
                    ContentDataRecord.Title = "";
                    ContentDataRecord.Suffix = "";

                    // A multi-subject template lets each record's own SubjectType pick the name
                    // rules; otherwise the template's single subject type is used.
                    bool IsMultiSubjType = this._DataService.GetCurrentTemplate().ISMULTISUBJTYPE;
                    ESubjectType subjType = (ESubjectType)this._DataService.GetCurrentTemplate().SUBJECTTYPE;

                    // The dynamic model is viewed as a dictionary only to test whether a field key
                    // has a value.
                    var dict = ContentDataRecord.Model as IDictionary<string, object>;

                    ((ValidatingExpandoVM)ContentDataRecord).Validations.Clear();

                    // Each layout field registers its validation rule under its key and may supply
                    // one name part; the rules are cleared just above, so they come only from the
                    // current layout.
                    foreach (FieldModelVM field in FieldsCollection)
                    {
                        // The record key is INFODESCCODE as text, while the name switch below
                        // matches on INFOTYPECODE.
                        string InfoType = field.INFODESCCODE.ToString();
                        if (!string.IsNullOrEmpty(field.VALIDATION))
                        {
                            ((ValidatingExpandoVM)ContentDataRecord).Validations.Add(InfoType, field.VALIDATION);
                        }

                        // Fields with no entry in the record's model add their validation rule but
                        // supply no name part.
                        if (dict.ContainsKey(InfoType))
                        {
                            ESubjectType projSubjType;
                            if (IsMultiSubjType)
                                projSubjType = ((ESubjectType)ContentDataRecord.SubjectType);
                            else
                                projSubjType = subjType;

                            // For a single-type template, each case also requires the record's own
                            // type to match. Example: template type Person with record SubjectType
                            // Organization enters the Person case, fails the inner check and
                            // leaves every name part empty.
                            switch (projSubjType)
                            {
                                // Records with no subject type (ALL) take no name parts, so the loop
                                // skips to the next field without touching the name.
                                case ESubjectType.ALL:
                                    continue; // SubjectType field should be set from combo

                                case ESubjectType.Person:
                                    if (((ESubjectType)ContentDataRecord.SubjectType) == ESubjectType.Person)
                                    {
                                        switch (field.INFOTYPECODE)
                                        {
                                            case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE: // Surname
                                                // The stored value is turned into text with
                                                // ToString, so a null value for a present key would
                                                // throw here.
                                                ContentDataRecord.Surname = ContentDataRecord[InfoType].ToString();
                                                break;
                                            case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE: // GivenName
                                                ContentDataRecord.GivenName = ContentDataRecord[InfoType].ToString();
                                                break;
                                            case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE: // Title
                                                ContentDataRecord.Title = ContentDataRecord[InfoType].ToString();
                                                break;
                                            case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE: // Suffix
                                                ContentDataRecord.Suffix = ContentDataRecord[InfoType].ToString();
                                                break;
                                        }
                                    }
                                    break;
                                // Organization, Building, Ship and MediaItem records each have one
                                // name field, which goes into Surname.
                                case ESubjectType.Organization:
                                    if (((ESubjectType)ContentDataRecord.SubjectType) == ESubjectType.Organization)
                                    {
                                        switch (field.INFOTYPECODE)
                                        {
                                            case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE: // Organization Name
                                                ContentDataRecord.Surname = ContentDataRecord[InfoType].ToString();
                                                break;
                                        }
                                    }
                                    break;
                                case ESubjectType.Building:
                                    if (((ESubjectType)ContentDataRecord.SubjectType) == ESubjectType.Building)
                                    {
                                        switch (field.INFOTYPECODE)
                                        {
                                            case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE: // Family Surname
                                                ContentDataRecord.Surname = ContentDataRecord[InfoType].ToString();
                                                break;
                                        }
                                    }
                                    break;
                                case ESubjectType.Ship:
                                    if (((ESubjectType)ContentDataRecord.SubjectType) == ESubjectType.Ship)
                                    {
                                        switch (field.INFOTYPECODE)
                                        {
                                            case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE: // Place Name
                                                ContentDataRecord.Surname = ContentDataRecord[InfoType].ToString();
                                                break;
                                        }
                                    }
                                    break;
                                case ESubjectType.MediaItem:
                                    if (((ESubjectType)ContentDataRecord.SubjectType) == ESubjectType.MediaItem)
                                    {
                                        switch (field.INFOTYPECODE)
                                        {
                                            case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE: // Media Item Name
                                                ContentDataRecord.Surname = ContentDataRecord[InfoType].ToString();
                                                break;
                                        }
                                    }
                                    break;

                            }
                        }
                    }
                }
                else if (level == ETemplateLevelType.Common)
                {
                    // Common level always edits the first record of the document's common content.
                    FieldsCollection = this._DataService.GetCurrentCommonLayout().Fields;
                    ContentDataRecord = _CurrentDocument.CommonContent.Records[0];
                }
                // Validation and reload happen only when a record was bound; a Document-level call
                // with CurrentDetailContentDataRec at -1 returns without reloading.
                if (ContentDataRecord != null)
                {
                    ((ValidatingExpandoVM)ContentDataRecord).Validate();
                    this.ReloadFormFields();
                }
                return;
            }

            // The project branch binds content only at Project level; at any other level it
            // reloads with the cleared collection and record.
            if (_CurrentProject != null)
            {
                // Setup Project content as necessary
                if (level == ETemplateLevelType.Project)
                {
                    FieldsCollection = this._DataService.GetCurrentResearchLayout(level).Fields;
                    // SetupProjectContent builds or returns the record from the layout fields and
                    // the project, so FieldsCollection must be set first.
                    ContentDataRecord = _DataService.SetupProjectContent(FieldsCollection, _CurrentProject);

                }
                this.ReloadFormFields();
                return;
            }

            if (_CurrentObjective != null)
            {
                // Setup SourceSearchObjective content as necessary
                if (level == ETemplateLevelType.Objective)
                {
                    FieldsCollection = this._DataService.GetCurrentResearchLayout(level).Fields;
                    // The objective record is produced the same way, from the just-loaded research
                    // layout.
                    ContentDataRecord = _DataService.SetupObjectiveContent(FieldsCollection, _CurrentObjective);
                }
                // The dynamic validation for this level is reset before the fields reload and
                // added again after ReloadFormFields.
                ResetDynamicValidation(level);
                this.ReloadFormFields();
                AddDynamicValidation();
                return;
            }

            if (_CurrentTask != null)
            {
                // Setup ResearchTask content as necessary
                if (level == ETemplateLevelType.ResearchTask)
                {
                    FieldsCollection = this._DataService.GetCurrentResearchLayout(level).Fields;
                    // Task content is built from the task layout in the same way as project and
                    // objective content.
                    ContentDataRecord = _DataService.SetupTaskContent(FieldsCollection, _CurrentTask);

                }
                // The same reset, reload and add sequence as for objectives.
                ResetDynamicValidation(level);
                this.ReloadFormFields();
                AddDynamicValidation();
                return;
            }

            if (_CurrentSource != null)
            {
                // A source with no content records binds nothing, but the form is still reloaded.
                if (level == ETemplateLevelType.Source && _CurrentSource.SourceContent.Records.Count > 0)
                {
                    // In Source and Document contexts the record is shown with the source layout.
                    if (editorContext == EEditorContext.Source || editorContext == EEditorContext.Document)
                    {
                        FieldsCollection = this._DataService.GetCurrentSourceLayout().Fields;
                        ContentDataRecord = _CurrentSource.SourceContent.Records[0];
                    }
                    else if (editorContext == EEditorContext.Task)
                    {
                        // In Task context the same first record is shown with the research source
                        // layout instead.
                        FieldsCollection = this._DataService.GetResearchSourceLayout().Fields;
                        ContentDataRecord = _CurrentSource.SourceContent.Records[0];
                    }
                }
                // Reached only when no document, project, objective or task is set.
                this.ReloadFormFields();
                return;
            }
        }
    }
}
