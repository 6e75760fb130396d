/*
 * Wraps an EXTERNALSYNC model so its fields can be read, edited and compared with their starting
 * values through the ModelWrapper base class. As in EXTERNALSYNCFILEVM, every wrapped field is a
 * trio: a GetValue/SetValue property, a GetOriginalValue property and a GetIsChanged flag, all
 * resolved against the model given to the constructor. Besides the sync ids and audit columns, it
 * also wraps SYNCFILEPATH and SYNCFILETYPE, plus string-typed CreatedDate, UpdatedDate, CreatedBy
 * and UpdatedBy fields. HIDDEN is the only member held outside the model.
 */
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataService.Wrappers
{
    public class EXTERNALSYNCVM : ModelWrapper<EXTERNALSYNC>
    {
        /// <summary>
        /// Plain auto-property kept on the wrapper, not the model. Setting it makes no SetValue
        /// call, and it has no OriginalValue or IsChanged member, so it sits outside whatever
        /// change tracking ModelWrapper does.
        /// </summary>
        public bool HIDDEN { get; set; }

        /// <summary>
        /// Only passes the model on; no property is given a default here.
        /// </summary>
        public EXTERNALSYNCVM(EXTERNALSYNC model) : base(model)
        {
        }
        public long SYNCID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long SYNCIDOriginalValue
        {
            get { return GetOriginalValue<long>(); }
        }

        public bool SYNCIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// Nullable here, while EXTERNALSYNCFILEVM.SYNCFILEID is a plain long, so a sync record may
        /// hold no file id. The Get type arguments follow the nullable type.
        /// </summary>
        public long? SYNCFILEID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SYNCFILEIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool SYNCFILEIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        public string SYNCUNIQUEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCUNIQUEIDOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SYNCUNIQUEIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// SYNCID1 to SYNCID4 are four separate string fields with identical accessors; this class
        /// ties none of them to another or to SYNCUNIQUEID.
        /// </summary>
        public string SYNCID1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID1OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SYNCID1IsChanged
        {
            get { return GetIsChanged(); }
        }
        public string SYNCID2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID2OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SYNCID2IsChanged
        {
            get { return GetIsChanged(); }
        }
        public string SYNCID3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID3OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SYNCID3IsChanged
        {
            get { return GetIsChanged(); }
        }
        public string SYNCID4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID4OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SYNCID4IsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// A single string, not a collection: this class does not split or parse it.
        /// </summary>
        public string UIDLIST
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string UIDLISTOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool UIDLISTIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// CLOOZID and CLOOZRECTYPE are plain long, unlike the nullable audit ids below, so they
        /// always read as a number.
        /// </summary>
        public long CLOOZID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long CLOOZIDOriginalValue
        {
            get { return GetOriginalValue<long>(); }
        }

        public bool CLOOZIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        public long CLOOZRECTYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long CLOOZRECTYPEOriginalValue
        {
            get { return GetOriginalValue<long>(); }
        }

        public bool CLOOZRECTYPEIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// The audit ids and dates are nullable and are read with matching nullable type arguments.
        /// </summary>
        public long? CREATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }

        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>(); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged(); }
        }
        public long? UPDATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>(); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// SYNCFILEPATH and SYNCFILETYPE repeat the names and types used in EXTERNALSYNCFILEVM, but
        /// here they resolve against this wrapper's EXTERNALSYNC model; nothing in this class
        /// passes an edit on to an EXTERNALSYNCFILEVM.
        /// </summary>
        public string SYNCFILEPATH
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCFILEPATHOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SYNCFILEPATHIsChanged
        {
            get { return GetIsChanged(); }
        }
        public long SYNCFILETYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long SYNCFILETYPEOriginalValue
        {
            get { return GetOriginalValue<long>(); }
        }

        public bool SYNCFILETYPEIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// A string property distinct from the DateTime? CREATEDDATE above. Each goes through its
        /// own GetValue and SetValue calls, and this class copies or converts nothing between them.
        /// </summary>
        public string CreatedDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CreatedDateOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool CreatedDateIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// Same split as CreatedDate: a string kept apart from UPDATEDDATE.
        /// </summary>
        public string UpdatedDate
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string UpdatedDateOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool UpdatedDateIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// CreatedBy and UpdatedBy are strings tracked on their own, next to the numeric
        /// CREATEDBYID and UPDATEDBYID; nothing here looks one up from the other.
        /// </summary>
        public string CreatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string CreatedByOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool CreatedByIsChanged
        {
            get { return GetIsChanged(); }
        }
        public string UpdatedBy
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string UpdatedByOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool UpdatedByIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// A string alongside the numeric SYNCFILETYPE; the two are read and changed independently.
        /// </summary>
        public string ExternalFileType
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ExternalFileTypeOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ExternalFileTypeIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// Tracked like every other wrapped field, with its own original value and change flag.
        /// </summary>
        public string NameValue
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string NameValueOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        /// <summary>
        /// Each IsChanged getter calls GetIsChanged with no argument, so the base class alone
        /// decides which field's change state it reports.
        /// </summary>
        public bool NameValueIsChanged
        {
            get { return GetIsChanged(); }
        }
    }
}
