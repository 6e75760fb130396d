/*
 * Wraps an EVENTTYPELOOKUP model so that each field gets a read-write property backed by GetValue
 * and SetValue. Each field also gets OriginalValue and IsChanged getters that name it by a string
 * literal. EventTypesModelVM builds one of these wrappers for every item in its model's EventTypes
 * list and keeps them in a ChangeTrackingCollection.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class EVENTTYPELOOKUPVM : ModelWrapper<EVENTTYPELOOKUP>
    {
        public EVENTTYPELOOKUPVM(EVENTTYPELOOKUP model)
        : base(model) { }

        /// <summary>
        /// ID and EVENTTYPECODE are separate non-nullable long columns. Each has its own trio, so a
        /// change to one is asked about only under its own literal.
        /// </summary>
        public long ID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }

        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        public long EVENTTYPECODE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long EVENTTYPECODEOriginalValue
        {
            get { return GetOriginalValue<long>("EVENTTYPECODE"); }
        }

        public bool EVENTTYPECODEIsChanged
        {
            get { return GetIsChanged("EVENTTYPECODE"); }
        }

        public string EVENTTYPENAME
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENTTYPENAMEOriginalValue
        {
            get { return GetOriginalValue<string>("EVENTTYPENAME"); }
        }

        public bool EVENTTYPENAMEIsChanged
        {
            get { return GetIsChanged("EVENTTYPENAME"); }
        }

        /// <summary>
        /// NUMPRINCIPALS is a short, not a long, so GetValue, GetOriginalValue and SetValue are all
        /// used with short here. A value outside the short range cannot be assigned to this
        /// property without an explicit cast.
        /// </summary>
        public short NUMPRINCIPALS
        {
            get { return GetValue<short>(); }
            set { SetValue(value); }
        }

        public short NUMPRINCIPALSOriginalValue
        {
            get { return GetOriginalValue<short>("NUMPRINCIPALS"); }
        }

        public bool NUMPRINCIPALSIsChanged
        {
            get { return GetIsChanged("NUMPRINCIPALS"); }
        }

        /// <summary>
        /// HIDDEN and USERDEFINED are non-nullable bools, and UPDATEDDATE below is the only
        /// nullable column in this class.
        /// </summary>
        public bool HIDDEN
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool HIDDENOriginalValue
        {
            get { return GetOriginalValue<bool>("HIDDEN"); }
        }

        public bool HIDDENIsChanged
        {
            get { return GetIsChanged("HIDDEN"); }
        }

        public bool USERDEFINED
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool USERDEFINEDOriginalValue
        {
            get { return GetOriginalValue<bool>("USERDEFINED"); }
        }

        public bool USERDEFINEDIsChanged
        {
            get { return GetIsChanged("USERDEFINED"); }
        }

        public System.DateTime? UPDATEDDATE
        {
            get { return GetValue<System.DateTime?>(); }
            set { SetValue(value); }
        }

        public System.DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<System.DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }


    }
}
