/*
 * Exposes the fields of a DOCUMENTDETAILSCONTENT model as properties of a ModelWrapper. Each field
 * appears as a triple: a get/set property that reads through GetValue and writes through SetValue,
 * a read-only ...OriginalValue property backed by GetOriginalValue, and a read-only ...IsChanged
 * flag backed by GetIsChanged. All three members of a triple pass the same explicit string key to
 * the base class, and that key, not the C# property name, is what ties them together. Beyond these
 * forwarding calls the class holds no logic or state of its own.
 */
using Fenvalix.Models;
using Fenvalix.Common;

namespace Fenvalix.DataService.Wrappers
{
	/// <summary>
	/// Derives from ModelWrapper&lt;DOCUMENTDETAILSCONTENT&gt;, which supplies the keyed accessors
	/// used below; the generic argument fixes which model type the constructor accepts.
	/// </summary>
	public class DOCUMENTDETAILSCONTENTVM : ModelWrapper<DOCUMENTDETAILSCONTENT>
	{
		/// <summary>
		/// Hands the model straight to the base constructor and adds no setup of its own, since
		/// this class declares no nested wrappers or collections, unlike DocumentSubjectModelVM.
		/// </summary>
		public DOCUMENTDETAILSCONTENTVM(DOCUMENTDETAILSCONTENT model) : base(model)
		{
		}

				/// <summary>
				/// Read and written as a long; the same "CONTENTID" key feeds the two companion
				/// properties after it, so changing the key in one place but not the others would
				/// separate the live value from its original value and change flag.
				/// </summary>
				public long CONTENTID
				{
					get { return GetValue<long>("CONTENTID"); }
					set { SetValue(value, "CONTENTID"); }
				}

				/// <summary>
				/// Has no setter; it only reports what GetOriginalValue returns for the same key,
				/// for comparison with the live CONTENTID.
				/// </summary>
				public long CONTENTIDOriginalValue
				{
					get { return GetOriginalValue<long>("CONTENTID"); }
				}

