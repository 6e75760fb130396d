/*
 * Wraps an EXTERNALSYNCFILE model so its fields can be read, edited and checked for edits through
 * the ModelWrapper base class. Each wrapped field is a trio: a get/set property routed through
 * GetValue and SetValue, a read-only OriginalValue property from GetOriginalValue, and a read-only
 * IsChanged flag from GetIsChanged. The model passed to the constructor is the only state those
 * calls share, and V3FileID is kept apart from it.
 */
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataService.Wrappers
{
    public class EXTERNALSYNCFILEVM : ModelWrapper<EXTERNALSYNCFILE>
    {
        /// <summary>
        /// Hands the model to the base class; nothing else is set up here.
        /// </summary>
        public EXTERNALSYNCFILEVM(EXTERNALSYNCFILE model) : base(model)
        {
        }
        /// <summary>
        /// No accessor passes a field name, so how each call finds its model field is decided
        /// inside ModelWrapper.
        /// </summary>
        public long SYNCFILEID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long SYNCFILEIDOriginalValue
        {
            get { return GetOriginalValue<long>(); }
        }

        public bool SYNCFILEIDIsChanged
        {
            get { return GetIsChanged(); }
        }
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
        /// The Get type arguments match each declared type, so these audit ids can be null, while
        /// SYNCFILEID and SYNCFILETYPE cannot.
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
        /// Plain auto-property stored on the wrapper. Its setter makes no SetValue call, and it has
        /// no OriginalValue or IsChanged member.
        /// </summary>
        public long V3FileID { get; set; }

    }
}
