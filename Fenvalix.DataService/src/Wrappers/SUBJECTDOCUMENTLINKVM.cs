/*
 * Wraps a SUBJECTDOCUMENTLINK row for edit tracking through ModelWrapper. It covers the document
 * and subject ids, four name strings, a principal flag, two role codes, a detail line id, page,
 * line and column text, and creator and updater columns. Every column follows the same pattern: a
 * read/write property plus read-only OriginalValue and IsChanged members, all forwarding to the
 * base class. No property reads or sets another, so callers can assign them in any order.
 */
using Fenvalix.Models;
using System;

namespace Fenvalix.DataService.Wrappers
{
    public class SUBJECTDOCUMENTLINKVM  : ModelWrapper<SUBJECTDOCUMENTLINK>
    {
        public SUBJECTDOCUMENTLINKVM(SUBJECTDOCUMENTLINK model) : base(model)
        { 
        }
  

		/// <summary>
		/// The only id here declared as a non-nullable long. DOCUMENTID and SUBJECTID below are
		/// long?, so a link can hold a null document or subject while still having this id.
		/// </summary>
		public long SUBJECTDOCUMENTID
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		public long SUBJECTDOCUMENTIDOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool SUBJECTDOCUMENTIDIsChanged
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
  
        /// <summary>
        /// ACTUALNAME1 through ACTUALNAME4 are independent nullable strings. Nothing here fills one
        /// from another or requires them to be set in order.
        /// </summary>
        public string? ACTUALNAME1
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? ACTUALNAME1OriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool ACTUALNAME1IsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? ACTUALNAME2
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? ACTUALNAME2OriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool ACTUALNAME2IsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? ACTUALNAME3
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? ACTUALNAME3OriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool ACTUALNAME3IsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? ACTUALNAME4
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? ACTUALNAME4OriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool ACTUALNAME4IsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// A plain bool, so it can never be null, and it has no "unknown" state distinct from
        /// false.
        /// </summary>
        public bool ISPRINCIPALSUBJECT
		{
			get { return GetValue<bool>(); }
			set{ SetValue(value);}
		}

		public bool ISPRINCIPALSUBJECTOriginalValue
		{
			get { return GetOriginalValue<bool>(); }
		}

		public bool ISPRINCIPALSUBJECTIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// ROLECODE and ROLECODE2 are separate nullable codes. This wrapper does not compare them
        /// or stop both from holding the same value.
        /// </summary>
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
  
        public long? ROLECODE2
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? ROLECODE2OriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool ROLECODE2IsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// A non-nullable long, unlike most ids in this class, so an unset value reads as a number
        /// rather than null.
        /// </summary>
        public long DETAILLINEID
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		public long DETAILLINEIDOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool DETAILLINEIDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// PAGE, LINE and COLNUMBER are held as strings, not numbers. A value such as "12a" is
        /// accepted unchanged, and any numeric sorting or range check has to happen elsewhere.
        /// </summary>
        public string? PAGE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? PAGEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool PAGEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? LINE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? LINEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool LINEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? COLNUMBER
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? COLNUMBEROriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool COLNUMBERIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// The creator and updater ids and dates are ordinary settable columns. This class stamps
        /// none of them, so keeping them current is up to the caller.
        /// </summary>
        public long? CREATEDBYID
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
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
			set{ SetValue(value);}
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
			set{ SetValue(value);}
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
