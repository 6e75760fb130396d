/*
 * Wraps a C3DOCTYPE model with seven tracked properties. Each one is exposed as a get/set pair
 * through the ModelWrapper base, plus a read-only original value and an IsChanged flag keyed by
 * the property's name. No collection property is wrapped, so InitializeCollectionProperties is not
 * overridden here.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{  
    public class C3DOCTYPEVM : ModelWrapper<C3DOCTYPE>
    {
        public C3DOCTYPEVM(C3DOCTYPE model) : base(model) { }

       		// property wrappers 
        public long ID      
        {      
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long IDOriginalValue { get { return GetOriginalValue<long>(); } }
        /// <summary>
        /// nameof keeps the key handed to GetIsChanged equal to the property name ID, even through
        /// a rename.
        /// </summary>
        public bool IDIsChanged { get { return GetIsChanged(nameof(ID)); } }  
       		// property wrappers 
        public string DOCTYPENAME      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DOCTYPENAMEOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool DOCTYPENAMEIsChanged { get { return GetIsChanged(nameof(DOCTYPENAME)); } }  
       		// property wrappers 
        public int? DOCTYPEC3ID      
        {      
            // This is int? rather than long like ID, so a null current or original value is
            // allowed, and the nullable type carries through to DOCTYPEC3IDOriginalValue.
            get { return GetValue<int?>(); }
            set { SetValue(value); }
        }
        public int? DOCTYPEC3IDOriginalValue { get { return GetOriginalValue<int?>(); } }
        public bool DOCTYPEC3IDIsChanged { get { return GetIsChanged(nameof(DOCTYPEC3ID)); } }  
       		// property wrappers 
        public string DOCLINKTABLENAME      
        {      
            // DOCLINKTABLENAME and DOCLINKBUSINESS are plain strings, and their setters pass any
            // value, null included, straight to SetValue.
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DOCLINKTABLENAMEOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool DOCLINKTABLENAMEIsChanged { get { return GetIsChanged(nameof(DOCLINKTABLENAME)); } }  
       		// property wrappers 
        public string DOCLINKBUSINESS      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DOCLINKBUSINESSOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool DOCLINKBUSINESSIsChanged { get { return GetIsChanged(nameof(DOCLINKBUSINESS)); } }  
       		// property wrappers 
        public bool ISDOCFIELD      
        {      
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool ISDOCFIELDOriginalValue { get { return GetOriginalValue<bool>(); } }
        public bool ISDOCFIELDIsChanged { get { return GetIsChanged(nameof(ISDOCFIELD)); } }  
       		// property wrappers 
        public long TEMPLATECODE      
        {      
            // TEMPLATECODE is a non-nullable long, so unlike DOCTYPEC3ID it can never hold null.
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long TEMPLATECODEOriginalValue { get { return GetOriginalValue<long>(); } }
        public bool TEMPLATECODEIsChanged { get { return GetIsChanged(nameof(TEMPLATECODE)); } }  
   
    }   
}
