/*
 * Wraps a PLACEPART with three fields: an id, a name and an optional info type code. Each is read
 * and written through ModelWrapper by a literal string key, with a read-only original value and a
 * change flag beside it.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class PLACEPARTVM : ModelWrapper<PLACEPART>
	{
		#region Constructors

		public PLACEPARTVM(PLACEPART model) : base(model) { }

		#endregion Constructors

		#region Properties

		public long PLACEPARTID
		{
			get { return this.GetValue<long>("PLACEPARTID"); }
			set { this.SetValue<long>(value, "PLACEPARTID"); }
		}

		public long PLACEPARTIDOriginalValue
		{
			get { return this.GetOriginalValue<long>("PLACEPARTID"); }
		}

		public bool PLACEPARTIDIsChanged
		{
			get { return GetIsChanged("PLACEPARTID"); }
		}
		/// <summary>
		/// The name is passed through as given, with no trimming or empty-string check here.
		/// </summary>
		public string PLACENAME
		{
			get { return this.GetValue<string>("PLACENAME"); }
			set { this.SetValue<string>(value, "PLACENAME"); }
		}

		public string PLACENAMEOriginalValue
		{
			get { return this.GetOriginalValue<string>("PLACENAME"); }
		}

		public bool PLACENAMEIsChanged
		{
			get { return GetIsChanged("PLACENAME"); }
		}
		/// <summary>
		/// INFOTYPECODE is nullable, so a place part may carry no info type. Its type, long?,
		/// matches INFOTYPECODE on PLACEFORMATINFOTYPELINKVM.
		/// </summary>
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

		#endregion Properties
	}
}
