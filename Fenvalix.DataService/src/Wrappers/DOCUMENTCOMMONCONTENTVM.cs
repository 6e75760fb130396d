/*
 * Wraps one DOCUMENTCOMMONCONTENT model so that each of its columns can be read, edited and
 * compared with its starting value through ModelWrapper. Every column is exposed as three members.
 * The first is a get/set property that goes through GetValue and SetValue. The second is an
 * OriginalValue property that calls GetOriginalValue with that property's name. The third is an
 * IsChanged flag that calls GetIsChanged with the same name. The class keeps no fields of its own,
 * so any tracking lives in the base class and is looked up by the strings that nameof produces
 * here.
 */
using System;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
namespace Fenvalix.DataService.Wrappers

{
    /// <summary>
    /// Adding a column means adding all three members with the same name stem and the same type
    /// argument in each, as CONTENTID uses long in all three. A mismatched type argument would ask
    /// the base for one type while the setter stored another.
    /// </summary>
    public class DOCUMENTCOMMONCONTENTVM : ModelWrapper<DOCUMENTCOMMONCONTENT>
    {
        /// <summary>
        /// Hands the model straight to ModelWrapper without checking it, and sets nothing else,
        /// because every property below reads and writes through the base.
        /// </summary>
        public DOCUMENTCOMMONCONTENTVM(DOCUMENTCOMMONCONTENT model) : base(model)
        {
        }

        #region Properties

        /// <summary>
        /// Non-nullable long, so neither this getter nor CONTENTIDOriginalValue can yield null,
        /// unlike DOCUMENTID and LOOKUPID.
        /// </summary>
        public long CONTENTID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// nameof(CONTENTID) compiles to the literal "CONTENTID", so renaming the property also
        /// renames the key sent to the base, with no stale string left behind.
        /// </summary>
        public long CONTENTIDOriginalValue { get { return GetOriginalValue<long>(nameof(CONTENTID)); } }

        /// <summary>
        /// Only the CONTENTID setter writes this column in this class, so that setter is the only
        /// path here that can change what this flag reports.
        /// </summary>
        public bool CONTENTIDIsChanged { get { return GetIsChanged(nameof(CONTENTID)); } }
        public long INFODESCCODE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long INFODESCCODEOriginalValue { get { return GetOriginalValue<long>(nameof(INFODESCCODE)); } }

        public bool INFODESCCODEIsChanged { get { return GetIsChanged(nameof(INFODESCCODE)); } }
        public long INFOTYPECODE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long INFOTYPECODEOriginalValue { get { return GetOriginalValue<long>(nameof(INFOTYPECODE)); } }

        public bool INFOTYPECODEIsChanged { get { return GetIsChanged(nameof(INFOTYPECODE)); } }
        /// <summary>
        /// Nullable&lt;long&gt;, so both the current value and DOCUMENTIDOriginalValue may be null.
        /// A caller comparing them must allow for null on either side.
        /// </summary>
        public Nullable<long> DOCUMENTID
        {
            get { return GetValue<Nullable<long>>(); }
            set { SetValue(value); }
        }

        public Nullable<long> DOCUMENTIDOriginalValue { get { return GetOriginalValue<Nullable<long>>(nameof(DOCUMENTID)); } }

        public bool DOCUMENTIDIsChanged { get { return GetIsChanged(nameof(DOCUMENTID)); } }
        /// <summary>
        /// Free text with no length or format check in this wrapper. Any string, including null, is
        /// passed to SetValue unchanged.
        /// </summary>
        public string VALUE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string VALUEOriginalValue { get { return GetOriginalValue<string>(nameof(VALUE)); } }

        public bool VALUEIsChanged { get { return GetIsChanged(nameof(VALUE)); } }
        /// <summary>
        /// Held as a string, so any ordering on it is text order: "10" comes before "9" under
        /// ordinal comparison, unless callers pad the values.
        /// </summary>
        public string SORTVALUE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SORTVALUEOriginalValue { get { return GetOriginalValue<string>(nameof(SORTVALUE)); } }

        public bool SORTVALUEIsChanged { get { return GetIsChanged(nameof(SORTVALUE)); } }
        /// <summary>
        /// Plain int. No range is enforced here, so negative values and zero pass straight through
        /// to the model.
        /// </summary>
        public int PRIMARYCLASSIFICATION
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int PRIMARYCLASSIFICATIONOriginalValue { get { return GetOriginalValue<int>(nameof(PRIMARYCLASSIFICATION)); } }

        public bool PRIMARYCLASSIFICATIONIsChanged { get { return GetIsChanged(nameof(PRIMARYCLASSIFICATION)); } }
        public bool ISDETAIL
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISDETAILOriginalValue { get { return GetOriginalValue<bool>(nameof(ISDETAIL)); } }

