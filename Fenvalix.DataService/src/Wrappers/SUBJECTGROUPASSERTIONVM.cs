/*
 * Wraps a SUBJECTGROUPASSERTION row for edit tracking through ModelWrapper, exposing its ids,
 * codes, free-text fields, rating and sequence number. Each column is paired with a read-only
 * OriginalValue and IsChanged that forward to the base class. Unlike the neighbouring wrappers, it
 * has no date column, so it does not import System.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class SUBJECTGROUPASSERTIONVM  : ModelWrapper<SUBJECTGROUPASSERTION>
    {
        public SUBJECTGROUPASSERTIONVM(SUBJECTGROUPASSERTION model) : base(model)
        { 
        }
  

		/// <summary>
		/// The only non-nullable column in this class. Every other property here is a nullable
		/// value type or a nullable string.
		/// </summary>
		public long ASSERTIONID
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		public long ASSERTIONIDOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool ASSERTIONIDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? DOCUMENTID
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? DOCUMENTIDOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool DOCUMENTIDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// Typed as int?, whereas the other codes and ids in this class are long?. Values assigned
        /// here must fit in an int.
        /// </summary>
        public int? SUBJECTTYPE
		{
			get { return GetValue<int?>(); }
			set{ SetValue(value);}
		}

		public int? SUBJECTTYPEOriginalValue
		{
			get { return GetOriginalValue<int?>(); }
		}

		public bool SUBJECTTYPEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? SUBJECTID
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? SUBJECTIDOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool SUBJECTIDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? GROUPTYPECODE
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? GROUPTYPECODEOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool GROUPTYPECODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? GROUPID
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? GROUPIDOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool GROUPIDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? ROLECODE
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? ROLECODEOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool ROLECODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// VALUE2 and the RATIONALE, INFORMANT, EVIDENCEASSESSMENT and REMARKS strings after it are
        /// stored as given. Each may be null, and none is trimmed or length-checked here.
        /// </summary>
        public string? VALUE2
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? VALUE2OriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool VALUE2IsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? RATIONALE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? RATIONALEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool RATIONALEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? INFORMANT
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? INFORMANTOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool INFORMANTIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// A nullable long with no range check in this wrapper. Any bound on the rating must be
        /// enforced by the caller or the model.
        /// </summary>
        public long? INFORATING
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? INFORATINGOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool INFORATINGIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// Only stored here, never assigned or renumbered. Keeping sequence numbers unique or
        /// contiguous across assertions is left to the caller.
        /// </summary>
        public long? SEQUENCENO
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? SEQUENCENOOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool SEQUENCENOIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? EVIDENCEASSESSMENT
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? EVIDENCEASSESSMENTOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool EVIDENCEASSESSMENTIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? REMARKS
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? REMARKSOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool REMARKSIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
  
    }
}
