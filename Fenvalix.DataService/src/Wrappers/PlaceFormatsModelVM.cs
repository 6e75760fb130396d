/*
 * Wraps a PlaceFormatsModel whose only wrapped content is its list of PLACEFORMATLOOKUP rows.
 * InitializeCollectionProperties turns that list into a change-tracking collection of
 * PLACEFORMATLOOKUPVM wrappers, one new wrapper per row.
 */
using System;
using System.Linq;
using System.Collections.ObjectModel;

using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class PlaceFormatsModelVM : ModelWrapper<PlaceFormatsModel>
	{
		#region Constructors

		public PlaceFormatsModelVM(PlaceFormatsModel model) : base(model) { }

		#endregion Constructors

		#region Collection Properties

		public ChangeTrackingCollection<PLACEFORMATLOOKUPVM> PlaceFormats { get; set; }

		#endregion Collection Properties

		protected override void InitializeCollectionProperties(PlaceFormatsModel model)
		{
        // Only a null list is rejected; an empty list gives an empty PlaceFormats collection.
        if (model.PlaceFormats == null)
        {
            throw new ArgumentException("PlaceFormats cannot be null");
        }

        PlaceFormats = new ChangeTrackingCollection<PLACEFORMATLOOKUPVM>(
            model.PlaceFormats.Select(e => new PLACEFORMATLOOKUPVM(e)));
        // RegisterCollection receives both the wrapper collection and the model's own list, so
        // this call must come after PlaceFormats is assigned above.
        RegisterCollection<PLACEFORMATLOOKUPVM, PLACEFORMATLOOKUP>(PlaceFormats, model.PlaceFormats);
		}
	}
}
