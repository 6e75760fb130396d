/*
 * Chooses which WPF DataTemplate renders a form field. It first checks the item's runtime type,
 * then the field's control name, then its control type. After that, depending on the branch, it
 * checks the autofill flag, the template level, the header text, the info type code and the
 * AUTOCAPS setting. The first rule that matches returns a template. Every template comes from a
 * settable property, so any property left unassigned makes its branch return null. Choosing the
 * title editor also writes SAMPLEINPUT on the field's model, so selection is not free of side
 * effects.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Picks the field editor from control type, autofill, level, header text and caps mode,
    /// checked in this order.
    /// </summary>
    public class ControlTypeTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Each property holds one candidate template and is assigned from outside, usually in
        /// markup. Names with Cap mean capitalize, AllCaps means upper case, and Flex marks the
        /// variants used at inner level 2.
        /// </summary>
        public DataTemplate LabelTemplate { get; set; }
        public DataTemplate EditboxTemplate { get; set; }
        public DataTemplate TitleEditboxTemplate { get; set; }
        public DataTemplate EditboxTemplateCap { get; set; }
        public DataTemplate EditboxTemplateAllCaps { get; set; }
        public DataTemplate FlexEditboxTemplate { get; set; }

        /// <summary>
        /// Autofill variants serve two cases: editable combo boxes, and edit boxes whose model has
        /// AUTOFILL set.
        /// </summary>
        public DataTemplate EditboxWithAutofillTemplate { get; set; }
        public DataTemplate EditboxWithAutofillTemplateCap { get; set; }
        public DataTemplate NameEditboxWithCSAutofillTemplate { get; set; }
        public DataTemplate NameEditboxWithCSAutofillTemplateCap { get; set; }
        public DataTemplate NameEditboxWithAutofillTemplate { get; set; }
        public DataTemplate NameEditboxWithAutofillTemplateCap { get; set; }
        public DataTemplate EditboxWithAutofillTemplateAllCaps { get; set; }
        public DataTemplate FlexEditboxAutofillTemplate { get; set; }
        public DataTemplate ComboboxTemplate { get; set; }
        public DataTemplate CheckboxTemplate { get; set; }
        public DataTemplate MemoTemplate { get; set; }
        public DataTemplate EditMemoTemplate { get; set; }
        public DataTemplate ActionButtonTemplate { get; set; }
        public DataTemplate DateEditorTemplate { get; set; }
        public DataTemplate RatingStarTemplate { get; set; }
        public DataTemplate LaunchURLTemplate { get; set; }
        public DataTemplate FlexLaunchURLTemplate { get; set; }

        /// <summary>
        /// These URL launcher variants pair with the autofill branch, while LaunchURLTemplate and
        /// FlexLaunchURLTemplate serve plain edit boxes.
        /// </summary>
        public DataTemplate LaunchURLAutoFillTemplate { get; set; }
        public DataTemplate FlexLaunchURLAutoFillTemplate { get; set; }



        /// <summary>
        /// WPF calls this each time it needs a template for a bound item, so the result depends on
        /// the field's state at that moment.
        /// </summary>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // A null item gets no template, leaving the container empty.
            if (item == null) return null;

            // This is an exact type match, so subclasses of FormFieldModel fall through to
            // EditboxTemplate.
            if (item.GetType() == typeof(FormFieldModel))
            {
                // The exact type check above guarantees that this cast is not null.
                FormFieldModel fm = item as FormFieldModel;
                // A ControlName that starts with "L" forces a label whatever the control type, and
                // it is checked before anything else. A field the form gives no ControlName (a memo,
                // a button, rating stars or an image) goes by its control type.
                if (fm.ControlName != null && fm.ControlName.StartsWith("L")) return LabelTemplate;

                // Autofill edit boxes: inner level 2 uses the flex variants, and a header
                // containing "URL" wins over the name and caps rules.
                if ((fm.FieldModel.CONTROLTYPE == EInfoControlType.Editbox) && fm.FieldModel.AUTOFILL)
                {
                    // At inner level 2 only the URL test applies, so name fields and AUTOCAPS have
                    // no effect there.
                    if (fm.LevelType == ETemplateLevelType.InnerLevel2)
                    {
                        // Contains is ordinal and case-sensitive, so a header of "Website URL"
                        // matches but "Website url" does not.
                        if (fm.FieldModel.HEADERLABEL != null && fm.FieldModel.HEADERLABEL.Contains("URL"))
                            return FlexLaunchURLAutoFillTemplate;
                        return FlexEditboxAutofillTemplate;
                    }
                    else
                    {
                        if (fm.FieldModel.HEADERLABEL != null && fm.FieldModel.HEADERLABEL.Contains("URL"))
                            return LaunchURLAutoFillTemplate;

                        // These two info type codes use the name editors, which pick
                        // case-sensitive lookup and start capitalization from the model's
                        // settings.
                        if (fm.InfoTypeCode == Constants.SUBJ_DOC_SURNAME_INFOTYPECODE || fm.InfoTypeCode == Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE)
                        {
                            // Name fields ignore AUTOCAPS entirely. For example, with
                            // CaseSensitiveNameLookups true and CapitalizeStartNames false, the
                            // result is NameEditboxWithCSAutofillTemplate. This test reads
                            // InfoTypeCode on the form field, while the title test further down
                            // reads INFOTYPECODE on FieldModel.
                            if (fm.CaseSensitiveNameLookups)
                            {
                                if (fm.CapitalizeStartNames)
                                    return NameEditboxWithCSAutofillTemplateCap;
                                else
                                    return NameEditboxWithCSAutofillTemplate;
                            }
                            else
                            {
                                if (fm.CapitalizeStartNames)
                                    return NameEditboxWithAutofillTemplateCap;
                                else
                                    return NameEditboxWithAutofillTemplate;
                            }

                        }


                            // AUTOCAPS 0 means no caps and 1 means capitalize. Any other value,
                            // negative included, falls to all caps.
                            switch (fm.FieldModel.AUTOCAPS)
                        {
                            // For example, AUTOCAPS 2 on a non-name autofill edit box outside
                            // inner level 2, with no URL header, gives
                            // EditboxWithAutofillTemplateAllCaps.
                            case 0:
                                return EditboxWithAutofillTemplate;
                                case 1:
                                return EditboxWithAutofillTemplateCap;
                            default:
                                return EditboxWithAutofillTemplateAllCaps;
                        }

                    }

                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.Editbox)
                {
                    // The non-autofill edit box path mirrors the autofill one. It checks inner
                    // level 2 first and the URL header second, but title fields replace the
                    // name-field rule.
                    if (fm.LevelType == ETemplateLevelType.InnerLevel2)
                    {
                        if (fm.FieldModel.HEADERLABEL != null && fm.FieldModel.HEADERLABEL.Contains("URL"))
                            return FlexLaunchURLTemplate;
                        return FlexEditboxTemplate;
                    }
                    else
                    {
                        if (fm.FieldModel.HEADERLABEL != null && fm.FieldModel.HEADERLABEL.Contains("URL"))
                            return LaunchURLTemplate;

                        // The title editor writes a level-specific sample prompt into the model as
                        // a side effect of template selection.
                        if (fm.FieldModel.INFOTYPECODE == Constants.RESEARCH_TITLE_INFOTYPECODE) // Project.Title, Objective.Title, Task.Title
                        {
                            // A title field at inner level 2 never gets here, so its SAMPLEINPUT
                            // is left unchanged. The prompt is written again on every selection,
                            // overwriting any earlier value.
                            switch (fm.LevelType)
                            {
                                case ETemplateLevelType.Project:
                                    fm.FieldModel.Model.SAMPLEINPUT = "Enter title for this project";
                                    return TitleEditboxTemplate;
                                case ETemplateLevelType.Objective:
                                    fm.FieldModel.Model.SAMPLEINPUT = "Enter title for this research objective";
                                    return TitleEditboxTemplate;
                                case ETemplateLevelType.Task:
                                    fm.FieldModel.Model.SAMPLEINPUT = "Enter title for this task";
                                    return TitleEditboxTemplate;
                                // A title field at any other level, such as InnerLevel2's siblings
                                // not listed here, gets the plain edit box and ignores AUTOCAPS.
                                default:
                                    return EditboxTemplate;
                            }

                        }
                        else
                        {
                            // Plain edit boxes use the same AUTOCAPS mapping as the autofill ones:
                            // 0 means none, 1 means capitalize, and anything else means all caps.
                            switch (fm.FieldModel.AUTOCAPS)
                            {
                                case 0:
                                    return EditboxTemplate;
                                case 1:
                                    return EditboxTemplateCap;
                                default:
                                    return EditboxTemplateAllCaps;
                            }
                        }
                    }
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.Label)
                {
                    // This returns the same template as the ControlName rule above, but it is
                    // reached only when that rule did not fire.
                    return LabelTemplate;
                }
                else if ((fm.FieldModel.CONTROLTYPE == EInfoControlType.Combobox) && !fm.FieldModel.CONSTRAINEDIT)
                {
                    // An editable combo box (CONSTRAINEDIT false) renders as an autofill edit box,
                    // not a drop-down. Unlike Editbox, it has no URL header check, so a header
                    // containing "URL" still gets FlexEditboxAutofillTemplate at inner level 2.
                    if (fm.LevelType == ETemplateLevelType.InnerLevel2)
                    {
                        return FlexEditboxAutofillTemplate;
                    }
                    else
                    {
                        // Outside inner level 2, the editable combo box takes the autofill edit
                        // box template picked by AUTOCAPS, the same mapping used for autofill edit
                        // boxes.
                        switch (fm.FieldModel.AUTOCAPS)
                        {
                            case 0:
                                return EditboxWithAutofillTemplate;
                            case 1:
                                return EditboxWithAutofillTemplateCap;
                            default:
                                return EditboxWithAutofillTemplateAllCaps;
                        }
                    }
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.Combobox)
                {
                    // This is reached only when CONSTRAINEDIT is true, because the editable case
                    // was caught by the branch above.
                    return ComboboxTemplate;
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.Checkbox)
                {
                    // The remaining control types each map to one fixed template. Level, header
                    // text and AUTOCAPS play no part for them.
                    return CheckboxTemplate;
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.Memo)
                {
                    return MemoTemplate;
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.EditMemo)
                {
                    return EditMemoTemplate;
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.Button)
                {
                    return ActionButtonTemplate;
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.DateEditor)
                {
                    // DateEditor fields ignore AUTOCAPS and level as well.
                    return DateEditorTemplate;
                }
                else if (fm.FieldModel.CONTROLTYPE == EInfoControlType.RatingStars)
                {
                    // RatingStars is the last control type given its own template. Anything not
                    // matched above reaches the fallback below.
                    return RatingStarTemplate;
                }
                else
                {
                    // Unlisted control types fall back to a plain edit box chosen by AUTOCAPS.
                    switch (fm.FieldModel.AUTOCAPS)
                    {
                        // For example, an unmatched control type with AUTOCAPS 1 gets
                        // EditboxTemplateCap.
                        case 0:
                            return EditboxTemplate;
                        case 1:
                            return EditboxTemplateCap;
                        default:
                            return EditboxTemplateAllCaps;
                    }
                }
            }
            else
                return EditboxTemplate;

        }
    }
}
