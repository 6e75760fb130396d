/*
 * Wraps an information descriptor model: a wide record that mixes codes, labels, layout sizes and
 * positions, and many boolean flags. Each field is exposed as a read-write property with
 * OriginalValue and IsChanged companions. Every member forwards to the ModelWrapper base with a
 * literal key equal to the field name; nothing is computed, checked or cross-linked in this class.
 * The nullable long fields accept null, whereas the long, int, short, double and bool fields are
 * value types and cannot be null. This matters when copying between this wrapper and the lookup
 * wrappers that share field names with different types.
 */
using System;
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class INFORMATIONDESCRIPTORVM : ModelWrapper<Fenvalix.Models.INFORMATIONDESCRIPTOR>
    {
        /// <summary>
        /// The model is passed unchanged to the base constructor.
        /// </summary>
        public INFORMATIONDESCRIPTORVM(Fenvalix.Models.INFORMATIONDESCRIPTOR model) : base(model) { }

        public long ID    {
           get { return this.GetValue<long>("ID"); }
           set { this.SetValue<long>(value, "ID"); }
       }

       /// <summary>
       /// Reads the base's original value for the "ID" key; the other OriginalValue members work
       /// the same way under their own keys.
       /// </summary>
       public long IDOriginalValue    {
            get { return this.GetOriginalValue<long>("ID"); }
        }

        /// <summary>
        /// Like every IsChanged member here, the result comes from GetIsChanged and depends only on
        /// the key string passed.
        /// </summary>
        public bool IDIsChanged     {
            get { return GetIsChanged("ID"); }
        }

        /// <summary>
        /// A non-nullable long, unlike INFOTYPECODE and TEMPLATECODE, which can be null.
        /// </summary>
        public long INFODESCCODE    {
           get { return this.GetValue<long>("INFODESCCODE"); }
           set { this.SetValue<long>(value, "INFODESCCODE"); }
       }

       public long INFODESCCODEOriginalValue    {
            get { return this.GetOriginalValue<long>("INFODESCCODE"); }
        }

        public bool INFODESCCODEIsChanged     {
            get { return GetIsChanged("INFODESCCODE"); }
        }

        /// <summary>
        /// Declared as long? here and in LISTVALUELOOKUPVM, so the two can be compared directly.
        /// With lifted equality, null == null is true and null == 5 is false.
        /// </summary>
        public long? INFOTYPECODE    {
           get { return this.GetValue<long?>("INFOTYPECODE"); }
           set { this.SetValue<long?>(value, "INFOTYPECODE"); }
       }

       public long? INFOTYPECODEOriginalValue    {
            get { return this.GetOriginalValue<long?>("INFOTYPECODE"); }
        }

        public bool INFOTYPECODEIsChanged     {
            get { return GetIsChanged("INFOTYPECODE"); }
        }

        /// <summary>
        /// Nullable like INFOTYPECODE; setting null is accepted and is not replaced by a default
        /// here.
        /// </summary>
        public long? TEMPLATECODE    {
           get { return this.GetValue<long?>("TEMPLATECODE"); }
           set { this.SetValue<long?>(value, "TEMPLATECODE"); }
       }

       public long? TEMPLATECODEOriginalValue    {
            get { return this.GetOriginalValue<long?>("TEMPLATECODE"); }
        }

        public bool TEMPLATECODEIsChanged     {
            get { return GetIsChanged("TEMPLATECODE"); }
        }

        /// <summary>
        /// HEADERLABEL, REPORTLABEL and HEADERRTE are separate string keys, so editing one does not
        /// update the others.
        /// </summary>
        public string HEADERLABEL    {
           get { return this.GetValue<string>("HEADERLABEL"); }
           set { this.SetValue<string>(value, "HEADERLABEL"); }
       }

       public string HEADERLABELOriginalValue    {
            get { return this.GetOriginalValue<string>("HEADERLABEL"); }
        }

        public bool HEADERLABELIsChanged     {
            get { return GetIsChanged("HEADERLABEL"); }
        }

        /// <summary>
        /// A plain string. This wrapper does not turn it into the HeaderCellFormat model that
        /// HeaderCellFormatVM wraps, and the text is not checked when set.
        /// </summary>
        public string HEADERCELLFORMAT    {
           get { return this.GetValue<string>("HEADERCELLFORMAT"); }
           set { this.SetValue<string>(value, "HEADERCELLFORMAT"); }
       }

       public string HEADERCELLFORMATOriginalValue    {
            get { return this.GetOriginalValue<string>("HEADERCELLFORMAT"); }
        }

        public bool HEADERCELLFORMATIsChanged     {
            get { return GetIsChanged("HEADERCELLFORMAT"); }
        }

        public string HEADERFORMAT    {
           get { return this.GetValue<string>("HEADERFORMAT"); }
           set { this.SetValue<string>(value, "HEADERFORMAT"); }
       }

       public string HEADERFORMATOriginalValue    {
            get { return this.GetOriginalValue<string>("HEADERFORMAT"); }
        }

        public bool HEADERFORMATIsChanged     {
            get { return GetIsChanged("HEADERFORMAT"); }
        }

        /// <summary>
        /// This is long? here but int in NAMELOOKUPVM. Copying from here to there needs handling of
        /// null and an explicit cast. In the default unchecked context, that cast silently wraps
        /// any value above int.MaxValue.
        /// </summary>
        public long? SUBJECTTYPE    {
           get { return this.GetValue<long?>("SUBJECTTYPE"); }
           set { this.SetValue<long?>(value, "SUBJECTTYPE"); }
       }

       public long? SUBJECTTYPEOriginalValue    {
            get { return this.GetOriginalValue<long?>("SUBJECTTYPE"); }
        }

        public bool SUBJECTTYPEIsChanged     {
            get { return GetIsChanged("SUBJECTTYPE"); }
        }

        public string REPORTLABEL    {
           get { return this.GetValue<string>("REPORTLABEL"); }
           set { this.SetValue<string>(value, "REPORTLABEL"); }
       }

       public string REPORTLABELOriginalValue    {
            get { return this.GetOriginalValue<string>("REPORTLABEL"); }
        }

        public bool REPORTLABELIsChanged     {
            get { return GetIsChanged("REPORTLABEL"); }
        }

        /// <summary>
        /// A plain bool, so it has no "unset" state and holds false unless set.
        /// </summary>
        public bool ISDETAIL    {
           get { return this.GetValue<bool>("ISDETAIL"); }
           set { this.SetValue<bool>(value, "ISDETAIL"); }
       }

       public bool ISDETAILOriginalValue    {
            get { return this.GetOriginalValue<bool>("ISDETAIL"); }
        }

        public bool ISDETAILIsChanged     {
            get { return GetIsChanged("ISDETAIL"); }
        }

        /// <summary>
        /// Nullable, so a descriptor may have no role code at all.
        /// </summary>
        public long? ROLECODE    {
           get { return this.GetValue<long?>("ROLECODE"); }
           set { this.SetValue<long?>(value, "ROLECODE"); }
       }

       public long? ROLECODEOriginalValue    {
            get { return this.GetOriginalValue<long?>("ROLECODE"); }
        }

        public bool ROLECODEIsChanged     {
            get { return GetIsChanged("ROLECODE"); }
        }

        /// <summary>
        /// Sizes are doubles with no range check, so a zero or negative width reaches SetValue
        /// unchanged.
        /// </summary>
        public double LABELWIDTH    {
           get { return this.GetValue<double>("LABELWIDTH"); }
           set { this.SetValue<double>(value, "LABELWIDTH"); }
       }

       public double LABELWIDTHOriginalValue    {
            get { return this.GetOriginalValue<double>("LABELWIDTH"); }
        }

        public bool LABELWIDTHIsChanged     {
            get { return GetIsChanged("LABELWIDTH"); }
        }

        /// <summary>
        /// CONTROLHEIGHT and CONTROLWIDTH are independent keys; no aspect ratio or minimum is kept
        /// between them.
        /// </summary>
        public double CONTROLHEIGHT    {
           get { return this.GetValue<double>("CONTROLHEIGHT"); }
           set { this.SetValue<double>(value, "CONTROLHEIGHT"); }
       }

       public double CONTROLHEIGHTOriginalValue    {
            get { return this.GetOriginalValue<double>("CONTROLHEIGHT"); }
        }

        public bool CONTROLHEIGHTIsChanged     {
            get { return GetIsChanged("CONTROLHEIGHT"); }
        }

        public double CONTROLWIDTH    {
           get { return this.GetValue<double>("CONTROLWIDTH"); }
           set { this.SetValue<double>(value, "CONTROLWIDTH"); }
       }

       public double CONTROLWIDTHOriginalValue    {
            get { return this.GetOriginalValue<double>("CONTROLWIDTH"); }
        }

        public bool CONTROLWIDTHIsChanged     {
            get { return GetIsChanged("CONTROLWIDTH"); }
        }

        /// <summary>
        /// Positions are long while the sizes above are double. Storing a computed double position
        /// therefore needs an explicit cast, which truncates: 12.7 becomes 12.
        /// </summary>
        public long XPOSITION    {
           get { return this.GetValue<long>("XPOSITION"); }
           set { this.SetValue<long>(value, "XPOSITION"); }
       }

       public long XPOSITIONOriginalValue    {
            get { return this.GetOriginalValue<long>("XPOSITION"); }
        }

        public bool XPOSITIONIsChanged     {
            get { return GetIsChanged("XPOSITION"); }
        }

        public long YPOSITION    {
           get { return this.GetValue<long>("YPOSITION"); }
           set { this.SetValue<long>(value, "YPOSITION"); }
       }

       public long YPOSITIONOriginalValue    {
            get { return this.GetOriginalValue<long>("YPOSITION"); }
        }

        public bool YPOSITIONIsChanged     {
            get { return GetIsChanged("YPOSITION"); }
        }

        /// <summary>
        /// Free text stored as given, with no length check at this level.
        /// </summary>
        public string HINT    {
           get { return this.GetValue<string>("HINT"); }
           set { this.SetValue<string>(value, "HINT"); }
       }

       public string HINTOriginalValue    {
            get { return this.GetOriginalValue<string>("HINT"); }
        }

        public bool HINTIsChanged     {
            get { return GetIsChanged("HINT"); }
        }

        /// <summary>
        /// PAGE and ALLPAGES are separate keys. Setting ALLPAGES does not change PAGE, nor the
        /// reverse.
        /// </summary>
        public long PAGE    {
           get { return this.GetValue<long>("PAGE"); }
           set { this.SetValue<long>(value, "PAGE"); }
       }

       public long PAGEOriginalValue    {
            get { return this.GetOriginalValue<long>("PAGE"); }
        }

        public bool PAGEIsChanged     {
            get { return GetIsChanged("PAGE"); }
        }

        /// <summary>
        /// Only stored here. This class does not check that PRESETVALUE or any other field is
        /// filled when REQUIRED is true.
        /// </summary>
        public bool REQUIRED    {
           get { return this.GetValue<bool>("REQUIRED"); }
           set { this.SetValue<bool>(value, "REQUIRED"); }
       }

       public bool REQUIREDOriginalValue    {
            get { return this.GetOriginalValue<bool>("REQUIRED"); }
        }

        public bool REQUIREDIsChanged     {
            get { return GetIsChanged("REQUIRED"); }
        }

        /// <summary>
        /// IMPORTANTFIELD, ISVISIBLE, INMAINGRID and FREEZECOL are independent flags. No
        /// combination is rejected here; for example, ISVISIBLE false with INMAINGRID true is
        /// accepted.
        /// </summary>
        public bool IMPORTANTFIELD    {
           get { return this.GetValue<bool>("IMPORTANTFIELD"); }
           set { this.SetValue<bool>(value, "IMPORTANTFIELD"); }
       }

       public bool IMPORTANTFIELDOriginalValue    {
            get { return this.GetOriginalValue<bool>("IMPORTANTFIELD"); }
        }

        public bool IMPORTANTFIELDIsChanged     {
            get { return GetIsChanged("IMPORTANTFIELD"); }
        }

        public bool ISVISIBLE    {
           get { return this.GetValue<bool>("ISVISIBLE"); }
           set { this.SetValue<bool>(value, "ISVISIBLE"); }
       }

       public bool ISVISIBLEOriginalValue    {
            get { return this.GetOriginalValue<bool>("ISVISIBLE"); }
        }

        public bool ISVISIBLEIsChanged     {
            get { return GetIsChanged("ISVISIBLE"); }
        }

        public bool INMAINGRID    {
           get { return this.GetValue<bool>("INMAINGRID"); }
           set { this.SetValue<bool>(value, "INMAINGRID"); }
       }

       public bool INMAINGRIDOriginalValue    {
            get { return this.GetOriginalValue<bool>("INMAINGRID"); }
        }

        public bool INMAINGRIDIsChanged     {
            get { return GetIsChanged("INMAINGRID"); }
        }

        public bool ALLPAGES    {
           get { return this.GetValue<bool>("ALLPAGES"); }
           set { this.SetValue<bool>(value, "ALLPAGES"); }
       }

       public bool ALLPAGESOriginalValue    {
            get { return this.GetOriginalValue<bool>("ALLPAGES"); }
        }

        public bool ALLPAGESIsChanged     {
            get { return GetIsChanged("ALLPAGES"); }
        }

        public bool FREEZECOL    {
           get { return this.GetValue<bool>("FREEZECOL"); }
           set { this.SetValue<bool>(value, "FREEZECOL"); }
       }

       public bool FREEZECOLOriginalValue    {
            get { return this.GetOriginalValue<bool>("FREEZECOL"); }
        }

        public bool FREEZECOLIsChanged     {
            get { return GetIsChanged("FREEZECOL"); }
        }

        /// <summary>
        /// A string held as given; it is not converted to the field's own type here.
        /// </summary>
        public string PRESETVALUE    {
           get { return this.GetValue<string>("PRESETVALUE"); }
           set { this.SetValue<string>(value, "PRESETVALUE"); }
       }

       public string PRESETVALUEOriginalValue    {
            get { return this.GetOriginalValue<string>("PRESETVALUE"); }
        }

        public bool PRESETVALUEIsChanged     {
            get { return GetIsChanged("PRESETVALUE"); }
        }

        /// <summary>
        /// Non-nullable long, while C3TABLENAMEID below is long? and may be null.
        /// </summary>
        public long C3FIELDID    {
           get { return this.GetValue<long>("C3FIELDID"); }
           set { this.SetValue<long>(value, "C3FIELDID"); }
       }

       public long C3FIELDIDOriginalValue    {
            get { return this.GetOriginalValue<long>("C3FIELDID"); }
        }

        public bool C3FIELDIDIsChanged     {
            get { return GetIsChanged("C3FIELDID"); }
        }

        public string HEADERRTE    {
           get { return this.GetValue<string>("HEADERRTE"); }
           set { this.SetValue<string>(value, "HEADERRTE"); }
       }

       public string HEADERRTEOriginalValue    {
            get { return this.GetOriginalValue<string>("HEADERRTE"); }
        }

        public bool HEADERRTEIsChanged     {
            get { return GetIsChanged("HEADERRTE"); }
        }

        /// <summary>
        /// Nullable, so null is a distinct value from any language code.
        /// </summary>
        public long? LANGUAGE    {
           get { return this.GetValue<long?>("LANGUAGE"); }
           set { this.SetValue<long?>(value, "LANGUAGE"); }
       }

       public long? LANGUAGEOriginalValue    {
            get { return this.GetOriginalValue<long?>("LANGUAGE"); }
        }

        public bool LANGUAGEIsChanged     {
            get { return GetIsChanged("LANGUAGE"); }
        }

        /// <summary>
        /// COPYNEXT and INCREMENT are stored as separate booleans with no rule linking them in this
        /// class.
        /// </summary>
        public bool COPYNEXT    {
           get { return this.GetValue<bool>("COPYNEXT"); }
           set { this.SetValue<bool>(value, "COPYNEXT"); }
       }

       public bool COPYNEXTOriginalValue    {
            get { return this.GetOriginalValue<bool>("COPYNEXT"); }
        }

        public bool COPYNEXTIsChanged     {
            get { return GetIsChanged("COPYNEXT"); }
        }

        public bool INCREMENT    {
           get { return this.GetValue<bool>("INCREMENT"); }
           set { this.SetValue<bool>(value, "INCREMENT"); }
       }

       public bool INCREMENTOriginalValue    {
            get { return this.GetOriginalValue<bool>("INCREMENT"); }
        }

        public bool INCREMENTIsChanged     {
            get { return GetIsChanged("INCREMENT"); }
        }

        /// <summary>
        /// A short rather than a bool, so it can hold more than two values. A constant int literal
        /// in range converts implicitly, but an int variable needs an explicit cast.
        /// </summary>
        public short AUTOCAPS    {
           get { return this.GetValue<short>("AUTOCAPS"); }
           set { this.SetValue<short>(value, "AUTOCAPS"); }
       }

       public short AUTOCAPSOriginalValue    {
            get { return this.GetOriginalValue<short>("AUTOCAPS"); }
        }

        public bool AUTOCAPSIsChanged     {
            get { return GetIsChanged("AUTOCAPS"); }
        }

        public long? C3TABLENAMEID    {
           get { return this.GetValue<long?>("C3TABLENAMEID"); }
           set { this.SetValue<long?>(value, "C3TABLENAMEID"); }
       }

       public long? C3TABLENAMEIDOriginalValue    {
            get { return this.GetOriginalValue<long?>("C3TABLENAMEID"); }
        }

        public bool C3TABLENAMEIDIsChanged     {
            get { return GetIsChanged("C3TABLENAMEID"); }
        }

        /// <summary>
        /// Stored as a plain flag; nothing is summed or computed by this wrapper.
        /// </summary>
        public bool INPLACESUMMARY    {
           get { return this.GetValue<bool>("INPLACESUMMARY"); }
           set { this.SetValue<bool>(value, "INPLACESUMMARY"); }
       }

       public bool INPLACESUMMARYOriginalValue    {
            get { return this.GetOriginalValue<bool>("INPLACESUMMARY"); }
        }

        public bool INPLACESUMMARYIsChanged     {
            get { return GetIsChanged("INPLACESUMMARY"); }
        }

        /// <summary>
        /// An int independent of the position and layout fields; duplicates across descriptors are
        /// not prevented here.
        /// </summary>
        public int COLSORTORDER    {
           get { return this.GetValue<int>("COLSORTORDER"); }
           set { this.SetValue<int>(value, "COLSORTORDER"); }
       }

       public int COLSORTORDEROriginalValue    {
            get { return this.GetOriginalValue<int>("COLSORTORDER"); }
        }

        public bool COLSORTORDERIsChanged     {
            get { return GetIsChanged("COLSORTORDER"); }
        }

        /// <summary>
        /// Nullable like the UPDATEDDATE in INFOCLASSLOOKUPVM. Check HasValue before reading
        /// .Value.
        /// </summary>
        public System.DateTime? UPDATEDDATE    {
           get { return this.GetValue<System.DateTime?>("UPDATEDDATE"); }
           set { this.SetValue<System.DateTime?>(value, "UPDATEDDATE"); }
       }

       public System.DateTime? UPDATEDDATEOriginalValue    {
            get { return this.GetOriginalValue<System.DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged     {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

        /// <summary>
        /// An int with no range check at this level.
        /// </summary>
        public int PLACELEVEL    {
           get { return this.GetValue<int>("PLACELEVEL"); }
           set { this.SetValue<int>(value, "PLACELEVEL"); }
       }

       public int PLACELEVELOriginalValue    {
            get { return this.GetOriginalValue<int>("PLACELEVEL"); }
        }

        public bool PLACELEVELIsChanged     {
            get { return GetIsChanged("PLACELEVEL"); }
        }

    }
}
