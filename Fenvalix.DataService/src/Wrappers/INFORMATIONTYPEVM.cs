/*
 * Wraps an INFORMATIONTYPE model so each of its columns can be read, edited and compared with the
 * original value that the base class reports. No property stores anything itself. Each one reads
 * and writes through the base class's GetValue and SetValue, and its OriginalValue and IsChanged
 * companions ask the base about the same property by nameof, so the property name is the shared
 * key. Validate adds cross-field rules that tie CONTROLTYPE to VALUETYPE, CONSTRAINEDIT, AUTOFILL
 * and HISTORY, and reports each broken rule against CONTROLTYPE.
 */
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataService.Wrappers
{
    public class INFORMATIONTYPEVM : ModelWrapper<INFORMATIONTYPE>
    {
        /// <summary>
        /// Because this is an iterator, no rule is checked until the caller enumerates the results.
        /// The three checks are independent, so one record can yield two or three results at once.
        /// Only CONTROLTYPE 2 passes all three rules whatever the other fields hold, and
        /// CONTROLTYPE 1 can still fail the first two.
        /// </summary>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            // VALUETYPE 5 is allowed only with CONTROLTYPE 2. For example, CONTROLTYPE 1 with
            // VALUETYPE 5 yields this result, while CONTROLTYPE 2 with VALUETYPE 5 yields nothing.
            if (this.CONTROLTYPE != 2 && this.VALUETYPE == 5)
                yield return new ValidationResult("Only text controls with drop downs support LookupIndex values.", new[] { "CONTROLTYPE" });
            // A true CONSTRAINEDIT needs CONTROLTYPE 2, and with CONSTRAINEDIT false this rule
            // never fires, whatever the control type.
            if (this.CONTROLTYPE != 2 && this.CONSTRAINEDIT)
                yield return new ValidationResult("Only text controls with drop downs support constrained editing.", new[] { "CONTROLTYPE" });
            // AUTOFILL or HISTORY needs CONTROLTYPE 1 or 2. For example, CONTROLTYPE 3 with
            // HISTORY true and CONSTRAINEDIT true yields this result and the one above, both
            // listed under CONTROLTYPE.
            if ((this.CONTROLTYPE != 2 && this.CONTROLTYPE != 1) && (this.AUTOFILL || this.HISTORY))
                yield return new ValidationResult("Only text controls and text w/drop downs support autocompletion.", new[] { "CONTROLTYPE" });
        }

        /// <summary>
        /// Hands the model to the base class, which serves every property below, and the
        /// constructor body does nothing further.
        /// </summary>
        public INFORMATIONTYPEVM(INFORMATIONTYPE model)
            : base(model)
        {
        }

        /// <summary>
        /// Like every property in this class, reads and writes go to the base class, and the two
        /// companion members below ask the base about the same name through nameof(ID), so renaming
        /// the property keeps all three in step.
        /// </summary>
        public long ID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long IDOriginalValue => GetOriginalValue<long>(nameof(ID));
        /// <summary>
        /// True when the base class reports ID as changed, and each IsChanged member in this class
        /// works the same way for its own property.
        /// </summary>
        public bool IDIsChanged => GetIsChanged(nameof(ID));

        public long INFOTYPECODE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long INFOTYPECODEOriginalValue => GetOriginalValue<long>(nameof(INFOTYPECODE));
        public bool INFOTYPECODEIsChanged => GetIsChanged(nameof(INFOTYPECODE));

        /// <summary>
        /// Unlike the other numeric codes this one is nullable, so a missing class code stays null
        /// instead of becoming 0, and CLASSCODEOriginalValue can be null too.
        /// </summary>
        public long? CLASSCODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? CLASSCODEOriginalValue => GetOriginalValue<long?>(nameof(CLASSCODE));
        public bool CLASSCODEIsChanged => GetIsChanged(nameof(CLASSCODE));

        public string LABEL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string LABELOriginalValue => GetOriginalValue<string>(nameof(LABEL));
        public bool LABELIsChanged => GetIsChanged(nameof(LABEL));

        public string HELPTEXT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string HELPTEXTOriginalValue => GetOriginalValue<string>(nameof(HELPTEXT));
        public bool HELPTEXTIsChanged => GetIsChanged(nameof(HELPTEXT));

        public string SAMPLEINPUT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SAMPLEINPUTOriginalValue => GetOriginalValue<string>(nameof(SAMPLEINPUT));
        public bool SAMPLEINPUTIsChanged => GetIsChanged(nameof(SAMPLEINPUT));

        public string VALIDATION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string VALIDATIONOriginalValue => GetOriginalValue<string>(nameof(VALIDATION));
        public bool VALIDATIONIsChanged => GetIsChanged(nameof(VALIDATION));

        public long VALUETYPE
        {
            get { return GetValue<long>(); }
            set 
            {
                // The setter only calls SetValue and never checks the rule linking VALUETYPE 5 to
                // CONTROLTYPE. An invalid combination can therefore be assigned and is reported
                // only when Validate is enumerated.
                SetValue(value);
            }
        }
        public long VALUETYPEOriginalValue => GetOriginalValue<long>(nameof(VALUETYPE));
        public bool VALUETYPEIsChanged => GetIsChanged(nameof(VALUETYPE));

        public long MAXTEXTWIDTH
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long MAXTEXTWIDTHOriginalValue => GetOriginalValue<long>(nameof(MAXTEXTWIDTH));
        public bool MAXTEXTWIDTHIsChanged => GetIsChanged(nameof(MAXTEXTWIDTH));

        public long TEXTALIGN
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long TEXTALIGNOriginalValue => GetOriginalValue<long>(nameof(TEXTALIGN));
        public bool TEXTALIGNIsChanged => GetIsChanged(nameof(TEXTALIGN));

        public long CONTROLTYPE
        {
            get { return GetValue<long>(); }
            set 
            {
                // As with VALUETYPE, nothing here re-checks the dependent flags, so changing
                // CONTROLTYPE can make CONSTRAINEDIT, AUTOFILL or HISTORY invalid with no error
                // until Validate runs.
                SetValue(value);
            }
        }
        public long CONTROLTYPEOriginalValue => GetOriginalValue<long>(nameof(CONTROLTYPE));
        public bool CONTROLTYPEIsChanged => GetIsChanged(nameof(CONTROLTYPE));

        public long CONTROLWIDTH
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long CONTROLWIDTHOriginalValue => GetOriginalValue<long>(nameof(CONTROLWIDTH));
        public bool CONTROLWIDTHIsChanged => GetIsChanged(nameof(CONTROLWIDTH));

        public long BASELANGUAGE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long BASELANGUAGEOriginalValue => GetOriginalValue<long>(nameof(BASELANGUAGE));
        public bool BASELANGUAGEIsChanged => GetIsChanged(nameof(BASELANGUAGE));

        public bool ISPLACETYPE
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISPLACETYPEOriginalValue => GetOriginalValue<bool>(nameof(ISPLACETYPE));
        public bool ISPLACETYPEIsChanged => GetIsChanged(nameof(ISPLACETYPE));

        public bool ISSOURCEDETAIL
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISSOURCEDETAILOriginalValue => GetOriginalValue<bool>(nameof(ISSOURCEDETAIL));
        public bool ISSOURCEDETAILIsChanged => GetIsChanged(nameof(ISSOURCEDETAIL));

        public bool ISSOURCEFIELD
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISSOURCEFIELDOriginalValue => GetOriginalValue<bool>(nameof(ISSOURCEFIELD));
        public bool ISSOURCEFIELDIsChanged => GetIsChanged(nameof(ISSOURCEFIELD));

        /// <summary>
        /// One of the flags that Validate checks against CONTROLTYPE, and true is accepted only
        /// with CONTROLTYPE 2.
        /// </summary>
        public bool CONSTRAINEDIT
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool CONSTRAINEDITOriginalValue => GetOriginalValue<bool>(nameof(CONSTRAINEDIT));
        public bool CONSTRAINEDITIsChanged => GetIsChanged(nameof(CONSTRAINEDIT));

        /// <summary>
        /// AUTOFILL and HISTORY are tested together in Validate, and either one being true requires
        /// CONTROLTYPE 1 or 2.
        /// </summary>
        public bool AUTOFILL
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool AUTOFILLOriginalValue => GetOriginalValue<bool>(nameof(AUTOFILL));
        public bool AUTOFILLIsChanged => GetIsChanged(nameof(AUTOFILL));

        public bool HISTORY
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool HISTORYOriginalValue => GetOriginalValue<bool>(nameof(HISTORY));
        public bool HISTORYIsChanged => GetIsChanged(nameof(HISTORY));

        public long REPORTINGPRIORITY
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long REPORTINGPRIORITYOriginalValue => GetOriginalValue<long>(nameof(REPORTINGPRIORITY));
        public bool REPORTINGPRIORITYIsChanged => GetIsChanged(nameof(REPORTINGPRIORITY));

        public string REPORTINGLABEL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string REPORTINGLABELOriginalValue => GetOriginalValue<string>(nameof(REPORTINGLABEL));
        public bool REPORTINGLABELIsChanged => GetIsChanged(nameof(REPORTINGLABEL));

        /// <summary>
        /// Typed int, unlike the long used by most numeric properties here, so its getter and
        /// OriginalValue pass int as the type argument.
        /// </summary>
        public int SORTORDER
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int SORTORDEROriginalValue => GetOriginalValue<int>(nameof(SORTORDER));
        public bool SORTORDERIsChanged => GetIsChanged(nameof(SORTORDER));

        public bool SORTABLE
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool SORTABLEOriginalValue => GetOriginalValue<bool>(nameof(SORTABLE));
        public bool SORTABLEIsChanged => GetIsChanged(nameof(SORTABLE));

        public long SORTTYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long SORTTYPEOriginalValue => GetOriginalValue<long>(nameof(SORTTYPE));
        public bool SORTTYPEIsChanged => GetIsChanged(nameof(SORTTYPE));

        public long TABLENAMEID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long TABLENAMEIDOriginalValue => GetOriginalValue<long>(nameof(TABLENAMEID));
        public bool TABLENAMEIDIsChanged => GetIsChanged(nameof(TABLENAMEID));

        public long USAGECATEGORY
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long USAGECATEGORYOriginalValue => GetOriginalValue<long>(nameof(USAGECATEGORY));
        public bool USAGECATEGORYIsChanged => GetIsChanged(nameof(USAGECATEGORY));

        public long CONTENTTYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long CONTENTTYPEOriginalValue => GetOriginalValue<long>(nameof(CONTENTTYPE));
        public bool CONTENTTYPEIsChanged => GetIsChanged(nameof(CONTENTTYPE));

        public bool ISPUBLIC
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISPUBLICOriginalValue => GetOriginalValue<bool>(nameof(ISPUBLIC));
        public bool ISPUBLICIsChanged => GetIsChanged(nameof(ISPUBLIC));

        /// <summary>
        /// Nullable, so a record with no update date keeps null, and UPDATEDDATEOriginalValue can
        /// be null as well.
        /// </summary>
        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>(nameof(UPDATEDDATE));
        public bool UPDATEDDATEIsChanged => GetIsChanged(nameof(UPDATEDDATE));
    }
}
