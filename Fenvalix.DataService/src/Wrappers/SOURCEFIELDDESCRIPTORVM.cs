/*
 * Wraps a SOURCEFIELDDESCRIPTOR model for editing by exposing each value as a property whose
 * getter and setter call the ModelWrapper base class's GetValue and SetValue with the property's
 * own name as the key. Each value has two read-only companions, named with the OriginalValue and
 * IsChanged suffixes, which pass that same key to GetOriginalValue and GetIsChanged. The class
 * keeps no state of its own, so all reading, writing and change lookup is handled by the base
 * class that holds the wrapped model.
 */
using System;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Each triple of properties below follows one pattern, so adding a value means copying a
    /// triple and replacing the name in all four nameof expressions and the type in all three
    /// places.
    /// </summary>
    public class SOURCEFIELDDESCRIPTORVM : ModelWrapper<SOURCEFIELDDESCRIPTOR>
    {
        /// <summary>
        /// The model is handed straight to the base constructor; this class adds no checks or setup
        /// of its own.
        /// </summary>
        public SOURCEFIELDDESCRIPTORVM(SOURCEFIELDDESCRIPTOR model) : base(model) { }

        /// <summary>
        /// nameof(LINKID) keeps the key string equal to the property name, so renaming the property
        /// also changes the key that the base class receives.
        /// </summary>
        public long LINKID { get { return GetValue<long>(nameof(LINKID)); } set { SetValue(value, nameof(LINKID)); } }
        /// <summary>
        /// The OriginalValue companion has no setter and uses the main property's name as its key,
        /// not its own name.
        /// </summary>
        public long LINKIDOriginalValue { get { return GetOriginalValue<long>(nameof(LINKID)); } }
        /// <summary>
        /// The IsChanged companion also reads by the main property's key, so it reports on LINKID
        /// rather than on itself.
        /// </summary>
        public bool LINKIDIsChanged { get { return GetIsChanged(nameof(LINKID)); } }

        /// <summary>
        /// long? is used for the getter's type argument and the property type here, so this
        /// property can hold and return null, unlike LINKID.
        /// </summary>
        public long? FIELDDESCCODE { get { return GetValue<long?>(nameof(FIELDDESCCODE)); } set { SetValue(value, nameof(FIELDDESCCODE)); } }
        public long? FIELDDESCCODEOriginalValue { get { return GetOriginalValue<long?>(nameof(FIELDDESCCODE)); } }
        public bool FIELDDESCCODEIsChanged { get { return GetIsChanged(nameof(FIELDDESCCODE)); } }

        public long? SOURCETEMPLATECODE { get { return GetValue<long?>(nameof(SOURCETEMPLATECODE)); } set { SetValue(value, nameof(SOURCETEMPLATECODE)); } }
        public long? SOURCETEMPLATECODEOriginalValue { get { return GetOriginalValue<long?>(nameof(SOURCETEMPLATECODE)); } }
        public bool SOURCETEMPLATECODEIsChanged { get { return GetIsChanged(nameof(SOURCETEMPLATECODE)); } }

        public long? INFOTYPECODE { get { return GetValue<long?>(nameof(INFOTYPECODE)); } set { SetValue(value, nameof(INFOTYPECODE)); } }
        public long? INFOTYPECODEOriginalValue { get { return GetOriginalValue<long?>(nameof(INFOTYPECODE)); } }
        public bool INFOTYPECODEIsChanged { get { return GetIsChanged(nameof(INFOTYPECODE)); } }

        /// <summary>
        /// CITATIONFORM is a plain int, so its getter and OriginalValue companion cannot return
        /// null; the type argument in each call must keep matching the declared type.
        /// </summary>
        public int CITATIONFORM { get { return GetValue<int>(nameof(CITATIONFORM)); } set { SetValue(value, nameof(CITATIONFORM)); } }
        public int CITATIONFORMOriginalValue { get { return GetOriginalValue<int>(nameof(CITATIONFORM)); } }
        public bool CITATIONFORMIsChanged { get { return GetIsChanged(nameof(CITATIONFORM)); } }

        public long CONTROLWIDTH { get { return GetValue<long>(nameof(CONTROLWIDTH)); } set { SetValue(value, nameof(CONTROLWIDTH)); } }
        public long CONTROLWIDTHOriginalValue { get { return GetOriginalValue<long>(nameof(CONTROLWIDTH)); } }
        public bool CONTROLWIDTHIsChanged { get { return GetIsChanged(nameof(CONTROLWIDTH)); } }

        public long LABELWIDTH { get { return GetValue<long>(nameof(LABELWIDTH)); } set { SetValue(value, nameof(LABELWIDTH)); } }
        public long LABELWIDTHOriginalValue { get { return GetOriginalValue<long>(nameof(LABELWIDTH)); } }
        public bool LABELWIDTHIsChanged { get { return GetIsChanged(nameof(LABELWIDTH)); } }

        /// <summary>
        /// String properties such as SAMPLETEXT are reference types, so they can return null even
        /// though their type carries no question mark.
        /// </summary>
        public string SAMPLETEXT { get { return GetValue<string>(nameof(SAMPLETEXT)); } set { SetValue(value, nameof(SAMPLETEXT)); } }
        public string SAMPLETEXTOriginalValue { get { return GetOriginalValue<string>(nameof(SAMPLETEXT)); } }
        public bool SAMPLETEXTIsChanged { get { return GetIsChanged(nameof(SAMPLETEXT)); } }

        public string HELPTEXT { get { return GetValue<string>(nameof(HELPTEXT)); } set { SetValue(value, nameof(HELPTEXT)); } }
        public string HELPTEXTOriginalValue { get { return GetOriginalValue<string>(nameof(HELPTEXT)); } }
        public bool HELPTEXTIsChanged { get { return GetIsChanged(nameof(HELPTEXT)); } }

        public long? LANGUAGE { get { return GetValue<long?>(nameof(LANGUAGE)); } set { SetValue(value, nameof(LANGUAGE)); } }
        public long? LANGUAGEOriginalValue { get { return GetOriginalValue<long?>(nameof(LANGUAGE)); } }
        public bool LANGUAGEIsChanged { get { return GetIsChanged(nameof(LANGUAGE)); } }

        /// <summary>
        /// LEFTDELIM and RIGHTDELIM are separate keys, so a change to one does not show up in the
        /// other's IsChanged companion.
        /// </summary>
        public string LEFTDELIM { get { return GetValue<string>(nameof(LEFTDELIM)); } set { SetValue(value, nameof(LEFTDELIM)); } }
        public string LEFTDELIMOriginalValue { get { return GetOriginalValue<string>(nameof(LEFTDELIM)); } }
        public bool LEFTDELIMIsChanged { get { return GetIsChanged(nameof(LEFTDELIM)); } }

        public string RIGHTDELIM { get { return GetValue<string>(nameof(RIGHTDELIM)); } set { SetValue(value, nameof(RIGHTDELIM)); } }
        public string RIGHTDELIMOriginalValue { get { return GetOriginalValue<string>(nameof(RIGHTDELIM)); } }
        public bool RIGHTDELIMIsChanged { get { return GetIsChanged(nameof(RIGHTDELIM)); } }

        public string ATTRIBUTE { get { return GetValue<string>(nameof(ATTRIBUTE)); } set { SetValue(value, nameof(ATTRIBUTE)); } }
        public string ATTRIBUTEOriginalValue { get { return GetOriginalValue<string>(nameof(ATTRIBUTE)); } }
        public bool ATTRIBUTEIsChanged { get { return GetIsChanged(nameof(ATTRIBUTE)); } }

        /// <summary>
        /// PRIVACYFLAG and OPTIONALFLAG are stored as int rather than bool, so any int value passes
        /// through SetValue unchanged by this class.
        /// </summary>
        public int PRIVACYFLAG { get { return GetValue<int>(nameof(PRIVACYFLAG)); } set { SetValue(value, nameof(PRIVACYFLAG)); } }
        public int PRIVACYFLAGOriginalValue { get { return GetOriginalValue<int>(nameof(PRIVACYFLAG)); } }
        public bool PRIVACYFLAGIsChanged { get { return GetIsChanged(nameof(PRIVACYFLAG)); } }

        public int OPTIONALFLAG { get { return GetValue<int>(nameof(OPTIONALFLAG)); } set { SetValue(value, nameof(OPTIONALFLAG)); } }
        public int OPTIONALFLAGOriginalValue { get { return GetOriginalValue<int>(nameof(OPTIONALFLAG)); } }
        public bool OPTIONALFLAGIsChanged { get { return GetIsChanged(nameof(OPTIONALFLAG)); } }

        /// <summary>
        /// SEQUENCENO and COLUMNNO are non-nullable long values read and written through their own
        /// keys, just like LINKID.
        /// </summary>
        public long SEQUENCENO { get { return GetValue<long>(nameof(SEQUENCENO)); } set { SetValue(value, nameof(SEQUENCENO)); } }
        public long SEQUENCENOOriginalValue { get { return GetOriginalValue<long>(nameof(SEQUENCENO)); } }
        public bool SEQUENCENOIsChanged { get { return GetIsChanged(nameof(SEQUENCENO)); } }

        public long COLUMNNO { get { return GetValue<long>(nameof(COLUMNNO)); } set { SetValue(value, nameof(COLUMNNO)); } }
        public long COLUMNNOOriginalValue { get { return GetOriginalValue<long>(nameof(COLUMNNO)); } }
        public bool COLUMNNOIsChanged { get { return GetIsChanged(nameof(COLUMNNO)); } }

        public string EDITFORMLABEL { get { return GetValue<string>(nameof(EDITFORMLABEL)); } set { SetValue(value, nameof(EDITFORMLABEL)); } }
        public string EDITFORMLABELOriginalValue { get { return GetOriginalValue<string>(nameof(EDITFORMLABEL)); } }
        public bool EDITFORMLABELIsChanged { get { return GetIsChanged(nameof(EDITFORMLABEL)); } }

        /// <summary>
        /// ISVISIBLE and ISREQUIRED use bool for the value and for the original value, so
        /// ISVISIBLEOriginalValue has the same type as ISVISIBLEIsChanged but comes from a
        /// different base method.
        /// </summary>
        public bool ISVISIBLE { get { return GetValue<bool>(nameof(ISVISIBLE)); } set { SetValue(value, nameof(ISVISIBLE)); } }
        public bool ISVISIBLEOriginalValue { get { return GetOriginalValue<bool>(nameof(ISVISIBLE)); } }
        public bool ISVISIBLEIsChanged { get { return GetIsChanged(nameof(ISVISIBLE)); } }

        public bool ISREQUIRED { get { return GetValue<bool>(nameof(ISREQUIRED)); } set { SetValue(value, nameof(ISREQUIRED)); } }
        public bool ISREQUIREDOriginalValue { get { return GetOriginalValue<bool>(nameof(ISREQUIRED)); } }
        public bool ISREQUIREDIsChanged { get { return GetIsChanged(nameof(ISREQUIRED)); } }

        /// <summary>
        /// C3FIELDID is nullable long and goes through the same three base calls under its own
        /// name.
        /// </summary>
        public long? C3FIELDID { get { return GetValue<long?>(nameof(C3FIELDID)); } set { SetValue(value, nameof(C3FIELDID)); } }
        public long? C3FIELDIDOriginalValue { get { return GetOriginalValue<long?>(nameof(C3FIELDID)); } }
        public bool C3FIELDIDIsChanged { get { return GetIsChanged(nameof(C3FIELDID)); } }

        /// <summary>
        /// UPDATEDDATE is a DateTime? and is set through SetValue like every other value here; this
        /// class never assigns it itself.
        /// </summary>
        public DateTime? UPDATEDDATE { get { return GetValue<DateTime?>(nameof(UPDATEDDATE)); } set { SetValue(value, nameof(UPDATEDDATE)); } }
        public DateTime? UPDATEDDATEOriginalValue { get { return GetOriginalValue<DateTime?>(nameof(UPDATEDDATE)); } }
        public bool UPDATEDDATEIsChanged { get { return GetIsChanged(nameof(UPDATEDDATE)); } }

        /// <summary>
        /// InfoTypeName uses the same pattern as the values above, so it is stored and tracked
        /// under its own key.
        /// </summary>
        public string InfoTypeName { get { return GetValue<string>(nameof(InfoTypeName)); } set { SetValue(value, nameof(InfoTypeName)); } }
        public string InfoTypeNameOriginalValue { get { return GetOriginalValue<string>(nameof(InfoTypeName)); } }
        /// <summary>
        /// This is the last companion in the class; no other member reads or combines the IsChanged
        /// properties.
        /// </summary>
        public bool InfoTypeNameIsChanged { get { return GetIsChanged(nameof(InfoTypeName)); } }

    }
}
