/*
 * Exposes each field of a SUBJECTGROUP model as a property on a ModelWrapper, so views can bind to
 * it and track edits. Every field gets three members: a read/write property routed through
 * GetValue and SetValue, a read-only OriginalValue routed through GetOriginalValue, and an
 * IsChanged flag routed through GetIsChanged. All three use the same string key. No property
 * depends on another, so they can be read or set in any order, and the class holds no state beyond
 * what the base wrapper keeps.
 */
using System;

namespace Fenvalix.DataService.Wrappers
{
    public class SUBJECTGROUPVM : ModelWrapper<Fenvalix.Models.SUBJECTGROUP>
    {
        /// <summary>
        /// The model goes straight to the base constructor. This class adds no fields, so
        /// everything it reports comes from the base wrapper.
        /// </summary>
        public SUBJECTGROUPVM(Fenvalix.Models.SUBJECTGROUP model) : base(model) { }

        /// <summary>
        /// The string passed to the accessors is what ties this property to a model field. It must
        /// be the same in the getter, the setter, OriginalValue and IsChanged, or they would report
        /// on different fields. GROUPID is a plain long, so it can never read as null.
        /// </summary>
        public long GROUPID
        {
            get { return GetValue<long>("GROUPID"); }
            set { SetValue<long>(value, "GROUPID"); }
        }
        /// <summary>
        /// This has no setter. It only reads GetOriginalValue for the same key, so it cannot be
        /// used to write the field back.
        /// </summary>
        public long GROUPIDOriginalValue
        {
            get { return GetOriginalValue<long>("GROUPID"); }
        }
        /// <summary>
        /// The flag comes from the base wrapper for the same key. Nothing in this class sets or
        /// clears it.
        /// </summary>
        public bool GROUPIDIsChanged
        {
            get { return GetIsChanged("GROUPID"); }
        }

