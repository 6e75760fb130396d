namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// Describes the embedLink alternate item in file.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class EmbedLink : GoogleItemBase
	{
		/// <summary>
		/// Gets or sets whether this file is restricted. Only the owner can modify the restricted property.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "restricted")]
		public bool? Restricted { get; set; }

		/// <summary>
		/// Gets or sets whether this file has been viewed.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "viewed")]
		public bool? Viewed { get; set; }
	}
}
