/*
 * Wraps a Fenvalix.Models.FieldModel as a view-model object for a field or column header, built on
 * ModelWrapper. Almost every model property is exposed as a trio of members: the current value
 * through GetValue, the value read through GetOriginalValue, and a changed flag through
 * GetIsChanged, all keyed by the same string. A handful of plain auto-properties hold extra state
 * that bypasses those keyed calls. ChildItems and Parent let instances form a tree.
 * HEADERCELLFORMAT is wrapped separately as a HeaderCellFormatVM in InitializeComplexProperties
 * and handed back to the base through RegisterComplex.
 */
using System;


namespace Fenvalix.DataService.Wrappers
{
	/// <summary>
	/// The generic argument ties the base wrapper to FieldModel, and the same FieldModel type is
	/// what the constructor and InitializeComplexProperties receive.
	/// </summary>
	public class FieldModelVM : ModelWrapper<Fenvalix.Models.FieldModel>
	{		
		/// <summary>
		/// These eight auto-properties, from RoleStr to ExtendedHeight, are stored only on this
		/// object and never pass through GetValue or SetValue, so they have no OriginalValue or
		/// IsChanged companion and their setters raise no change notification. A change to them is
		/// therefore invisible to anything that inspects the keyed members.
		/// </summary>
		public string RoleStr { get; set; }
		public bool HasPlaceSummary { get; set; }
		public bool ConsumedByPlaceSummary { get; set; }
		public bool IsHeaderBand { get; set; }
		public Guid FieldID { get; set; }
		public double Height { get; set; }
		public bool AllowChildOverlay { get; set; }
		public double ExtendedHeight { get; set; }

    /// <summary>
    /// Initialised to an empty collection, so a fresh instance can be iterated and added to without
    /// a null check unless a caller later assigns null through the setter.
    /// </summary>
    private System.Collections.ObjectModel.ObservableCollection<FieldModelVM> _childItems = new System.Collections.ObjectModel.ObservableCollection<FieldModelVM>();

    /// <summary>
    /// Observable collection of child FieldModelVM items.
    /// </summary>
    public System.Collections.ObjectModel.ObservableCollection<FieldModelVM> ChildItems
    {
        get { return _childItems; }
        // Assigning replaces the collection instance itself rather than its contents. Handlers
        // attached to CollectionChanged on the old instance stay on that instance and do not see
        // changes to the new one, and a null assignment makes the getter return null.
        set { _childItems = value; }
    }


    /// <summary>
    /// Reference to the parent FieldModelVM item.
    /// </summary>
    public FieldModelVM Parent { get; set; }

		/// <summary>
		/// Gives a display text built from the header label and the header kind, for example in a
		/// list that shows the wrapper directly.
		/// </summary>
		public override string ToString() 
		{ 
			// A null HEADERLABEL is replaced by an empty string, and the two parts are joined with
			// two spaces. With HEADERLABEL "Date" and IsHeaderBand false the result is "Date
			// ColumnHeader"; with a null label and IsHeaderBand true it is "  HeaderBand".
			return (HEADERLABEL ?? string.Empty) + "  " + (this.IsHeaderBand ? "HeaderBand" : "ColumnHeader"); 
		}

      /// <summary>
      /// The model goes straight to the base constructor, and this constructor adds no logic of its
      /// own.
      /// </summary>
      public FieldModelVM(Fenvalix.Models.FieldModel model)
        : base(model)
      {
      }