        /// <summary>
        /// Nullable, so null is a separate state from 0 and callers have to handle both when
        /// following HIGHERGROUPID.
        /// </summary>
        public Nullable<long> HIGHERGROUPID
        {
            get { return GetValue<Nullable<long>>("HIGHERGROUPID"); }
            set { SetValue<Nullable<long>>(value, "HIGHERGROUPID"); }
        }
        public Nullable<long> HIGHERGROUPIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("HIGHERGROUPID"); }
        }
        public bool HIGHERGROUPIDIsChanged
        {
            get { return GetIsChanged("HIGHERGROUPID"); }
        }

        /// <summary>
        /// DOCUMENTID, GROUPTYPECODE and PLACEID all follow the same nullable long pattern, so each
        /// can be left empty independently of the others.
        /// </summary>
        public Nullable<long> DOCUMENTID
        {
            get { return GetValue<Nullable<long>>("DOCUMENTID"); }
            set { SetValue<Nullable<long>>(value, "DOCUMENTID"); }
        }
        public Nullable<long> DOCUMENTIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("DOCUMENTID"); }
        }
        public bool DOCUMENTIDIsChanged
        {
            get { return GetIsChanged("DOCUMENTID"); }
        }

        public Nullable<long> GROUPTYPECODE
        {
            get { return GetValue<Nullable<long>>("GROUPTYPECODE"); }
            set { SetValue<Nullable<long>>(value, "GROUPTYPECODE"); }
        }
        public Nullable<long> GROUPTYPECODEOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("GROUPTYPECODE"); }
        }
        public bool GROUPTYPECODEIsChanged
        {
            get { return GetIsChanged("GROUPTYPECODE"); }
        }

        public Nullable<long> PLACEID
        {
            get { return GetValue<Nullable<long>>("PLACEID"); }
            set { SetValue<Nullable<long>>(value, "PLACEID"); }
        }
        public Nullable<long> PLACEIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("PLACEID"); }
        }
        public bool PLACEIDIsChanged
        {
            get { return GetIsChanged("PLACEID"); }
        }

        /// <summary>
        /// TITLE is a string and may come back null. Nothing here trims or checks it.
        /// </summary>
        public string TITLE
        {
            get { return GetValue<string>("TITLE"); }
            set { SetValue<string>(value, "TITLE"); }
        }
        public string TITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TITLE"); }
        }
        public bool TITLEIsChanged
        {
            get { return GetIsChanged("TITLE"); }
        }

        /// <summary>
        /// DATE is free text, while SORTDATE below is a nullable DateTime under its own key.
        /// Setting one leaves the other untouched, so callers must keep the two consistent
        /// themselves.
        /// </summary>
        public string DATE
        {
            get { return GetValue<string>("DATE"); }
            set { SetValue<string>(value, "DATE"); }
        }
        public string DATEOriginalValue
        {
            get { return GetOriginalValue<string>("DATE"); }
        }
        public bool DATEIsChanged
        {
            get { return GetIsChanged("DATE"); }
        }

        /// <summary>
        /// Nullable, so rows with no SORTDATE read as null. Any ordering built on it has to place
        /// those rows deliberately.
        /// </summary>
        public Nullable<System.DateTime> SORTDATE
        {
            get { return GetValue<Nullable<System.DateTime>>("SORTDATE"); }
            set { SetValue<Nullable<System.DateTime>>(value, "SORTDATE"); }
        }
        public Nullable<System.DateTime> SORTDATEOriginalValue
        {
            get { return GetOriginalValue<Nullable<System.DateTime>>("SORTDATE"); }
        }
        public bool SORTDATEIsChanged
        {
            get { return GetIsChanged("SORTDATE"); }
        }

        /// <summary>
        /// REMARKS is plain text with no length or content check in this class.
        /// </summary>
        public string REMARKS
        {
            get { return GetValue<string>("REMARKS"); }
            set { SetValue<string>(value, "REMARKS"); }
        }
        public string REMARKSOriginalValue
        {
            get { return GetOriginalValue<string>("REMARKS"); }
        }
        public bool REMARKSIsChanged
        {
            get { return GetIsChanged("REMARKS"); }
        }

        /// <summary>
        /// CREATEDBYID, CREATEDDATE, UPDATEDBYID and UPDATEDDATE are ordinary settable properties.
        /// Nothing in this class fills them in, so whatever value they hold is what callers
        /// assigned.
        /// </summary>
        public Nullable<long> CREATEDBYID
        {
            get { return GetValue<Nullable<long>>("CREATEDBYID"); }
            set { SetValue<Nullable<long>>(value, "CREATEDBYID"); }
        }
        public Nullable<long> CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("CREATEDBYID"); }
        }
        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged("CREATEDBYID"); }
        }

        public Nullable<System.DateTime> CREATEDDATE
        {
            get { return GetValue<Nullable<System.DateTime>>("CREATEDDATE"); }
            set { SetValue<Nullable<System.DateTime>>(value, "CREATEDDATE"); }
        }
        public Nullable<System.DateTime> CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<Nullable<System.DateTime>>("CREATEDDATE"); }
        }
        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged("CREATEDDATE"); }
        }

        public Nullable<long> UPDATEDBYID
        {
            get { return GetValue<Nullable<long>>("UPDATEDBYID"); }
            set { SetValue<Nullable<long>>(value, "UPDATEDBYID"); }
        }
        public Nullable<long> UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("UPDATEDBYID"); }
        }
        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged("UPDATEDBYID"); }
        }

        /// <summary>
        /// UPDATEDDATE is tracked like any other field. Assigning it therefore counts toward
        /// UPDATEDDATEIsChanged just as an edit to TITLE would.
        /// </summary>
        public Nullable<System.DateTime> UPDATEDDATE
        {
            get { return GetValue<Nullable<System.DateTime>>("UPDATEDDATE"); }
            set { SetValue<Nullable<System.DateTime>>(value, "UPDATEDDATE"); }
        }
        public Nullable<System.DateTime> UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<Nullable<System.DateTime>>("UPDATEDDATE"); }
        }
        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }
    }
}
