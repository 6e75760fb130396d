/*
 * Wraps an EVENTASSERTION model so its fields are read and written through the ModelWrapper base.
 * Each field is a trio of a read-write property, an OriginalValue getter and an IsChanged getter.
 * The two companion getters find their field by a string literal that repeats the property name.
 * Among the value-type fields, only ASSERTIONID and ISPRINCIPAL are non-nullable.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class EVENTASSERTIONVM : ModelWrapper<EVENTASSERTION>
    {
        /// <summary>
        /// The class adds no fields of its own, so all state for the properties below is reached
        /// through the base class.
        /// </summary>
        public EVENTASSERTIONVM(EVENTASSERTION model)
        : base(model) { }

        /// <summary>
        /// ASSERTIONID is a plain long, so unlike DOCUMENTID and the other long? columns, its
        /// getter can never return null.
        /// </summary>
        public long ASSERTIONID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long ASSERTIONIDOriginalValue
        {
            get { return GetOriginalValue<long>("ASSERTIONID"); }
        }

        public bool ASSERTIONIDIsChanged
        {
            get { return GetIsChanged("ASSERTIONID"); }
        }

        /// <summary>
        /// DOCUMENTID, SUBJECTTYPE, SUBJECTID, SEQUENCENO, EVENTID and ROLECODE all carry long?.
        /// Each of their companions passes long? as its type argument, matching the property it
        /// reports on.
        /// </summary>
        public long? DOCUMENTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? DOCUMENTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("DOCUMENTID"); }
        }

        public bool DOCUMENTIDIsChanged
        {
            get { return GetIsChanged("DOCUMENTID"); }
        }

        public long? SUBJECTTYPE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SUBJECTTYPEOriginalValue
        {
            get { return GetOriginalValue<long?>("SUBJECTTYPE"); }
        }

        public bool SUBJECTTYPEIsChanged
        {
            get { return GetIsChanged("SUBJECTTYPE"); }
        }

        public long? SUBJECTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SUBJECTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("SUBJECTID"); }
        }

        public bool SUBJECTIDIsChanged
        {
            get { return GetIsChanged("SUBJECTID"); }
        }

        public long? SEQUENCENO
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SEQUENCENOOriginalValue
        {
            get { return GetOriginalValue<long?>("SEQUENCENO"); }
        }

        public bool SEQUENCENOIsChanged
        {
            get { return GetIsChanged("SEQUENCENO"); }
        }

        public long? EVENTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? EVENTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("EVENTID"); }
        }

        public bool EVENTIDIsChanged
        {
            get { return GetIsChanged("EVENTID"); }
        }

        public long? ROLECODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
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
        /// ISPRINCIPAL is a non-nullable bool, and ISPRINCIPALIsChanged is a separate bool. One
        /// holds the flag itself and the other only says whether that flag differs from its
        /// original.
        /// </summary>
        public bool ISPRINCIPAL
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISPRINCIPALOriginalValue
        {
            get { return GetOriginalValue<bool>("ISPRINCIPAL"); }
        }

        public bool ISPRINCIPALIsChanged
        {
            get { return GetIsChanged("ISPRINCIPAL"); }
        }

        /// <summary>
        /// The string columns from CAUSE to REMARKS are passed to SetValue as given. This wrapper
        /// adds no length checks and no empty-string or null checks.
        /// </summary>
        public string CAUSE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CAUSEOriginalValue
        {
            get { return GetOriginalValue<string>("CAUSE"); }
        }

        public bool CAUSEIsChanged
        {
            get { return GetIsChanged("CAUSE"); }
        }

        public string RATIONALE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string RATIONALEOriginalValue
        {
            get { return GetOriginalValue<string>("RATIONALE"); }
        }

        public bool RATIONALEIsChanged
        {
            get { return GetIsChanged("RATIONALE"); }
        }

        public string INFORMANT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string INFORMANTOriginalValue
        {
            get { return GetOriginalValue<string>("INFORMANT"); }
        }

        public bool INFORMANTIsChanged
        {
            get { return GetIsChanged("INFORMANT"); }
        }

        /// <summary>
        /// INFORATING is a long? placed among the string columns. Its trio uses long? throughout,
        /// so a null rating passes through as null.
        /// </summary>
        public long? INFORATING
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? INFORATINGOriginalValue
        {
            get { return GetOriginalValue<long?>("INFORATING"); }
        }

        public bool INFORATINGIsChanged
        {
            get { return GetIsChanged("INFORATING"); }
        }

        public string EVIDENCEASSESSMENT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVIDENCEASSESSMENTOriginalValue
        {
            get { return GetOriginalValue<string>("EVIDENCEASSESSMENT"); }
        }

        public bool EVIDENCEASSESSMENTIsChanged
        {
            get { return GetIsChanged("EVIDENCEASSESSMENT"); }
        }

        public string REMARKS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string REMARKSOriginalValue
        {
            get { return GetOriginalValue<string>("REMARKS"); }
        }

        /// <summary>
        /// A column added after REMARKS needs its own property, OriginalValue getter and IsChanged
        /// getter. The literal in both companions must match the new property name.
        /// </summary>
        public bool REMARKSIsChanged
        {
            get { return GetIsChanged("REMARKS"); }
        }

    }
}