		/// <summary>
		/// Sets the pattern every keyed property below follows. The getter and setter pass the
		/// value and the key to GetValue and SetValue, and the OriginalValue and IsChanged members
		/// pass the same key to their base methods. The string literal is the only link between the
		/// three members and the stored value, so renaming a property must not change the key
		/// unless all three literals change together.
		/// </summary>
		public bool IsRepeatingField
		{
			get { return GetValue<bool>("IsRepeatingField"); }
			set { SetValue(value, "IsRepeatingField"); }
		}
		/// <summary>
		/// Read-only by design: it reports the original value held for the "IsRepeatingField" key,
		/// and a new value goes only through the IsRepeatingField setter.
		/// </summary>
		public bool IsRepeatingFieldOriginalValue
		{
			get { return GetOriginalValue<bool>("IsRepeatingField"); }
		}
		/// <summary>
		/// Read-only flag for the same key. Whether it compares values or tracks writes is decided
		/// by GetIsChanged, not here.
		/// </summary>
		public bool IsRepeatingFieldIsChanged
		{
			get { return GetIsChanged("IsRepeatingField"); }
		}

/// <summary>
/// The type argument on each Get call must match the property's declared type. Here long is used on
/// both GetValue and GetOriginalValue so the same stored value is read the same way in both.
/// </summary>
public long DESCID
{
get { return GetValue<long>("DESCID"); }
set { SetValue(value, "DESCID"); }
}
public long DESCIDOriginalValue
{
get { return GetOriginalValue<long>("DESCID"); }
}
public bool DESCIDIsChanged
{
get { return GetIsChanged("DESCID"); }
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

public long TEMPLATECODE
{
get { return GetValue<long>("TEMPLATECODE"); }
set { SetValue(value, "TEMPLATECODE"); }
}
public long TEMPLATECODEOriginalValue
{
get { return GetOriginalValue<long>("TEMPLATECODE"); }
}
public bool TEMPLATECODEIsChanged
{
get { return GetIsChanged("TEMPLATECODE"); }
}

/// <summary>
/// String-valued keys such as this one may yield null. ToString handles that only for HEADERLABEL,
/// so other string members need their own null checks where they are concatenated.
/// </summary>
public string HEADERFORMAT
{
get { return GetValue<string>("HEADERFORMAT"); }
set { SetValue(value, "HEADERFORMAT"); }
}
public string HEADERFORMATOriginalValue
{
get { return GetOriginalValue<string>("HEADERFORMAT"); }
}
public bool HEADERFORMATIsChanged
{
get { return GetIsChanged("HEADERFORMAT"); }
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

public string HEADERLABEL
{
get { return GetValue<string>("HEADERLABEL"); }
set { SetValue(value, "HEADERLABEL"); }
}
public string HEADERLABELOriginalValue
{
get { return GetOriginalValue<string>("HEADERLABEL"); }
}
public bool HEADERLABELIsChanged
{
get { return GetIsChanged("HEADERLABEL"); }
}

/// <summary>
/// One of the few keyed properties with a nullable value type. Null can be stored and read back
/// here, unlike the plain long keys above.
/// </summary>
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
/// The sizes LABELWIDTH, CONTROLHEIGHT and CONTROLWIDTH are double, while XPOSITION and YPOSITION
/// below are int. Code combining size and position has to convert between them explicitly.
/// </summary>
public double LABELWIDTH
{
get { return GetValue<double>("LABELWIDTH"); }
set { SetValue(value, "LABELWIDTH"); }
}
public double LABELWIDTHOriginalValue
{
get { return GetOriginalValue<double>("LABELWIDTH"); }
}
public bool LABELWIDTHIsChanged
{
get { return GetIsChanged("LABELWIDTH"); }
}

public double CONTROLHEIGHT
{
get { return GetValue<double>("CONTROLHEIGHT"); }
set { SetValue(value, "CONTROLHEIGHT"); }
}
public double CONTROLHEIGHTOriginalValue
{
get { return GetOriginalValue<double>("CONTROLHEIGHT"); }
}
public bool CONTROLHEIGHTIsChanged
{
get { return GetIsChanged("CONTROLHEIGHT"); }
}

public double CONTROLWIDTH
{
get { return GetValue<double>("CONTROLWIDTH"); }
set { SetValue(value, "CONTROLWIDTH"); }
}
public double CONTROLWIDTHOriginalValue
{
get { return GetOriginalValue<double>("CONTROLWIDTH"); }
}
public bool CONTROLWIDTHIsChanged
{
get { return GetIsChanged("CONTROLWIDTH"); }
}

/// <summary>
/// Position is an int, so a computed double coordinate has to be cast or rounded before it is
/// assigned here.
/// </summary>
public int XPOSITION
{
get { return GetValue<int>("XPOSITION"); }
set { SetValue(value, "XPOSITION"); }
}
public int XPOSITIONOriginalValue
{
get { return GetOriginalValue<int>("XPOSITION"); }
}
public bool XPOSITIONIsChanged
{
get { return GetIsChanged("XPOSITION"); }
}

public int YPOSITION
{
get { return GetValue<int>("YPOSITION"); }
set { SetValue(value, "YPOSITION"); }
}
public int YPOSITIONOriginalValue
{
get { return GetOriginalValue<int>("YPOSITION"); }
}
public bool YPOSITIONIsChanged
{
get { return GetIsChanged("YPOSITION"); }
}

public string HINT
{
get { return GetValue<string>("HINT"); }
set { SetValue(value, "HINT"); }
}
public string HINTOriginalValue
{
get { return GetOriginalValue<string>("HINT"); }
}
public bool HINTIsChanged
{
get { return GetIsChanged("HINT"); }
}

public int PAGE
{
get { return GetValue<int>("PAGE"); }
set { SetValue(value, "PAGE"); }
}
public int PAGEOriginalValue
{
get { return GetOriginalValue<int>("PAGE"); }
}
public bool PAGEIsChanged
{
get { return GetIsChanged("PAGE"); }
}

public bool REQUIRED
{
get { return GetValue<bool>("REQUIRED"); }
set { SetValue(value, "REQUIRED"); }
}
public bool REQUIREDOriginalValue
{
get { return GetOriginalValue<bool>("REQUIRED"); }
}
public bool REQUIREDIsChanged
{
get { return GetIsChanged("REQUIRED"); }
}

public bool IMPORTANTFIELD
{
get { return GetValue<bool>("IMPORTANTFIELD"); }
set { SetValue(value, "IMPORTANTFIELD"); }
}
public bool IMPORTANTFIELDOriginalValue
{
get { return GetOriginalValue<bool>("IMPORTANTFIELD"); }
}
public bool IMPORTANTFIELDIsChanged
{
get { return GetIsChanged("IMPORTANTFIELD"); }
}

public bool INMAINGRID
{
get { return GetValue<bool>("INMAINGRID"); }
set { SetValue(value, "INMAINGRID"); }
}
public bool INMAINGRIDOriginalValue
{
get { return GetOriginalValue<bool>("INMAINGRID"); }
}
public bool INMAINGRIDIsChanged
{
get { return GetIsChanged("INMAINGRID"); }
}

public bool ISVISIBLE
{
get { return GetValue<bool>("ISVISIBLE"); }
set { SetValue(value, "ISVISIBLE"); }
}
public bool ISVISIBLEOriginalValue
{
get { return GetOriginalValue<bool>("ISVISIBLE"); }
}
public bool ISVISIBLEIsChanged
{
get { return GetIsChanged("ISVISIBLE"); }
}

public bool ALLPAGES
{
get { return GetValue<bool>("ALLPAGES"); }
set { SetValue(value, "ALLPAGES"); }
}
public bool ALLPAGESOriginalValue
{
get { return GetOriginalValue<bool>("ALLPAGES"); }
}
public bool ALLPAGESIsChanged
{
get { return GetIsChanged("ALLPAGES"); }
}

public bool FREEZECOL
{
get { return GetValue<bool>("FREEZECOL"); }
set { SetValue(value, "FREEZECOL"); }
}
public bool FREEZECOLOriginalValue
{
get { return GetOriginalValue<bool>("FREEZECOL"); }
}
public bool FREEZECOLIsChanged
{
get { return GetIsChanged("FREEZECOL"); }
}

public string PRESETVALUE
{
get { return GetValue<string>("PRESETVALUE"); }
set { SetValue(value, "PRESETVALUE"); }
}
public string PRESETVALUEOriginalValue
{
get { return GetOriginalValue<string>("PRESETVALUE"); }
}
public bool PRESETVALUEIsChanged
{
get { return GetIsChanged("PRESETVALUE"); }
}

public long C3FIELDID
{
get { return GetValue<long>("C3FIELDID"); }
set { SetValue(value, "C3FIELDID"); }
}
public long C3FIELDIDOriginalValue
{
get { return GetOriginalValue<long>("C3FIELDID"); }
}
public bool C3FIELDIDIsChanged
{
get { return GetIsChanged("C3FIELDID"); }
}

public string HEADERRTE
{
get { return GetValue<string>("HEADERRTE"); }
set { SetValue(value, "HEADERRTE"); }
}
public string HEADERRTEOriginalValue
{
get { return GetOriginalValue<string>("HEADERRTE"); }
}
public bool HEADERRTEIsChanged
{
get { return GetIsChanged("HEADERRTE"); }
}

public long LANGUAGE
{
get { return GetValue<long>("LANGUAGE"); }
set { SetValue(value, "LANGUAGE"); }
}
public long LANGUAGEOriginalValue
{
get { return GetOriginalValue<long>("LANGUAGE"); }
}
public bool LANGUAGEIsChanged
{
get { return GetIsChanged("LANGUAGE"); }
}

public bool COPYNEXT
{
get { return GetValue<bool>("COPYNEXT"); }
set { SetValue(value, "COPYNEXT"); }
}
public bool COPYNEXTOriginalValue
{
get { return GetOriginalValue<bool>("COPYNEXT"); }
}
public bool COPYNEXTIsChanged
{
get { return GetIsChanged("COPYNEXT"); }
}

public bool INCREMENT
{
get { return GetValue<bool>("INCREMENT"); }
set { SetValue(value, "INCREMENT"); }
}
public bool INCREMENTOriginalValue
{
get { return GetOriginalValue<bool>("INCREMENT"); }
}
public bool INCREMENTIsChanged
{
get { return GetIsChanged("INCREMENT"); }
}

/// <summary>
/// Declared as short, so a value computed as an int needs an explicit cast before assignment, and
/// the type argument to GetValue must stay short to match.
/// </summary>
public short AUTOCAPS
{
get { return GetValue<short>("AUTOCAPS"); }
set { SetValue(value, "AUTOCAPS"); }
}
public short AUTOCAPSOriginalValue
{
get { return GetOriginalValue<short>("AUTOCAPS"); }
}
public bool AUTOCAPSIsChanged
{
get { return GetIsChanged("AUTOCAPS"); }
}

public long C3TABLENAMEID
{
get { return GetValue<long>("C3TABLENAMEID"); }
set { SetValue(value, "C3TABLENAMEID"); }
}
public long C3TABLENAMEIDOriginalValue
{
get { return GetOriginalValue<long>("C3TABLENAMEID"); }
}
public bool C3TABLENAMEIDIsChanged
{
get { return GetIsChanged("C3TABLENAMEID"); }
}

public int COLSORTORDER
{
get { return GetValue<int>("COLSORTORDER"); }
set { SetValue(value, "COLSORTORDER"); }
}
public int COLSORTORDEROriginalValue
{
get { return GetOriginalValue<int>("COLSORTORDER"); }
}
public bool COLSORTORDERIsChanged
{
get { return GetIsChanged("COLSORTORDER"); }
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
/// Nullable date: null is a valid stored value, and callers reading it must handle a missing date.
/// </summary>
public DateTime? UPDATEDDESCDATE
{
get { return GetValue<DateTime?>("UPDATEDDESCDATE"); }
set { SetValue(value, "UPDATEDDESCDATE"); }
}
public DateTime? UPDATEDDESCDATEOriginalValue
{
get { return GetOriginalValue<DateTime?>("UPDATEDDESCDATE"); }
}
public bool UPDATEDDESCDATEIsChanged
{
get { return GetIsChanged("UPDATEDDESCDATE"); }
}

public long ITID
{
get { return GetValue<long>("ITID"); }
set { SetValue(value, "ITID"); }
}
public long ITIDOriginalValue
{
get { return GetOriginalValue<long>("ITID"); }
}
public bool ITIDIsChanged
{
get { return GetIsChanged("ITID"); }
}

public string LABEL
{
get { return GetValue<string>("LABEL"); }
set { SetValue(value, "LABEL"); }
}
public string LABELOriginalValue
{
get { return GetOriginalValue<string>("LABEL"); }
}
public bool LABELIsChanged
{
get { return GetIsChanged("LABEL"); }
}

public string HELPTEXT
{
get { return GetValue<string>("HELPTEXT"); }
set { SetValue(value, "HELPTEXT"); }
}
public string HELPTEXTOriginalValue
{
get { return GetOriginalValue<string>("HELPTEXT"); }
}
public bool HELPTEXTIsChanged
{
get { return GetIsChanged("HELPTEXT"); }
}

public string SAMPLEINPUT
{
get { return GetValue<string>("SAMPLEINPUT"); }
set { SetValue(value, "SAMPLEINPUT"); }
}
public string SAMPLEINPUTOriginalValue
{
get { return GetOriginalValue<string>("SAMPLEINPUT"); }
}
public bool SAMPLEINPUTIsChanged
{
get { return GetIsChanged("SAMPLEINPUT"); }
}

public string VALIDATION
{
get { return GetValue<string>("VALIDATION"); }
set { SetValue(value, "VALIDATION"); }
}
public string VALIDATIONOriginalValue
{
get { return GetOriginalValue<string>("VALIDATION"); }
}
public bool VALIDATIONIsChanged
{
get { return GetIsChanged("VALIDATION"); }
}

/// <summary>
/// Enum-typed keys use the enum type itself as the type argument, so a caller receives a typed
/// value rather than a raw number.
/// </summary>
public Fenvalix.Common.EInfoValueType VALUETYPE
{
get { return GetValue<Fenvalix.Common.EInfoValueType>("VALUETYPE"); }
set { SetValue(value, "VALUETYPE"); }
}
public Fenvalix.Common.EInfoValueType VALUETYPEOriginalValue
{
get { return GetOriginalValue<Fenvalix.Common.EInfoValueType>("VALUETYPE"); }
}
public bool VALUETYPEIsChanged
{
get { return GetIsChanged("VALUETYPE"); }
}

public int MAXTEXTWIDTH
{
get { return GetValue<int>("MAXTEXTWIDTH"); }
set { SetValue(value, "MAXTEXTWIDTH"); }
}
public int MAXTEXTWIDTHOriginalValue
{
get { return GetOriginalValue<int>("MAXTEXTWIDTH"); }
}
public bool MAXTEXTWIDTHIsChanged
{
get { return GetIsChanged("MAXTEXTWIDTH"); }
}

/// <summary>
/// Uses the WPF System.Windows.TextAlignment enum, which ties this wrapper to the presentation
/// assembly that defines it.
/// </summary>
public System.Windows.TextAlignment TEXTALIGN
{
get { return GetValue<System.Windows.TextAlignment>("TEXTALIGN"); }
set { SetValue(value, "TEXTALIGN"); }
}
public System.Windows.TextAlignment TEXTALIGNOriginalValue
{
get { return GetOriginalValue<System.Windows.TextAlignment>("TEXTALIGN"); }
}
public bool TEXTALIGNIsChanged
{
get { return GetIsChanged("TEXTALIGN"); }
}

public Fenvalix.Common.EInfoControlType CONTROLTYPE
{
get { return GetValue<Fenvalix.Common.EInfoControlType>("CONTROLTYPE"); }
set { SetValue(value, "CONTROLTYPE"); }
}
public Fenvalix.Common.EInfoControlType CONTROLTYPEOriginalValue
{
get { return GetOriginalValue<Fenvalix.Common.EInfoControlType>("CONTROLTYPE"); }
}
public bool CONTROLTYPEIsChanged
{
get { return GetIsChanged("CONTROLTYPE"); }
}

public Fenvalix.Common.ELangType BASELANGUAGE
{
get { return GetValue<Fenvalix.Common.ELangType>("BASELANGUAGE"); }
set { SetValue(value, "BASELANGUAGE"); }
}
public Fenvalix.Common.ELangType BASELANGUAGEOriginalValue
{
get { return GetOriginalValue<Fenvalix.Common.ELangType>("BASELANGUAGE"); }
}
public bool BASELANGUAGEIsChanged
{
get { return GetIsChanged("BASELANGUAGE"); }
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

public bool CONSTRAINEDIT
{
get { return GetValue<bool>("CONSTRAINEDIT"); }
set { SetValue(value, "CONSTRAINEDIT"); }
}
public bool CONSTRAINEDITOriginalValue
{
get { return GetOriginalValue<bool>("CONSTRAINEDIT"); }
}
public bool CONSTRAINEDITIsChanged
{
get { return GetIsChanged("CONSTRAINEDIT"); }
}

public bool AUTOFILL
{
get { return GetValue<bool>("AUTOFILL"); }
set { SetValue(value, "AUTOFILL"); }
}
public bool AUTOFILLOriginalValue
{
get { return GetOriginalValue<bool>("AUTOFILL"); }
}
public bool AUTOFILLIsChanged
{
get { return GetIsChanged("AUTOFILL"); }
}

public bool HISTORY
{
get { return GetValue<bool>("HISTORY"); }
set { SetValue(value, "HISTORY"); }
}
public bool HISTORYOriginalValue
{
get { return GetOriginalValue<bool>("HISTORY"); }
}
public bool HISTORYIsChanged
{
get { return GetIsChanged("HISTORY"); }
}

public int SORTORDER
{
get { return GetValue<int>("SORTORDER"); }
set { SetValue(value, "SORTORDER"); }
}
public int SORTORDEROriginalValue
{
get { return GetOriginalValue<int>("SORTORDER"); }
}
public bool SORTORDERIsChanged
{
get { return GetIsChanged("SORTORDER"); }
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
/// Another enum key. The type argument here must stay ESortType in both the value and
/// original-value getters, matching the property type.
/// </summary>
public Fenvalix.Common.ESortType SORTTYPE
{
get { return GetValue<Fenvalix.Common.ESortType>("SORTTYPE"); }
set { SetValue(value, "SORTTYPE"); }
}
public Fenvalix.Common.ESortType SORTTYPEOriginalValue
{
get { return GetOriginalValue<Fenvalix.Common.ESortType>("SORTTYPE"); }
}
public bool SORTTYPEIsChanged
{
get { return GetIsChanged("SORTTYPE"); }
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

public long USAGECATEGORY
{
get { return GetValue<long>("USAGECATEGORY"); }
set { SetValue(value, "USAGECATEGORY"); }
}
public long USAGECATEGORYOriginalValue
{
get { return GetOriginalValue<long>("USAGECATEGORY"); }
}
public bool USAGECATEGORYIsChanged
{
get { return GetIsChanged("USAGECATEGORY"); }
}

public long CONTENTTYPE
{
get { return GetValue<long>("CONTENTTYPE"); }
set { SetValue(value, "CONTENTTYPE"); }
}
public long CONTENTTYPEOriginalValue
{
get { return GetOriginalValue<long>("CONTENTTYPE"); }
}
public bool CONTENTTYPEIsChanged
{
get { return GetIsChanged("CONTENTTYPE"); }
}

public long REPORTINGPRIORITY
{
get { return GetValue<long>("REPORTINGPRIORITY"); }
set { SetValue(value, "REPORTINGPRIORITY"); }
}
public long REPORTINGPRIORITYOriginalValue
{
get { return GetOriginalValue<long>("REPORTINGPRIORITY"); }
}
public bool REPORTINGPRIORITYIsChanged
{
get { return GetIsChanged("REPORTINGPRIORITY"); }
}

public string REPORTINGLABEL
{
get { return GetValue<string>("REPORTINGLABEL"); }
set { SetValue(value, "REPORTINGLABEL"); }
}
public string REPORTINGLABELOriginalValue
{
get { return GetOriginalValue<string>("REPORTINGLABEL"); }
}
public bool REPORTINGLABELIsChanged
{
get { return GetIsChanged("REPORTINGLABEL"); }
}

/// <summary>
/// Second nullable date key, handled the same way as UPDATEDDESCDATE: null is stored and returned
/// as is.
/// </summary>
public DateTime? UPDATEDTYPEDATE
{
get { return GetValue<DateTime?>("UPDATEDTYPEDATE"); }
set { SetValue(value, "UPDATEDTYPEDATE"); }
}
public DateTime? UPDATEDTYPEDATEOriginalValue
{
get { return GetOriginalValue<DateTime?>("UPDATEDTYPEDATE"); }
}
public bool UPDATEDTYPEDATEIsChanged
{
get { return GetIsChanged("UPDATEDTYPEDATE"); }
}


    /// <summary>
    /// Plain auto-property rather than a keyed one. It holds the child wrapper created in
    /// InitializeComplexProperties, and the object itself is what RegisterComplex receives.
    /// </summary>
    public HeaderCellFormatVM HEADERCELLFORMAT { get; set; }

    /// <summary>
    /// Builds the nested header-format wrapper from the model passed in.
    /// </summary>
    protected override void InitializeComplexProperties(Fenvalix.Models.FieldModel model)
    {
        // Fails fast with ArgumentException when the model has no header format. So whenever this
        // method returns normally, HEADERCELLFORMAT holds a new wrapper rather than null.
        if (model.HEADERCELLFORMAT == null)
        {
            throw new System.ArgumentException("HEADERCELLFORMAT cannot be null");
        }
        // The wrapper must be created and assigned before the next line, because RegisterComplex
        // is given the instance stored in HEADERCELLFORMAT.
        HEADERCELLFORMAT = new HeaderCellFormatVM(model.HEADERCELLFORMAT);
        // Hands the child wrapper to the base under the model type HeaderCellFormat. If
        // HEADERCELLFORMAT is later replaced through its setter, the base still holds the instance
        // registered here.
        RegisterComplex<Fenvalix.Models.HeaderCellFormat>(HEADERCELLFORMAT);
    }
}
}
