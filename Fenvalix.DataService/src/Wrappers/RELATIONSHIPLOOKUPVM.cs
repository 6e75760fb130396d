/*
 * Wraps a RELATIONSHIPLOOKUP so that its four fields (an id, a relationship code, a description
 * and a standard flag) are read and written through ModelWrapper by literal string keys. Each
 * field also has a read-only original value and a change flag under the same key.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class RELATIONSHIPLOOKUPVM : ModelWrapper<RELATIONSHIPLOOKUP>
	{
		#region Constructors

		public RELATIONSHIPLOOKUPVM(RELATIONSHIPLOOKUP model) : base(model) { }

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
		/// ID and RELATIONSHIPCODE are separate non-nullable longs, and the wrapper does not check
		/// that either one is unique.
		/// </summary>
		public long RELATIONSHIPCODE
		{
			get { return this.GetValue<long>("RELATIONSHIPCODE"); }
			set { this.SetValue<long>(value, "RELATIONSHIPCODE"); }
		}

		public long RELATIONSHIPCODEOriginalValue
		{
			get { return this.GetOriginalValue<long>("RELATIONSHIPCODE"); }
		}

		public bool RELATIONSHIPCODEIsChanged
		{
			get { return GetIsChanged("RELATIONSHIPCODE"); }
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
		/// STANDARD is a non-nullable bool. As with every member here, its setter forwards straight
		/// to SetValue with no rule of its own.
		/// </summary>
		public bool STANDARD
		{
			get { return this.GetValue<bool>("STANDARD"); }
			set { this.SetValue<bool>(value, "STANDARD"); }
		}

		public bool STANDARDOriginalValue
		{
			get { return this.GetOriginalValue<bool>("STANDARD"); }
		}

		public bool STANDARDIsChanged
		{
			get { return GetIsChanged("STANDARD"); }
		}

		#endregion Properties
	}
}
