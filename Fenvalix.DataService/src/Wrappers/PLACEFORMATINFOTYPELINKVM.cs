/*
 * Wraps a PLACEFORMATINFOTYPELINK, which holds a place format code and an info type code along
 * with a name, level, priority and sort order. Its eight fields go through ModelWrapper's
 * string-keyed GetValue, SetValue, GetOriginalValue and GetIsChanged, and each field's three
 * members share one literal key. PlaceTypeLinksModelVM creates one of these for every element of
 * its model's PlaceTypeLinks list and holds them in a ChangeTrackingCollection.
 */
using System;

using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class PLACEFORMATINFOTYPELINKVM : ModelWrapper<PLACEFORMATINFOTYPELINK>
	{
		#region Constructors

		public PLACEFORMATINFOTYPELINKVM(PLACEFORMATINFOTYPELINK model) : base(model) { }

		#endregion Constructors

		#region Properties

		public long LINKID
		{
			get { return this.GetValue<long>("LINKID"); }
			set { this.SetValue<long>(value, "LINKID"); }
		}

		public long LINKIDOriginalValue
		{
			get { return this.GetOriginalValue<long>("LINKID"); }
		}

		public bool LINKIDIsChanged
		{
			get { return GetIsChanged("LINKID"); }
		}
		/// <summary>
		/// Here the format code is long?, while PLACEFORMATLOOKUPVM and PlaceTypeLinksModelVM use a
		/// plain long. Comparing a link's code with theirs therefore needs a HasValue check or
		/// other null handling.
		/// </summary>
		public long? PLACEFORMATCODE
		{
			get { return this.GetValue<long?>("PLACEFORMATCODE"); }
			set { this.SetValue<long?>(value, "PLACEFORMATCODE"); }
		}

		public long? PLACEFORMATCODEOriginalValue
		{
			get { return this.GetOriginalValue<long?>("PLACEFORMATCODE"); }
		}

		public bool PLACEFORMATCODEIsChanged
		{
			get { return GetIsChanged("PLACEFORMATCODE"); }
		}
		public long? INFOTYPECODE
		{
			get { return this.GetValue<long?>("INFOTYPECODE"); }
			set { this.SetValue<long?>(value, "INFOTYPECODE"); }
		}

		public long? INFOTYPECODEOriginalValue
		{
			get { return this.GetOriginalValue<long?>("INFOTYPECODE"); }
		}

		public bool INFOTYPECODEIsChanged
		{
			get { return GetIsChanged("INFOTYPECODE"); }
		}
		/// <summary>
		/// The key keeps the property's mixed case, "InfoTypeName", unlike the upper-case keys
		/// around it.
		/// </summary>
		public string InfoTypeName
		{
			get { return this.GetValue<string>("InfoTypeName"); }
			set { this.SetValue<string>(value, "InfoTypeName"); }
		}

		public string InfoTypeNameOriginalValue
		{
			get { return this.GetOriginalValue<string>("InfoTypeName"); }
		}

		public bool InfoTypeNameIsChanged
		{
			get { return GetIsChanged("InfoTypeName"); }
		}
		/// <summary>
		/// LEVEL is nullable while PRIORITY and SORTORDER are not, so LEVEL is the only one of the
		/// three that can be left empty.
		/// </summary>
		public int? LEVEL
		{
			get { return this.GetValue<int?>("LEVEL"); }
			set { this.SetValue<int?>(value, "LEVEL"); }
		}

		public int? LEVELOriginalValue
		{
			get { return this.GetOriginalValue<int?>("LEVEL"); }
		}

		public bool LEVELIsChanged
		{
			get { return GetIsChanged("LEVEL"); }
		}
		public int PRIORITY
		{
			get { return this.GetValue<int>("PRIORITY"); }
			set { this.SetValue<int>(value, "PRIORITY"); }
		}

		public int PRIORITYOriginalValue
		{
			get { return this.GetOriginalValue<int>("PRIORITY"); }
		}

		public bool PRIORITYIsChanged
		{
			get { return GetIsChanged("PRIORITY"); }
		}
		/// <summary>
		/// The wrapper does not sort by SORTORDER or check it for duplicates; it only stores the
		/// number.
		/// </summary>
		public int SORTORDER
		{
			get { return this.GetValue<int>("SORTORDER"); }
			set { this.SetValue<int>(value, "SORTORDER"); }
		}

		public int SORTORDEROriginalValue
		{
			get { return this.GetOriginalValue<int>("SORTORDER"); }
		}

		public bool SORTORDERIsChanged
		{
			get { return GetIsChanged("SORTORDER"); }
		}
		public DateTime? UPDATEDDATE
		{
			get { return this.GetValue<DateTime?>("UPDATEDDATE"); }
			set { this.SetValue<DateTime?>(value, "UPDATEDDATE"); }
		}

		public DateTime? UPDATEDDATEOriginalValue
		{
			get { return this.GetOriginalValue<DateTime?>("UPDATEDDATE"); }
		}

		public bool UPDATEDDATEIsChanged
		{
			get { return GetIsChanged("UPDATEDDATE"); }
		}

		#endregion Properties
	}
}
