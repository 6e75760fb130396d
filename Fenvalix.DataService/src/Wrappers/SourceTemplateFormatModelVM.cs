/*
 * Wraps a SourceTemplateFormatModel so that its source template code and name are read and written
 * through the ModelWrapper base, each with original-value and changed-flag lookups. Each
 * descriptor in the model's CFieldDescriptors becomes a SOURCEFIELDDESCRIPTORVM in a
 * change-tracking collection, which is registered with the base against the model's list.
 * CurrentSourceTemplate is a plain property held on the wrapper only.
 */
using System;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class SourceTemplateFormatModelVM : ModelWrapper<SourceTemplateFormatModel>
    {
        public SourceTemplateFormatModelVM(SourceTemplateFormatModel model) : base(model) { }


        public long SourceTemplateCode
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long SourceTemplateCodeOriginalValue
        {
            get { return GetOriginalValue<long>("SourceTemplateCode"); }
        }

        public bool SourceTemplateCodeIsChanged
        {
            get { return GetIsChanged("SourceTemplateCode"); }
        }

        public string SourceTemplateName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SourceTemplateNameOriginalValue
        {
            get { return GetOriginalValue<string>("SourceTemplateName"); }
        }

        public bool SourceTemplateNameIsChanged
        {
            get { return GetIsChanged("SourceTemplateName"); }
        }

        /// <summary>
        /// Filled by InitializeCollectionProperties below. Replacing it through the setter does not
        /// re-register it with the base.
        /// </summary>
        public ChangeTrackingCollection<SOURCEFIELDDESCRIPTORVM> CFieldDescriptors { get; set; }
        protected override void InitializeCollectionProperties(SourceTemplateFormatModel model)
        {
            if (model.CFieldDescriptors == null)
                throw new ArgumentException("CFieldDescriptors cannot be null");

            // Requires a non-null descriptor list, otherwise ArgumentException is thrown. Each
            // descriptor gets its own wrapper, and an empty list gives an empty collection.
            CFieldDescriptors = new ChangeTrackingCollection<SOURCEFIELDDESCRIPTORVM>(model.CFieldDescriptors.Select(e =>
            {
                return new SOURCEFIELDDESCRIPTORVM(e);
            }));
            // Pairs the wrapper collection with the model's list in the base, by instance.
            RegisterCollection(CFieldDescriptors, model.CFieldDescriptors);
        }

        /// <summary>
        /// Bypasses GetValue and SetValue, so it has no original value or changed flag.
        /// </summary>
        public SOURCETEMPLATEVM CurrentSourceTemplate { get; set; }

    }
}
