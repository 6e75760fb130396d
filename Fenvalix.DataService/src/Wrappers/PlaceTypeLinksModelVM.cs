/*
 * Wraps a PlaceTypeLinksModel: one place format's code and name as plain string-keyed fields, plus
 * its list of PLACEFORMATINFOTYPELINK rows. Each row is wrapped in a PLACEFORMATINFOTYPELINKVM and
 * held in a ChangeTrackingCollection. InitializeCollectionProperties builds that collection from
 * the model, then passes it to RegisterCollection together with the model's list.
 */
using System;
using System.Linq;
using System.Collections.ObjectModel;

using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class PlaceTypeLinksModelVM : ModelWrapper<PlaceTypeLinksModel>
	{
		#region Constructors

		public PlaceTypeLinksModelVM(PlaceTypeLinksModel model) : base(model) { }

		#endregion Constructors

		#region Properties

		/// <summary>
		/// PlaceFormatCode is a long here, while each link's PLACEFORMATCODE is long?, so the two
		/// are not directly the same type.
		/// </summary>
		public long PlaceFormatCode
		{
			get { return this.GetValue<long>("PlaceFormatCode"); }
			set { this.SetValue<long>(value, "PlaceFormatCode"); }
		}

		public long PlaceFormatCodeOriginalValue
		{
			get { return this.GetOriginalValue<long>("PlaceFormatCode"); }
		}

		public bool PlaceFormatCodeIsChanged
		{
			get { return GetIsChanged("PlaceFormatCode"); }
		}
		public string PlaceFormatName
		{
			get { return this.GetValue<string>("PlaceFormatName"); }
			set { this.SetValue<string>(value, "PlaceFormatName"); }
		}

		public string PlaceFormatNameOriginalValue
		{
			get { return this.GetOriginalValue<string>("PlaceFormatName"); }
		}

		public bool PlaceFormatNameIsChanged
		{
			get { return GetIsChanged("PlaceFormatName"); }
		}

		#endregion Properties

		#region Collection Properties

		public ChangeTrackingCollection<PLACEFORMATINFOTYPELINKVM> PlaceTypeLinks { get; set; }

		#endregion Collection Properties

		protected override void InitializeCollectionProperties(PlaceTypeLinksModel model)
		{
        // A null list throws ArgumentException. An empty list is allowed and gives an empty
        // PlaceTypeLinks collection.
        if (model.PlaceTypeLinks == null)
        {
            throw new ArgumentException("PlaceTypeLinks cannot be null");
        }

        // Each model row gets its own new wrapper, so no PLACEFORMATINFOTYPELINKVM is shared
        // between instances of this class.
        PlaceTypeLinks = new ChangeTrackingCollection<PLACEFORMATINFOTYPELINKVM>(
            model.PlaceTypeLinks.Select(e => new PLACEFORMATINFOTYPELINKVM(e)));
        // The collection must be assigned before this call, because RegisterCollection takes that
        // instance together with model.PlaceTypeLinks.
        RegisterCollection<PLACEFORMATINFOTYPELINKVM, PLACEFORMATINFOTYPELINK>(PlaceTypeLinks, model.PlaceTypeLinks);
		}
	}
}
