/*
 * Wraps a SourceTemplatesModel and turns its SourceTemplates list into a change-tracking
 * collection of SOURCETEMPLATEVM wrappers, registered with the base against the model's list.
 */
using System;
using System.Linq;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class SourceTemplatesModelVM : ModelWrapper<SourceTemplatesModel>
    {
        public SourceTemplatesModelVM(SourceTemplatesModel model) : base(model)
        {
        }

        public ChangeTrackingCollection<SOURCETEMPLATEVM> SourceTemplates { get; set; }

        protected override void InitializeCollectionProperties(SourceTemplatesModel model)
        {
            // A null list throws ArgumentException, while an empty list is allowed and gives an
            // empty collection.
            if (model.SourceTemplates == null)
            {
                throw new ArgumentException($"{nameof(SourceTemplates)} cannot be null");
            }
            SourceTemplates = new ChangeTrackingCollection<SOURCETEMPLATEVM>(model.SourceTemplates.Select(e => new SOURCETEMPLATEVM(e)));
            RegisterCollection(SourceTemplates, model.SourceTemplates);
        }
    }
}
