/*
 * Builds the form's field view models from the configured field definitions and the current
 * content record, and keeps the "show hidden" field rule in step with the hidden state of the
 * parent project or objective. ReloadFormFields turns each visible definition into a
 * FormFieldModel through ReloadFormField, which picks widths, initial data, preset handling and a
 * control name, then subscribes each one to error changes. UpdateDynamicField, driven by an
 * UpdateHiddenFieldMessage, first clears the hidden-field rule on the definitions and then
 * reapplies it on the built form fields. Any error change on a field rebroadcasts the whole
 * record's validity as a ValidationChangeMessage.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace Fenvalix.MainApp
{
    public partial class FormStyleViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Ignores messages meant for another level and does nothing before field definitions
        /// exist. Reset must run before add: it restores the empty rule and default hint, and
        /// AddDynamicValidation then reinstates the rule only where the parent is still hidden.
        /// </summary>
        private void UpdateDynamicField(UpdateHiddenFieldMessage obj)
        {
            if (ViewModelLevel != obj.LevelType || FieldsCollection == null)
                return;

            ResetDynamicValidation(obj.LevelType);
            AddDynamicValidation();
        }

        /// <summary>
        /// The switch is on the passed level, not on each field, so every definition carrying the
        /// hidden info type code gets that level's hint text.
        /// </summary>
        private void ResetDynamicValidation(ETemplateLevelType LevelType)
        {
            foreach (FieldModelVM field in FieldsCollection)
                switch (LevelType)
                {
                    case ETemplateLevelType.Objective:
                        if (field.INFOTYPECODE == Constants.RESEARCH_HIDDEN_INFOTYPECODE) // Show Hidden objective
                        {
                            field.VALIDATION = "";
                            field.HINT = "Controls whether objective should be displayed when Show Hidden mode is off.";
                        }
                        break;
                    case ETemplateLevelType.ResearchTask:
                        if (field.INFOTYPECODE == Constants.RESEARCH_HIDDEN_INFOTYPECODE) // Show Hidden task
                        {
                            field.VALIDATION = "";
                            field.HINT = "Controls whether task should be displayed when Show Hidden mode is off.";
                        }
                        break;
                }
        }

        /// <summary>
        /// Works on FormFields, so it only touches fields that ReloadFormFields has already built,
        /// and each field's own LevelType selects the branch. When the parent is hidden, the rule's
        /// pattern accepts only a case-insensitive "true", with the message following the %T%
        /// separator.
        /// </summary>
        private void AddDynamicValidation()
        {
            foreach (FormFieldModel field in FormFields)
                switch (field.LevelType)
                {
                    case ETemplateLevelType.Objective:
                        if (field.FieldModel.INFOTYPECODE == Constants.RESEARCH_HIDDEN_INFOTYPECODE) // Show Hidden objective
                        {
                            if (_CurrentObjective != null && _CurrentObjective.Project != null && _CurrentObjective.Project.HIDDEN)
                            {
                                field.FieldModel.VALIDATION = "^(?i)(true)$%T%This objective must be hidden since the project containing it is hidden.";
                                // The record value under INFODESCCODE must be a boxed bool, since
                                // null or another type makes the cast throw. A field that is
                                // already true is locked, so it cannot be unticked while the
                                // parent is hidden. A false one stays editable so the user can
                                // satisfy the rule.
                                if ((bool)ContentDataRecord[field.FieldModel.INFODESCCODE.ToString()])
                                {
                                    field.ControlEnabled = false;
                                    field.FieldModel.HINT = "This objective must be hidden since the project containing it is hidden.";
                                }
                                else
                                    field.ControlEnabled = true;
                            }
                            else
                                field.ControlEnabled = true;
                            // Raised on this view model, not on the field itself.
                            RaisePropertyChanged("ControlEnabled");
                        }
                        break;
                    case ETemplateLevelType.ResearchTask:
                        if (field.FieldModel.INFOTYPECODE == Constants.RESEARCH_HIDDEN_INFOTYPECODE) // Show Hidden task
                        {
                            // Same logic as the objective branch, keyed on the task's parent
                            // objective instead of the objective's project.
                            if (_CurrentTask != null && _CurrentTask.ResearchObjective != null && _CurrentTask.ResearchObjective.HIDDEN)
                            {
                                field.FieldModel.VALIDATION = "^(?i)(true)$%T%An Objective must be selected for this task.";
                                if ((bool)ContentDataRecord[field.FieldModel.INFODESCCODE.ToString()])
                                {
                                    field.ControlEnabled = false;
                                    field.FieldModel.HINT = "This objective must be hidden since the project containing it is hidden.";
                                }
                                else
                                    field.ControlEnabled = true;
                            }
                            else
                                field.ControlEnabled = true;
                            RaisePropertyChanged("ControlEnabled");
                        }
                        break;
                }
        }

        /// <summary>
        /// Returns null for a definition tied to another subject type; a SUBJECTTYPE of 0 matches
        /// every record. The caller drops null results.
        /// </summary>
        private FormFieldModel ReloadFormField(FieldModelVM field)
        {
            if (field.SUBJECTTYPE != (long)ContentDataRecord.SubjectType && field.SUBJECTTYPE != 0)
                return null;

            FormFieldModel formField = new FormFieldModel(ContentDataRecord)
            {
                FieldModel = field,
                LevelType = ViewModelLevel,
                EditorContext = ViewModelEditorContext
            };

            formField.Validate();

            // A label width of 0 with a header label means auto-size, so a label measuring 80 gets
            // width 83. Otherwise the configured width is used, even 0 when there is no header.
            if (field.LABELWIDTH == 0 && !string.IsNullOrEmpty(field.HEADERLABEL))
                formField.LabelWidth = MeasureString(field.HEADERLABEL).Width + 3;
            else
                formField.LabelWidth = field.LABELWIDTH;

            formField.ControlWidth = field.CONTROLWIDTH;
            formField.InfoTypeCode = field.INFOTYPECODE;

            // Check alternate default settings defined for name fields
            formField.CapitalizeStartNames = _ConfigService.GetOptions().AutoCapitalizeNames;
            formField.CaseSensitiveNameLookups = _ConfigService.GetOptions().IsCaseSensitiveAutoFillForNames;

            // Record values are keyed by the INFODESCCODE as a string, the same key the
            // hidden-field check reads.
            formField.Data = ContentDataRecord[formField.FieldModel.INFODESCCODE.ToString()];

            if (!String.IsNullOrEmpty(formField.FieldModel.PRESETVALUE))
            {
                // Check for country name fields and default name from settings
                if (formField.FieldModel.INFOTYPECODE == Constants.PLACE_INFOTYPE_COUNTRY && formField.FieldModel.PRESETVALUE.Length > 1)
                {
                    if (String.IsNullOrEmpty(formField.Data.ToString()))
                    {
                        var country_name = _ConfigService.GetDefaultCountryName(formField.FieldModel.PRESETVALUE);
                        if (string.IsNullOrEmpty(formField.Data.ToString()) || string.Compare(formField.Data.ToString(), formField.FieldModel.PRESETVALUE.ToString(), true) == 0)
                        {
                            // The loading flag is saved, cleared just for this assignment and then
                            // restored. The default country is therefore set with
                            // fieldValueLoading false, while the flag's outer state survives.
                            bool loading = fieldValueLoading;
                            fieldValueLoading = false;
                            formField.Data = country_name;
                            fieldValueLoading = loading;
                        }
                    }
                    // Clearing the preset means a later reload of this same definition takes the
                    // normal path and does not look up the default again.
                    formField.FieldModel.PRESETVALUE = string.Empty;
                }
                else
                {
                    // Any other preset overrides the record value and renders the field as a
                    // label. It gets control name "L" plus the code and a width measured from the
                    // text when none is set, and the control-type switch is skipped.
                    formField.Data = formField.FieldModel.PRESETVALUE;
                    if (formField.ControlWidth == 0)
                        formField.ControlWidth = MeasureString(formField.Data.ToString()).Width;
                    formField.ControlName = "L" + field.INFODESCCODE.ToString();
                    return formField;
                }
            }

            // Control names are a type prefix plus the INFODESCCODE; for example, an Editbox with
            // code 42 becomes "T42". Exclusive combo boxes and checked list boxes share the "M"
            // prefix.
            switch (formField.FieldModel.CONTROLTYPE)
            {
                case EInfoControlType.Editbox:
                    formField.ControlName = "T" + field.INFODESCCODE.ToString();
                    if (formField.FieldModel.AUTOFILL || formField.FieldModel.HISTORY)
                        formField.FillAutoCompletionSource(_DataService);
                    break;
                case EInfoControlType.Combobox:
                    // A constrained combo, or one with neither auto-fill nor history, is named as
                    // a combo; otherwise it gets the text-box prefix. Both kinds receive an
                    // auto-completion source.
                    if (formField.FieldModel.CONSTRAINEDIT || (!formField.FieldModel.AUTOFILL && !formField.FieldModel.HISTORY))
                        formField.ControlName = "C" + field.INFODESCCODE.ToString();
                    else
                        formField.ControlName = "T" + field.INFODESCCODE.ToString();
                    formField.FillAutoCompletionSource(_DataService);
                    break;
                case EInfoControlType.COMBOBOX_BOUND:
                    formField.ControlName = "K" + field.INFODESCCODE.ToString();
                    break;
                case EInfoControlType.COMBOBOX_EXCLUSIVE:
                    formField.ControlName = "M" + field.INFODESCCODE.ToString();
                    break;
                case EInfoControlType.Label:
                    formField.ControlName = "L" + field.INFODESCCODE.ToString();
                    break;
                case EInfoControlType.CHECKED_LISTBOX:
                    formField.ControlName = "M" + field.INFODESCCODE.ToString();
                    break;
                case EInfoControlType.Checkbox:
                    formField.ControlName = "B" + field.INFODESCCODE.ToString();
                    break;
                case EInfoControlType.DateEditor:
                    formField.ControlName = "D" + field.INFODESCCODE.ToString();
                    break;
                case EInfoControlType.NUMERIC_BOX:
                    formField.ControlName = "R" + field.INFODESCCODE.ToString();
                    break;
                // Unlisted control types are returned with no control name assigned.
                default:
                    return formField;
            }
            return formField;
        }

        /// <summary>
        /// Replaces FormFields with a new collection on each call and subscribes freshly built
        /// field objects. Invisible definitions and those rejected by ReloadFormField are skipped.
        /// </summary>
        public void ReloadFormFields()
        {
            // fieldValueLoading stays true while fields are built; ReloadFormField reads it and
            // temporarily changes it.
            fieldValueLoading = true;

            if (FieldsCollection == null || FieldsCollection.Count == 0)
                return;

            // Load form fields
            FormFields = new ValidatingObservableCollection<FormFieldModel>();
            foreach (FieldModelVM field in FieldsCollection)
                if (field.ISVISIBLE)
                {
                    FormFieldModel formField = ReloadFormField(field);
                    if (formField != null)
                    {
                        formField.ErrorsChanged += new EventHandler<DataErrorsChangedEventArgs>(UpdateFormFieldValidation);
                        FormFields.Add(formField);
                    }
                }

            fieldValueLoading = false;
        }

        /// <summary>
        /// Reports the validity of the whole content record, not just the field that raised the
        /// event. The cast requires ContentDataRecord to be a ValidatingExpandoVM, and the message
        /// carries EditorType None.
        /// </summary>
        private void UpdateFormFieldValidation(object sender, DataErrorsChangedEventArgs e)
        {
            var FormRecord = (ValidatingExpandoVM)ContentDataRecord;
            bool bIsValid = FormRecord.IsValid;
            ValidationChangeMessage msg = new ValidationChangeMessage() { EditorType = ETemplateLevelType.None, IsValid = bIsValid };
            Messenger.Default.Send(msg);
        }

    }
}
