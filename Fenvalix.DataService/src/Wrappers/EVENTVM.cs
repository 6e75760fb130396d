/*
 * Presents an EVENT model as typed properties whose reads and writes all go through the
 * ModelWrapper<EVENT> base rather than touching the model directly. Each column gets three
 * members: a read-write property calling GetValue and SetValue, an ...OriginalValue getter calling
 * GetOriginalValue, and an ...IsChanged getter calling GetIsChanged. All three pass the same
 * string key, the column name, so they refer to one tracked entry. The class declares no fields:
 * the model is handed to the base constructor, and any per-column state lives there.
 */
namespace Fenvalix.DataService.Wrappers
{
    using Fenvalix.Models;
    using System;

    /// <summary>
    /// Simple projection wrapper for EVENT.
    /// </summary>
    public class EVENTVM
        : ModelWrapper<EVENT>
    {
        /// <summary>
        /// The model is forwarded unchanged to the base constructor. This class overrides no
        /// initialization hooks, so it exposes only scalar columns and creates no nested wrappers
        /// or collections.
        /// </summary>
        public EVENTVM(EVENT model)
            : base(model) { }

        /// <summary>
        /// The string key is the only link between this property and its tracked value. Renaming
        /// the property leaves the key "EVENTID" in place. Changing the key alone would point the
        /// getter and setter at a different entry than EVENTIDOriginalValue and EVENTIDIsChanged.
        /// </summary>
        public long EVENTID
        {
            // The type argument long matches the non-nullable property type. The other id columns
            // below use long?, so they can hold null while this one cannot.
            get { return GetValue<long>("EVENTID"); }
            // SetValue takes the value first and the key second.
            set { SetValue(value, "EVENTID"); }
        }

        /// <summary>
        /// Returns what the base reports as the original value for the same key, so comparing it
        /// with EVENTID shows what an edit replaced.
        /// </summary>
        public long EVENTIDOriginalValue
        {
            get { return GetOriginalValue<long>("EVENTID"); }
        }

        /// <summary>
        /// Read-only counterpart to EVENTIDOriginalValue; both read base state for the key, and
        /// neither writes it.
        /// </summary>
        public bool EVENTIDIsChanged
        {
            get { return GetIsChanged("EVENTID"); }
        }

        /// <summary>
        /// HIGHEREVENTID is a long?, so an assigned null is passed to SetValue as a null long?
        /// rather than being rejected here.
        /// </summary>
        public long? HIGHEREVENTID
        {
            get { return GetValue<long?>("HIGHEREVENTID"); }
            set { SetValue(value, "HIGHEREVENTID"); }
        }

        public long? HIGHEREVENTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("HIGHEREVENTID"); }
        }

        public bool HIGHEREVENTIDIsChanged
        {
            get { return GetIsChanged("HIGHEREVENTID"); }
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

        public long? EVENTTYPECODE
        {
            get { return GetValue<long?>("EVENTTYPECODE"); }
            set { SetValue(value, "EVENTTYPECODE"); }
        }

        public long? EVENTTYPECODEOriginalValue
        {
            get { return GetOriginalValue<long?>("EVENTTYPECODE"); }
        }

        public bool EVENTTYPECODEIsChanged
        {
            get { return GetIsChanged("EVENTTYPECODE"); }
        }

        /// <summary>
        /// TITLE, like the other string columns, is read with GetValue&lt;string&gt;. This class
        /// adds no trimming, length limit or null check, so whatever the caller assigns reaches
        /// SetValue as is.
        /// </summary>
        public string TITLE
        {
            get { return GetValue<string>("TITLE"); }
            set { SetValue(value, "TITLE"); }
        }

        public string TITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TITLE"); }
        }

        public bool TITLEIsChanged
        {
            get { return GetIsChanged("TITLE"); }
        }

        public string SUBJECTTITLE
        {
            get { return GetValue<string>("SUBJECTTITLE"); }
            set { SetValue(value, "SUBJECTTITLE"); }
        }

        public string SUBJECTTITLEOriginalValue
        {
            get { return GetOriginalValue<string>("SUBJECTTITLE"); }
        }

        public bool SUBJECTTITLEIsChanged
        {
            get { return GetIsChanged("SUBJECTTITLE"); }
        }

        /// <summary>
        /// TITLELOCKED is a non-nullable bool, so this wrapper cannot express an unset lock state,
        /// and the bool type argument must match the property.
        /// </summary>
        public bool TITLELOCKED
        {
            get { return GetValue<bool>("TITLELOCKED"); }
            set { SetValue(value, "TITLELOCKED"); }
        }

        public bool TITLELOCKEDOriginalValue
        {
            get { return GetOriginalValue<bool>("TITLELOCKED"); }
        }

        public bool TITLELOCKEDIsChanged
        {
            get { return GetIsChanged("TITLELOCKED"); }
        }

        /// <summary>
        /// DATE is carried as a string, so no parsing or validation happens in this wrapper. The
        /// typed value is in the separate SORTDATE column, and setting one here does not touch the
        /// other.
        /// </summary>
        public string DATE
        {
            get { return GetValue<string>("DATE"); }
            set { SetValue(value, "DATE"); }
        }

        public string DATEOriginalValue
        {
            get { return GetOriginalValue<string>("DATE"); }
        }

        public bool DATEIsChanged
        {
            get { return GetIsChanged("DATE"); }
        }

        public DateTime? SORTDATE
        {
            get { return GetValue<DateTime?>("SORTDATE"); }
            set { SetValue(value, "SORTDATE"); }
        }

        public DateTime? SORTDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("SORTDATE"); }
        }

        public bool SORTDATEIsChanged
        {
            get { return GetIsChanged("SORTDATE"); }
        }

        public long? PLACEID
        {
            get { return GetValue<long?>("PLACEID"); }
            set { SetValue(value, "PLACEID"); }
        }

        public long? PLACEIDOriginalValue
        {
            get { return GetOriginalValue<long?>("PLACEID"); }
        }

        public bool PLACEIDIsChanged
        {
            get { return GetIsChanged("PLACEID"); }
        }

        public string PLACEDETAIL
        {
            get { return GetValue<string>("PLACEDETAIL"); }
            set { SetValue(value, "PLACEDETAIL"); }
        }

        public string PLACEDETAILOriginalValue
        {
            get { return GetOriginalValue<string>("PLACEDETAIL"); }
        }

        public bool PLACEDETAILIsChanged
        {
            get { return GetIsChanged("PLACEDETAIL"); }
        }

        public string DESCRIPTION
        {
            get { return GetValue<string>("DESCRIPTION"); }
            set { SetValue(value, "DESCRIPTION"); }
        }

        public string DESCRIPTIONOriginalValue
        {
            get { return GetOriginalValue<string>("DESCRIPTION"); }
        }

        public bool DESCRIPTIONIsChanged
        {
            get { return GetIsChanged("DESCRIPTION"); }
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
            get { return GetIsChanged("REMARKS"); }
        }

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
        /// INFORATING is a nullable long with no range check here; any value, including a negative
        /// one, goes straight to SetValue.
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

        public string TIP
        {
            get { return GetValue<string>("TIP"); }
            set { SetValue(value, "TIP"); }
        }

        public string TIPOriginalValue
        {
            get { return GetOriginalValue<string>("TIP"); }
        }

        public bool TIPIsChanged
        {
            get { return GetIsChanged("TIP"); }
        }

        /// <summary>
        /// This class never fills the created and updated columns on its own. Like every other
        /// column, they are written here only through their public setters.
        /// </summary>
        public long? CREATEDBYID
        {
            get { return GetValue<long?>("CREATEDBYID"); }
            set { SetValue(value, "CREATEDBYID"); }
        }

        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("CREATEDBYID"); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged("CREATEDBYID"); }
        }

        /// <summary>
        /// CREATEDDATE and UPDATEDDATE are DateTime? values read and written as given, with no
        /// time-zone conversion in this wrapper.
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>("CREATEDDATE"); }
            set { SetValue(value, "CREATEDDATE"); }
        }

        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("CREATEDDATE"); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged("CREATEDDATE"); }
        }

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>("UPDATEDBYID"); }
            set { SetValue(value, "UPDATEDBYID"); }
        }

        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("UPDATEDBYID"); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged("UPDATEDBYID"); }
        }

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>("UPDATEDDATE"); }
            set { SetValue(value, "UPDATEDDATE"); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        /// <summary>
        /// UPDATEDDATEIsChanged closes the pattern. A new column needs the same three members
        /// sharing one key, or its change flag and original value will query a different entry than
        /// its getter and setter.
        /// </summary>
        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }
  }
}
