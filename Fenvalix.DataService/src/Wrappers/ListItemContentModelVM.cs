/*
 * Wraps a ListItemContentModel so an editor can read and write its fields through the ModelWrapper
 * base, each field reached by a key string, and adds one validation rule on Text. Each model field
 * appears as a trio: a read-write property that goes through GetValue and SetValue, an
 * OriginalValue property that reads GetOriginalValue, and an IsChanged property that reads
 * GetIsChanged, all three using the same key. Validate is the only logic of its own. Every other
 * member passes straight through to the base, and the class declares no fields of its own.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class ListItemContentModelVM : ModelWrapper<ListItemContentModel>
    {
        /// <summary>
        /// Runs lazily: because the method uses yield return, the Text check happens only when the
        /// caller enumerates the result, not when Validate is called. Both null and "" fail the
        /// check, but a Text of " " passes, because string.IsNullOrEmpty does not treat whitespace
        /// as empty.
        /// </summary>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            if (string.IsNullOrEmpty(Text))
            {
                // The member name "Text" attaches the error to the Text property by name. Renaming
                // the property without changing this string would detach the error from it.
                yield return
                    new ValidationResult("Empty text values are not permitted. (Press ESC to restore original text)",
                        new[] { "Text" });
            }
        }

        /// <summary>
        /// The model passes unchanged to ModelWrapper, and the properties below read and write
        /// through the base rather than through fields of this class.
        /// </summary>
        public ListItemContentModelVM(ListItemContentModel model)
            : base(model)
        {
        }

        /// <summary>
        /// Each key string equals its property name. If a property is renamed, its getter, setter,
        /// OriginalValue and IsChanged strings must change together, or they will address a
        /// different key than the property name suggests.
        /// </summary>
        public long LookupID
        {
            get { return GetValue<long>("LookupID"); }
            set { SetValue(value, "LookupID"); }
        }

        public long LookupIDOriginalValue
        {
            get { return GetOriginalValue<long>("LookupID"); }
        }

        public bool LookupIDIsChanged
        {
            get { return GetIsChanged("LookupID"); }
        }

        /// <summary>
        /// Text is the only field that Validate checks. Setting it to null or "" is accepted here
        /// and is flagged only when the Validate result is enumerated.
        /// </summary>
        public string Text
        {
            get { return GetValue<string>("Text"); }
            set { SetValue(value, "Text"); }
        }

        public string TextOriginalValue
        {
            get { return GetOriginalValue<string>("Text"); }
        }

        public bool TextIsChanged
        {
            get { return GetIsChanged("Text"); }
        }

        public long ParentID
        {
            get { return GetValue<long>("ParentID"); }
            set { SetValue(value, "ParentID"); }
        }

        public long ParentIDOriginalValue
        {
            get { return GetOriginalValue<long>("ParentID"); }
        }

        public bool ParentIDIsChanged
        {
            get { return GetIsChanged("ParentID"); }
        }

        public EUsageTableType ParentType
        {
            get { return GetValue<EUsageTableType>("ParentType"); }
            set { SetValue(value, "ParentType"); }
        }

        public EUsageTableType ParentTypeOriginalValue
        {
            get { return GetOriginalValue<EUsageTableType>("ParentType"); }
        }

        public bool ParentTypeIsChanged
        {
            get { return GetIsChanged("ParentType"); }
        }

        public EContentListTable TableType
        {
            get { return GetValue<EContentListTable>("TableType"); }
            set { SetValue(value, "TableType"); }
        }

        public EContentListTable TableTypeOriginalValue
        {
            get { return GetOriginalValue<EContentListTable>("TableType"); }
        }

        public bool TableTypeIsChanged
        {
            get { return GetIsChanged("TableType"); }
        }

        public long InfoTypeCode
        {
            get { return GetValue<long>("InfoTypeCode"); }
            set { SetValue(value, "InfoTypeCode"); }
        }

        public long InfoTypeCodeOriginalValue
        {
            get { return GetOriginalValue<long>("InfoTypeCode"); }
        }

        public bool InfoTypeCodeIsChanged
        {
            get { return GetIsChanged("InfoTypeCode"); }
        }

        public string InfoTypeLabel
        {
            get { return GetValue<string>("InfoTypeLabel"); }
            set { SetValue(value, "InfoTypeLabel"); }
        }

        public string InfoTypeLabelOriginalValue
        {
            get { return GetOriginalValue<string>("InfoTypeLabel"); }
        }

        public bool InfoTypeLabelIsChanged
        {
            get { return GetIsChanged("InfoTypeLabel"); }
        }

        public ESubjectType SubjectType
        {
            get { return GetValue<ESubjectType>("SubjectType"); }
            set { SetValue(value, "SubjectType"); }
        }

        public ESubjectType SubjectTypeOriginalValue
        {
            get { return GetOriginalValue<ESubjectType>("SubjectType"); }
        }

        public bool SubjectTypeIsChanged
        {
            get { return GetIsChanged("SubjectType"); }
        }

        /// <summary>
        /// IsLookupTableType and IsReadOnly are tracked model values like the others. Nothing in
        /// this class reads them or enforces read-only behaviour, on Text or on any other setter.
        /// </summary>
        public bool IsLookupTableType
        {
            get { return GetValue<bool>("IsLookupTableType"); }
            set { SetValue(value, "IsLookupTableType"); }
        }

        public bool IsLookupTableTypeOriginalValue
        {
            get { return GetOriginalValue<bool>("IsLookupTableType"); }
        }

        public bool IsLookupTableTypeIsChanged
        {
            get { return GetIsChanged("IsLookupTableType"); }
        }

        public bool IsReadOnly
        {
            get { return GetValue<bool>("IsReadOnly"); }
            set { SetValue(value, "IsReadOnly"); }
        }

        public bool IsReadOnlyOriginalValue
        {
            get { return GetOriginalValue<bool>("IsReadOnly"); }
        }

        public bool IsReadOnlyIsChanged
        {
            get { return GetIsChanged("IsReadOnly"); }
        }

        /// <summary>
        /// Unlike the other numeric fields, UseCount is long?, so it can hold no value. Code that
        /// compares or adds to it must allow for null.
        /// </summary>
        public long? UseCount
        {
            get { return GetValue<long?>("UseCount"); }
            set { SetValue(value, "UseCount"); }
        }

        public long? UseCountOriginalValue
        {
            get { return GetOriginalValue<long?>("UseCount"); }
        }

        public bool UseCountIsChanged
        {
            get { return GetIsChanged("UseCount"); }
        }

        public long ReportingPriority
        {
            get { return GetValue<long>("ReportingPriority"); }
            set { SetValue(value, "ReportingPriority"); }
        }

        public long ReportingPriorityOriginalValue
        {
            get { return GetOriginalValue<long>("ReportingPriority"); }
        }

        public bool ReportingPriorityIsChanged
        {
            get { return GetIsChanged("ReportingPriority"); }
        }

        /// <summary>
        /// ReportingLabel and InfoTypeLabel are free strings with no Validate rule, so unlike Text
        /// they may be left empty.
        /// </summary>
        public string ReportingLabel
        {
            get { return GetValue<string>("ReportingLabel"); }
            set { SetValue(value, "ReportingLabel"); }
        }

        public string ReportingLabelOriginalValue
        {
            get { return GetOriginalValue<string>("ReportingLabel"); }
        }

        public bool ReportingLabelIsChanged
        {
            get { return GetIsChanged("ReportingLabel"); }
        }
    }
}
