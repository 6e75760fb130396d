using System;
using System.Linq;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// One entry of a change list for a file.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class Change : GoogleItemBase {
		[System.Runtime.Serialization.DataMember(Name = "kind")]
		public string Kind { get; set; } //The type of resource. This is always drive#change.

		/// <summary>
		/// Change ids are numeric and map to long, while file ids stay strings.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "id")]
		public long Id { get; set; } // The ID of the change.
		[System.Runtime.Serialization.DataMember(Name = "fileId")]
		public string FileId { get; set; } //The ID of the file associated with this change.

		[System.Runtime.Serialization.DataMember(Name = "selfLink")]
		public string SelfLink { get; set; } //A link back to this change.

		/// <summary>
		/// Nullable, so a field missing from the response stays null instead of reading as false.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "deleted")]
		public bool? Deleted { get; set; } //Whether the file or shared drive has been removed from this list of changes, for example by deletion or loss of access.

		[System.Runtime.Serialization.DataMember(Name = "file")]
		public FileMetaData File { get; set; } //The updated state of the file. Present if the type is file and the access was not removed.

		/// <summary>
		/// Kept as the raw timestamp string, with no DateTime conversion here.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "modificationDate")]
		public string ModificationDate { get; set; } //The time of this modification.

	}

	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class ChangeCollection : GoogleCollectionBase<Change> {
	}
}
