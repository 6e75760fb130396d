/*
 * Wraps a DOCUMENTPLACEPARTLINK model in ModelWrapper so that its fields can be read, set and
 * checked for changes through string-keyed base calls. Each field has a live property, an
 * ...OriginalValue reader and an ...IsChanged flag that share one key. The constructor only
 * forwards the model to the base.
 */
using Fenvalix.Models;
using Fenvalix.Common;

namespace Fenvalix.DataService.Wrappers
{
	public class DOCUMENTPLACEPARTLINKVM : ModelWrapper<DOCUMENTPLACEPARTLINK>
	{
		public DOCUMENTPLACEPARTLINKVM(DOCUMENTPLACEPARTLINK model) : base(model)
		{
		}

				public long ID
				{
					get { return GetValue<long>("ID"); }
					set { SetValue(value, "ID"); }
				}

				public long IDOriginalValue
				{
					get { return GetOriginalValue<long>("ID"); }
				}

				public bool IDIsChanged
				{
					get { return GetIsChanged("ID"); }
				}
				/// <summary>
				/// DOCUMENTID, PLACEPARTID and LEVELAPPLIED are nullable, so either end of the link
				/// may be left null; only ID and INFODESCCODE are plain long.
				/// </summary>
				public long? DOCUMENTID
				{
					get { return GetValue<long?>("DOCUMENTID"); }
					set { SetValue(value, "DOCUMENTID"); }
				}

				public long? DOCUMENTIDOriginalValue
				{
					get { return GetOriginalValue<long?>("DOCUMENTID"); }
				}

				public bool DOCUMENTIDIsChanged
				{
					get { return GetIsChanged("DOCUMENTID"); }
				}
				public long? PLACEPARTID
				{
					get { return GetValue<long?>("PLACEPARTID"); }
					set { SetValue(value, "PLACEPARTID"); }
				}

				public long? PLACEPARTIDOriginalValue
				{
					get { return GetOriginalValue<long?>("PLACEPARTID"); }
				}

				public bool PLACEPARTIDIsChanged
				{
					get { return GetIsChanged("PLACEPARTID"); }
				}
				public long? LEVELAPPLIED
				{
					get { return GetValue<long?>("LEVELAPPLIED"); }
					set { SetValue(value, "LEVELAPPLIED"); }
				}

				public long? LEVELAPPLIEDOriginalValue
				{
					get { return GetOriginalValue<long?>("LEVELAPPLIED"); }
				}

				public bool LEVELAPPLIEDIsChanged
				{
					get { return GetIsChanged("LEVELAPPLIED"); }
				}
				public long INFODESCCODE
				{
					get { return GetValue<long>("INFODESCCODE"); }
					set { SetValue(value, "INFODESCCODE"); }
				}

				public long INFODESCCODEOriginalValue
				{
					get { return GetOriginalValue<long>("INFODESCCODE"); }
				}

				public bool INFODESCCODEIsChanged
				{
					get { return GetIsChanged("INFODESCCODE"); }
				}
				/// <summary>
				/// ISDETAIL is a short here, not a bool, so callers set a number; GetValue,
				/// SetValue and GetOriginalValue all use short for this key.
				/// </summary>
				public short ISDETAIL
				{
					get { return GetValue<short>("ISDETAIL"); }
					set { SetValue(value, "ISDETAIL"); }
				}

				public short ISDETAILOriginalValue
				{
					get { return GetOriginalValue<short>("ISDETAIL"); }
				}

				public bool ISDETAILIsChanged
				{
					get { return GetIsChanged("ISDETAIL"); }
				}
	}
}
