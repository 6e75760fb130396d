/*
 * Wraps a SourceTypesModel and turns its SourceTypes list into a ChangeTrackingCollection of
 * SOURCETYPELOOKUPVM. The collection is built and registered with ModelWrapper in
 * InitializeCollectionProperties.
 */
using Fenvalix.Models;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
	public class SourceTypesModelVM : ModelWrapper<SourceTypesModel>
	{
		public SourceTypesModelVM(SourceTypesModel model) : base(model)
		{ }
		/// <summary>
		/// Holds null until InitializeCollectionProperties assigns it. The setter also lets callers
		/// replace the collection after it has been registered.
		/// </summary>
		public ChangeTrackingCollection<SOURCETYPELOOKUPVM> SourceTypes { get; set; } = default!;
        
        protected override void InitializeCollectionProperties(SourceTypesModel model)
        {
			// A null list throws ArgumentException, while an empty list gives an empty collection.
			// Each model item gets its own SOURCETYPELOOKUPVM wrapper.
			if (model.SourceTypes == null)
			{
				throw new ArgumentException("SourceTypes cannot be null");
			}
			SourceTypes = new ChangeTrackingCollection<SOURCETYPELOOKUPVM>(model.SourceTypes.Select(e => new SOURCETYPELOOKUPVM(e)));
			// Must follow the assignment above, because it links the wrapper collection to the
			// model's list.
			RegisterCollection(SourceTypes, model.SourceTypes);

		}
		
    }
}
