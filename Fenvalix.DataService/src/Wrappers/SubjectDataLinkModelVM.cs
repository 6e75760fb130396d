/*
 * Wraps a SubjectDataLinkModel for edit tracking through ModelWrapper. Each member is a read/write
 * property paired with read-only OriginalValue and IsChanged members that forward to the base
 * class. The id properties match SUBJECTDOCUMENTLINKVM's names and types, but the rest use
 * mixed-case names.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
	public class SubjectDataLinkModelVM : ModelWrapper<SubjectDataLinkModel>
	{
		public SubjectDataLinkModelVM(SubjectDataLinkModel model) : base(model)
		{ }


		/// <summary>
		/// Like every accessor in this class, this one passes no field name, so ModelWrapper
		/// resolves the field from the caller. Renaming a property here needs a matching member on
		/// SubjectDataLinkModel.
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
        /// SubjectName and RoleDesc are nullable strings with no link to SUBJECTID or a role code
        /// in this class. Changing one of them does not update the other properties.
        /// </summary>
        public string? SubjectName
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? SubjectNameOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool SubjectNameIsChanged
		{
			get { return GetIsChanged(); }	
		}

        public string? RoleDesc
		{
			get { return GetValue<string?>(); }
			set{ SetValue(value);}
		}

		public string? RoleDescOriginalValue
		{
			get { return GetOriginalValue<string?>(); }
		}

		public bool RoleDescIsChanged
		{
			get { return GetIsChanged(); }	
		}

        /// <summary>
        /// A non-nullable bool, so it reads false rather than null when unset. It corresponds by
        /// type, not by name, to ISPRINCIPALSUBJECT in SUBJECTDOCUMENTLINKVM.
        /// </summary>
        public bool IsPrincipal
		{
			get { return GetValue<bool>(); }
			set{ SetValue(value);}
		}

		public bool IsPrincipalOriginalValue
		{
			get { return GetOriginalValue<bool>(); }
		}

		public bool IsPrincipalIsChanged
		{
			get { return GetIsChanged(); }	
		}


	}
}
