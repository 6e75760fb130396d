/*
 * Wraps a C3DATAFIELD model so that each of its six fields can be read, set, compared with its
 * original value and checked for change through the ModelWrapper base. Every field gets the same
 * three members: a get/set pair routed to GetValue and SetValue, a read-only OriginalValue and an
 * IsChanged flag. No collection is wrapped.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{  
    public class C3DATAFIELDVM : ModelWrapper<C3DATAFIELD>
    {
        public C3DATAFIELDVM(C3DATAFIELD model) : base(model) { }

       		// property wrappers 
        public long ID      
        {      
            // The getter and setter pass no property name, and only the IsChanged members name the
            // property explicitly.
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long IDOriginalValue { get { return GetOriginalValue<long>(); } }
        /// <summary>
        /// nameof ties the key handed to GetIsChanged to the property's own name, so renaming ID
        /// renames the key with it.
        /// </summary>
        public bool IDIsChanged { get { return GetIsChanged(nameof(ID)); } }  
       		// property wrappers 
        public string COLUMNNAME      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string COLUMNNAMEOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool COLUMNNAMEIsChanged { get { return GetIsChanged(nameof(COLUMNNAME)); } }  
       		// property wrappers 
        public string DATATYPE      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DATATYPEOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool DATATYPEIsChanged { get { return GetIsChanged(nameof(DATATYPE)); } }  
       		// property wrappers 
        public long DATASIZE      
        {      
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long DATASIZEOriginalValue { get { return GetOriginalValue<long>(); } }
        public bool DATASIZEIsChanged { get { return GetIsChanged(nameof(DATASIZE)); } }  
       		// property wrappers 
        public long? INFOTYPECODE      
        {      
            // This field is nullable, so null is a legal current and original value here, unlike
            // the non-nullable long ID and DATASIZE.
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? INFOTYPECODEOriginalValue { get { return GetOriginalValue<long?>(); } }
        public bool INFOTYPECODEIsChanged { get { return GetIsChanged(nameof(INFOTYPECODE)); } }  
       		// property wrappers 
        public string DISPLAYTEXT      
        {      
            // DISPLAYTEXT is a plain string, and the setter passes any value, null included,
            // straight to SetValue without checking it.
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DISPLAYTEXTOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool DISPLAYTEXTIsChanged { get { return GetIsChanged(nameof(DISPLAYTEXT)); } }  
   
    }   
}
