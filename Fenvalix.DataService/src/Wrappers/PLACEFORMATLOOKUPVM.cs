/*
 * Wraps a PLACEFORMATLOOKUP so that its five fields are read and written through ModelWrapper by
 * literal string keys, each with a read-only original value and a change flag. PlaceFormatsModelVM
 * creates one of these for each element of its model's PlaceFormats list.
 */
using System;

using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class PLACEFORMATLOOKUPVM : ModelWrapper<PLACEFORMATLOOKUP>
	{
		#region Constructors

		public PLACEFORMATLOOKUPVM(PLACEFORMATLOOKUP model) : base(model) { }

		#endregion Constructors

		#region Properties

		public long ID
		{
			get { return this.GetValue<long>("ID"); }
			set { this.SetValue<long>(value, "ID"); }
		}

		public long IDOriginalValue
		{
			get { return this.GetOriginalValue<long>("ID"); }
		}

		public bool IDIsChanged
		{
			get { return GetIsChanged("ID"); }
		}
		/// <summary>
		/// PLACEFORMATCODE is a plain long here, whereas PLACEFORMATINFOTYPELINKVM stores its code
		/// as long?. Matching a lookup row to a link therefore needs null handling on the link
		/// side.
		/// </summary>
		public long PLACEFORMATCODE
		{
			get { return this.GetValue<long>("PLACEFORMATCODE"); }
			set { this.SetValue<long>(value, "PLACEFORMATCODE"); }
		}

		public long PLACEFORMATCODEOriginalValue
		{
			get { return this.GetOriginalValue<long>("PLACEFORMATCODE"); }
		}

		public bool PLACEFORMATCODEIsChanged
		{
			get { return GetIsChanged("PLACEFORMATCODE"); }
		}
		public string FORMATNAME
		{
			get { return this.GetValue<string>("FORMATNAME"); }
			set { this.SetValue<string>(value, "FORMATNAME"); }
		}

		public string FORMATNAMEOriginalValue
		{
			get { return this.GetOriginalValue<string>("FORMATNAME"); }
		}

		public bool FORMATNAMEIsChanged
		{
			get { return GetIsChanged("FORMATNAME"); }
		}
		/// <summary>
		/// USERDEFINED is a non-nullable bool, so every lookup row reads as either user defined or
		/// not, never as unknown.
		/// </summary>
		public bool USERDEFINED
		{
			get { return this.GetValue<bool>("USERDEFINED"); }
			set { this.SetValue<bool>(value, "USERDEFINED"); }
		}

		public bool USERDEFINEDOriginalValue
		{
			get { return this.GetOriginalValue<bool>("USERDEFINED"); }
		}

		public bool USERDEFINEDIsChanged
		{
			get { return GetIsChanged("USERDEFINED"); }
		}
		/// <summary>
		/// Only an update date is wrapped here. Unlike OWNERMEDIALINKVM and
		/// RESEARCHERPROJECTLINKVM, there are no created-date or by-id members.
		/// </summary>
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