				/// <summary>
				/// Returns whatever GetIsChanged reports for the key; the flag is not stored in
				/// this wrapper, so there is nothing here to reset.
				/// </summary>
				public bool CONTENTIDIsChanged
				{
					get { return GetIsChanged("CONTENTID"); }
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
				public long INFOTYPECODE
				{
					get { return GetValue<long>("INFOTYPECODE"); }
					set { SetValue(value, "INFOTYPECODE"); }
				}

				public long INFOTYPECODEOriginalValue
				{
					get { return GetOriginalValue<long>("INFOTYPECODE"); }
				}

				public bool INFOTYPECODEIsChanged
				{
					get { return GetIsChanged("INFOTYPECODE"); }
				}
				/// <summary>
				/// Nullable long, so GetValue and GetOriginalValue are asked for long? and null is
				/// a legal value to set; the plain long fields above cannot hold null.
				/// </summary>
				public long? SUBJECTDOCUMENTID
				{
					get { return GetValue<long?>("SUBJECTDOCUMENTID"); }
					set { SetValue(value, "SUBJECTDOCUMENTID"); }
				}

				public long? SUBJECTDOCUMENTIDOriginalValue
				{
					get { return GetOriginalValue<long?>("SUBJECTDOCUMENTID"); }
				}

				public bool SUBJECTDOCUMENTIDIsChanged
				{
					get { return GetIsChanged("SUBJECTDOCUMENTID"); }
				}
				/// <summary>
				/// String fields pass the reference through as is; this wrapper neither rejects
				/// null nor trims or checks the text.
				/// </summary>
				public string VALUE
				{
					get { return GetValue<string>("VALUE"); }
					set { SetValue(value, "VALUE"); }
				}

				public string VALUEOriginalValue
				{
					get { return GetOriginalValue<string>("VALUE"); }
				}

				public bool VALUEIsChanged
				{
					get { return GetIsChanged("VALUE"); }
				}
				public string SORTVALUE
				{
					get { return GetValue<string>("SORTVALUE"); }
					set { SetValue(value, "SORTVALUE"); }
				}

				public string SORTVALUEOriginalValue
				{
					get { return GetOriginalValue<string>("SORTVALUE"); }
				}

				public bool SORTVALUEIsChanged
				{
					get { return GetIsChanged("SORTVALUE"); }
				}
				/// <summary>
				/// PRIMARYCLASSIFICATION is the only int field in this wrapper, and its type
				/// argument is int in both GetValue and GetOriginalValue.
				/// </summary>
				public int PRIMARYCLASSIFICATION
				{
					get { return GetValue<int>("PRIMARYCLASSIFICATION"); }
					set { SetValue(value, "PRIMARYCLASSIFICATION"); }
				}

				public int PRIMARYCLASSIFICATIONOriginalValue
				{
					get { return GetOriginalValue<int>("PRIMARYCLASSIFICATION"); }
				}

				public bool PRIMARYCLASSIFICATIONIsChanged
				{
					get { return GetIsChanged("PRIMARYCLASSIFICATION"); }
				}
				public long SUBJECTTYPE
				{
					get { return GetValue<long>("SUBJECTTYPE"); }
					set { SetValue(value, "SUBJECTTYPE"); }
				}

				public long SUBJECTTYPEOriginalValue
				{
					get { return GetOriginalValue<long>("SUBJECTTYPE"); }
				}

				public bool SUBJECTTYPEIsChanged
				{
					get { return GetIsChanged("SUBJECTTYPE"); }
				}
				/// <summary>
				/// Bool fields such as ISDETAIL are read and set as bool here, while
				/// DOCUMENTPLACEPARTLINKVM declares its own ISDETAIL as short, so the two wrappers
				/// do not share a type for that field.
				/// </summary>
				public bool ISDETAIL
				{
					get { return GetValue<bool>("ISDETAIL"); }
					set { SetValue(value, "ISDETAIL"); }
				}

				public bool ISDETAILOriginalValue
				{
					get { return GetOriginalValue<bool>("ISDETAIL"); }
				}

				public bool ISDETAILIsChanged
				{
					get { return GetIsChanged("ISDETAIL"); }
				}
				public bool INPLACESUMMARY
				{
					get { return GetValue<bool>("INPLACESUMMARY"); }
					set { SetValue(value, "INPLACESUMMARY"); }
				}

				public bool INPLACESUMMARYOriginalValue
				{
					get { return GetOriginalValue<bool>("INPLACESUMMARY"); }
				}

				public bool INPLACESUMMARYIsChanged
				{
					get { return GetIsChanged("INPLACESUMMARY"); }
				}
				/// <summary>
				/// GetValue is asked for EInfoValueType directly, so callers get the enum value
				/// rather than its underlying number.
				/// </summary>
				public EInfoValueType VALUETYPE
				{
					get { return GetValue<EInfoValueType>("VALUETYPE"); }
					set { SetValue(value, "VALUETYPE"); }
				}

				public EInfoValueType VALUETYPEOriginalValue
				{
					get { return GetOriginalValue<EInfoValueType>("VALUETYPE"); }
				}

				public bool VALUETYPEIsChanged
				{
					get { return GetIsChanged("VALUETYPE"); }
				}
				public EInfoControlType CONTROLTYPE
				{
					get { return GetValue<EInfoControlType>("CONTROLTYPE"); }
					set { SetValue(value, "CONTROLTYPE"); }
				}

				public EInfoControlType CONTROLTYPEOriginalValue
				{
					get { return GetOriginalValue<EInfoControlType>("CONTROLTYPE"); }
				}

				public bool CONTROLTYPEIsChanged
				{
					get { return GetIsChanged("CONTROLTYPE"); }
				}
				public bool ISPLACETYPE
				{
					get { return GetValue<bool>("ISPLACETYPE"); }
					set { SetValue(value, "ISPLACETYPE"); }
				}

				public bool ISPLACETYPEOriginalValue
				{
					get { return GetOriginalValue<bool>("ISPLACETYPE"); }
				}

				public bool ISPLACETYPEIsChanged
				{
					get { return GetIsChanged("ISPLACETYPE"); }
				}
				public bool ISSOURCEDETAIL
				{
					get { return GetValue<bool>("ISSOURCEDETAIL"); }
					set { SetValue(value, "ISSOURCEDETAIL"); }
				}

				public bool ISSOURCEDETAILOriginalValue
				{
					get { return GetOriginalValue<bool>("ISSOURCEDETAIL"); }
				}

				public bool ISSOURCEDETAILIsChanged
				{
					get { return GetIsChanged("ISSOURCEDETAIL"); }
				}
				public bool ISSOURCEFIELD
				{
					get { return GetValue<bool>("ISSOURCEFIELD"); }
					set { SetValue(value, "ISSOURCEFIELD"); }
				}

				public bool ISSOURCEFIELDOriginalValue
				{
					get { return GetOriginalValue<bool>("ISSOURCEFIELD"); }
				}

				public bool ISSOURCEFIELDIsChanged
				{
					get { return GetIsChanged("ISSOURCEFIELD"); }
				}
				public bool SORTABLE
				{
					get { return GetValue<bool>("SORTABLE"); }
					set { SetValue(value, "SORTABLE"); }
				}

				public bool SORTABLEOriginalValue
				{
					get { return GetOriginalValue<bool>("SORTABLE"); }
				}

				public bool SORTABLEIsChanged
				{
					get { return GetIsChanged("SORTABLE"); }
				}
				/// <summary>
				/// ESortType is read as an enum in the same way; SORTABLE and SORTTYPE are set
				/// independently, and nothing here keeps them consistent with each other.
				/// </summary>
				public ESortType SORTTYPE
				{
					get { return GetValue<ESortType>("SORTTYPE"); }
					set { SetValue(value, "SORTTYPE"); }
				}

				public ESortType SORTTYPEOriginalValue
				{
					get { return GetOriginalValue<ESortType>("SORTTYPE"); }
				}

				public bool SORTTYPEIsChanged
				{
					get { return GetIsChanged("SORTTYPE"); }
				}
				/// <summary>
				/// LOOKUPID is one of the three nullable long fields, along with SUBJECTDOCUMENTID
				/// and ROLECODE, so it may be set to null.
				/// </summary>
				public long? LOOKUPID
				{
					get { return GetValue<long?>("LOOKUPID"); }
					set { SetValue(value, "LOOKUPID"); }
				}

				public long? LOOKUPIDOriginalValue
				{
					get { return GetOriginalValue<long?>("LOOKUPID"); }
				}

				public bool LOOKUPIDIsChanged
				{
					get { return GetIsChanged("LOOKUPID"); }
				}
				public long TABLENAMEID
				{
					get { return GetValue<long>("TABLENAMEID"); }
					set { SetValue(value, "TABLENAMEID"); }
				}

				public long TABLENAMEIDOriginalValue
				{
					get { return GetOriginalValue<long>("TABLENAMEID"); }
				}

				public bool TABLENAMEIDIsChanged
				{
					get { return GetIsChanged("TABLENAMEID"); }
				}
				public bool ISCONTENT
				{
					get { return GetValue<bool>("ISCONTENT"); }
					set { SetValue(value, "ISCONTENT"); }
				}

				public bool ISCONTENTOriginalValue
				{
					get { return GetOriginalValue<bool>("ISCONTENT"); }
				}

				public bool ISCONTENTIsChanged
				{
					get { return GetIsChanged("ISCONTENT"); }
				}
				public long? ROLECODE
				{
					get { return GetValue<long?>("ROLECODE"); }
					set { SetValue(value, "ROLECODE"); }
				}

				public long? ROLECODEOriginalValue
				{
					get { return GetOriginalValue<long?>("ROLECODE"); }
				}

				public bool ROLECODEIsChanged
				{
					get { return GetIsChanged("ROLECODE"); }
				}
				/// <summary>
				/// VALUESTRING is kept under its own key, apart from VALUE and SORTVALUE; setting
				/// any one of these string fields leaves the other two unchanged.
				/// </summary>
				public string VALUESTRING
				{
					get { return GetValue<string>("VALUESTRING"); }
					set { SetValue(value, "VALUESTRING"); }
				}

				public string VALUESTRINGOriginalValue
				{
					get { return GetOriginalValue<string>("VALUESTRING"); }
				}

				public bool VALUESTRINGIsChanged
				{
					get { return GetIsChanged("VALUESTRING"); }
				}
	}
}
