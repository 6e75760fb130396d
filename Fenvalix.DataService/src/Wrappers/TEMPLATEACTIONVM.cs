/*
 * Wraps a TEMPLATEACTION model so its action codes, event link and flags can be edited through the
 * base wrapper's value and change-tracking accessors. Each field has a property, an OriginalValue
 * and an IsChanged member, all under one string key. The fields mix long, int, bool, nullable long
 * and nullable DateTime types. The type in each GetValue and SetValue call has to match the
 * model's field type for the read to succeed.
 */
using System;

namespace Fenvalix.DataService.Wrappers
{
    public class TEMPLATEACTIONVM : ModelWrapper<Fenvalix.Models.TEMPLATEACTION>
    {
        public TEMPLATEACTIONVM(Fenvalix.Models.TEMPLATEACTION model) : base(model) { }

        public long ID
        {
            get { return GetValue<long>("ID"); }
            set { SetValue<long>(value, "ID"); }
        }
        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }
        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        /// <summary>
        /// TEMPLATEACTIONCODE is a plain long and so never null. Unlike PARENTACTIONCODE further
        /// down, it always holds a number.
        /// </summary>
        public long TEMPLATEACTIONCODE
        {
            get { return GetValue<long>("TEMPLATEACTIONCODE"); }
            set { SetValue<long>(value, "TEMPLATEACTIONCODE"); }
        }
        public long TEMPLATEACTIONCODEOriginalValue
        {
            get { return GetOriginalValue<long>("TEMPLATEACTIONCODE"); }
        }
        public bool TEMPLATEACTIONCODEIsChanged
        {
            get { return GetIsChanged("TEMPLATEACTIONCODE"); }
        }

        /// <summary>
        /// Nullable, so an action can exist with no INFOTYPECODE. Null and 0 are distinct values
        /// here.
        /// </summary>
        public Nullable<long> INFOTYPECODE
        {
            get { return GetValue<Nullable<long>>("INFOTYPECODE"); }
            set { SetValue<Nullable<long>>(value, "INFOTYPECODE"); }
        }
        public Nullable<long> INFOTYPECODEOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("INFOTYPECODE"); }
        }
        public bool INFOTYPECODEIsChanged
        {
            get { return GetIsChanged("INFOTYPECODE"); }
        }

        /// <summary>
        /// ACTIONPROCESSREF and EVENTCOMPONENTTYPE are int, not long. Code that copies between
        /// these and the long code fields has to convert explicitly.
        /// </summary>
        public int ACTIONPROCESSREF
        {
            get { return GetValue<int>("ACTIONPROCESSREF"); }
            set { SetValue<int>(value, "ACTIONPROCESSREF"); }
        }
        public int ACTIONPROCESSREFOriginalValue
        {
            get { return GetOriginalValue<int>("ACTIONPROCESSREF"); }
        }
        public bool ACTIONPROCESSREFIsChanged
        {
            get { return GetIsChanged("ACTIONPROCESSREF"); }
        }

        public int EVENTCOMPONENTTYPE
        {
            get { return GetValue<int>("EVENTCOMPONENTTYPE"); }
            set { SetValue<int>(value, "EVENTCOMPONENTTYPE"); }
        }
        public int EVENTCOMPONENTTYPEOriginalValue
        {
            get { return GetOriginalValue<int>("EVENTCOMPONENTTYPE"); }
        }
        public bool EVENTCOMPONENTTYPEIsChanged
        {
            get { return GetIsChanged("EVENTCOMPONENTTYPE"); }
        }

        /// <summary>
        /// EVENTID is nullable, which lets an action have no linked event.
        /// </summary>
        public Nullable<long> EVENTID
        {
            get { return GetValue<Nullable<long>>("EVENTID"); }
            set { SetValue<Nullable<long>>(value, "EVENTID"); }
        }
        public Nullable<long> EVENTIDOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("EVENTID"); }
        }
        public bool EVENTIDIsChanged
        {
            get { return GetIsChanged("EVENTID"); }
        }

        /// <summary>
        /// REQUIRED is a non-nullable bool, so an action is always either required or not, with no
        /// third unset state.
        /// </summary>
        public bool REQUIRED
        {
            get { return GetValue<bool>("REQUIRED"); }
            set { SetValue<bool>(value, "REQUIRED"); }
        }
        public bool REQUIREDOriginalValue
        {
            get { return GetOriginalValue<bool>("REQUIRED"); }
        }
        public bool REQUIREDIsChanged
        {
            get { return GetIsChanged("REQUIRED"); }
        }

        /// <summary>
        /// PARENTACTIONCODE is a nullable long. It shares the numeric type of TEMPLATEACTIONCODE,
        /// but nothing in this class checks that it matches any existing code.
        /// </summary>
        public Nullable<long> PARENTACTIONCODE
        {
            get { return GetValue<Nullable<long>>("PARENTACTIONCODE"); }
            set { SetValue<Nullable<long>>(value, "PARENTACTIONCODE"); }
        }
        public Nullable<long> PARENTACTIONCODEOriginalValue
        {
            get { return GetOriginalValue<Nullable<long>>("PARENTACTIONCODE"); }
        }
        public bool PARENTACTIONCODEIsChanged
        {
            get { return GetIsChanged("PARENTACTIONCODE"); }
        }

        /// <summary>
        /// UPDATEDDATE is not set automatically when other fields change. It only moves when a
        /// caller assigns it.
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
