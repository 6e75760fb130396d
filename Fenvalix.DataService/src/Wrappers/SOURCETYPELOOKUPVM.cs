/*
 * Wraps a SOURCETYPELOOKUP row so that ModelWrapper can track edits to it. Each of its four
 * columns is paired with a read-only OriginalValue and IsChanged, and SourceTypesModelVM uses
 * these wrappers as the items of its SourceTypes collection.
 */
using Fenvalix.Models;
using System;

namespace Fenvalix.DataService.Wrappers
{
    public class SOURCETYPELOOKUPVM  : ModelWrapper<SOURCETYPELOOKUP>
    {
        public SOURCETYPELOOKUPVM(SOURCETYPELOOKUP model) : base(model)
        { 
        }
  

		public long ID
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		public long IDOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool IDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// A non-nullable long here, while SOURCETEMPLATEVM exposes a long? under the same name.
        /// </summary>
        public long SOURCETYPECODE
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		public long SOURCETYPECODEOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool SOURCETYPECODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// Typed as a non-nullable string, but neither accessor checks for null. Any rejection of
        /// null therefore depends on ModelWrapper or the caller.
        /// </summary>
        public string SOURCETYPENAME
		{
			get { return GetValue<string>(); }
			set{ SetValue(value);}
		}

		public string SOURCETYPENAMEOriginalValue
		{
			get { return GetOriginalValue<string>(); }
		}

		public bool SOURCETYPENAMEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public DateTime? UPDATEDDATE
		{
			get { return GetValue<DateTime?>(); }
			set{ SetValue(value);}
		}

		public DateTime? UPDATEDDATEOriginalValue
		{
			get { return GetOriginalValue<DateTime?>(); }
		}

		public bool UPDATEDDATEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
  
    }
}
