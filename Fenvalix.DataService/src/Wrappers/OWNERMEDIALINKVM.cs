/*
 * Wraps an OWNERMEDIALINK so that its eleven fields are read and written through ModelWrapper's
 * string-keyed GetValue and SetValue. Each field also has a read-only original value from
 * GetOriginalValue and a change flag from GetIsChanged. Every member passes a literal key equal to
 * the field's name, and the class declares no fields of its own. System is imported only for the
 * DateTime? audit dates.
 */
using System;

using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class OWNERMEDIALINKVM : ModelWrapper<OWNERMEDIALINK>
	{
		#region Constructors

		public OWNERMEDIALINKVM(OWNERMEDIALINK model) : base(model) { }

		#endregion Constructors

		#region Properties

		/// <summary>
		/// LINKID is a plain long and cannot hold null, unlike ATTACHID and MEDIAID below.
		/// </summary>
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
		/// Because this is long?, the attachment reference may be empty, and callers must check
		/// HasValue before using the number.
		/// </summary>
		public long? ATTACHID
		{
			get { return this.GetValue<long?>("ATTACHID"); }
			set { this.SetValue<long?>(value, "ATTACHID"); }
		}

		public long? ATTACHIDOriginalValue
		{
			get { return this.GetOriginalValue<long?>("ATTACHID"); }
		}

		public bool ATTACHIDIsChanged
		{
			get { return GetIsChanged("ATTACHID"); }
		}
		/// <summary>
		/// MEDIAID is also nullable, so a link may have neither, either or both of ATTACHID and
		/// MEDIAID set. Nothing in this wrapper enforces any particular combination.
		/// </summary>
		public long? MEDIAID
		{
			get { return this.GetValue<long?>("MEDIAID"); }
			set { this.SetValue<long?>(value, "MEDIAID"); }
		}

		public long? MEDIAIDOriginalValue
		{
			get { return this.GetOriginalValue<long?>("MEDIAID"); }
		}

		public bool MEDIAIDIsChanged
		{
			get { return GetIsChanged("MEDIAID"); }
		}
		/// <summary>
		/// SEQUENCENO and ATTACHTYPE are non-nullable longs. The wrapper places no range, ordering
		/// or uniqueness rule on them.
		/// </summary>
		public long SEQUENCENO
		{
			get { return this.GetValue<long>("SEQUENCENO"); }
			set { this.SetValue<long>(value, "SEQUENCENO"); }
		}

		public long SEQUENCENOOriginalValue
		{
			get { return this.GetOriginalValue<long>("SEQUENCENO"); }
		}

		public bool SEQUENCENOIsChanged
		{
			get { return GetIsChanged("SEQUENCENO"); }
		}
		public long ATTACHTYPE
		{
			get { return this.GetValue<long>("ATTACHTYPE"); }
			set { this.SetValue<long>(value, "ATTACHTYPE"); }
		}

		public long ATTACHTYPEOriginalValue
		{
			get { return this.GetOriginalValue<long>("ATTACHTYPE"); }
		}

		public bool ATTACHTYPEIsChanged
		{
			get { return GetIsChanged("ATTACHTYPE"); }
		}
		public string DESCRIPTION
		{
			get { return this.GetValue<string>("DESCRIPTION"); }
			set { this.SetValue<string>(value, "DESCRIPTION"); }
		}

		public string DESCRIPTIONOriginalValue
		{
			get { return this.GetOriginalValue<string>("DESCRIPTION"); }
		}

		public bool DESCRIPTIONIsChanged
		{
			get { return GetIsChanged("DESCRIPTION"); }
		}
		/// <summary>
		/// This is a bool rather than a bool?, so the flag always reads as true or false, never as
		/// unset.
		/// </summary>
		public bool USESYSTEMVIEWER
		{
			get { return this.GetValue<bool>("USESYSTEMVIEWER"); }
			set { this.SetValue<bool>(value, "USESYSTEMVIEWER"); }
		}

		public bool USESYSTEMVIEWEROriginalValue
		{
			get { return this.GetOriginalValue<bool>("USESYSTEMVIEWER"); }
		}

		public bool USESYSTEMVIEWERIsChanged
		{
			get { return GetIsChanged("USESYSTEMVIEWER"); }
		}
		/// <summary>
		/// The four audit members (CREATEDBYID, CREATEDDATE, UPDATEDBYID and UPDATEDDATE) are all
		/// nullable and have public setters. This wrapper never fills them in itself, so the caller
		/// has to set them.
		/// </summary>
		public long? CREATEDBYID
		{
			get { return this.GetValue<long?>("CREATEDBYID"); }
			set { this.SetValue<long?>(value, "CREATEDBYID"); }
		}

		public long? CREATEDBYIDOriginalValue
		{
			get { return this.GetOriginalValue<long?>("CREATEDBYID"); }
		}

		public bool CREATEDBYIDIsChanged
		{
			get { return GetIsChanged("CREATEDBYID"); }
		}
		/// <summary>
		/// The DateTime? is stored exactly as given; no time zone conversion or rounding happens
		/// here.
		/// </summary>
		public DateTime? CREATEDDATE
		{
			get { return this.GetValue<DateTime?>("CREATEDDATE"); }
			set { this.SetValue<DateTime?>(value, "CREATEDDATE"); }
		}

		public DateTime? CREATEDDATEOriginalValue
		{
			get { return this.GetOriginalValue<DateTime?>("CREATEDDATE"); }
		}

		public bool CREATEDDATEIsChanged
		{
			get { return GetIsChanged("CREATEDDATE"); }
		}
		public long? UPDATEDBYID
		{
			get { return this.GetValue<long?>("UPDATEDBYID"); }
			set { this.SetValue<long?>(value, "UPDATEDBYID"); }
		}

		public long? UPDATEDBYIDOriginalValue
		{
			get { return this.GetOriginalValue<long?>("UPDATEDBYID"); }
		}

		public bool UPDATEDBYIDIsChanged
		{
			get { return GetIsChanged("UPDATEDBYID"); }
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