        public bool ISDETAILIsChanged { get { return GetIsChanged(nameof(ISDETAIL)); } }
        public bool INPLACESUMMARY
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool INPLACESUMMARYOriginalValue { get { return GetOriginalValue<bool>(nameof(INPLACESUMMARY)); } }

        public bool INPLACESUMMARYIsChanged { get { return GetIsChanged(nameof(INPLACESUMMARY)); } }
        /// <summary>
        /// Typed as EInfoValueType, and no check is made here. An int cast to this enum that
        /// matches no declared member is stored as it is.
        /// </summary>
        public EInfoValueType VALUETYPE
        {
            get { return GetValue<EInfoValueType>(); }
            set { SetValue(value); }
        }

        public EInfoValueType VALUETYPEOriginalValue { get { return GetOriginalValue<EInfoValueType>(nameof(VALUETYPE)); } }

        public bool VALUETYPEIsChanged { get { return GetIsChanged(nameof(VALUETYPE)); } }
        /// <summary>
        /// Same enum handling as VALUETYPE, but tracked under its own name, so a change to one of
        /// them never shows in the other's IsChanged flag.
        /// </summary>
        public EInfoControlType CONTROLTYPE
        {
            get { return GetValue<EInfoControlType>(); }
            set { SetValue(value); }
        }

        public EInfoControlType CONTROLTYPEOriginalValue { get { return GetOriginalValue<EInfoControlType>(nameof(CONTROLTYPE)); } }

        public bool CONTROLTYPEIsChanged { get { return GetIsChanged(nameof(CONTROLTYPE)); } }
        public bool ISPLACETYPE
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISPLACETYPEOriginalValue { get { return GetOriginalValue<bool>(nameof(ISPLACETYPE)); } }

        public bool ISPLACETYPEIsChanged { get { return GetIsChanged(nameof(ISPLACETYPE)); } }
        public bool ISSOURCEDETAIL
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISSOURCEDETAILOriginalValue { get { return GetOriginalValue<bool>(nameof(ISSOURCEDETAIL)); } }

        public bool ISSOURCEDETAILIsChanged { get { return GetIsChanged(nameof(ISSOURCEDETAIL)); } }
        public bool ISSOURCEFIELD
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISSOURCEFIELDOriginalValue { get { return GetOriginalValue<bool>(nameof(ISSOURCEFIELD)); } }

        public bool ISSOURCEFIELDIsChanged { get { return GetIsChanged(nameof(ISSOURCEFIELD)); } }
        public bool SORTABLE
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool SORTABLEOriginalValue { get { return GetOriginalValue<bool>(nameof(SORTABLE)); } }

        public bool SORTABLEIsChanged { get { return GetIsChanged(nameof(SORTABLE)); } }
        /// <summary>
        /// The ESortType value is stored independently of SORTABLE. Nothing here clears or checks
        /// it when SORTABLE is false.
        /// </summary>
        public ESortType SORTTYPE
        {
            get { return GetValue<ESortType>(); }
            set { SetValue(value); }
        }

        public ESortType SORTTYPEOriginalValue { get { return GetOriginalValue<ESortType>(nameof(SORTTYPE)); } }

        public bool SORTTYPEIsChanged { get { return GetIsChanged(nameof(SORTTYPE)); } }
        /// <summary>
        /// Nullable like DOCUMENTID, so an absent lookup is null rather than 0.
        /// LOOKUPIDOriginalValue follows the same rule.
        /// </summary>
        public Nullable<long> LOOKUPID
        {
            get { return GetValue<Nullable<long>>(); }
            set { SetValue(value); }
        }

        public Nullable<long> LOOKUPIDOriginalValue { get { return GetOriginalValue<Nullable<long>>(nameof(LOOKUPID)); } }

        public bool LOOKUPIDIsChanged { get { return GetIsChanged(nameof(LOOKUPID)); } }
        public long TABLENAMEID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long TABLENAMEIDOriginalValue { get { return GetOriginalValue<long>(nameof(TABLENAMEID)); } }

        public bool TABLENAMEIDIsChanged { get { return GetIsChanged(nameof(TABLENAMEID)); } }
        public bool ISCONTENT
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISCONTENTOriginalValue { get { return GetOriginalValue<bool>(nameof(ISCONTENT)); } }

        public bool ISCONTENTIsChanged { get { return GetIsChanged(nameof(ISCONTENT)); } }
        /// <summary>
        /// Kept apart from VALUE. Each passes its own name to the base, so editing one leaves the
        /// other's original value and change flag as they were.
        /// </summary>
        public string VALUESTRING
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string VALUESTRINGOriginalValue { get { return GetOriginalValue<string>(nameof(VALUESTRING)); } }

        public bool VALUESTRINGIsChanged { get { return GetIsChanged(nameof(VALUESTRING)); } }
        #endregion

    }
}
