namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// A connected URL to the Google resource.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public sealed class ConnectedUrl: GoogleItemBase {

		/// <summary>
		/// Only the URL string is carried.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "url")]
		public string Url { get; set; }

	}
}
