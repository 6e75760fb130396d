/*
 * Wraps a FieldSetModel so that its template code, template level type and page number are read
 * and written through the ModelWrapper base, each with original-value and changed-flag lookups.
 * Each model field becomes a FieldModelVM inside a change-tracking collection, which is registered
 * with the base against the model's own list. PageLabel, RoleCount and HasPrimaryField live only
 * on the wrapper.
 */
using System;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class FieldSetModelVM : ModelWrapper<FieldSetModel>
    {
        public FieldSetModelVM(FieldSetModel model) : base(model) { }


        public long TemplateCode
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long TemplateCodeOriginalValue
        {
            get { return GetOriginalValue<long>("TemplateCode"); }
        }

        public bool TemplateCodeIsChanged
        {
            get { return GetIsChanged("TemplateCode"); }
        }

        public ETemplateLevelType TemplateLevelType
        {
            get { return GetValue<ETemplateLevelType>(); }
            set { SetValue(value); }
        }
        public ETemplateLevelType TemplateLevelTypeOriginalValue
        {
            get { return GetOriginalValue<ETemplateLevelType>("TemplateLevelType"); }
        }

        public bool TemplateLevelTypeIsChanged
        {
            get { return GetIsChanged("TemplateLevelType"); }
        }

        public int Page
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int PageOriginalValue
        {
            get { return GetOriginalValue<int>("Page"); }
        }

        public bool PageIsChanged
        {
            get { return GetIsChanged("Page"); }
        }

        /// <summary>
        /// Plain auto-properties such as this one, RoleCount and HasPrimaryField do not go through
        /// GetValue or SetValue. They are stored on the wrapper object only and have no
        /// OriginalValue or IsChanged members.
        /// </summary>
        public string PageLabel { get; set; }

        public ChangeTrackingCollection<FieldModelVM> Fields { get; set; }
        /// <summary>
        /// The model must already hold a Fields list, even an empty one, or construction of the
        /// collection fails with ArgumentException.
        /// </summary>
        protected override void InitializeCollectionProperties(FieldSetModel model)
        {
            if (model.Fields == null)
                throw new ArgumentException("Fields cannot be null");

            // Each model field is wrapped in its own FieldModelVM, so an empty model list gives an
            // empty collection.
            Fields = new ChangeTrackingCollection<FieldModelVM>(model.Fields.Select(e =>
            {
                return new FieldModelVM(e);
            }));
            // Links the wrapper collection to the model's list in the base so the two are paired
            // by instance.
            RegisterCollection(Fields, model.Fields);
        }


        public int RoleCount { get; set; }

        public bool? HasPrimaryField { get; set; }
    }
}
