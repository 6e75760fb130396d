namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// A export link for specific file format.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class ExportLinks: GoogleItemBase {
		/// <summary>
		/// The member name is the literal "(key)".
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "(key)")]
		public string Key { get; set; }
	}
}
