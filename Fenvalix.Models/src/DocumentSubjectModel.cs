using System.Collections.Generic;

namespace Fenvalix.Models
{
	/// <summary>
	/// Returns information about a subject linked to a document.
	/// </summary>
	public class DocumentSubjectModel
	{
		/// <summary>
		/// Role of the subject in this document.
		/// </summary>
		public string ROLE { get; set; }

		/// <summary>
		/// ActualName of subject.
		/// </summary>
		public string NAME { get; set; }

		/// <summary>
		/// ACTUALNAME is kept separately from NAME, which the comment above it also describes as
		/// the actual name.
		/// </summary>
		public string ACTUALNAME { get; set; }

		/// <summary>
		/// Indicates whether there are DOCUMENTDETAIL records.
		/// </summary>
		public bool HASDETAILS { get; set; }

		/// <summary>
		/// The raw link row and subject entity are kept, so edits can be written back without
		/// another lookup.
		/// </summary>
		public SUBJECTDOCUMENTLINK SUBJDOCLINK { get; set; }

		public SUBJECT Subject { get; set; }

		/// <summary>
		/// Detail rows for this subject; HASDETAILS can be read without loading this list.
		/// </summary>
		public List<DOCUMENTDETAILSCONTENT> DetailContentRecs { get; set; }
	}
}
