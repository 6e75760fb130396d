using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.DataService.Wrappers
{
    //-- Begin Code 
    public class FieldPagesSetModelVM : ModelWrapper<FieldPagesSetModel>
    {
        /// <summary>
        /// Wraps a page set. The base wrapper calls the collection hook below with this model.
        /// </summary>
        public FieldPagesSetModelVM(FieldPagesSetModel model) : base(model)
        {
        }
        //-- End Code 

        //-- Begin Code 
        public long TemplateCode
        {
            // Plain tracked number; no range check here.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long TemplateCodeOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool TemplateCodeIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TemplateCode));
        }
        //-- End Code 

        //-- Begin Code 
        public ETemplateLevelType TemplateLevelType
        {
            // Enum value is stored as given. Values outside the named members are not rejected
            // here.
            get => GetValue<ETemplateLevelType>();            set => SetValue(value);
        }

        public ETemplateLevelType TemplateLevelTypeOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<ETemplateLevelType>();
        }

        public bool TemplateLevelTypeIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TemplateLevelType));
        }
        //-- End Code 

        #region Collections

        //-- Begin Code 
        public ChangeTrackingCollection<FieldSetModelVM>  Pages {get; set; }
        /// <summary>
        /// Builds the tracked Pages list from the model. It must succeed, or no wrapper exists for
        /// the page set.
        /// </summary>
        protected override void InitializeCollectionProperties(FieldPagesSetModel model)
        {
            // A null list fails construction with ArgumentException. An empty list is accepted and
            // yields an empty Pages.
            if (model.Pages == null) { throw new System.ArgumentException("Pages cannot be null"); }
            // Each model page gets its own new FieldSetModelVM, in the same order as model.Pages.
            Pages = new ChangeTrackingCollection<FieldSetModelVM>(model.Pages.Select(e => new FieldSetModelVM(e)));
            // Pages must be assigned before it is registered, because the instance registered is
            // the one the view binds to.
            RegisterCollection(Pages, model.Pages);
        }
        //-- End Code 
        #endregion
    }
    //-- End Code
}
