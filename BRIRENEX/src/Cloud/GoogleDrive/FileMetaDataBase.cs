using System;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// Fields shared by file metadata types. The nullable and string-typed members keep values
	/// absent from a response distinguishable from defaults.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class FileMetaDataBase : GoogleItemBase {
		/// <summary>
		/// This is always drive#file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "kind")]
		public string Kind { get; set; }

		/// <summary>
		/// The ID of the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "id")]
		public string Id { get; set; }

		/// <summary>
		/// A short description of the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "description")]
		public string Description { get; set; }

		/// <summary>
		/// A group of labels for the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "labels")]
		public LabelCollection Labels { get; set; }

		/// <summary>
		/// Last time this file was modified by the user (formatted RFC 3339 timestamp).
		/// </summary>
		public DateTime ModifiedDate { get => Utility.Iso3339ToDateTime(ModifiedDateString); set {; } }
		/// <summary>
		/// ModifiedDate is parsed from this string on each read, and assigning to ModifiedDate has
		/// no effect.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "modifiedDate")]
		public string ModifiedDateString { get; set; }

		/// <summary>
		/// Indexable test data that can be used for searches for this id.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "indexableText")]
		public IndexableText IndexedText { get; set; }

		/// <summary>
		/// The title of this file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "title")]
		public string Title { get; set; }

		/// <summary>
		/// Collection of parent folders that his file lives in
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "parents")]
		public FileParentCollection FileParents { get; set; }
	}
}
