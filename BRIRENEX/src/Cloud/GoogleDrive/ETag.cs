namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// Describes the etag of an resource
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public sealed class ETag {
	}
}
