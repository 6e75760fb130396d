/*
 * Exposes each column of a FAMILYASSERTION model as a typed property backed by the
 * ModelWrapper<FAMILYASSERTION> base. Every column gets a read-write property, an ...OriginalValue
 * getter and an ...IsChanged getter, all sharing one string key. Reads go through GetValue and
 * writes through SetValue; the original-value and changed queries go through GetOriginalValue and
 * GetIsChanged. No fields are declared here, and the model is handed straight to the base
 * constructor.
 */
namespace Fenvalix.DataService.Wrappers
{
    using Fenvalix.Models;

    /// <summary>
    /// Simple projection wrapper for FAMILYASSERTION.
    /// </summary>
    public class FAMILYASSERTIONVM
        : ModelWrapper<FAMILYASSERTION>
    {
        /// <summary>
        /// Overrides no initialization hooks, so only scalar columns are exposed and no nested
        /// wrappers or collections are created.
        /// </summary>
        public FAMILYASSERTIONVM(FAMILYASSERTION model)
            : base(model) { }

        /// <summary>
        /// ASSERTIONID is the only long column read as non-nullable here; the other long ids use
        /// long? and accept null.
        /// </summary>
        public long ASSERTIONID
        {
            get { return GetValue<long>("ASSERTIONID"); }
            set { SetValue(value, "ASSERTIONID"); }
        }

        public long ASSERTIONIDOriginalValue
        {
            // Returns the base's original value for the same "ASSERTIONID" key the property uses,
            // so the two can be compared to see what an edit replaced.
            get { return GetOriginalValue<long>("ASSERTIONID"); }
        }

        public bool ASSERTIONIDIsChanged
        {
            get { return GetIsChanged("ASSERTIONID"); }
        }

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

        /// <summary>
        /// SUBJECTTYPE and SUBJECTID are separate nullable columns with no cross-check here, so one
        /// can be set or cleared without the other. The same holds for SUBJECT2TYPE below.
        /// </summary>
        public long? SUBJECTTYPE
        {
            get { return GetValue<long?>("SUBJECTTYPE"); }
            set { SetValue(value, "SUBJECTTYPE"); }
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
            get { return GetValue<long?>("SUBJECTID"); }
            set { SetValue(value, "SUBJECTID"); }
        }

        public long? SUBJECTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("SUBJECTID"); }
        }

        public bool SUBJECTIDIsChanged
        {
            get { return GetIsChanged("SUBJECTID"); }
        }

        /// <summary>
        /// SEQUENCENO is passed through without ordering or uniqueness checks, so this wrapper does
        /// not detect duplicates or gaps.
        /// </summary>
        public long? SEQUENCENO
        {
            get { return GetValue<long?>("SEQUENCENO"); }
            set { SetValue(value, "SEQUENCENO"); }
        }

        public long? SEQUENCENOOriginalValue
        {
            get { return GetOriginalValue<long?>("SEQUENCENO"); }
        }

        public bool SEQUENCENOIsChanged
        {
            get { return GetIsChanged("SEQUENCENO"); }
        }

        public long? SUBJECT2TYPE
        {
            get { return GetValue<long?>("SUBJECT2TYPE"); }
            set { SetValue(value, "SUBJECT2TYPE"); }
        }

        public long? SUBJECT2TYPEOriginalValue
        {
            get { return GetOriginalValue<long?>("SUBJECT2TYPE"); }
        }

        public bool SUBJECT2TYPEIsChanged
        {
            get { return GetIsChanged("SUBJECT2TYPE"); }
        }

        public long? FAMILYGROUPID
        {
            get { return GetValue<long?>("FAMILYGROUPID"); }
            set { SetValue(value, "FAMILYGROUPID"); }
        }

        public long? FAMILYGROUPIDOriginalValue
        {
            get { return GetOriginalValue<long?>("FAMILYGROUPID"); }
        }

        public bool FAMILYGROUPIDIsChanged
        {
            get { return GetIsChanged("FAMILYGROUPID"); }
        }

        /// <summary>
        /// RELATION1CODE and RELATION2CODE are independent nullable codes; neither setter looks at
        /// the other column.
        /// </summary>
        public long? RELATION1CODE
        {
            get { return GetValue<long?>("RELATION1CODE"); }
            set { SetValue(value, "RELATION1CODE"); }
        }

        public long? RELATION1CODEOriginalValue
        {
            get { return GetOriginalValue<long?>("RELATION1CODE"); }
        }

        public bool RELATION1CODEIsChanged
        {
            get { return GetIsChanged("RELATION1CODE"); }
        }

        public long? RELATION2CODE
        {
            get { return GetValue<long?>("RELATION2CODE"); }
            set { SetValue(value, "RELATION2CODE"); }
        }

        public long? RELATION2CODEOriginalValue
        {
            get { return GetOriginalValue<long?>("RELATION2CODE"); }
        }

        public bool RELATION2CODEIsChanged
        {
            get { return GetIsChanged("RELATION2CODE"); }
        }

        /// <summary>
        /// PARENTCHILD is a non-nullable int rather than a long like the other numeric columns, and
        /// the int type argument must match the property type.
        /// </summary>
        public int PARENTCHILD
        {
            get { return GetValue<int>("PARENTCHILD"); }
            set { SetValue(value, "PARENTCHILD"); }
        }

        public int PARENTCHILDOriginalValue
        {
            get { return GetOriginalValue<int>("PARENTCHILD"); }
        }

        public bool PARENTCHILDIsChanged
        {
            get { return GetIsChanged("PARENTCHILD"); }
        }

        /// <summary>
        /// The text columns from here on are read and written as plain strings, with no trimming,
        /// length limit or null check before SetValue.
        /// </summary>
        public string RATIONALE
        {
            get { return GetValue<string>("RATIONALE"); }
            set { SetValue(value, "RATIONALE"); }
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
            get { return GetValue<string>("INFORMANT"); }
            set { SetValue(value, "INFORMANT"); }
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
        /// INFORATING is a nullable long passed to SetValue as given; this wrapper enforces no
        /// range.
        /// </summary>
        public long? INFORATING
        {
            get { return GetValue<long?>("INFORATING"); }
            set { SetValue(value, "INFORATING"); }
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
            get { return GetValue<string>("EVIDENCEASSESSMENT"); }
            set { SetValue(value, "EVIDENCEASSESSMENT"); }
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
            get { return GetValue<string>("REMARKS"); }
            set { SetValue(value, "REMARKS"); }
        }

        public string REMARKSOriginalValue
        {
            get { return GetOriginalValue<string>("REMARKS"); }
        }

        public bool REMARKSIsChanged
        {
            // REMARKSIsChanged ends the list. A new column needs all three members using one
            // shared key, so that its change flag and original value follow the same entry as its
            // getter and setter.
            get { return GetIsChanged("REMARKS"); }
        }
    }
}
