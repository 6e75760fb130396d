/*
 * Wraps a C3TABLENAMELOOKUP model and exposes its ID and TABLENAME through the ModelWrapper base,
 * each with a read-only original value and an IsChanged flag. It holds no collections.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{  
    public class C3TABLENAMELOOKUPVM : ModelWrapper<C3TABLENAMELOOKUP>
    {
        public C3TABLENAMELOOKUPVM(C3TABLENAMELOOKUP model) : base(model) { }

       		// property wrappers 
        public long ID      
        {      
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long IDOriginalValue { get { return GetOriginalValue<long>(); } }
        public bool IDIsChanged { get { return GetIsChanged(nameof(ID)); } }  
       		// property wrappers 
        public string TABLENAME      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TABLENAMEOriginalValue { get { return GetOriginalValue<string>(); } }
        /// <summary>
        /// The name passed to GetIsChanged comes from nameof, so it always matches this property's
        /// name.
        /// </summary>
        public bool TABLENAMEIsChanged { get { return GetIsChanged(nameof(TABLENAME)); } }  
   
    }   
}
