/*
 * Wraps a SOURCETEMPLATE record for editing through ModelWrapper. Each column gets three
 * properties: a read/write value, a read-only OriginalValue and a read-only IsChanged, and every
 * accessor simply forwards to the base class. The class declares no fields of its own, so all
 * current values, baselines and change flags come from ModelWrapper's handling of the wrapped
 * model.
 */
using Fenvalix.Models;
using System;

namespace Fenvalix.DataService.Wrappers
{
    public class SOURCETEMPLATEVM  : ModelWrapper<SOURCETEMPLATE>
    {
        /// <summary>
        /// Adds nothing to the base constructor and checks nothing itself, so how a null or partly
        /// filled model is treated is decided entirely by ModelWrapper.
        /// </summary>
        public SOURCETEMPLATEVM(SOURCETEMPLATE model) : base(model)
        { 
        }
  

		/// <summary>
		/// None of the accessors below passes a field name to GetValue, SetValue, GetOriginalValue
		/// or GetIsChanged, so ModelWrapper must work out which field is meant from the calling
		/// member. Keep each property name and its type argument in step with SOURCETEMPLATE.
		/// </summary>
		public long ID
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		/// <summary>
		/// Has no setter, so callers cannot move the baseline that ID is compared against; only
		/// ModelWrapper can change it.
		/// </summary>
		public long IDOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool IDIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// A non-nullable long, unlike the long? codes further down, so an unset value reads as a
        /// number rather than null.
        /// </summary>
        public long SOURCETEMPLATECODE
		{
			get { return GetValue<long>(); }
			set{ SetValue(value);}
		}

		public long SOURCETEMPLATECODEOriginalValue
		{
			get { return GetOriginalValue<long>(); }
		}

		public bool SOURCETEMPLATECODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// A nullable string, so null is accepted; neither accessor trims or validates the text.
        /// </summary>
        public string? SOURCETEMPLATENAME
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? SOURCETEMPLATENAMEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool SOURCETEMPLATENAMEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? DESCRIPTION
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? DESCRIPTIONOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool DESCRIPTIONIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// MAINTEMPLATE and the three template strings after it are stored exactly as given. This
        /// wrapper neither parses nor checks their contents, and it sets none of them from another.
        /// </summary>
        public string? MAINTEMPLATE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? MAINTEMPLATEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool MAINTEMPLATEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? SOURCEDETAILTEMPLATE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? SOURCEDETAILTEMPLATEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool SOURCEDETAILTEMPLATEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? REPORTCITATIONTEMPLATE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? REPORTCITATIONTEMPLATEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool REPORTCITATIONTEMPLATEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public string? BIBLIOTEMPLATE
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? BIBLIOTEMPLATEOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool BIBLIOTEMPLATEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// Declared as long?, so null is a valid current value and can also be the OriginalValue.
        /// SOURCETYPELOOKUPVM declares a field of the same name as a non-nullable long.
        /// </summary>
        public long? SOURCETYPECODE
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? SOURCETYPECODEOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool SOURCETYPECODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? CATEGORYCODE
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? CATEGORYCODEOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool CATEGORYCODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        public long? CATEGORYFORMCODE
		{
			get { return GetValue<long?>(); }
			set{ SetValue(value);}
		}

		public long? CATEGORYFORMCODEOriginalValue
		{
			get { return GetOriginalValue<long?>(); }
		}

		public bool CATEGORYFORMCODEIsChanged
		{
			get { return GetIsChanged(); }	
		}
  
        /// <summary>
        /// Nothing in this class stamps this date when other properties change. A caller that needs
        /// it current has to set it explicitly.
        /// </summary>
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
