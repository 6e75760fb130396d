/*
 * Wraps a RESEARCHERPROJECTLINK, which holds a researcher id, a project id, a role code and a
 * permissions string, plus created and updated audit fields. All nine fields go through
 * ModelWrapper's string-keyed GetValue and SetValue, and each has a read-only original value and a
 * change flag under the same key. The class declares no fields of its own; System is imported for
 * the DateTime? members.
 */
using System;

using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class RESEARCHERPROJECTLINKVM : ModelWrapper<RESEARCHERPROJECTLINK>
	{
		#region Constructors

		public RESEARCHERPROJECTLINKVM(RESEARCHERPROJECTLINK model) : base(model) { }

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
		/// RESEARCHERID and PROJECTID are both nullable, so a link may be held with either side
		/// still unset; nothing in this wrapper requires both.
		/// </summary>
		public long? RESEARCHERID
		{
			get { return this.GetValue<long?>("RESEARCHERID"); }
			set { this.SetValue<long?>(value, "RESEARCHERID"); }
		}

		public long? RESEARCHERIDOriginalValue
		{
			get { return this.GetOriginalValue<long?>("RESEARCHERID"); }
		}

		public bool RESEARCHERIDIsChanged
		{
			get { return GetIsChanged("RESEARCHERID"); }
		}
		public long? PROJECTID
		{
			get { return this.GetValue<long?>("PROJECTID"); }
			set { this.SetValue<long?>(value, "PROJECTID"); }
		}

		public long? PROJECTIDOriginalValue
		{
			get { return this.GetOriginalValue<long?>("PROJECTID"); }
		}

		public bool PROJECTIDIsChanged
		{
			get { return GetIsChanged("PROJECTID"); }
		}
		/// <summary>
		/// The role code is an optional long, and this wrapper does not map it to any role.
		/// </summary>
		public long? PROJECTROLECODE
		{
			get { return this.GetValue<long?>("PROJECTROLECODE"); }
			set { this.SetValue<long?>(value, "PROJECTROLECODE"); }
		}

		public long? PROJECTROLECODEOriginalValue
		{
			get { return this.GetOriginalValue<long?>("PROJECTROLECODE"); }
		}

		public bool PROJECTROLECODEIsChanged
		{
			get { return GetIsChanged("PROJECTROLECODE"); }
		}
		/// <summary>
		/// PERMISSIONS is a raw string, and the wrapper neither parses nor checks its format.
		/// </summary>
		public string PERMISSIONS
		{
			get { return this.GetValue<string>("PERMISSIONS"); }
			set { this.SetValue<string>(value, "PERMISSIONS"); }
		}

		public string PERMISSIONSOriginalValue
		{
			get { return this.GetOriginalValue<string>("PERMISSIONS"); }
		}

		public bool PERMISSIONSIsChanged
		{
			get { return GetIsChanged("PERMISSIONS"); }
		}
		/// <summary>
		/// The audit members have public setters and are not filled in by the wrapper, so the
		/// caller must set the created and updated values.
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
		/// <summary>
		/// UPDATEDBYID and UPDATEDDATE are independent nullable values, so setting one does not set
		/// the other.
		/// </summary>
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
